/*
 * Drawing style of a list group header: line below, line beside or rounded rectangle.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataListGroupRenderStyle
    {
        LineBelow = 0,
        LineBeside = 1,
        RoundedRectangle = 2
    }
}
