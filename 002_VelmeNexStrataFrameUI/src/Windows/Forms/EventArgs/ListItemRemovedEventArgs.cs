/*
 * Passes the removed list view item to event handlers. Code in this assembly can reassign it
 * through the internal setter.
 */
using VelmeNex.StrataFrame.UI.Collections;
using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs
{
    public class ListItemRemovedEventArgs
    {
        private StrataListViewItem _Item;
        public ListItemRemovedEventArgs(StrataListViewItem item)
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
