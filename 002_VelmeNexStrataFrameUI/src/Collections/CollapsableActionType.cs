/*
 * Identifies whether an action entry is a button, a separator or a checkbox.
 */
namespace VelmeNex.StrataFrame.UI.Collections
{
    public enum CollapsableActionType
    {
        Button = 0,
        Separator = 1,
	    Checkbox = 2
    }
}
