/*
 * Radio behaviour: absent, normal or read-only, with None as 0.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
	public enum StrataRadioSupportType
    {
		None = 0,
        Normal = 1,
        ReadOnly = 2
    }
}
