/*
 * Reports a changed list view item to event handlers, together with an IsDimensionChanging flag.
 */
using VelmeNex.StrataFrame.UI.Collections;
using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs
{
    public class ListItemChangedEventArgs
    {
        private bool _IsDimensionChanging;
        private StrataListViewItem _Item;
        /// <summary>
        /// The one-argument constructor leaves IsDimensionChanging false; use the two-argument form
        /// to report it as true.
        /// </summary>
        public ListItemChangedEventArgs(StrataListViewItem item)
        {
            _IsDimensionChanging = false;
            _Item = item;
        }
        public ListItemChangedEventArgs(StrataListViewItem item, bool isDimensionChanging)
        {
            _IsDimensionChanging = isDimensionChanging;
            _Item = item;
        }


        /// <summary>
        /// Both properties can be reassigned only from within this assembly.
        /// </summary>
        public bool IsDimensionChanging
        {
            get { return _IsDimensionChanging; }
            internal set
            {
                if (_IsDimensionChanging == value)
                    return;
                _IsDimensionChanging = value;
            }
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
