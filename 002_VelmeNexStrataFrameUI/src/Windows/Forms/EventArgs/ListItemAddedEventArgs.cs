/*
 * Passes the added list view item to event handlers. The internal setter lets code in this
 * assembly replace it after construction.
 */
using VelmeNex.StrataFrame.UI.Collections;
using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs
{
    public class ListItemAddedEventArgs
    {
        private StrataListViewItem _Item;
        public ListItemAddedEventArgs(StrataListViewItem item)
        {
            _Item = item;
        }

        public StrataListViewItem Item
        {
            get { return _Item; }
            internal set
            {
                if (_Item == value)
                    return;
                _Item = value;
            }
        }
    }
}
