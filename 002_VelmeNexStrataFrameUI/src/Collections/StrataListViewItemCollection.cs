using System;
using System.Collections.Generic;
using System.Collections;
using System.Drawing;
using VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs;
using VelmeNex.StrataFrame.UI.Rendering.Sorting;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System.ComponentModel;

namespace VelmeNex.StrataFrame.UI.Collections
{
    /// <summary>
    /// A class that represents the collection of items in the StrataListView.
    /// </summary>
    public class StrataListViewItemCollection : CollectionBase
    {
        #region Delegates

        /// <summary>
        /// Defines how the <value>ListItemAdded</value> event is handled.
        /// </summary>
        /// <param name="sender">The object that sent the request.</param>
        /// <param name="e">The arguments for the event.</param>
        public delegate void ListItemAddedEventHandler(object sender,
                                                       ListItemAddedEventArgs e);

        /// <summary>
        /// Defines how the <value>ListItemChanged</value> event is handled.
        /// </summary>
        /// <param name="sender">The object that sent the request.</param>
        /// <param name="e">The arguments for the event.</param>
        public delegate void ListItemChangedEventHandler(object sender,
                                                         ListItemChangedEventArgs e);

        /// <summary>
        /// Defines how the <value>ListItemSelected</value> event is handled.
        /// </summary>
        /// <param name="sender">The object that sent the request.</param>
        /// <param name="e">The arguments for the event.</param>
        public delegate void ListItemSelectedEventHandler(object sender,
                                                          ListItemSelectedEventArgs e);

        /// <summary>
        /// Defines how the <value>ListItemRemoved</value> event is handled.
        /// </summary>
        /// <param name="sender">The object that sent the request.</param>
        /// <param name="e">The arguments for the event.</param>
        public delegate void ListItemRemovedEventHandler(object sender,
                                                         ListItemRemovedEventArgs e);

        #endregion

        #region Events

        /// <summary>
        /// An event that is fired when a new item has been added to the collection.
        /// </summary>
        public event ListItemAddedEventHandler ListItemAdded;

        /// <summary>
        /// An event that is fired when a item has been changed.
        /// </summary>
        public event ListItemChangedEventHandler ListItemChanged;

        /// <summary>
        /// An event that is fired when the collection has been cleared.
        /// </summary>
        public event EventHandler ListItemsCleared;

        /// <summary>
        /// An event that is fired when a item has been selected.
        /// </summary>
        public event ListItemSelectedEventHandler ListItemSelected;

        /// <summary>
        /// An event that is fired when an item has been removed from the collection.
        /// </summary>
        public event ListItemRemovedEventHandler ListItemRemoved;

        #endregion

        #region Member Fields

        /// <summary>
        /// Contains the associated column collection.
        /// </summary>
        private StrataListViewColumnCollection _Columns;

        /// <summary>
        /// Contains a flag indicating if the item collection is grouped.
        /// </summary>
        private bool _IsGrouped;

        #endregion

        /// <summary>
        /// A method meant to be called when we need to reset clear the check/radio button state information.
        /// </summary>
        internal void ClearAllEmbeddedItemBounds()
        {
            // Zeroing every hit rectangle means a later hit test finds no check box or link until
            // the next paint fills the bounds again, so this must run before rendering and never
            // after it.
            foreach (StrataListViewItem item in this)
            {
                item.CheckBoxBounds = new Rectangle(0, 0, 0, 0);
                item.LinkBounds = new Rectangle(0, 0, 0, 0);

                foreach (StrataListViewSubItem subItem in item.SubItems)
                {
                    subItem.CheckBoxBounds = new Rectangle(0, 0, 0, 0);
                    subItem.LinkBounds = new Rectangle(0, 0, 0, 0);
                }
            }
        }

        /// <summary>
        /// Sets all items to a non-selected but active state in the radio button state.
        /// </summary>
        /// <param name="item">The item that has been selected.</param>
        /// <param name="columnIndex">The index of the column that was selected.</param>
        internal void ClearAllRadioStatesExcept(StrataListViewItem item,
                                                int columnIndex)
        {
            // Only the given column of the other items is reset, so radio groups are per column and
            // span the whole list.
            foreach (StrataListViewItem otherItem in this)
            {
                if (otherItem != item)
                {
                    // Column 0 is the item itself and column n maps to SubItems[n - 1]; an item
                    // with fewer subitems than columnIndex has no radio there.
                    if (columnIndex == 0)
                        otherItem.ResetRadioButtonStatus();
                    else if (columnIndex <= otherItem.SubItems.Count)
                        otherItem.SubItems[columnIndex - 1].ResetRadioButtonStatus();
                }
            }
        }

