/*
 * Carries the clicked header column to event handlers. Outside code only reads it, because just
 * this assembly can reassign it through the internal setter.
 */
using VelmeNex.StrataFrame.UI.Collections;
using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs
{
    public class ListColumnClickedEventArgs
    {
        private StrataListViewColumn _Column;
        public ListColumnClickedEventArgs(StrataListViewColumn column)
        {
            _Column = column;
        }

        public StrataListViewColumn Column
        {
            get { return _Column; }
            internal set
            {
                if (_Column == value)
                    return;
                _Column = value;
            }
        }
    }
}
