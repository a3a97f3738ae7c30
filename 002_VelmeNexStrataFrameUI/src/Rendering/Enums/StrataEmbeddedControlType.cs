/*
 * Kind of control embedded in an element, where None means no control.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
	public enum StrataEmbeddedControlType
    {
		None = 0,
		Checkbox = 1,
        ProgressBar = 2,
        Link = 3,
        RadioButton = 4
    }
}
