/*
 * Vertical placement of content: top, center or bottom.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataVerticalAlignment
    {
        Top = 0,
        Center = 1,
        Bottom = 2
    }
}
