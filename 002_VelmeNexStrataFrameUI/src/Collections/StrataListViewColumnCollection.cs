/*
 * Holds the header columns of a list view, places them side by side and relays each column's
 * ColumnValueChanged event as its own. A column's x position is the sum of the widths of the
 * columns before it, offset by StartingLeft, and each column is ColumnHeight tall.
 * UpdateColumnBounds reapplies this layout to every column whenever either of those two values
 * changes. Insert and replace wire the column's handler, set its Parent to this collection and
 * place it; remove and clear unwire it. Further helpers clear sort flags and states and look
 * columns up by name or by active sort flag.
 */
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System;
using System.ComponentModel;

namespace VelmeNex.StrataFrame.UI.Collections
{
    [Editor("VelmeNex.StrataFrame.Extensibility.StrataListViewColumnCollectionEditor, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, Culture=neutral, PublicKeyToken=99fe9917f71608a7", typeof(System.Drawing.Design.UITypeEditor))]
    public class StrataListViewColumnCollection : System.Collections.ObjectModel.Collection<StrataListViewColumn>
    {
        #region Private Data
        /// <summary>
        /// Header height used for every column rectangle; it stays 24 until ColumnHeight changes
        /// it.
        /// </summary>
        private int _ColumnHeight = 24;
        /// <summary>
        /// Horizontal offset added to each column's x position by UpdateColumnBounds and SetItem.
        /// </summary>
        private int _StartingLeft;
        #endregion

        #region Events
        public event EventHandler ColumnValueChanged;
        #endregion

        #region Private Methods
        /// <summary>
        /// Forwards the column as the sender, so listeners receive the column that changed rather
        /// than this collection.
        /// </summary>
        private void item_ColumnValueChanged(object sender, EventArgs e)
        {
            OnColumnValueChanged(sender);
        }
        #endregion
        #region Internal Methods
        internal void ResetActiveSortColumn()
        {
            foreach (StrataListViewColumn column in this)
                column.IsActiveSortColumn = false;
        }
        internal void ResetAllColumnStatesToNormal()
        {
            foreach (StrataListViewColumn column in this)
                column.State = StrataElementStatus.Normal;
        }
        internal void UpdateColumnBounds()
        {
            // IndexOf returns the first position of a column. If one instance appears twice, both
            // occurrences are placed at the x position of the first.
            foreach (StrataListViewColumn column in this)
                column.SetBounds(_StartingLeft + GetStartingLeft(IndexOf(column)), _ColumnHeight);
        }
        #endregion
        #region Private Methods
        private void AddItemHandlers(StrataListViewColumn item)
        {
            item.ColumnValueChanged += item_ColumnValueChanged;
        }        
        /// <summary>
        /// Returns the summed Width of all columns before index, without StartingLeft. For widths
        /// 60, 80 and 100, index 2 gives 140 and index 0 gives 0. An index above Count throws from
        /// the indexer.
        /// </summary>
        internal int GetStartingLeft(int index)
        {
            int cumulativeLeft = 0;
            for (int i = 0; i < index; i++)
                cumulativeLeft += this[i].Width;
            return cumulativeLeft;
        }
        private void OnColumnValueChanged(object sender)
        {
            if (ColumnValueChanged == null)
                return;

            ColumnValueChanged(sender, EventArgs.Empty);
        }        
        private void RemoveItemHandlers(StrataListViewColumn item)
        {
            item.ColumnValueChanged -= item_ColumnValueChanged;
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// Handlers are detached before base.ClearItems empties the list being walked.
        /// </summary>
        protected override void ClearItems()
        {
            foreach (StrataListViewColumn column in this)
                RemoveItemHandlers(column);
            base.ClearItems();
        }
        protected override void InsertItem(int index, StrataListViewColumn item)
        {
            AddItemHandlers(item);
            base.InsertItem(index, item);
            item.Parent = this;
            // The new column is placed at the summed width of the columns before it. Columns after
            // the insertion point keep their earlier bounds until UpdateColumnBounds runs.
            item.SetBounds(GetStartingLeft(index), _ColumnHeight);
        }        
        protected override void RemoveItem(int index)
        {
            // The column is read before removal so its handler can still be detached. Its Parent
            // stays set, and the remaining columns are not repositioned.
            RemoveItemHandlers(this[index]);
            base.RemoveItem(index);
        }
        /// <summary>
        /// A replaced column is released; its replacement is wired and placed at its index.
        /// </summary>
        protected override void SetItem(int index, StrataListViewColumn item)
        {
            RemoveItemHandlers(this[index]);
            AddItemHandlers(item);
            base.SetItem(index, item);
            item.Parent = this;
            item.SetBounds(_StartingLeft + GetStartingLeft(index), _ColumnHeight);
        }
        #endregion
        #region Public Properties
        [Browsable(false)]
        public StrataListViewColumn ActiveSortColumn
        {
            get
            {
                // Returns the first column flagged as the active sort column, or null when none
                // is.
                StrataListViewColumn column = null;
                foreach (StrataListViewColumn col in this)
                {
                    if (col.IsActiveSortColumn)
                    {
                        column = col;
                        break;
                    }
                }

                return column;
            }
        }
        public StrataListViewColumn this[string columnName]
        {
            get
            {
                // Case-sensitive ordinal match on Name; the first hit wins, and an unmatched name
                // returns null.
                StrataListViewColumn item = null;
                foreach (StrataListViewColumn i in this)
                {
                    if (i.Name.Equals(columnName))
                    {
                        item = i;
                        break;
                    }
                }

                return item;
            }
            set
            {
                int index = -1;
                foreach (StrataListViewColumn i in this)
                {
                    if (i.Name.Equals(columnName))
                    {
                        index = IndexOf(i);
                        break;
                    }
                }
                // When no column has the name, index stays -1 and the positional setter throws
                // ArgumentOutOfRangeException. Otherwise the replacement goes through SetItem,
                // which rewires handlers, sets Parent and places the new column.
                this[index] = value;
            }
        }
        internal int ColumnHeight
        {
            get { return _ColumnHeight; }
            set
            {
                if (_ColumnHeight == value)
                    return;
                _ColumnHeight = value;
                // A changed height repositions every column at once.
                UpdateColumnBounds();
            }
        }
        internal int StartingLeft
        {
            get { return _StartingLeft; }
            set
            {
                if (_StartingLeft == value)
                    return;
                _StartingLeft = value;
                UpdateColumnBounds();
            }
        }
        #endregion
    }
}
