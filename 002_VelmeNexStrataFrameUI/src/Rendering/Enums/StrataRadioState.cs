/*
 * Two-value radio state, where Unchecked is 0 and Checked is 1.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataRadioState
    {
        Unchecked = 0,
        Checked = 1
    }
}
