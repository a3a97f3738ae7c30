/*
 * Describes one group heading in a list view: its caption, colour, alignment, collapsed flag, and
 * the rectangles and button state used to draw it. A group can belong to a
 * StrataListViewGroupCollection, which sets Parent. Through that link, ButtonState keeps at most
 * one group in the collection in a non-normal state. IsDefault marks the fallback group the
 * collection creates, and IsRendered is a flag the collection can clear on every group. Setters
 * other than ButtonState only store a changed value and raise no events.
 */
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using System.ComponentModel;
using System.Drawing;

namespace VelmeNex.StrataFrame.UI.Collections
{
    public class StrataListViewGroup
    {
        private string _Text = string.Empty;
        private bool _IsCollapsed = false;
        private bool _IsDefault = false;
        private StringAlignment _Alignment = StringAlignment.Near;
        private Rectangle _Bounds;
        private Rectangle _ButtonBounds;
        private bool _IsRendered = false;
        private Color _TextColor = Color.Black;
        /// <summary>
        /// Starts at the enum's default value, because no initializer is given.
        /// </summary>
        private StrataCollapsableButtonState _ButtonState;
        private StrataListViewGroupCollection _Parent;

        #region Constructor
        /// <summary>
        /// Text stays empty with this constructor; the other constructor takes the caption
        /// directly.
        /// </summary>
        public StrataListViewGroup()
        {
        }
        public StrataListViewGroup(string text)
        {
            _Text = text;
        }
        #endregion

        #region Internal Properties
        internal Rectangle ButtonBounds
        {
            get { return _ButtonBounds; }
            set
            {
                if (_ButtonBounds == value)
                    return;
                _ButtonBounds = value;
            }
        }
        /// <summary>
        /// When parented, setting a non-normal state first resets every group in the collection,
        /// this one included, so at most one group keeps a non-normal button state. A reset to
        /// Normal resets nothing more, so it does not come back here for the same group.
        /// </summary>
        internal StrataCollapsableButtonState ButtonState
        {
            get { return _ButtonState; }
            set
            {
                if (_ButtonState == value)
                    return;
                if (_Parent != null && value != StrataCollapsableButtonState.Normal)
                    _Parent.ResetAllButtonStates();
                _ButtonState = value;
            }
        }
        internal bool IsDefault
        {
            get { return _IsDefault; }
            set
            {
                if (_IsDefault == value)
                    return;
                _IsDefault = value;
            }
        }
        internal bool IsRendered
        {
            get { return _IsRendered; }
            set
            {
                if (_IsRendered == value)
                    return;
                _IsRendered = value;
            }
        }
        internal StrataListViewGroupCollection Parent
        {
            get { return _Parent; }
            // Assigned by the collection's Add and OnInsert. ButtonState uses it to reach the
            // sibling groups.
            set
            {
                if (_Parent == value)
                    return;
                _Parent = value;
            }
        }
        #endregion
        #region Public Properties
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
            internal set
            {
                if (_Bounds == value)
                    return;
                _Bounds = value;
            }
        }
        public bool IsCollapsed
        {
            get { return _IsCollapsed; }
            // Only code in this assembly can collapse or expand a group, for example the
            // collection's three-argument indexer when it creates one.
            internal set
            {
                if (_IsCollapsed == value)
                    return;
                _IsCollapsed = value;
            }
        }        
        public string Text
        {
            get { return _Text; }
            set
            {
                // The collection's text indexer compares against the current Text on every lookup,
                // so a new caption takes effect there at once.
                if (_Text == value)
                    return;
                _Text = value;
            }
        }
        public Color TextColor
        {
            get { return _TextColor; }
            set
            {
                if (_TextColor == value)
                    return;
                _TextColor = value;
            }
        }
        #endregion
    }
}