        /// <summary>
        /// A method meant to be called when we need to update all item bounds.
        /// </summary>
        internal void UpdateAllItemBounds(int startingTop,
                                          int itemHeight,
                                          int itemWidth,
                                          int itemHeaderHeight,
                                          Font itemFooterFont,
                                          int itemFooterAreaWidth,
                                          bool itemFooterAutoSize,
                                          int staticFooterHeight,
                                          int groupHeight,
                                          StrataListViewGroupCollection groups,
                                          bool showGroups)
        {
            // Items are laid out top to bottom from startingTop, and each visible item or rendered
            // group header pushes the next one down by its own height.
            int totalHeight = 0;
            SizeF rect = new SizeF();
            // A 10 by 10 bitmap gives a Graphics object for measuring footer text only; nothing is
            // drawn onto it.
            Bitmap bmp = new Bitmap(10, 10);
            Graphics grfx = Graphics.FromImage(bmp);
            StringFormat sf = new StringFormat();

            // Read before the loop below, which hands this group to every grouped item that has
            // none, so no item can reach the layout with a null Group.
            StrataListViewGroup defaultGroup = groups.DefaultGroup;

            // Update the string format
            sf.Alignment = StringAlignment.Near;
            // NoClip with ellipsis trimming makes MeasureString return the full wrapped height, so
            // the footer reserves space for every line.
            sf.LineAlignment = StringAlignment.Near;
            sf.Trimming = StringTrimming.EllipsisCharacter;
            sf.FormatFlags = StringFormatFlags.NoClip;

            // Reset the render flags
            groups.ResetRenderedFlags();

            // Handle an default grouping if no group has been assigned on an item
            if (_IsGrouped && showGroups)
            {
                // This runs only when grouping is on, so an ungrouped list leaves Group null and
                // the later item.Group dereference is skipped by the same showGroups and
                // _IsGrouped checks. An item given the default group before the list was loaded,
                // when that group was not yet in the collection, gets the collection's one.
                // Bounds are cleared, so the items of a group skipped below as unused keep no row.
                foreach (StrataListViewItem item in this)
                {
                    if (item.Group == null || (item.Group.IsDefault && groups.IndexOf(item.Group) < 0))
                        item.Group = defaultGroup;
                    item.Bounds = new Rectangle(0, 0, 0, 0);
                }
            }

            // When grouping is off or hidden, the first pass of this loop lays out every item and
            // the breaks below stop it, so items are placed once and not once per group.
            foreach (StrataListViewGroup group in groups)
            {
                // Unused groups are skipped, and IsGroupInUse also zeroes their bounds, so an
                // empty group takes no vertical space.
                if (showGroups == false ||
                    _IsGrouped == false ||
                    group.IsRendered == true ||
                    IsGroupInUse(group) == true)
                {
                    // Process the one group header
                    if (showGroups && _IsGrouped && group.IsRendered == false)
                    {
                        // A group header spans the full item width at the current top, then moves
                        // the top down by groupHeight.
                        group.Bounds = new Rectangle(0, startingTop, itemWidth, groupHeight);
                        startingTop += group.Bounds.Height;
                        group.IsRendered = true;
                    }

                    // Add the items in the group
                    foreach (StrataListViewItem item in this)
                    {
                        // Items are matched by reference to the group, so an item whose Group is
                        // not in this collection is never laid out when grouping is shown.
                        if (showGroups == false ||
                            _IsGrouped == false ||
                            item.Group == group)
                        {
                            if (showGroups &&
                                _IsGrouped &&
                                item.Group.IsCollapsed == true)
                            {
                                // Items in a collapsed group get empty bounds and add no height,
                                // so they are neither drawn nor hit tested.
                                item.Bounds = new Rectangle(0, 0, 0, 0);
                            }
                            else if (item.IsVisibile == false)
                            {
                                item.Bounds = new Rectangle(0, 0, 0, 0);
                            }
                            else
                            {
                                // Update the height for the item
                                totalHeight = itemHeight + item.AdditionalItemHeight;

                                // Adjust for the header if necessary
                                if (string.IsNullOrEmpty(item.HeaderText) == false)
                                    totalHeight += itemHeaderHeight;

                                // Footer height is stored on the item so rendering uses the same
                                // value the layout reserved; items with no footer text keep their
                                // previous FooterHeight.
                                if (string.IsNullOrEmpty(item.FooterText) == false)
                                {
                                    if (itemFooterAutoSize)
                                    {
                                        // Resize the dimensions to clear out the entire string
                                        rect = grfx.MeasureString(item.FooterText, itemFooterFont,
                                            itemFooterAreaWidth, sf);

                                        // We need to reserve the entire area
                                        totalHeight += (int)Math.Ceiling(rect.Height);

                                        // Ceiling rounds a partial line up, so a measured 31.2
                                        // reserves 32 pixels and the last line is not cut off.
                                        item.FooterHeight = (int)Math.Ceiling(rect.Height);
                                    }
                                    else
                                    {
                                        // Use the reserved area
                                        totalHeight += staticFooterHeight;
                                        item.FooterHeight = staticFooterHeight;
                                    }
                                }

                                // Update the bounds
                                item.Bounds = new Rectangle(0, startingTop, itemWidth, totalHeight);

                                // Move the starting top
                                startingTop += item.Bounds.Height;
                            }
                        }
                    }

                    // Get out of here if we didn't group them
                    if (_IsGrouped == false)
                        break;

                    // Get out of here if we are not showing groups
                    if (showGroups == false)
                        break;
                }
            }

            // Release all resources
            bmp.Dispose();
            // The Graphics is created from the bitmap and is disposed after it here; any exception
            // above skips all three disposals.
            grfx.Dispose();
            sf.Dispose();
        }

