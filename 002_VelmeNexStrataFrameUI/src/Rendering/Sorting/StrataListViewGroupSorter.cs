/*
 * Orders boxed StrataListViewGroup objects by their Text using culture-sensitive String.Compare,
 * for non-generic sorts. The direction lives in a field that the SortDirection property can change
 * between sorts, so one sorter instance can be reused and flipped.
 */
using System;
using System.Collections;

using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Rendering.Enums;

namespace VelmeNex.StrataFrame.UI.Rendering.Sorting
{
    public class StrataListViewGroupSorter : IComparer
    {
        #region Private instance fields

        /// <summary>
        /// Stays at Ascending (0) when the parameterless constructor is used.
        /// </summary>
        private StrataSortDirection _SortDirection;

        #endregion

        #region Constructors

        public StrataListViewGroupSorter() { }
        public StrataListViewGroupSorter(StrataSortDirection sortDirection)
        {
            _SortDirection = sortDirection;
        }

        #endregion

        #region IComparer Implementation

        int IComparer.Compare(object x, object y)
        {
            StrataListViewGroup item1 = (StrataListViewGroup)x;
            StrataListViewGroup item2 = (StrataListViewGroup)y;
            int returnValue = 0;

            // Descending swaps the arguments instead of negating the result, so a group whose Text
            // is null, which String.Compare ranks lowest, moves to the end.
            if (_SortDirection == StrataSortDirection.Ascending)
                returnValue = String.Compare(item1.Text, item2.Text);
            else
                returnValue = String.Compare(item2.Text, item1.Text);

            return returnValue;
        }

        #endregion

        #region Public Properties

        public StrataSortDirection SortDirection
        {
            get { return _SortDirection; }
            set { _SortDirection = value; }
        }

        #endregion
    }
}
