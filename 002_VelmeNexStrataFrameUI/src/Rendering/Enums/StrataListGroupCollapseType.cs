/*
 * How a list group collapses: not at all, by button, or by plus/minus.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataListGroupCollapseType
    {
        None = 0,
        CollapsableButton = 1,
        PlusMinus = 2
    }
}