        /// <summary>
        /// A method meant to update the flag indicating that the item collection is grouped.
        /// </summary>
        internal void UpdateGroupedFlag()
        {
            // Grouping is worked out again from scratch, so removing the last grouped item clears
            // the flag; it is true when at least one item has a group.
            this._IsGrouped = false;

            foreach (StrataListViewItem item in this)
            {
                if (item.Group != null)
                {
                    this._IsGrouped = true;
                    break;
                }
            }
        }

        /// <summary>
        /// A method that adds all event handlers.
        /// </summary>
        /// <param name="item">
        /// The list item that event handlers will be added to.
        /// </param>
        private void AddItemHandler(StrataListViewItem item)
        {
            // Item events are forwarded through this collection, so a listener only needs to
            // subscribe once to the collection and not to each item.
            item.ListItemChanged += new StrataListViewItemCollection.ListItemChangedEventHandler(HandleListItemChanged);
            item.ListItemSelected += new StrataListViewItemCollection.ListItemSelectedEventHandler(HandleListItemSelected);
        }

        /// <summary>
        /// Handles the <value>ListItemChanged</value> change event.
        /// </summary>
        /// <param name="sender">The object that sent the request.</param>
        /// <param name="e">The arguments for the event.</param>
        private void HandleListItemChanged(object sender, ListItemChangedEventArgs e)
        {
            OnListItemChanged(e);
        }

        /// <summary>
        /// Handles the <value>ListItemSelected</value> change event.
        /// </summary>
        /// <param name="sender">The object that sent the request.</param>
        /// <param name="e">The arguments for the event.</param>
        private void HandleListItemSelected(object sender, ListItemSelectedEventArgs e)
        {
            OnListItemSelected(e);
        }

        /// <summary>
        /// A method that removes all event handlers.
        /// </summary>
        /// <param name="item">
        /// The list item that event handlers will be removed from.
        /// </param>
        private void RemoveItemHandler(StrataListViewItem item)
        {
            // Removal with a new delegate works because delegate equality compares the target and
            // the method, so these match the handlers added earlier.
            item.ListItemChanged -= new StrataListViewItemCollection.ListItemChangedEventHandler(HandleListItemChanged);
            item.ListItemSelected -= new StrataListViewItemCollection.ListItemSelectedEventHandler(HandleListItemSelected);
        }

