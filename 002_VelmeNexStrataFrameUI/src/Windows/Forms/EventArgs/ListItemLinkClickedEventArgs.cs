/*
 * Passes a list view item and a StrataCheckedListItemType value to handlers of a link-click event.
 * Both are set once in the constructor and are read-only afterwards.
 */
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs
{
    public class ListItemLinkClickedEventArgs
    {
        private StrataListViewItemBase _Item;
        private StrataCheckedListItemType _ItemType;
        public ListItemLinkClickedEventArgs(StrataListViewItemBase item, StrataCheckedListItemType itemType)
        {
            _Item = item;
            _ItemType = itemType;
        }

        public StrataListViewItemBase Item
        {
            get { return _Item; }
        }
        public StrataCheckedListItemType ItemType
        {
            get { return _ItemType; }
        }
    }
}
