/*
 * Describes one header column of a list view: its caption, image, alignment, width, sort settings
 * and the rectangles used to draw and hit-test it. SetBounds, called by
 * StrataListViewColumnCollection, derives the column rectangle and two narrow edge strips from a
 * starting x position, the header height and Width. Only a Width change raises ColumnValueChanged,
 * which the owning collection relays; the other setters just store the new value. Parent, State
 * and IsActiveSortColumn have internal setters and are maintained by code in this assembly.
 */
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System;
using System.ComponentModel;
using System.Drawing;

namespace VelmeNex.StrataFrame.UI.Collections
{
    public class StrataListViewColumn
    {
        private string _Text = "";
        private StringAlignment _Alignment;
        private Rectangle _Bounds;
        private bool _IsActiveSortColumn;
        private bool _IsSortable = true;
        private Image _Image;
        private string _Name = "NewColumn";
        private StrataListViewColumnCollection _Parent;
        private Rectangle _SelectionLeft;
        private Rectangle _SelectionRight;
        private StrataSortDirection _SortDirection;
        private StrataElementStatus _State;
        /// <summary>
        /// Width a new column starts with, in the same units as the header rectangles.
        /// </summary>
        private int _Width = 60;

        #region Events
        public event EventHandler ColumnValueChanged;
        #endregion

        #region Internal Methods
        /// <summary>
        /// Places the column at startingLeft with its full Width, plus two 4-unit-wide strips along
        /// its left and right edges. For example, startingLeft 60, Width 100 and headerHeight 24
        /// give Bounds (60,0,100,24), SelectionLeft (60,0,4,24) and SelectionRight (156,0,4,24).
        /// </summary>
        internal void SetBounds(int startingLeft, int headerHeight)
        {
            _Bounds = new Rectangle(startingLeft, 0, _Width, headerHeight);
            _SelectionLeft = new Rectangle(startingLeft, 0, 4, headerHeight);
            _SelectionRight = new Rectangle(startingLeft + _Width - 4, 0, 4, headerHeight);
        }
        #endregion

        #region Private Methods
        private void OnColumnValueChanged()
        {
            if (ColumnValueChanged == null)
                return;

            ColumnValueChanged(this, EventArgs.Empty);
        }
        /// <summary>
        /// ResetImage and ShouldSerializeImage follow the designer's Reset/ShouldSerialize naming
        /// convention for Image. The designer can clear the image, and it writes the image into
        /// serialized code only when one is set.
        /// </summary>
        private void ResetImage()
        {
            _Image = null;
        }
        private bool ShouldSerializeImage()
        {
            return _Image != null;
        }
        #endregion

        #region Public Properties
        [DefaultValue(typeof(StringAlignment), "Near")]
        public StringAlignment Alignment
        {
            get { return _Alignment; }
            set
            {
                if (_Alignment == value)
                    return;
                _Alignment = value;
            }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Rectangle Bounds
        {
            get { return _Bounds; }
            // This setter is public, but the next SetBounds call replaces the value. It also
            // leaves SelectionLeft and SelectionRight unchanged.
            set
            {
                if (_Bounds == value)
                    return;
                _Bounds = value;
            }
        }
        public Image Image
        {
            get { return _Image; }
            set
            {
                if (_Image == value)
                    return;
                _Image = value;
            }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public bool IsActiveSortColumn
        {
            get { return _IsActiveSortColumn; }
            internal set
            {
                if (_IsActiveSortColumn == value)
                    return;
                _IsActiveSortColumn = value;
            }
        }
        [DefaultValue(true)]
        public bool IsSortable
        {
            get { return _IsSortable; }
            set
            {
                if (_IsSortable == value)
                    return;
                _IsSortable = value;
            }
        }
        public string Name
        {
            get { return _Name; }
            set
            {
                if (_Name == value)
                    return;
                _Name = value;
            }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public StrataListViewColumnCollection Parent
        {
            get { return _Parent; }
            // Set by the collection on insert or replace. It is not cleared when the column is
            // removed.
            internal set
            {
                if (_Parent == value)
                    return;
                _Parent = value;
            }
        }
        /// <summary>
        /// SelectionLeft and SelectionRight have no setters; they change only through SetBounds.
        /// </summary>
        [Browsable(false)]
        public Rectangle SelectionLeft
        {
            get { return _SelectionLeft; }
        }
        [Browsable(false)]
        public Rectangle SelectionRight
        {
            get { return _SelectionRight; }
        }
        [DefaultValue(typeof(StrataSortDirection), "Ascending")]
        public StrataSortDirection SortDirection
        {
            get { return _SortDirection; }
            set
            {
                if (_SortDirection == value)
                    return;
                _SortDirection = value;
            }
        }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public StrataElementStatus State
        {
            get { return _State; }
            internal set
            {
                if (_State == value)
                    return;
                _State = value;
            }
        }
        public string Text
        {
            get { return _Text; }
            set
            {
                if (_Text == value)
                    return;
                _Text = value;
            }
        }
        public int Width
        {
            get { return _Width; }
            // Only this setter notifies listeners. Bounds are not recalculated here: the new width
            // reaches Bounds and the edge strips only when SetBounds runs again, for example
            // through the collection's UpdateColumnBounds.
            set
            {
                if (_Width == value)
                    return;
                _Width = value;
                OnColumnValueChanged();
            }
        }
        #endregion
    }
}
