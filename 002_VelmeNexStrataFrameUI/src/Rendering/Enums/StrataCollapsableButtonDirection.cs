/*
 * Which way a collapsable button's arrow points: down or up.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataCollapsableButtonDirection
    {
        Down = 0,
        Up = 1
    }
}
