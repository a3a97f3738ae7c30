/*
 * Mouse-driven visual state of a collapsable button: normal, hovered or pressed.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataCollapsableButtonState
    {
        Normal = 0,
        Hover = 1,
        Down = 2
    }
}