        /// <summary>
        /// A method that inserts an item into the collection
        /// </summary>
        /// <param name="index">The index we want to put the item into.</param>
        /// <param name="item">The item we want to insert.</param>
        protected void InsertItem(int index, StrataListViewItem item)
        {
            // Update the list
            List.Insert(index, item);

            // Update the parent for the item
            item.Parent = this;

            // Adjust to grouped flag
            if (!_IsGrouped && item.Group != null)
                _IsGrouped = true;

            // Update the column information
            if (_Columns != null && _Columns.Count > 0)
            {
                // Column 0 belongs to the item and subitem n to column n + 1; more subitems than
                // columns minus one throws on indexing.
                item.Column = _Columns[0];
                // IndexOf returns the first equal match, so the same subitem added twice is given
                // the column of its first position.
                foreach (StrataListViewSubItem subItem in item.SubItems)
                    subItem.Column = _Columns[item.SubItems.IndexOf(subItem) + 1];
            }
            else
                item.Column = null;

            // Add the necessary event handler
            AddItemHandler(item);

            // Raise notification that we added the item
            OnListItemAdded(new ListItemAddedEventArgs(item));
        }

        /// <summary>
        /// A method that removes an item from the collection.
        /// </summary>
        /// <param name="index">The index of the item to remove.</param>
        protected void RemoveItem(int index)
        {
            // List.RemoveAt runs OnRemoveComplete, as RemoveAt and Remove do.
            List.RemoveAt(index);
        }

        /// <summary>
        /// Called when an item has been removed, by whichever public method.
        /// </summary>
        protected override void OnRemoveComplete(int index, object value)
        {
            base.OnRemoveComplete(index, value);

            // Release the handlers, so the removed item no longer reaches this collection
            RemoveItemHandler((StrataListViewItem)value);
            UpdateGroupedFlag();

            if (ListItemRemoved != null)
                ListItemRemoved(this, new ListItemRemovedEventArgs((StrataListViewItem)value));
        }

        /// <summary>
        /// Called when the collection has been cleared.
        /// </summary>
        protected override void OnClearComplete()
        {
            base.OnClearComplete();
            OnListItemsCleared();
        }

        /// <summary>
        /// A method called when a item has been added to the collection.
        /// </summary>
        /// <param name="e">The arguments for the event.</param>
        protected virtual void OnListItemAdded(ListItemAddedEventArgs e)
        {
            // The null check avoids calling an event with no subscribers.
            if (ListItemAdded != null)
                ListItemAdded(this, e);
        }

        /// <summary>
        /// A method called when a item has changed.
        /// </summary>
        /// <param name="e">The arguments for the event.</param>
        protected virtual void OnListItemChanged(ListItemChangedEventArgs e)
        {
            if (ListItemChanged != null)
                ListItemChanged(this, e);
        }

        /// <summary>
        /// Called when the collection is about to be cleared.
        /// </summary>
        protected override void OnClear()
        {
            // OnClear runs while the items are still present, which lets the loop below unhook
            // every handler before the list empties.
            this._IsGrouped = false;

            // Release all the event handlers
            foreach (StrataListViewItem item in this)
                RemoveItemHandler(item);

            // The base call comes after the handlers are released so that items removed from the
            // list no longer forward their events here.
            base.OnClear();
        }

        /// <summary>
        /// A method that is raised when the collection has been cleared.
        /// </summary>
        protected virtual void OnListItemsCleared()
        {
            // EventArgs is fully qualified because a namespace named EventArgs is imported and
            // would otherwise hide the type.
            if (ListItemsCleared != null)
                ListItemsCleared(this, System.EventArgs.Empty);
        }

        /// <summary>
        /// A method called when a item has been selected.
        /// </summary>
        /// <param name="e">The arguments for the event.</param>
        protected virtual void OnListItemSelected(ListItemSelectedEventArgs e)
        {
            // Selection events from any item reach subscribers with this collection as the sender,
            // not the item.
            if (ListItemSelected != null)
                ListItemSelected(this, e);
        }

        /// <summary>
        /// A method that adds a item to the collection.
        /// </summary>
        /// <param name="item">The item we want to add.</param>
        public void Add(StrataListViewItem item)
        {
            // Add always appends, so the new item gets the last index and passes through the same
            // parent, column and event wiring as Insert.
            InsertItem(InnerList.Count, item);
        }

