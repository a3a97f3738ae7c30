/*
 * Mouse-driven visual state of a drawn element: normal, hovered or pressed.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataElementStatus
    {
        Normal = 0,
        Hover = 1,
        Down = 2
    }
}
