/*
 * Tells a checked list entry apart as a top-level item or a sub-item.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataCheckedListItemType
    {
        ListItem,
        SubItem
    }
}
