/*
 * Sort order for the sorters; Ascending is 0, so it is the default of any unset field.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
	public enum StrataSortDirection
	{
		Ascending = 0,
		Descending = 1
	}
}
