/*
 * Checkbox states: unchecked, checked, partial, plus a separate failed state.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataCheckedState
    {
        Unchecked = 0,
        Checked = 1,
        Partial = 2,
        Failed = 3
    }
}
