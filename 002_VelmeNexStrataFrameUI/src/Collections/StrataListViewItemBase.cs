using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using VelmeNex.StrataFrame.UI.Rendering.Enums;


namespace VelmeNex.StrataFrame.UI.Collections
    {
    /// <summary>
    /// Implements the common items between ListViewItem and ListViewSubItem.
    /// </summary>
    public abstract class StrataListViewItemBase : IComparable
        {
        #region Member Variables

        /// <summary>
        /// Color.Empty means no item-specific background has been set.
        /// </summary>
        private Color _BackgroundColor = Color.Empty;

        /// <summary>
        /// The checkbox, link and progress rectangles are filled in by rendering and used for hit
        /// testing. They start empty.
        /// </summary>
        private Rectangle _CheckBoxBounds = new Rectangle(0, 0, 0, 0);

        /// <summary>
        /// _Checked and _CheckedState are kept consistent by both setters. Unchecked maps to false,
        /// and any other state maps to true.
        /// </summary>
        private Boolean _Checked = false;
        private StrataCheckedState _CheckedState = StrataCheckedState.Unchecked;
        private StrataCheckBoxSupportType _CheckSupport = StrataCheckBoxSupportType.None;

        private StrataListViewColumn _Column;

        /// <summary>
        /// Created once per instance and exposed without a setter, so callers add and remove
        /// entries but never replace the dictionary.
        /// </summary>
        private Dictionary<string, Object> _CustomData = new Dictionary<string, Object>();

        private StrataEmbeddedControlType _EmbeddedControlType;

        /// <summary>
        /// -1 and "" are the no-image defaults for the index and the key.
        /// </summary>
        private int _ImageIndex = -1;
        private String _ImageKey = "";

        private Int32 _LeftMargin = 0;


        private Rectangle _LinkBounds = new Rectangle(0, 0, 0, 0);
        private StrataLinkUnderlineStyle _LinkUnderlineStyle = StrataLinkUnderlineStyle.HoverOnly;

        private StrataElementStatus _MouseStatus;

        private Rectangle _ProgressBounds = new Rectangle(0, 0, 0, 0);
        private Boolean _ProgressFullThemeSupport = true;
        /// <summary>
        /// The progress range defaults to 0 to 100. Neither setter checks the value against the
        /// maximum.
        /// </summary>
        private Int32 _ProgressMaximum = 100;
        private Int32 _ProgressValue = 0;
        private Boolean _ProgressVisible = false;
        private String _ProgressPercentPrefixText = String.Empty;
        private Boolean _ProgressShowPercent = true;

        private Boolean _RadioFullThemeSupport = true;
        private StrataRadioState _RadioState;
        private StrataRadioSupportType _RadioSupport = StrataRadioSupportType.None;

        private String _Text = "";
        private Color _TextColor = Color.Black;
        private String _TextCustomFontKey = String.Empty;

        /// <summary>
        /// Null means the item sorts by Text.
        /// </summary>
        private Object _SortValue = null;

        private Object _Tag = null;

        private Boolean _UseColumnItemBoundsForCheckBoxSelection = false;

        #endregion

        #region Constructors

        /// <summary>
        /// Only derived item types can be created. Each must implement OnListItemChanged to pass
        /// changes upward.
        /// </summary>
        protected StrataListViewItemBase()
            {
            }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Event that raises up the hierarchy chain indicating the item
        /// has triggered a change to it's own state.
        /// </summary>
        internal abstract void OnListItemChanged();

        #endregion

        #region IComparable Interface Methods

        /// <summary>
        /// Compares by SortValue when both sides have one that implements IComparable. Otherwise it
        /// compares Text ordinally, ignoring case, so "apple" and "Apple" tie.
        /// </summary>
        public int CompareTo(object obj)
            {
            StrataListViewItemBase compareObj = obj as StrataListViewItemBase;

            // A non-item or null argument compares as equal, so sorting never fails on it.
            if (compareObj == null)
                return 0;

            // Reads the backing fields, not the SortValue property. An item without an explicit
            // sort value falls through to the Text comparison, even if the other item has a sort
            // value.
            IComparable a = _SortValue as IComparable;
            IComparable b = compareObj._SortValue as IComparable;

            // Both sort values must be mutually comparable. For example, comparing an int with a
            // string throws from the IComparable call.
            if (a != null && b != null)
                return a.CompareTo(b);

            return String.Compare(_Text, compareObj._Text, StringComparison.OrdinalIgnoreCase);
            }

        #endregion

        #region Internal Methods

        internal void ResetRadioButtonStatus()
            {
            // Lets a group clear the other radio buttons without raising a change event for each
            // one.
            _RadioState = StrataRadioState.Unchecked;
            }

        #endregion

        #region Public Properties

        /// <summary>
        /// The background color of the item.
        /// </summary>
        public Color BackgroundColor
            {
            get { return _BackgroundColor; }
            set
                {
                if (_BackgroundColor == value)
                    return;

                _BackgroundColor = value;

                // The background color can differ per item or per sub-item. Empty keeps the
                // default background.
                OnListItemChanged();
                }
            }

        /// <summary>
        /// Represents the bounding area for the checkbox.
        /// </summary>
        internal Rectangle CheckBoxBounds
            {
            get { return _CheckBoxBounds; }
            // No event is raised for rectangles that layout writes, which avoids feedback into
            // layout.
            set
                {
                if (_CheckBoxBounds == value)
                    return;

                _CheckBoxBounds = value;
                }
            }

        /// <summary>
        /// Represents if the item is checked or not.
        /// </summary>
        public Boolean Checked
            {
            get { return _Checked; }
            set
                {
                if (_Checked == value)
                    return;

                _Checked = value;

                // Setting Checked keeps CheckedState in step. True maps to Checked and never to
                // Indeterminate.
                if (_Checked)
                    _CheckedState = StrataCheckedState.Checked;
                else
                    _CheckedState = StrataCheckedState.Unchecked;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// If the checkbox is supported this will be set to checked, not checked, or indeterminate.
        /// Checked and Not Checked are supported by the single and double state checkboxes.  
        /// </summary>
        public StrataCheckedState CheckedState
            {
            get { return _CheckedState; }
            set
                {
                if (_CheckedState == value)
                    return;

                _CheckedState = value;

                // Indeterminate counts as Checked == true. Only Unchecked gives false.
                if (_CheckedState == StrataCheckedState.Unchecked)
                    _Checked = false;
                else
                    _Checked = true;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// If the item has checkboxes rendered this will tell us what type of checkbox is supported
        /// or if checkboxes are not supported at all.  If None, then CheckedState will be ignored as
        /// no checkbox will be shown.
        /// </summary>
        public StrataCheckBoxSupportType CheckSupport
            {
            get { return _CheckSupport; }
            set
                {
                if (_CheckSupport == value)
                    return;

                // This does not update EmbeddedControlType. Only the constructors derive the
                // control type from the support type.
                _CheckSupport = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// The reference to the parent Column collection.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public StrataListViewColumn Column
            {
            get { return _Column; }
            internal set
                {
                // Assigned by the list when the item is placed in a column.
                if (_Column == value)
                    return;

                _Column = value;
                }
            }

        /// <summary>
        /// The entries containd within this property are serializable giving us the ability
        /// to store data about the item without having to wrap the item in a new class
        /// to accomplish the same thing.
        /// </summary>
        [Browsable(false)]
        public Dictionary<String, Object> CustomData
            {
            get { return _CustomData; }
            }

        /// <summary>
        /// Specifies the type of embedded control to display for the list item.
        /// </summary>
        public StrataEmbeddedControlType EmbeddedControlType
            {
            get { return _EmbeddedControlType; }
            set
                {
                if (_EmbeddedControlType == value)
                    return;

                _EmbeddedControlType = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Determines which image from the selected image list will be rendered.
        /// </summary>
        public int ImageIndex
            {
            get { return _ImageIndex; }
            set
                {
                if (_ImageIndex == value)
                    return;

                _ImageIndex = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Determines which image from the selected image list will be rendered.
        /// </summary>
        public String ImageKey
            {
            get { return _ImageKey; }
            set
                {
                if (_ImageKey == value)
                    return;

                _ImageKey = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Represents the left margin offset.
        /// </summary>
        public Int32 LeftMargin
            {
            get { return _LeftMargin; }
            set
                {
                if (_LeftMargin == value)
                    return;

                _LeftMargin = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Represents the bounding area for the hot link.
        /// </summary>
        internal Rectangle LinkBounds
            {
            get { return _LinkBounds; }
            set
                {
                if (_LinkBounds == value)
                    return;

                _LinkBounds = value;
                }
            }

        /// <summary>
        /// Represents when the underline style should be rendered on the hot link text.
        /// </summary>
        public StrataLinkUnderlineStyle LinkUnderlineStyle
            {
            get { return _LinkUnderlineStyle; }
            set
                {
                // Style changes raise no ListItemChanged. The new style shows on the next repaint.
                if (_LinkUnderlineStyle == value)
                    return;

                _LinkUnderlineStyle = value;
                }
            }

        /// <summary>
        /// Represents the status of the item in relation to the mouse cursor.
        /// </summary>
        internal StrataElementStatus MouseStatus
            {
            get { return _MouseStatus; }
            set
                {
                // Hover and press state is tracked without raising events, because it changes on
                // every mouse move.
                if (_MouseStatus == value)
                    return;

                _MouseStatus = value;
                }
            }

        /// <summary>
        /// Represents the bounding area for the progressbar.
        /// </summary>
        internal Rectangle ProgressBounds
            {
            get { return _ProgressBounds; }
            set
                {
                if (_ProgressBounds == value)
                    return;

                _ProgressBounds = value;
                }
            }

        /// <summary>
        /// Determines if the theme support is fully implemented across the 
        /// entire rectangular bar of the progress bar.
        /// </summary>
        public Boolean ProgressFullThemeSupport
            {
            get { return _ProgressFullThemeSupport; }
            set
                {
                if (_ProgressFullThemeSupport == value)
                    return;

                _ProgressFullThemeSupport = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// The maximum range value of the progress bar.
        /// </summary>
        public Int32 ProgressMaximum
            {
            get { return _ProgressMaximum; }
            set
                {
                if (_ProgressMaximum == value)
                    return;

                // Not validated against ProgressValue. A value above the maximum is stored as
                // given.
                _ProgressMaximum = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Allows the text to be inserted before the percentage so the percent will not just be displayed by itself.
        /// </summary>
        public String ProgressPercentPrefixText
            {
            get { return _ProgressPercentPrefixText; }
            set
                {
                if (_ProgressPercentPrefixText == value)
                    return;

                _ProgressPercentPrefixText = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Determines if the percent should be rendered in the progress bar.
        /// </summary>
        public Boolean ProgressShowPercent
            {
            get { return _ProgressShowPercent; }
            set
                {
                if (_ProgressShowPercent == value)
                    return;

                _ProgressShowPercent = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// The value of the progress bar.
        /// </summary>
        public Int32 ProgressValue
            {
            get { return _ProgressValue; }
            set
                {
                if (_ProgressValue == value)
                    return;

                // Not clamped to 0 through ProgressMaximum here.
                _ProgressValue = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Determines if the progressbar should be rendered.
        /// </summary>
        public Boolean ProgressVisible
            {
            get { return _ProgressVisible; }
            set
                {
                if (_ProgressVisible == value)
                    return;

                _ProgressVisible = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Determines if the theme support is fully implemented across the 
        /// entire radio button.
        /// </summary>
        public Boolean RadioFullThemeSupport
            {
            get { return _RadioFullThemeSupport; }
            set
                {
                if (_RadioFullThemeSupport == value)
                    return;

                _RadioFullThemeSupport = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Represents the state the item may be in if it also supports a radio button.
        /// </summary>
        public StrataRadioState RadioState
            {
            get { return _RadioState; }
            set
                {
                // Radio exclusivity is not enforced here. Setting one item to checked does not
                // clear the others.
                if (_RadioState == value)
                    return;

                _RadioState = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Represents the state the item may be in if it also supports a radio button.
        /// </summary>
        public StrataRadioSupportType RadioSupport
            {
            get { return _RadioSupport; }
            set
                {
                if (_RadioSupport == value)
                    return;

                _RadioSupport = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// If the value is not supplied we will always sort on the Text value instead.  Otherwise this optional
        /// implemention gives us the ability to sort on not the text of the item but instead the optional.
        /// sorting value being passed back.
        /// </summary>
        public Object SortValue
            {
            get
                {
                //If we didn't specify a sort value we will still return the text value back instead.
                if (_SortValue == null)
                    return _Text;

                return _SortValue;
                }
            set
                {
                // Reference comparison on object. A value type is boxed on each assignment, so
                // setting an equal number again still counts as a change.
                if (_SortValue == value)
                    return;

                _SortValue = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Tag property gives us nontraditional data associated to this item that is simpler for the developer to use.
        /// </summary>
        public Object Tag
            {
            get { return _Tag; }
            set
                {
                // Tag changes raise no event. Tag is caller data and has no effect on rendering.
                if (_Tag == value)
                    return;

                _Tag = value;
                }
            }

        /// <summary>
        /// Gets or sets the display text for this item.
        /// </summary>
        public String Text
            {
            get { return _Text; }
            set
                {
                // Ordinal comparison. A case-only change is a real change and raises
                // ListItemChanged.
                if (_Text == value)
                    return;

                _Text = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// The color to use for the item text.
        /// </summary>
        public virtual Color TextColor
            {
            get { return _TextColor; }
            set
                {
                if (_TextColor == value)
                    return;

                _TextColor = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// Represents a custom font key if the item needs to use something different than the global font key.
        /// </summary>
        public String TextCustomFontKey
            {
            get { return _TextCustomFontKey; }
            set
                {
                // The comparison ignores case, so changing only the case keeps the old key and
                // raises nothing. The call is made on the new value, so value must not be null.
                if (value.Equals(_TextCustomFontKey, StringComparison.OrdinalIgnoreCase))
                    return;

                _TextCustomFontKey = value;

                OnListItemChanged();
                }
            }

        /// <summary>
        /// When rendering a checkbox forces the clickable area to equal the underlying column.
        /// </summary>
        public Boolean UseColumnItemBoundsForCheckBoxSelection
            {
            get { return _UseColumnItemBoundsForCheckBoxSelection; }
            set
                {
                // This only affects hit testing of the checkbox, but still raises ListItemChanged.
                if (_UseColumnItemBoundsForCheckBoxSelection == value)
                    return;

                _UseColumnItemBoundsForCheckBoxSelection = value;

                OnListItemChanged();
                }
            }
        #endregion
        }
    }