        /// <summary>
        /// A method that adds a range of items to the collection.
        /// </summary>
        /// <param name="items">The items we want to add.</param>
        public void AddRange(StrataListViewItemCollection items)
        {
            // Each item is wired to this collection while still listed in the source, so it stays
            // in both and keeps the source's handlers too.
            foreach (StrataListViewItem item in items)
                InsertItem(InnerList.Count, item);
        }

        /// <summary>
        /// For a given group, it returns whether or not the group is in use,
        /// by using one of its collection items, and if not in use, the bounds are set
        /// to 0,0,0,0.
        /// </summary>
        /// <remarks>If a group is not in the active underlaying items collection,
        /// then we aren't using it.  This comes in handy when we need to know if the render
        /// of the group is not attached to any items.
        /// </remarks>
        /// <param name="group">The group we want to check to see if it's active.</param>
        public bool IsGroupInUse(StrataListViewGroup group)
        {
            // Only visible items count, so a group whose items are all hidden is treated as unused
            // and collapses to empty bounds.
            bool foundFlag = false;

            foreach (StrataListViewItem item in this)
            {
                if (item.Group == group &&
                    item.IsVisibile == true)
                {
                    foundFlag = true;
                    break;
                }
            }

            // This query also writes: unused groups get zero bounds as a side effect of the check.
            if (!foundFlag)
                group.Bounds = new Rectangle(0, 0, 0, 0);

            return foundFlag;
        }
        
        /// <summary>
        /// A method that sorts the items using the Active Sort column
        /// for its sort column and direction.
        /// </summary>
        public void Sort()
        {
            // This throws if Columns has not been assigned; with no active sort column the order
            // stays as it is.
            StrataListViewColumn sortColumn = _Columns.ActiveSortColumn;
            if (sortColumn == null)
                return;

            // Get the index of the column
            int index = _Columns.IndexOf(sortColumn);

            // Sort using the new attributes
            InnerList.Sort(new StrataListViewSorter(index, sortColumn.SortDirection));
        }

        /// <summary>
        /// A method that sorts the items using the column and sortdirection supplied.
        /// </summary>
        /// <param name="sortColumn">The sort column.</param>
        /// <param name="sortDirection">The sort direction</param>
        public void Sort(StrataListViewColumn sortColumn,
                         StrataSortDirection sortDirection)
        {
            // A null column leaves the current sort state and item order unchanged.
            if (sortColumn == null)
                return;

            // Only one column may be the active sort column, so the other flags are cleared before
            // this column is marked.
            sortColumn.Parent.ResetActiveSortColumn();
            sortColumn.IsActiveSortColumn = true;
            sortColumn.SortDirection = sortDirection;

            // Get the index of the column
            int index = _Columns.IndexOf(sortColumn);

            // Sort using the new attributes
            InnerList.Sort(new StrataListViewSorter(index, sortColumn.SortDirection));
        }

        /// <summary>
        /// A method that gets a item's index within the collection.
        /// </summary>
        /// <param name="item">The subitem we want to find.</param>
        /// <returns>The item that we want to locate.</returns>
        public int IndexOf(StrataListViewItem item)
        {
            // Returns -1 when the item is not in the collection.
            return InnerList.IndexOf(item);
        }

        /// <summary>
        /// A method that gets a item based on a index value.
        /// </summary>
        /// <remarks>This hides the reference from the designer.</remarks>
        [Browsable(false)]
        public StrataListViewItem this[int index]
        {
            // This indexer is read only; items can only be placed through Add, AddRange and
            // InsertItem.
            get { return (StrataListViewItem)List[index]; }
        }

        /// <summary>
        /// A property that gets or sets the column collection.
        /// </summary>
        /// <remarks>This hides the property from the designer.
        /// </remarks>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public StrataListViewColumnCollection Columns
        {
            get{return this._Columns;}
            internal set
            {
                // Assigning the same column collection does nothing; items already added keep the
                // columns they were given.
                if (_Columns == value)
                    return;

                _Columns = value;
            }
        }

        /// <summary>
        /// A property that gets or sets a flag indicatingn whether or not the item collection is grouped.
        /// </summary>
        [Browsable(false)]
        public bool IsGrouped
        {
            get { return this._IsGrouped; }
            // Setting this directly skips the item scan in UpdateGroupedFlag, so the flag can
            // differ from the items' groups.
            internal set { this._IsGrouped = value; }
        }
    }
}
