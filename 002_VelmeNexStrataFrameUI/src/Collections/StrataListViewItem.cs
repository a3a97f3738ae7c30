using System;
using System.ComponentModel;
using System.Drawing;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs;


namespace VelmeNex.StrataFrame.UI.Collections
    {
    /// <summary>
    /// Represents a single item in a ListView control.
    /// </summary>
    public class StrataListViewItem : StrataListViewItemBase
        {
        #region Constants

        /// <summary>
        /// Category name shared by the designer-visible appearance properties of this class.
        /// </summary>
        private const String SLVI_APPEAR = "StrataFrame: Appearance";

        #endregion

        #region Member Variables

        /// <summary>
        /// Extra height on top of the list's minimum item height. It stays 0 until the setter
        /// accepts a value.
        /// </summary>
        private int _AdditionalItemHeight;
        /// <summary>
        /// Default name given to every new item. Items are not made unique by name.
        /// </summary>
        private String _Name = "NewItem";

        private Rectangle _Bounds = new Rectangle();
        private StrataListViewSubItemCollection _SubItems = new StrataListViewSubItemCollection();
        private StrataListViewItemCollection _Parent;

        private int _FooterHeight = 0;
        private String _FooterText = "";
        private Color _FooterTextColor = Color.Black;

        private StrataListViewGroup _Group;

        private Color? _HeaderBackgroundColorOverwrite = null;
        private int _HeaderImageIndex = -1;
        private String _HeaderImageKey;
        private String _HeaderText = "";
        private Color _HeaderTextColor = Color.Black;

        private Boolean _RenderImagesAsDithered = false;
        private Boolean _RenderImagesAsGrayScale = false;
        private Boolean _Selected;
        /// <summary>
        /// Items start visible. Hiding an item is opt-in through IsVisibile.
        /// </summary>
        private Boolean _IsVisibile = true;
        #endregion

        #region Constructors

        /// <summary>
        /// Every constructor first points the sub-item collection back at this item, so that
        /// sub-items can reach their owning row from their first use.
        /// </summary>
        public StrataListViewItem()
            {
            _SubItems.Parent = this;
            }

        /// <summary>
        /// EmbeddedControlType is set after the text and image setters, and each of these setters
        /// raises ListItemChanged. No handler can be attached yet, so these raise nothing outward.
        /// </summary>
        public StrataListViewItem(String text, String imageKey, Object tagValue)
            {
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.Tag = tagValue;

            // Sets the embedded control type to None explicitly, so this item starts with no
            // embedded control.
            this.EmbeddedControlType = StrataEmbeddedControlType.None;
            }

        /// <summary>
        /// Same as the three-argument form. A non-null sortValue makes CompareTo order by it
        /// instead of by Text.
        /// </summary>
        public StrataListViewItem(String text, String imageKey, Object tagValue, Object sortValue)
            {
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.Tag = tagValue;
            this.SortValue = sortValue;

            this.EmbeddedControlType = StrataEmbeddedControlType.None;
            }


        /// <summary>
        /// Creates a ListView item
        /// </summary>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String text, String imageKey)
            {
            // No Tag is set here, so Tag stays null.
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.EmbeddedControlType = StrataEmbeddedControlType.None;
            }


        /// <summary>
        /// Creates a ListView item containing an embedded control.
        /// </summary>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <param name="embeddedControlType">The embedded control to display with the text of the list item.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String text, String imageKey, StrataEmbeddedControlType embeddedControlType)
            {
            // The caller picks the embedded control type directly. It is not derived from check or
            // radio support.
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.EmbeddedControlType = embeddedControlType;
            }


        /// <summary>
        /// Creates a ListView item.
        /// </summary>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <param name="checkSupportType">Represents if the item has a checkbox rendered and how the checkbox interacts with the user (Basic or Tri-State).</param>
        /// <param name="checkedState">Represents the state of the checkbox or toggle button.</param>
        /// <param name="tagValue">The nontraditional data associated with this item that is simpler for the developer to use.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String text,
                                  String imageKey,
                                  StrataCheckBoxSupportType checkSupportType,
                                  StrataCheckedState checkedState,
                                  Object tagValue)
            {
            // The support type is assigned before the state. The state setter keeps Checked and
            // CheckedState in step, so the order of these two lines does not matter for the stored
            // pair.
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.CheckSupport = checkSupportType;
            this.CheckedState = checkedState;
            this.Tag = tagValue;

            // The type switches to Checkbox only when checks are supported. For None,
            // EmbeddedControlType keeps its default enum value.
            if (checkSupportType != StrataCheckBoxSupportType.None)
                this.EmbeddedControlType = StrataEmbeddedControlType.Checkbox;
            }


        /// <summary>
        /// Creates a ListView item.
        /// </summary>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <param name="checkSupportType">Represents if the item has a checkbox rendered and how the checkbox interacts with the user (Basic or Tri-State).</param>
        /// <param name="checkedState">Represents the state of the checkbox or toggle button.</param>
        /// <param name="useColumnItemBoundsForCheckBoxSelection">Causes the clickable area of the checkbox to be underlying column that the checkbox resides in.</param>
        /// <param name="tagValue">The nontraditional data associated with this item that is simpler for the developer to use.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String text,
                                  String imageKey,
                                  StrataCheckBoxSupportType checkSupportType,
                                  StrataCheckedState checkedState,
                                  Boolean useColumnItemBoundsForCheckBoxSelection,
                                  Object tagValue)
            {
            // Same as the five-argument form, plus the column-bounds hit area for the checkbox.
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.CheckSupport = checkSupportType;
            this.CheckedState = checkedState;
            this.Tag = tagValue;
            this.UseColumnItemBoundsForCheckBoxSelection = useColumnItemBoundsForCheckBoxSelection;

            // UseColumnItemBoundsForCheckBoxSelection is stored even when support is None. It only
            // matters once a checkbox is shown.
            if (checkSupportType != StrataCheckBoxSupportType.None)
                this.EmbeddedControlType = StrataEmbeddedControlType.Checkbox;
            }


        /// <summary>
        /// Creates a ListView item.
        /// </summary>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <param name="checkSupportType">Represents if the item has a checkbox rendered and how the checkbox interacts with the user (Basic or Tri-State).</param>
        /// <param name="checkedState">Represents the state of the checkbox or toggle button.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String text,
                                  String imageKey,
                                  StrataCheckBoxSupportType checkSupportType,
                                  StrataCheckedState checkedState)
            {
            // Same as the richer checkbox forms, but without a Tag.
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.CheckSupport = checkSupportType;
            this.CheckedState = checkedState;

            if (checkSupportType != StrataCheckBoxSupportType.None)
                this.EmbeddedControlType = StrataEmbeddedControlType.Checkbox;
            }


        /// <summary>
        /// Creates a ListView item.
        /// </summary>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <param name="radioSupportType">Represents if the item has a radio button rendered and how the radio button interacts with the user (Basic or Tri-State).</param>
        /// <param name="radioState">Represents the state of the radio button.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String text,
                                  String imageKey,
                                  StrataRadioSupportType radioSupportType,
                                  StrataRadioState radioState)
            {
            // Radio support selects the RadioButton embedded control. A support of None leaves the
            // type at its default.
            _SubItems.Parent = this;
            this.Text = text;
            this.ImageKey = imageKey;
            this.RadioSupport = radioSupportType;
            this.RadioState = radioState;

            if (radioSupportType != StrataRadioSupportType.None)
                this.EmbeddedControlType = StrataEmbeddedControlType.RadioButton;
            }


        /// <summary>
        /// Creates a ListView item.
        /// </summary>
        /// <param name="headerText">The text to display in the header above the item.</param>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="footerText">The text to display in the footer below the item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <param name="checkSupportType">Represents if the item has a checkbox rendered and how the checkbox interacts with the user (Basic or Tri-State).</param>
        /// <param name="checkedState">Represents the state of the checkbox or toggle button.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String headerText,
                                  String text,
                                  String footerText,
                                  String imageKey,
                                  StrataCheckBoxSupportType checkSupportType,
                                  StrataCheckedState checkedState)
            {
            // Header and footer go straight into the fields, bypassing their setters. No
            // dimension-change notification is raised for them during construction.
            _SubItems.Parent = this;
            _HeaderText = headerText;
            this.Text = text;
            _FooterText = footerText;
            this.ImageKey = imageKey;
            this.CheckSupport = checkSupportType;
            this.CheckedState = checkedState;

            if (checkSupportType != StrataCheckBoxSupportType.None)
                this.EmbeddedControlType = StrataEmbeddedControlType.Checkbox;
            }


        /// <summary>
        /// Creates a ListView item.
        /// </summary>
        /// <param name="headerText">The text to display in the header above the item.</param>
        /// <param name="text">The text to display in the ListView item.</param>
        /// <param name="footerText">The text to display in the footer below the item.</param>
        /// <param name="imageKey">The imageKey for the image associated to be used with this item.</param>
        /// <param name="checkSupportType">Represents if the item has a checkbox rendered and how the checkbox interacts with the user (Basic or Tri-State).</param>
        /// <param name="checked">Represents the state of the checkbox or toggle button.</param>
        /// <param name="sortValue">The sort value associated to this item used for the sorting algorithm.</param>
        /// <remarks>Constructor defaults to one column of text.</remarks>
        public StrataListViewItem(String headerText,
                                  String text,
                                  String footerText,
                                  String imageKey,
                                  StrataCheckBoxSupportType checkSupportType,
                                  Boolean @checked,
                                  Object sortValue)
            {
            // Uses the Boolean Checked setter. CheckedState then follows: true gives Checked and
            // false gives Unchecked, so Indeterminate cannot be requested here.
            _SubItems.Parent = this;
            _HeaderText = headerText;
            this.Text = text;
            _FooterText = footerText;
            this.ImageKey = imageKey;
            this.CheckSupport = checkSupportType;
            // Checked starts false. Passing false therefore hits the setter's early return and
            // leaves CheckedState at Unchecked.
            this.Checked = @checked;
            this.SortValue = sortValue;

            if (checkSupportType != StrataCheckBoxSupportType.None)
                this.EmbeddedControlType = StrataEmbeddedControlType.Checkbox;
            }

        #endregion

        #region Events

        /// <summary>
        /// Raised for any visual or layout change. The args say whether the item's dimensions may
        /// have changed.
        /// </summary>
        public event StrataListViewItemCollection.ListItemChangedEventHandler ListItemChanged;
        /// <summary>
        /// Raised only through the public Selected setter. SelectedRaw and ResetSelected never
        /// raise it.
        /// </summary>
        public event StrataListViewItemCollection.ListItemSelectedEventHandler ListItemSelected;

        #endregion Events

        #region Public Methods

        /// <summary>
        /// Resets the selected status without raising the selection event.
        /// </summary>
        internal void ResetSelected()
            {
            // Lets the owning collection clear selection in bulk without a flood of selection
            // events.
            _Selected = false;
            }

        #endregion Public Methods

        #region Protected Methods

        /// <summary>
        /// Base-class hook used by the shared properties in StrataListViewItemBase. It does not
        /// carry a dimension flag.
        /// </summary>
        internal override void OnListItemChanged()
            {
            if (ListItemChanged != null)
                ListItemChanged(this, new ListItemChangedEventArgs(this));
            }

        /// <summary>
        /// isDimensionChanging is true for header, footer and group changes, which alter the row's
        /// height or placement. It is false for color-only changes, so the listener can skip a
        /// relayout.
        /// </summary>
        protected virtual void OnListItemChanged(Boolean isDimensionChanging)
            {
            if (ListItemChanged != null)
                ListItemChanged(this, new ListItemChangedEventArgs(this, isDimensionChanging));
            }

        /// <summary>
        /// The handler is read into the check and the call separately. A handler removed in between
        /// is not guarded against here.
        /// </summary>
        protected virtual void OnListItemSelected(ListItemSelectedEventArgs e)
            {
            if (ListItemSelected != null)
                ListItemSelected(this, e);
            }

        #endregion

        #region Public Properties

        /// <summary>
        /// Sets all sub items text custom font key to the same custom font key.
        /// </summary>
        /// <param name="customFontKey">The custom font key that will be applied to all cells on this row.</param>
        public void SetTextCustomFontKeyForAllCellsOnRow(String customFontKey)
            {
            // The row's own key is set first, then each sub-item. Each setter raises its own
            // change event, so one call can raise several.
            this.TextCustomFontKey = customFontKey;

            // Only sub-items present now are updated. Sub-items added later keep their own key.
            foreach (StrataListViewSubItem item in SubItems)
                item.TextCustomFontKey = customFontKey;
            }

        /// <summary>
        /// Allows the height of an item to be increased past the minimum set for the ListView.
        /// </summary>
        public int AdditionalItemHeight
            {
            get { return _AdditionalItemHeight; }
            set
                {
                // Only values from 1 to 9999 are accepted. Anything else, including 0 and
                // negatives, is ignored silently, so once raised the height cannot be set back to
                // 0 through this setter.
                if (value > 0 && value < 10000)
                    _AdditionalItemHeight = value;
                }
            }

        /// <summary>
        /// The area covered by the item's rendering.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Rectangle Bounds
            {
            get { return _Bounds; }
            // Bounds are set by the list during layout. No change event is raised, so assigning
            // them cannot re-trigger layout.
            internal set
                {
                if (_Bounds == value)
                    return;

                _Bounds = value;
                }
            }

        /// <summary>
        /// The footer height is computed by the list. Changing it is reported as a dimension change
        /// so that following rows can be repositioned.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Int32 FooterHeight
            {
            get { return _FooterHeight; }
            internal set
                {
                if (_FooterHeight == value)
                    return;

                _FooterHeight = value;

                // The value true marks a size change, because footer height affects the row's
                // overall height.
                OnListItemChanged(true);
                }
            }

        /// <summary>
        /// The footer text associated with the item.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The footer text associated with the item."),
        DefaultValue("")]
        public String FooterText
            {
            get { return _FooterText; }
            set
                {
                // Uses ordinal string equality. Null and "" are different values, so switching
                // between them raises a change.
                if (_FooterText == value)
                    return;

                _FooterText = value;

                // An empty footer text and a non-empty one take different heights, so the change
                // is reported as a dimension change.
                OnListItemChanged(true);
                }
            }

        /// <summary>
        /// The text color of the footer.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The text color of the footer.")]
        public Color FooterTextColor
            {
            get { return _FooterTextColor; }
            set
                {
                if (_FooterTextColor == value)
                    return;

                _FooterTextColor = value;

                // The color change does not change layout, so false is passed.
                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// Defines which group the item belongs in.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public StrataListViewGroup Group
            {
            get { return _Group; }
            set
                {
                // Reference comparison. Assigning the same group instance again does nothing.
                if (_Group == value)
                    return;

                _Group = value;

                // Assigning a group to an item that is in a collection switches that collection
                // into grouped mode. Setting the group to null never switches it back.
                if (_Parent != null && _Group != null)
                    _Parent.IsGrouped = true;

                // Moving between groups can move the row to a different position, so this is a
                // dimension change.
                OnListItemChanged(true);
                }
            }


        /// <summary>
        /// Allows the background of the header to be overwritten.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("Allows the background of the header to be overwritten."),
        DefaultValue(null)]
        public Color? HeaderBackgroundColorOverwrite
            {
            get { return _HeaderBackgroundColorOverwrite; }
            set
                {
                // Comparing nullable colors is true when both are null or both have equal values.
                // Clearing an already-null override raises nothing.
                if (_HeaderBackgroundColorOverwrite == value)
                    return;

                _HeaderBackgroundColorOverwrite = value;

                // Only the rendering of the header background is affected, so false is passed.
                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// The index that will be used for the header image.  This will be ignore if there is no header text.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The index that will be used for the header image.  This will be ignore if there is no header text."),
        DefaultValue(-1)]
        public int HeaderImageIndex
            {
            get { return _HeaderImageIndex; }
            set
                {
                if (_HeaderImageIndex == value)
                    return;

                // -1 is the default and means no index. The header image is used only when there
                // is header text.
                _HeaderImageIndex = value;

                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// The key that will be used for the header image.  This will be ignore if there is no header text.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The key that will be used for the header image.  This will be ignore if there is no header text."),
        DefaultValue("")]
        public String HeaderImageKey
            {
            get { return _HeaderImageKey; }
            set
                {
                // The field starts null, unlike the other string fields, which start as "".
                // Setting "" is therefore a change.
                if (_HeaderImageKey == value)
                    return;

                _HeaderImageKey = value;

                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// The header text that appears above the detail line for a list item.  If blank no header will be rendered for the item.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The header text that appears above the detail line for a list item.  If blank no header will be rendered for the item."),
        DefaultValue("")]
        public String HeaderText
            {
            // A blank header means no header band is rendered.
            get { return _HeaderText; }
            set
                {
                if (_HeaderText == value)
                    return;

                _HeaderText = value;

                // Adding or removing the header text adds or removes the header band, so the row
                // height changes.
                OnListItemChanged(true);
                }
            }

        /// <summary>
        /// The color that will be used for the header text.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The color that will be used for the header text.")]
        public Color HeaderTextColor
            {
            get { return _HeaderTextColor; }
            set
                {
                if (_HeaderTextColor == value)
                    return;

                _HeaderTextColor = value;

                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// The name of the list item.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The name of the list item.")]
        public String Name
            {
            get { return _Name; }
            set
                {
                if (_Name == value)
                    return;

                // Renaming raises no change event. Name has no effect on rendering here.
                _Name = value;
                }
            }

        /// <summary>
        /// Defines the collection to which the item belongs.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public StrataListViewItemCollection Parent
            {
            get { return _Parent; }
            // Set by the owning collection. Group uses it to mark the collection as grouped.
            internal set
                {
                if (_Parent == value)
                    return;

                _Parent = value;
                }
            }

        /// <summary>
        /// Renders all images within the list item with a dithered pattern.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("Renders all images within the list item with a dithered pattern."),
        DefaultValue(false)]
        public Boolean RenderImagesAsDithered
            {
            get { return _RenderImagesAsDithered; }
            set
                {
                if (_RenderImagesAsDithered == value)
                    return;

                _RenderImagesAsDithered = value;

                // Dithered and gray-scale are independent flags. Both may be true at once.
                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// Renders all images within the list item as gray scale.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("Renders all images within the list item as gray scale."),
        DefaultValue(false)]
        public Boolean RenderImagesAsGrayScale
            {
            get { return _RenderImagesAsGrayScale; }
            set
                {
                if (_RenderImagesAsGrayScale == value)
                    return;

                _RenderImagesAsGrayScale = value;

                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// Determines whether the ListView item is selected.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Boolean Selected
            {
            get { return _Selected; }
            set
                {
                // The event fires only on a real change. Assigning the current value raises
                // nothing.
                if (_Selected == value)
                    return;

                _Selected = value;

                // The event is raised after the field is updated, so handlers see the new Selected
                // value.
                OnListItemSelected(new ListItemSelectedEventArgs(this));
                }
            }

        /// <summary>
        /// Base low level implementation that will not actually raise the selection event.  This is used by the parent
        /// to syncronize the state of the items without triggering events.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        internal Boolean SelectedRaw
            {
            get { return _Selected; }
            // Same state as Selected, so the two are always in step. This path raises no event.
            set
                {
                if (_Selected == value)
                    return;

                _Selected = value;
                }
            }

        /// <summary>
        /// Allows the collection of subitems to be modified and embedded within the designer.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public StrataListViewSubItemCollection SubItems
            {
            // Read-only. The collection instance is created once per item and owned by it, and its
            // Parent is set in every constructor.
            get { return _SubItems; }
            }

        /// <summary>
        /// The color that will be used when rendering text for the item.
        /// </summary>
        [Category(SLVI_APPEAR),
        Description("The color that will be used when rendering text for the item.")]
        public override Color TextColor
            {
            get { return base.TextColor; }
            set
                {
                // The base setter raises its own change event only when the color differs. The
                // sub-item loop and the final notification below still run every time.
                base.TextColor = value;

                // Propagates the row color to every current sub-item, overwriting any color set on
                // them individually.
                foreach (StrataListViewSubItem subItem in _SubItems)
                    subItem.TextColor = value;

                // Raised even when nothing changed, because this setter has no equality guard.
                OnListItemChanged(false);
                }
            }

        /// <summary>
        /// Defines if the item is visible to the list control.
        /// </summary>
        public Boolean IsVisibile
            {
            // There is no equality check. Every assignment raises ListItemChanged, as a change of
            // dimension, since the rows below move.
            get { return _IsVisibile; }
            set
                {
                _IsVisibile = value;

                OnListItemChanged(true);
                }
            }
        #endregion
        }
    }
