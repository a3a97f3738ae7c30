using System.ComponentModel;

namespace VelmeNex.StrataFrame.UI.Collections
{
    /// <summary>
    /// A class that represents a sub item of a list view item.
    /// </summary>
    /// <remarks>
    /// This class inherits from the item base class and serves as a wrapper for sub items.
    /// </remarks>
    public class StrataListViewSubItem : StrataListViewItemBase
    {
        #region Member Fields

        /// <summary>
        /// Contains the parent reference.
        /// </summary>
        private StrataListViewItem _Parent;

        #endregion

        /// <summary>
        /// A method that is called whenever a change has been made to the underlaying item whether by
        /// the programmer or other event.
        /// </summary>
        internal override void OnListItemChanged()
        {
            // A subitem not yet attached to an item has nowhere to report its changes, so they are
            // dropped.
            if (_Parent == null)
                return;

            // A change bubbles from the subitem to its item and from there on through the item
            // collection's ListItemChanged event.
            _Parent.OnListItemChanged();
        }

        /// <summary>
        /// A property that gets or sets the parent for this item.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public StrataListViewItem Parent
        {
            get { return this._Parent; }
            internal set
            {
                if (_Parent == value)
                    return;

                _Parent = value;
            }
        }
    }
}
