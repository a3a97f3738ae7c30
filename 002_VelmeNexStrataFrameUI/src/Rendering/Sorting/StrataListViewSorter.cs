/*
 * Orders boxed StrataListViewItem objects by one column for non-generic sorts. Column 0 compares
 * the items themselves, and any later column compares the matching sub-item. Column index and
 * direction are set only through the constructors, since nothing in this class changes them
 * afterwards.
 */
using System;
using System.Collections;

using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Rendering.Enums;

namespace VelmeNex.StrataFrame.UI.Rendering.Sorting
{
    public class StrataListViewSorter : IComparer
    {
        #region Private instance fields

        /// <summary>
        /// Column 3 maps to SubItems[2]: sub-items are offset by one because column 0 is the item
        /// itself.
        /// </summary>
        int _ColumnIndex;
        /// <summary>
        /// The parameterless and single-argument constructors leave this at Ascending (0).
        /// </summary>
        StrataSortDirection _SortDirection;

        #endregion

        #region Constructors

        public StrataListViewSorter() { }
        public StrataListViewSorter(int columnIndexToSort)
        {
            _ColumnIndex = columnIndexToSort;
        }

        public StrataListViewSorter(int columnIndexToSort, StrataSortDirection sortDirection)
        {
            _ColumnIndex = columnIndexToSort;
            _SortDirection = sortDirection;
        }

        #endregion

        #region IComparer Implementation

        int IComparer.Compare(object x, object y)
        {
            StrataListViewItem item1 = (StrataListViewItem)x;
            StrataListViewItem item2 = (StrataListViewItem)y;
            int returnValue = 0;

            // Descending swaps the operands rather than negating the result, which also avoids
            // negating a CompareTo result of int.MinValue.
            if (_SortDirection == StrataSortDirection.Ascending)
                if (_ColumnIndex == 0)
                    returnValue = item1.CompareTo(item2);
                else
                    returnValue = item1.SubItems[_ColumnIndex - 1].CompareTo(item2.SubItems[_ColumnIndex - 1]);
            else
                if (_ColumnIndex == 0)
                    returnValue = item2.CompareTo(item1);
                else
                    returnValue = item2.SubItems[_ColumnIndex - 1].CompareTo(item1.SubItems[_ColumnIndex - 1]);

            return returnValue;
        }

        #endregion
    }
}
