/*
 * Sets how a checkbox behaves: absent, two-state, three-state or read-only.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataCheckBoxSupportType
    {
        None = 0,
        TwoState = 1,
        ThreeState = 2,
        ReadOnly = 3
    }
}
