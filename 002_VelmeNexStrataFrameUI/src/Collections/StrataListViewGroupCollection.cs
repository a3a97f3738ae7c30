/*
 * Holds the groups of a list view in a non-generic list, kept sorted by a
 * StrataListViewGroupSorter whenever AllowSorting is true. Add and the SortDirection setter
 * re-sort the whole list, so a group's index can change after any addition. Groups are found by
 * position or by exact Text, and a three-argument indexer can create and add a missing group.
 * DefaultGroup supplies a fallback group flagged IsDefault, which is added to the list only once
 * IsLoaded is true.
 */
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Rendering.Sorting;
using System;
using System.Collections;
using System.ComponentModel;

namespace VelmeNex.StrataFrame.UI.Collections
{
    public class StrataListViewGroupCollection : System.Collections.CollectionBase
    {
        #region Private Data
        private bool _AllowSorting = true;
        private string _DefaultText = "Default";
        /// <summary>
        /// While false, DefaultGroup hands out new unattached groups instead of adding one to the
        /// list.
        /// </summary>
        private bool _IsLoaded = false;
        private StrataSortDirection _SortDirection;
        private StrataListViewGroupSorter _Sorter = new StrataListViewGroupSorter();
        #endregion
        #region Internal Methods
        /// <summary>
        /// Walks every group, including the one whose state is being set. That group receives its
        /// new state after this method returns.
        /// </summary>
        internal void ResetAllButtonStates()
        {
            foreach (StrataListViewGroup item in this)
                item.ButtonState = StrataCollapsableButtonState.Normal;
        }
        /// <summary>
        /// Clears IsRendered on every group, so each group starts unflagged again.
        /// </summary>
        internal void ResetRenderedFlags()
        {
            foreach (StrataListViewGroup item in this)
                item.IsRendered = false;
        }
        #endregion
        #region Protected Methods
        /// <summary>
        /// Only inserts through the base list pass here; Add writes to InnerList directly and sets
        /// the Parent itself.
        /// </summary>
        protected override void OnInsert(int index, object value)
        {
            base.OnInsert(index, value);
            ((StrataListViewGroup)value).Parent = this;
        }
        #endregion
        #region Public Methods
        public void Add(StrataListViewGroup item)
        {
            InnerList.Add(item);
            item.Parent = this;
            // The whole list is sorted after every Add. With AllowSorting false, groups keep
            // insertion order.
            if(_AllowSorting)
            {
                _Sorter.SortDirection = _SortDirection;
                InnerList.Sort(_Sorter);
            }
        }        
        public int IndexOf(StrataListViewGroup item)
        {
            // Uses ArrayList.IndexOf, which compares groups by reference because the group type
            // does not override Equals. Returns -1 when the group is absent.
            return InnerList.IndexOf(item);
        }
        #endregion
        #region Public Properties
        internal bool AllowSorting
        {
            get { return _AllowSorting; }
            // Turning sorting on does not re-sort the existing list. The order catches up at the
            // next Add or SortDirection assignment.
            set { _AllowSorting = value; }
        }
        [Browsable(false)]
        internal StrataListViewGroup DefaultGroup
        {
            get
            {
                StrataListViewGroup returnItem = null;
                foreach (StrataListViewGroup item in this)
                {
                    // The loop does not stop at the first match, so if several groups are flagged
                    // default, the last one in list order is returned.
                    if (item.IsDefault)
                        returnItem = item;
                }
                if (returnItem == null)
                {
                    returnItem = new StrataListViewGroup(_DefaultText);
                    returnItem.IsDefault = true;
                    // When no default group exists and IsLoaded is false, the new group is not
                    // stored. Each call then returns a different instance.
                    if (_IsLoaded)
                        Add(returnItem);
                }
                return returnItem;
            }
        }
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        internal bool IsLoaded
        {
            get { return _IsLoaded; }
            set
            {
                if (_IsLoaded == value)
                    return;
                _IsLoaded = value;
            }
        }
        internal StrataSortDirection SortDirection
        {
            get { return _SortDirection; }
            set
            {
                // There is no equality check: every assignment re-sorts when AllowSorting is true,
                // even if the direction is the same.
                _SortDirection = value;
                if (_AllowSorting)
                {
                    _Sorter.SortDirection = _SortDirection;
                    InnerList.Sort(_Sorter);
                }
            }
        }
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string DefaultText
        {
            get { return _DefaultText; }
            set
            {
                if (_DefaultText == value)
                    return;
                _DefaultText = value;
                // Only the first default group is renamed, and the list is not re-sorted after the
                // text change.
                foreach (StrataListViewGroup item in this)
                {
                    if (item.IsDefault)
                    {
                        item.Text = _DefaultText;
                        break;
                    }
                }
            }
        }
        public StrataListViewGroup this[int index]
        {
            // Read-only by position; there is no positional setter.
            get { return (StrataListViewGroup)InnerList[index]; }
        }
        public StrataListViewGroup this[string text]
        {
            get
            {
                StrataListViewGroup item = null;
                foreach (StrataListViewGroup i in this)
                {
                    // Case-sensitive ordinal match on Text; returns the first hit, or null.
                    if (i.Text.Equals(text))
                    {
                        item = i;
                        break;
                    }
                }
                return item;
            }
        }
        public StrataListViewGroup this[string text, bool createIfNotInCollection, bool initiallyCollapsed]
        {
            get
            {
                StrataListViewGroup item = this[text];
                // A new group is created only when no group has this text and
                // createIfNotInCollection is true. An existing group is returned as it is, and
                // initiallyCollapsed is then ignored. Because Add sorts, the new group may land at
                // any index.
                if (item == null & createIfNotInCollection)
                {
                    item = new StrataListViewGroup(text);
                    item.IsCollapsed = initiallyCollapsed;
                    Add(item);
                }
                return item;
            }
        }

        #endregion
    }
}
