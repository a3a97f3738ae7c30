/*
 * Passes a list view item and a StrataCheckedListItemType value to event handlers. Neither
 * property has a setter, so both stay as the constructor set them.
 */
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs
{
    public class ListItemCheckedEventArgs
    {
        private StrataListViewItemBase _Item;
        private StrataCheckedListItemType _ItemType;
        public ListItemCheckedEventArgs(StrataListViewItemBase item, StrataCheckedListItemType itemType)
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
