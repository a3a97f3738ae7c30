/*
 * Which side of a list group header holds its collapse button.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataListGroupCollapseButtonLocation
    {
        Right = 0,
        Left = 1
    }
}
