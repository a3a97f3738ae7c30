/*
 * A collapsible panel control that paints its own header strip, an optional row of clickable
 * action items inside the bottom of that header, a collapse button and an optional notification
 * footer, and leaves the padded body for child controls. Layout rectangles are computed on demand
 * from the header, action-area and notification settings, and AdjustPadding turns them into
 * Padding so docked children stay clear of the painted parts. Mouse down, move and up events go
 * first to the collapse button and then to the action items, each stepping through Normal, Hover
 * and Down states; a release over a Down element toggles IsBodyShown or raises ActionItemClicked.
 * Collapsing raises a cancelable event, shrinks the control to header plus footer height, hides
 * every child and records its visibility, while opening restores the saved size and visibility. No
 * resizing happens until OnCreateControl has run, which also attaches the action-item and
 * theme-change handlers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Icons;
using VelmeNex.StrataFrame.UI.Rendering;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs;

namespace VelmeNex.StrataFrame.UI.Windows.Forms
{
    /// <summary>
    /// The class marks itself as a container control in the constructor, so the designer accepts
    /// child controls dropped into the body below the painted header.
    /// </summary>
    [ToolboxItem(true),
     ToolboxBitmap(typeof(IconFinder), "CollapseIcon.bmp"),
     Designer("VelmeNex.StrataFrame.Extensibility.StrataCollapsableContainerDesigner, VelmeNex StrataFrame Extensibility, Version=1.8.2026.1, " +
      "Culture=neutral, PublicKeyToken=99fe9917f71608a7")]
    public class StrataCollapsableContainer : StrataUserControlBase
    {
        #region Declarations
        /// <summary>
        /// Pixel gap used throughout the layout math; most rectangles are inset by BUFFER on each
        /// side, so HeaderTextArea starts at (2, 2) and is 4 pixels narrower and 4 shorter than the
        /// band it sits in.
        /// </summary>
        private const int BUFFER                = 2;
        /// <summary>
        /// Category names for the property grid, shared by the attributes on the events and
        /// properties below.
        /// </summary>
        private const string SCC_APPEAR         = "StrataFrame: Appearance";
        private const string SCC_BEHAVE         = "StrataFrame: Behavior";
        private const string SCC_EVENTS         = "StrataFrame: Events";
        private const string SCC_FONTS          = "StrataFrame: Fonts";
        private const string SCC_NOTIFICATION   = "StrataFrame: Notification Area";

        /// <summary>
        /// The action area is carved out of the bottom of the header rather than added below it, so
        /// this height counts inside _HeaderHeight: with the defaults 60 and 30 the header text
        /// band is 30 pixels tall.
        /// </summary>
        private int _ActionAreaHeight                   = 30;
        private Font _ActionFont                        = new Font("Segoe UI", 9.0f, FontStyle.Regular, GraphicsUnit.Point);
        private int _ActionItemWidth                    = 60;
        private CollapsableActionItemCollection _Actions= new CollapsableActionItemCollection();
        /// <summary>
        /// Height of the dark gradient drawn along the top edge of the action area; action item
        /// rectangles start below it.
        /// </summary>
        private int _ActionShadowHeight                 = 4;
        private bool _AutoSizeActionItems               = true;
        /// <summary>
        /// Collapse button state, driven by the ManageMouse*_Button methods: Normal becomes Hover
        /// on entering, Hover becomes Down on a left press, and Down becomes Hover on a release
        /// inside (which toggles the body) or Normal on a release outside.
        /// </summary>
        private VelmeNex.StrataFrame.UI.Rendering.Enums.StrataCollapsableButtonState _ButtonState;
        /// <summary>
        /// Theme colors read by every render method; whenever the application theme yields null it
        /// is replaced with a CoolBreezeTheme, so rendering can read it without null checks.
        /// </summary>
        private ApplicationThemeProperties _ap          = ApplicationTheme.ThemeProperties;
        /// <summary>
        /// Child visibility captured at collapse and replayed at open, so a child that was already
        /// hidden before collapsing stays hidden after reopening.
        /// </summary>
        private Dictionary<Control, bool> _ControlVisibilitySavedStates = new Dictionary<Control, bool>();
        private bool _DitherImagesOnDisabled            = true;
        private Font _HeaderDetailFont                  = new Font("Segoe UI", 8.0f, FontStyle.Regular, GraphicsUnit.Point);
        private string _HeaderDetailText                = "";
        private Font _HeaderFont                        = new Font("Segoe UI", 12.0f, FontStyle.Bold, GraphicsUnit.Point);
        private int _HeaderHeight                       = 60;
        private Image _HeaderImage;
        private Point _HeaderImageOffset                = new Point(0, 0);
        private string _HeaderText                      = "Header Text";
        private bool _InvertCollapseArrowDirection;
        /// <summary>
        /// True while expanded; changed only through the IsBodyShown setter, which runs the
        /// cancelable Collapsing and Opening events first.
        /// </summary>
        private bool _IsBodyShown                       = true;
        /// <summary>
        /// Set at the end of OnCreateControl; until then AdjustControlDimensionsToBodyState leaves
        /// Size alone and the Actions setter does not attach its change handler.
        /// </summary>
        private bool _IsLoaded;
        private Color _NotificationBackColor            = Color.FromArgb(255, 255, 255, 200);
        private Image _NotificationImage;
        private VelmeNex.StrataFrame.UI.Rendering.Enums.StrataVerticalAlignment _NotificationImageAlignment;
        private Font _NotificationFont                  = new Font("Segoe UI", 8.0f, FontStyle.Regular, GraphicsUnit.Point);
        private string _NotificationText                = "";
        private Color _NotificationTextColor            = Color.Black;
        /// <summary>
        /// Size to return to when opening; captured once in OnCreateControl and again at every
        /// collapse.
        /// </summary>
        private Size _PreCollapseSize;
        private bool _ShowActionArea                    = true;
        private bool _ShowNotificationArea;
        private ImageList _SmallImageList;
        private bool _UseEntireHeaderAsButton;
        #endregion

        #region Constructors
        /// <summary>
        /// Padding is set at once so children added before the handle exists are laid out below the
        /// header, and the null-theme fallback matches the one in OnCreateControl.
        /// </summary>
        public StrataCollapsableContainer()
        {
            AdjustPadding();

            if (_ap == null)
            {
                _ap = new CoolBreezeTheme();
            }

            SetStyle(ControlStyles.ContainerControl, true);
        }
        #endregion

        #region Events
        [Category(SCC_EVENTS), Description("Raised when an action item is clicked.")]
        public event ActionItemClickedHandler ActionItemClicked;
        [Category(SCC_EVENTS), Description("Raised when the header area has collapsed.")]
        public event EventHandler Collapsed;
        [Category(SCC_EVENTS), Description("Raised when the header area is collapsing.")]
        public event CancelEventHandler Collapsing;
        [Category(SCC_EVENTS), Description("Raised when the header area has opened.")]
        public event EventHandler Opened;
        [Category(SCC_EVENTS), Description("Raised when the header area is opening.")]
        public event CancelEventHandler Opening;
        #endregion

        #region Public Properties
        /// <summary>
        /// Full-width band at the bottom of the header: with HeaderHeight 60 and ActionAreaHeight
        /// 30 it spans y 30 to 60. It is computed even when ShowActionArea is false, so callers
        /// check that flag themselves.
        /// </summary>
        [Browsable(false)]
        public Rectangle ActionArea
        {
            get { return new Rectangle(0, HeaderArea.Bottom - _ActionAreaHeight, Width, _ActionAreaHeight); }
        }

        [Category(SCC_FONTS), Description("The items that will appear within the action area.")]
        public Font ActionFont
        {
            get { return _ActionFont; }
            set
            {
                if (_ActionFont == value)
                {
                    return;
                }

                _ActionFont = value;
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("The width of an action item when not auto-sizing."), DefaultValue(60)]
        public int ActionItemWidth
        {
            get { return _ActionItemWidth; }
            set
            {
                if (_ActionItemWidth == value)
                    return;

                // Widths of 10 or less are dropped without notice and the previous width stays;
                // the width is used only when AutoSizeActionItems is false.
                if (value > 10)
                {
                    _ActionItemWidth = value;
                    Invalidate();
                }
            }
        }

        [Category(SCC_APPEAR), Description("The items that will appear within the action area."), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public CollapsableActionItemCollection Actions
        {
            get { return _Actions; }
            set
            {
                if (_Actions == value)
                {
                    return;
                }

                // The change handler follows the collection once OnCreateControl has attached it.
                _Actions.ActionItemValueChanged -= _Actions_ActionItemValueChanged;
                _Actions = value;
                if (_IsLoaded)
                {
                    AddHandlers();
                }
            }
        }

        [Category(SCC_APPEAR), Description("Determines the height of the action area if one will exist."), DefaultValue(30)]
        public int ActionAreaHeight
        {
            get { return _ActionAreaHeight; }
            set
            {
                if (_ActionAreaHeight == value)
                {
                    return;
                }

                // Padding and, when collapsed, the height both depend on the action-area height,
                // so they are recalculated before the repaint.
                _ActionAreaHeight = value;
                AdjustPaddingAndCollapsedHeight();
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("When true, the width of the action items will be auto-sized."), DefaultValue(true)]
        public bool AutoSizeActionItems
        {
            get { return _AutoSizeActionItems; }
            set
            {
                if (_AutoSizeActionItems == value)
                {
                    return;
                }

                _AutoSizeActionItems = value;
                Invalidate();
            }
        }

        [Browsable(false)]
        private Rectangle ButtonArea
        {
            get
            {
                // Fixed 19 by 19 button placed 40 pixels in from the right edge and centered in
                // the header text band. With Width 300 and a text band 26 tall, ceil((26 - 19) /
                // 2) = 4 gives the rectangle (260, 4, 19, 19).
                var buttonSize = new Size(19, 19);
                
                return new Rectangle(
                    Width - 40,
                    (int)Math.Ceiling((double)(HeaderTextArea.Height - buttonSize.Height) / 2),
                    buttonSize.Width,
                    buttonSize.Height);
            }
        }

        [Browsable(false)]
        private Rectangle ButtonArrowArea
        {
            get
            {
                // Centers a 9 by 5 arrow in ButtonArea; for the 19 by 19 button the integer
                // offsets are (19 - 9) / 2 = 5 and (19 - 5) / 2 = 7.
                var arrowSize = new Size(9, 5);
                
                return new Rectangle(
                    ButtonArea.Left + (int)Math.Ceiling((double)((ButtonArea.Width - arrowSize.Width) / 2)),
                    ButtonArea.Top + (int)Math.Ceiling((double)((ButtonArea.Height - arrowSize.Height) / 2)),
                    arrowSize.Width,
                    arrowSize.Height);
            }
        }

        [Browsable(false)]
        public VelmeNex.StrataFrame.UI.Rendering.Enums.StrataCollapsableButtonState ButtonState
        {
            get { return _ButtonState; }
        }

        [Category(SCC_APPEAR), Description("Dithers the bitmap when disabled to produce a more \"disabled\" appearance versus just a grayscaled image."), DefaultValue(true)]
        public bool DitherImagesOnDisabled
        {
            get { return _DitherImagesOnDisabled; }
            set
            {
                if (_DitherImagesOnDisabled == value)
                {
                    return;
                }

                _DitherImagesOnDisabled = value;
                Invalidate();
            }
        }

        [Browsable(false)]
        internal Rectangle HeaderArea
        {
            // Covers the whole header height, including the action area at its bottom when one is
            // shown.
            get { return new Rectangle(0, 0, Width, _HeaderHeight); }
        }

        [Browsable(false)]
        internal Rectangle HeaderTextArea
        {
            get 
            {
                // The text band is the header minus the action area, and it is pushed right past
                // the header image. With HeaderHeight 60, ActionAreaHeight 30, Width 300 and a
                // 16-pixel image at offset X 0: height 30, leftOffset 16 + 2 + 2 = 20, giving (22,
                // 2, 276, 26).
                var height      = _HeaderHeight - (_ShowActionArea ? _ActionAreaHeight : 0);
                var leftOffset  = _HeaderImage == null ? 0 : _HeaderImage.Width + BUFFER + BUFFER + _HeaderImageOffset.X;

                // A minimum of 10 keeps the band from going negative when the action area nearly
                // fills the header; for example, header 35 with action 30 gives 5, raised to 10,
                // which yields a text height of 6.
                if (height < 10)
                {
                    height = 10;
                }

                return new Rectangle(
                    BUFFER + leftOffset,
                    BUFFER,
                    Width - BUFFER - BUFFER - leftOffset,
                    height - BUFFER - BUFFER);
            }
        }

        [Browsable(false)]
        public Rectangle HeaderTextAreaUnbuffered
        {
            get
            {
                // Same band as HeaderTextArea but without the image offset or BUFFER insets. It is
                // the region for the glass overlay and the click target when
                // UseEntireHeaderAsButton is true, and its bottom is where the header separator
                // line is drawn.
                var height = HeaderArea.Height - (_ShowActionArea ? _ActionAreaHeight : 0);

                if (height < 10)
                {
                    height = 10;
                }

                return new Rectangle(
                    0,
                    0, 
                    Width,
                    height);
            }
        }

        internal Rectangle NotificationArea
        {
            // Measures the notification text to size the footer, so each read creates a Graphics
            // for the control. AdjustPadding, CollapsedHeight and RenderNotificationArea all read
            // it, and it returns an empty rectangle whenever the footer is hidden.
            get
            {
                var area        = new Rectangle(0, 0, 0, 0);
                var graphics    = CreateGraphics();
                SizeF size;
                var format      = new StringFormat();
                var width       = Width;
                var height      = 0;

                format.Alignment    = StringAlignment.Near;
                format.LineAlignment= StringAlignment.Center;
                format.Trimming     = StringTrimming.EllipsisWord;

                if (_ShowNotificationArea)
                {
                    if (_NotificationImage != null)
                    {
                        // The text wraps in whatever width is left after the image and side gaps:
                        // with Width 300 and a 16-pixel image, 300 - 18 - 4 = 278 pixels.
                        width -= BUFFER + _NotificationImage.Width;
                    }

                    width -= (BUFFER + BUFFER);

                    size = graphics.MeasureString(_NotificationText, _NotificationFont, width, format);

                    // Four BUFFERs of vertical padding are added to the measured height; a
                    // measured 13.6 becomes 14 + 8 = 22.
                    height = (int)Math.Ceiling(size.Height) + (BUFFER + BUFFER + BUFFER + BUFFER);

                    // A footer is never shorter than 20 pixels, even for empty text.
                    if (height < 20)
                        height = 20;

                    // Anchored to the bottom of the client area, so it follows the control when it
                    // is resized or collapsed.
                    area = new Rectangle(
                        0,
                        ClientRectangle.Bottom - height,
                        Width,
                        height);
                }

                graphics.Dispose();
                format.Dispose();

                return area;
            }
        }

        [Category(SCC_FONTS), Description("The font that will be used for the header detail text.")]
        public Font HeaderDetailFont
        {
            get { return _HeaderDetailFont; }
            set
            {
                if (_HeaderDetailFont == value)
                {
                    return;
                }

                _HeaderDetailFont = value;
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("The text that will appear as a detail text for the header.  Not used if left blank."), DefaultValue("")]
        public string HeaderDetailText
        {
            get { return _HeaderDetailText; }
            set
            {
                if (_HeaderDetailText == value)
                {
                    return;
                }

                _HeaderDetailText = value;
                Invalidate();
            }
        }

        [Category(SCC_FONTS), Description("The font that will be used when rendering the header text.")]
        public Font HeaderFont
        {
            get { return _HeaderFont; }
            set
            {
                if (_HeaderFont == value)
                {
                    return;
                }

                _HeaderFont = value;
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("The height of the header area of the control."), DefaultValue(60)]
        public int HeaderHeight
        {
            get { return _HeaderHeight; }
            set
            {
                if (_HeaderHeight == value)
                {
                    return;
                }

                _HeaderHeight = value;
                AdjustPaddingAndCollapsedHeight();
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("The image that will appear in the header text area of the control.")]
        public Image HeaderImage
        {
            get { return _HeaderImage; }
            set
            {
                if (_HeaderImage == value)
                {
                    return;
                }

                _HeaderImage = value;
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("Allows offsets to be defined on the header image on the X and Y axis.")]
        public Point HeaderImageOffset
        {
            get { return _HeaderImageOffset; }
            set
            {
                if (_HeaderImageOffset == value)
                {
                    return;
                }

                _HeaderImageOffset = value;
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("The text that will appear within the header area.")]
        public string HeaderText
        {
            get { return _HeaderText; }
            set
            {
                if (_HeaderText == value)
                {
                    return;
                }

                _HeaderText = value;
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("When true, the collapse button arrow will simply render inverted.  This doesn't affect the behavior of the collapse, just inverts the direction that the arrow will render."), DefaultValue(false)]
        public bool InvertCollapseArrowDirection
        {
            get { return _InvertCollapseArrowDirection; }
            set
            {
                if (_InvertCollapseArrowDirection == value)
                {
                    return;
                }

                _InvertCollapseArrowDirection = value;
                Invalidate();
            }
        }

        [Category(SCC_BEHAVE), Description("Determines if the body of the container will be shown or collapsed."), DefaultValue(true)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsBodyShown
        {
            get { return _IsBodyShown; }
            set
            {
                if (_IsBodyShown == value)
                    return;

                // Exactly one of Collapsing or Opening is raised, because the early return
                // guarantees value differs from the current state; retVal is true unless a handler
                // sets Cancel.
                var retVal = false;

                if (value == false)
                {
                    retVal = OnCollapsing();
                }

                if (value == true)
                {
                    retVal = OnOpening();
                }

                if (retVal)
                {
                    // The field is set before resizing because AdjustControlDimensionsToBodyState
                    // reads it to choose between collapsing and restoring. Children are then
                    // hidden or restored in OnCollapsed or OnOpened, after the size change.
                    _IsBodyShown = value;
                    AdjustControlDimensionsToBodyState();
                    if (value == false)
                    {
                        OnCollapsed();
                    }

                    if (value == true)
                    {
                        OnOpened();
                    }
                }
            }
        }

        [Category(SCC_NOTIFICATION), Description("The back color of the notification area.  Only used when the ShowNotificationArea property is set to true.")]
        public Color NotificationBackColor
        {
            get { return _NotificationBackColor; }
            set
            {
                if (_NotificationBackColor == value)
                    return;

                _NotificationBackColor = value;

                // Appearance-only footer settings repaint only when the footer is visible; the
                // stored value is still kept for later.
                if (_ShowNotificationArea)
                    Invalidate();
            }
        }

        [Category(SCC_NOTIFICATION), Description("The image to show next to the notification text.")]
        public Image NotificationImage
        {
            get { return _NotificationImage; }
            set
            {
                if (_NotificationImage == value)
                    return;

                _NotificationImage = value;

                if (_ShowNotificationArea)
                    Invalidate();
            }
        }

        [Category(SCC_NOTIFICATION), Description("The font that will be used with the notification text.")]
        public Font NotificationFont
        {
            get { return _NotificationFont; }
            set
            {
                if (_NotificationFont == value)
                    return;

                _NotificationFont = value;

                // Font and text change the measured footer height, so padding and collapsed height
                // are redone as well, but only while the footer is shown.
                if (_ShowNotificationArea)
                {
                    AdjustPaddingAndCollapsedHeight();
                    Invalidate();
                }
            }
        }

        [Category(SCC_NOTIFICATION), Description("The image to show next to the notification text."), DefaultValue(typeof(StrataVerticalAlignment), "Top")]
        public StrataVerticalAlignment NotificationImageAlignment
        {
            get { return _NotificationImageAlignment; }
            set
            {
                if (_NotificationImageAlignment == value)
                    return;

                _NotificationImageAlignment = value;

                if (_ShowNotificationArea)
                    Invalidate();
            }
        }

        [Category(SCC_NOTIFICATION), Description("The notification text that will render within the notification area.  ShowNotificationArea property must be set to true in order to show this within the container."), DefaultValue("")]
        public string NotificationText
        {
            get { return _NotificationText; }
            set
            {
                if (_NotificationText == value)
                    return;

                _NotificationText = value;

                // Same rule as NotificationFont: new text can wrap onto more lines and grow the
                // footer, which moves the bottom padding.
                if (_ShowNotificationArea)
                {
                    AdjustPaddingAndCollapsedHeight();
                    Invalidate();
                }
            }
        }

        [Category(SCC_NOTIFICATION), Description("The notification text color when showing the notification area.")]
        public Color NotificationTextColor
        {
            get { return _NotificationTextColor; }
            set
            {
                if (_NotificationTextColor == value)
                    return;

                _NotificationTextColor = value;

                if (_ShowNotificationArea)
                    Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("Determines if the action area will be visible.")]
        public bool ShowActionArea
        {
            get { return _ShowActionArea; }
            set
            {
                if (_ShowActionArea == value)
                {
                    return;
                }

                _ShowActionArea = value;
                // Showing or hiding the action area changes the text band height, the extra top
                // padding pixel and CollapsedHeight, so all three are recalculated.
                AdjustPaddingAndCollapsedHeight();
                Invalidate();
            }
        }

        [Category(SCC_NOTIFICATION), Description("Determines if a notification footer will be shown at the bottom of the container."), DefaultValue(false)]
        public bool ShowNotificationArea
        {
            get { return _ShowNotificationArea; }
            set
            {
                if (_ShowNotificationArea == value)
                    return;

                _ShowNotificationArea = value;
                // The footer height becomes bottom padding and part of the collapsed height, so
                // both are updated when it is toggled.
                AdjustPaddingAndCollapsedHeight();
                Invalidate();
            }
        }

        [Category(SCC_APPEAR), Description("The image list that will be referenced when attaching an image to a list element.")]
        public ImageList SmallImageList
        {
            get { return _SmallImageList; }
            set
            {
                if (_SmallImageList == value)
                {
                    return;
                }

                // No repaint is requested here; images are looked up from the list during the next
                // paint.
                _SmallImageList = value;
            }
        }

        [Category(SCC_BEHAVE), Description("When true, the entire header will be used as the collapsable button.  The action area is not considered part of the header."), DefaultValue(false)]
        public bool UseEntireHeaderAsButton
        {
            get { return _UseEntireHeaderAsButton; }
            set
            {
                if (_UseEntireHeaderAsButton == value)
                    return;

                // Hit testing reads this flag on every mouse event, so it takes effect at once;
                // the button is still drawn at ButtonArea either way.
                _UseEntireHeaderAsButton = value;
            }
        }
        #endregion

        #region Handlers
        void _Actions_ActionItemValueChanged(CollapsableActionItem item)
        {
            // A disabled item loses any Hover or Down state so it is not drawn highlighted;
            // ManageMouseMove_Actions does not highlight disabled items again.
            if ((item.Enabled == false) && (item.Status != StrataElementStatus.Normal))
                item.Status = StrataElementStatus.Normal;

            // Only the changed item's bounds are repainted; those bounds come from the last
            // RenderActionItems pass.
            Invalidate(StrataRenderingBasics.CreateInvalidationRegion(item.Bounds));
        }

        void ApplicationTheme_ApplicationThemeChanged(object sender, System.EventArgs e)
        {
            // The new theme is picked up and the whole control repainted, with the same
            // CoolBreezeTheme fallback used at construction.
            _ap = ApplicationTheme.ThemeProperties;

            if (_ap == null)
            {
                _ap = new CoolBreezeTheme();
            }

            Invalidate();
        }
        #endregion

        #region Private Methods
        /// <summary>Registers eventhandlers</summary>
        private void AddHandlers()
        {
            // Only the collection handler is attached here; the theme handler is attached once in
            // OnCreateControl, and the Actions setter calls this again for a new collection.
            _Actions.ActionItemValueChanged += new CollapsableActionItemCollection.CollapsableActionItemChangedEventHandler(_Actions_ActionItemValueChanged);
        }

        /// <summary>Will adjust the control's size based on whether or not the control state is collapsed or uncollapsed.</summary>
        private void AdjustControlDimensionsToBodyState()
        {
            // Before the control is created its size is left alone; OnCreateControl calls this
            // again once _IsLoaded is set, which applies a collapsed state set earlier.
            if (!_IsLoaded)
            {
                return;
            }

            if (!_IsBodyShown)
            {
                // The expanded size is stored so opening returns to it, even if the control was
                // resized by other code while expanded.
                _PreCollapseSize = Size;

                Size = new Size(
                    Width,
                    CollapsedHeight);
            }
            else
            {
                // The size change triggers OnResize, which also repaints, so this Invalidate adds
                // a second request for the same repaint.
                Size = _PreCollapseSize;
                Invalidate();
            }
        }

        private int CollapsedHeight
        {
            get
            {
                // Collapsed height is the text band plus its insets, one extra pixel when there is
                // no action area, and the footer. With header 60 and action area 30 that is 26 + 4
                // = 30; with the action area hidden it is 56 + 4 + 1 = 61, plus any footer height.
                return HeaderTextArea.Height + (BUFFER + BUFFER) + (!_ShowActionArea ? 1 : 0)
                    + (_ShowNotificationArea ? NotificationArea.Height : 0);
            }
        }

        /// <summary>
        /// Adjusts the padding after a change to the header or the footer and, when collapsed, the
        /// height, since the collapsed height includes both. _PreCollapseSize is not touched, so
        /// opening still returns to the size saved at collapse.
        /// </summary>
        private void AdjustPaddingAndCollapsedHeight()
        {
            // Padding is recomputed first; the height is then changed only while collapsed, so an
            // expanded control keeps its size.
            AdjustPadding();

            if (!_IsBodyShown)
            {
                Height = CollapsedHeight;
            }
        }

        /// <summary>Will adjust the padding depending on the visibility state of each of the areas and their sizes.</summary>
        private void AdjustPadding()
        {
            // Left and right padding of 1 keep children inside the border. The top padding is the
            // header height, plus 1 when the action area is hidden. The bottom padding is the
            // footer height, or 1 without a footer. With defaults this gives (1, 60, 1, 1).
            Padding = new Padding(1, _HeaderHeight + (!_ShowActionArea ? 1 : 0), 1, _ShowNotificationArea ? NotificationArea.Height : 1);
        }

        /// <summary>Managed the mousedown action for the action item area.</summary>
        /// <param name="e">The arguments associated with this event.</param>
        /// <returns>True when the action area was clicked.</returns>
        private bool ManageMouseDown_Actions(MouseEventArgs e)
        {
            // Action items are not hit-tested while collapsed or with the action area hidden,
            // because RenderHeader draws them only when both are true.
            if ((_IsBodyShown == false) || (_ShowActionArea == false))
                return false;

            var found = false;

            foreach (var item in _Actions)
            {
                // Only a Hover item can become Down, so a press counts only after a mouse move has
                // highlighted the item. Disabled items never reach Hover and so cannot be pressed,
                // and separators are excluded explicitly.
                if ((item.Bounds.Contains((e.Location)) == true) &&
                    (item.ItemType != CollapsableActionType.Separator) &&
                    (e.Button == MouseButtons.Left) &&
                    (item.Status == StrataElementStatus.Hover))
                {
                    item.Status = StrataElementStatus.Down;
                    found = true;
                    Invalidate();
                }
            }

            return found;
        }

        /// <summary>Manages mousedown events for the button.</summary>
        /// <param name="e">The arguments associated with this event.</param>
        /// <returns>True when the button was clicked.</returns>
        private bool ManageMouseDown_Button(MouseEventArgs e)
        {
            bool found = false;

            // The click target is the whole unbuffered header band or just the small button,
            // depending on UseEntireHeaderAsButton. The Hover requirement means a press counts
            // only after a move over the target.
            if ((_UseEntireHeaderAsButton ? HeaderTextAreaUnbuffered : ButtonArea).Contains(e.Location) && (e.Button == MouseButtons.Left) && (_ButtonState == StrataCollapsableButtonState.Hover))
            {
                _ButtonState = StrataCollapsableButtonState.Down;
                found = true;
                Invalidate();
            }

            return found;
        }

        /// <summary>Manages mousemove events for the button.</summary>
        /// <param name="e">The arguments associated with this event.</param>
        /// <returns>True when the button was in hover state.</returns>
        private bool ManageMouseMove_Button(MouseEventArgs e)
        {
            var found = false;

            if ((_UseEntireHeaderAsButton ? HeaderTextAreaUnbuffered : ButtonArea).Contains(e.Location))
            {
                // True is returned only on the Normal to Hover step. When the button is already
                // Hover, this returns false and OnMouseMove goes on to the action items as well.
                if (_ButtonState == StrataCollapsableButtonState.Normal)
                {
                    _ButtonState = StrataCollapsableButtonState.Hover;
                    found = true;
                    Invalidate();
                }
            }
            else
            {
                // Leaving the target clears Hover but leaves Down alone, so a press dragged
                // outside still resolves in ManageMouseUp_Button.
                if (_ButtonState == StrataCollapsableButtonState.Hover)
                {
                    _ButtonState = StrataCollapsableButtonState.Normal;
                    Invalidate();
                }
            }

            return found;
        }

        /// <summary>Managed the mousemove action for the action item area.</summary>
        /// <param name="e">The arguments associated with this event.</param>
        /// <returns>True when the action area was hovered.</returns>
        private bool ManageMouseMove_Actions(MouseEventArgs e)
        {
            if ((_IsBodyShown == false) || (_ShowActionArea == false))
                return false;

            var found = false;
            var invalidate = false;

            foreach (var item in _Actions)
            {
                // Only a Normal, enabled, non-separator item under the pointer becomes Hover.
                // Every other item is reset first, so at most one item is highlighted, and an item
                // already Down keeps its state.
                if ((item.Bounds.Contains((e.Location)) == true) &&
                    (item.ItemType != CollapsableActionType.Separator) &&
                    (item.Enabled == true) &&
                    (item.Status == StrataElementStatus.Normal))
                {
                    _Actions.ResetActionStatesToNormal();
                    item.Status = StrataElementStatus.Hover;
                    Invalidate();
                }
            }

            if (found == false)
            {
                // Second pass: items the pointer has left are dropped from Hover to Normal, with
                // one full repaint when any changed.
                foreach (var item in _Actions)
                {
                    if (((item.Bounds.Contains((e.Location)) == false) &&
                         (item.Status == StrataElementStatus.Hover)) &&
                        (item.ItemType != CollapsableActionType.Separator))
                    {
                        invalidate = true;
                        item.Status = StrataElementStatus.Normal;
                    }
                }

                if (invalidate)
                {
                    Invalidate();
                }
            }

            return found;
        }

        /// <summary>Manages mouseup events for the action items.</summary>
        /// <param name="e">The arguments associated with this event.</param>
        /// <returns>True when the action item area was clicked.</returns>
        private bool ManageMouseUp_Actions(MouseEventArgs e)
        {
            if ((_IsBodyShown == false) || (_ShowActionArea == false))
                return false;

            var found = false;

            foreach (var item in _Actions)
            {
                // A release counts only over an item that is still Down. That item goes back to
                // Hover, so the reset loop in OnMouseUp does not touch it.
                if ((item.Bounds.Contains((e.Location)) == true) && (item.Status == StrataElementStatus.Down))
                {
                    item.Status = StrataElementStatus.Hover;
                    found = true;

                    if (item.ItemType == CollapsableActionType.Checkbox)
                    {
                        // The checkbox is toggled before ActionItemClicked is raised, so handlers
                        // read the new Checked value.
                        item.Checked = !item.Checked;
                    }

                    Invalidate();
                    OnActionItemClicked(item);
                }
            }

            return found;
        }

        /// <summary>Manages mouseup events for the button.</summary>
        /// <param name="e">The arguments associated with this event.</param>
        /// <returns>True when the button was clicked.</returns>
        private bool ManageMouseUp_Button(MouseEventArgs e)
        {
            var found = false;

            if ((_UseEntireHeaderAsButton ? HeaderTextAreaUnbuffered : ButtonArea).Contains(e.Location) && _ButtonState == StrataCollapsableButtonState.Down)
            {
                found = true;
                _ButtonState = StrataCollapsableButtonState.Hover;
                // The toggle goes through the IsBodyShown setter, so Collapsing or Opening can
                // still cancel it; the button is left in Hover either way.
                IsBodyShown = !IsBodyShown;
            }
            else
            {
                // A press released outside the target returns the button to Normal rather than
                // Hover, because the pointer is no longer over it.
                if (_ButtonState == StrataCollapsableButtonState.Down)
                {
                    _ButtonState = StrataCollapsableButtonState.Normal;
                    Invalidate();
                }
            }

            return found;
        }

        /// <summary>Removes all eventhandlers.</summary>
        private void RemoveHandlers()
        {
            // Detaches both the collection handler and the static theme-change handler that
            // OnCreateControl attached.
            _Actions.ActionItemValueChanged -= new CollapsableActionItemCollection.CollapsableActionItemChangedEventHandler(_Actions_ActionItemValueChanged);
            ApplicationTheme.ApplicationThemeChanged -= new EventHandler(ApplicationTheme_ApplicationThemeChanged);
        }

        /// <summary>Will render the action area on the body of the control.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        private void RenderActionArea(Graphics dc)
        {
            // LinearGradientBrush throws for a rectangle with zero width or height, so an empty
            // area is skipped before any brush is built.
            if ((ActionArea.Width <= 0) || (ActionArea.Height <= 0))
            {
                return;
            }

            // The fill uses the theme's header gradient end color at alpha 128 to 200, laid over
            // the header already painted.
            var actionBrush         = new LinearGradientBrush(ActionArea, Color.FromArgb(128, _ap.HeaderGradientEnd), Color.FromArgb(200, _ap.HeaderGradientEnd), LinearGradientMode.Vertical);
            var shadowRectangle     = new Rectangle(
                ActionArea.Left,
                ActionArea.Top,
                ActionArea.Width,
                _ActionShadowHeight);
            // The shadow fades from half-transparent black at the top edge to fully transparent
            // _ActionShadowHeight pixels down.
            var shadowBrush         = new LinearGradientBrush(shadowRectangle, Color.FromArgb(128, Color.Black), Color.FromArgb(0, Color.Black), LinearGradientMode.Vertical);

            dc.FillRectangle(actionBrush, ActionArea);
            dc.FillRectangle(shadowBrush, shadowRectangle);

            // Items are drawn after both fills so they sit on top of the gradient and shadow.
            RenderActionItems(dc);

            shadowBrush.Dispose();
            actionBrush.Dispose();
        }

        /// <summary>Will render an action item that has data within it.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        /// <param name="item">The associated action item on which the rendering is to occur.</param>
        /// <param name="itemImage">The item image to be rendered.</param>
        /// <param name="actionFormat">The format of the action item.</param>
        /// <param name="textSize">The rendered size of the text that will appear.</param>
        /// <param name="imageSize">The size of the image that will be rendered.</param>
        private void RenderActionItem_Single(Graphics dc, CollapsableActionItem item, Image itemImage, StringFormat actionFormat, SizeF textSize, Size imageSize)
        {
            var actionFocusRectangle    = new RectangleF(0, 0, 0, 0);
            var actionRectangle         = new Rectangle(0, 0, 0, 0);
            // One border color serves for the outline, the normal text brush and, at half alpha,
            // the disabled text brush.
            var borderColor             = StrataRenderingBasics.GetColorByBrightness(false, new[] { _ap.HeaderTitleColor, _ap.HeaderLineColor, _ap.HeaderAlternateTitleColor });
            Brush stringBrush;
            var backgroundBrush         = new SolidBrush(StrataRenderingBasics.GetColorByBrightness(true, new[] { _ap.HeaderAlternateGradientBegin, _ap.HeaderAlternateGradientEnd }));
            var hoverBrush              = new SolidBrush(Color.FromArgb(128, StrataRenderingBasics.GetColorByBrightness(false, new[] { _ap.HeaderAlternateGradientBegin, _ap.HeaderAlternateGradientEnd })));
            var borderPen               = new Pen(borderColor);
            int actionItemStart         = 0;
            // Center of the item; the image-plus-text block is centered on it. With bounds left 4
            // and width 66, the center is 4 + 33 = 37.
            var centerPoint             = item.Bounds.Left + (int)Math.Ceiling((double)(item.Bounds.Width / 2));
            GraphicsPath roundRectangle;

            // Left edge of the centered block: with text 40 wide and an image 16 wide, 37 -
            // ceil(56 / 2) = 9.
            actionItemStart = centerPoint - (int)Math.Ceiling((textSize.Width + imageSize.Width) / 2);

            // The block never starts closer than 4 pixels to the item's left edge, even when the
            // text is wider than the item.
            if (actionItemStart < item.Bounds.Left + 4)
            {
                actionItemStart = item.Bounds.Left + 4;
            }

            // The rounded outline is filled according to status, then stroked with the border pen
            // after the image position is worked out.
            roundRectangle = StrataRenderingBasics.CreateRoundedRectangle(item.Bounds, 10);

            switch (item.Status)
            {
                case StrataElementStatus.Hover:
                    {
                        dc.FillPath(hoverBrush, roundRectangle);
                        break;
                    }
                case StrataElementStatus.Down:
                    {
                        dc.FillPath(hoverBrush, roundRectangle);
                        break;
                    }
                default:
                    {
                        dc.FillPath(backgroundBrush, roundRectangle);
                        break;
                    }
            }

            if (itemImage != null)
            {
                float imageTop;

                // The image is centered vertically in the item; a 16-pixel image in 20-pixel
                // bounds starts 2 pixels below the top.
                imageTop = item.Bounds.Top + ((item.Bounds.Height - imageSize.Height) / 2);

                if (_AutoSizeActionItems == true)
                {
                    // With auto-sizing, the text is laid out near-aligned right after the image
                    // instead of centered across the whole item. The caller owns and disposes this
                    // StringFormat, so the change lasts only for this item.
                    actionFormat.Alignment  = StringAlignment.Near;
                }

                // A centered item starts its image at the centered block; Near or Far items start
                // it 4 pixels in from the left.
                int imageLeft = item.Alignment != StringAlignment.Center ? item.Bounds.Left + 4 : actionItemStart;

                actionFocusRectangle = new RectangleF(
                    imageLeft,
                    imageTop,
                    imageSize.Width,
                    imageSize.Height);

                // The text starts 2 pixels right of the image, and its width is the item width
                // minus the image width and 8 pixels of side margins.
                int actionLeft  = (int)actionFocusRectangle.Right + 2;
                int actionTop   = item.Bounds.Top;
                int actionWidth = item.Bounds.Width - (int)actionFocusRectangle.Width - 8;
                int actionHeight= item.Bounds.Height;

                actionRectangle = new Rectangle(
                    actionLeft,
                    actionTop,
                    actionWidth,
                    actionHeight);
            }
            else
            {
                // Without an image, the text is laid out over the whole item bounds using the
                // caller's alignment.
                actionRectangle = item.Bounds;
            }

            dc.DrawPath(borderPen, roundRectangle);
            roundRectangle.Dispose();

            if (itemImage != null)
            {
                if (!item.Enabled)
                {
                    // Disabled items draw a grayscale copy, dithered when DitherImagesOnDisabled
                    // is true.
                    dc.DrawImage(StrataRenderingBasics.ImageToGrayscale(itemImage, _DitherImagesOnDisabled), actionFocusRectangle.Left, actionFocusRectangle.Top, actionFocusRectangle.Width, actionFocusRectangle.Height);
                }
                else
                {
                    dc.DrawImage(itemImage, actionFocusRectangle.Left, actionFocusRectangle.Top, actionFocusRectangle.Width, actionFocusRectangle.Height);
                }
            }

            switch (item.Status)
            {
                case StrataElementStatus.Hover:
                    {
                        // Hover and Down take their text color from the title colors, with Down
                        // drawn at half alpha; otherwise the border color is used, halved for
                        // disabled items.
                        stringBrush = new SolidBrush(StrataRenderingBasics.GetColorByBrightness(true, new[] { _ap.HeaderAlternateTitleColor, _ap.HeaderTitleColor }));
                        break;
                    }
                case StrataElementStatus.Down:
                    {
                        stringBrush = new SolidBrush(Color.FromArgb(128, StrataRenderingBasics.GetColorByBrightness(true, new[] { _ap.HeaderAlternateTitleColor, _ap.HeaderTitleColor })));
                        break;
                    }
                default:
                    {
                        if (item.Enabled)
                        {
                            stringBrush = new SolidBrush(borderColor);
                        }
                        else
                        {
                            stringBrush = new SolidBrush(Color.FromArgb(128, borderColor));
                        }

                        break;
                    }
            }

            if ((itemImage != null) && !_AutoSizeActionItems && (item.Alignment == StringAlignment.Center))
            {
                // A fixed-width centered item with an image also switches the text to near
                // alignment, so the text follows the image rather than being centered over it.
                actionFormat.Alignment  = StringAlignment.Near;
            }

            dc.DrawString(item.Text, _ActionFont, stringBrush, actionRectangle, actionFormat);

            borderPen.Dispose();
            backgroundBrush.Dispose();
            hoverBrush.Dispose();
            stringBrush.Dispose();
        }

        /// <summary>Will render an action item as a button type using the information provided.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        /// <param name="item">The action item to render.</param>
        /// <param name="startingLeft">The empty space that needs to be respected in order to ensure original rendering is not disturbed.</param>
        private void RenderActionItem_Button(Graphics dc, CollapsableActionItem item, int startingLeft)
        {
            int itemWidth;
            SizeF size;
            Image itemImage;
            var format  = new StringFormat(StringFormatFlags.NoWrap);
            Rectangle itemContainer;

            // Items fill the action area height minus the shadow and insets: with ActionAreaHeight
            // 30 they start 6 pixels below its top and are 30 - 2 - 4 - 2 - 2 = 20 tall.
            itemContainer = new Rectangle(
                ActionArea.Left,
                ActionArea.Top + BUFFER + _ActionShadowHeight,
                ActionArea.Width,
                ActionArea.Height - BUFFER - _ActionShadowHeight - BUFFER - BUFFER);
            itemImage = null;
            format.LineAlignment = StringAlignment.Center;
            // Auto-sized items always center their text; fixed-width items use the item's own
            // alignment.
            format.Alignment     = _AutoSizeActionItems ? StringAlignment.Center : item.Alignment;
            // The layout size for measuring comes from the bounds the item received in the
            // previous paint, since Bounds is reassigned only further down.
            size                 = dc.MeasureString(item.Text, _ActionFont, new Size(item.Bounds.Width, item.Bounds.Height), format);
            // With auto-sizing, the width is the measured text rounded up; otherwise it is the
            // fixed ActionItemWidth.
            itemWidth            = _AutoSizeActionItems ? (int)Math.Ceiling(size.Width) : _ActionItemWidth;

            if (_SmallImageList != null)
            {
                // ImageKey is tried first; ImageIndex is used only when the key is empty or
                // missing, and an out-of-range index leaves the item without an image.
                if ((item.ImageIndex >= 0) || (String.IsNullOrEmpty(item.ImageKey) == false))
                {
                    if ((String.IsNullOrEmpty(item.ImageKey) == false) && _SmallImageList.Images.ContainsKey(item.ImageKey))
                    {
                        itemImage       = _SmallImageList.Images[item.ImageKey];
                    }

                    if ((itemImage == null) && (item.ImageIndex >= 0) && (_SmallImageList.Images.Count - 1 >= item.ImageIndex))
                    {
                        itemImage       = _SmallImageList.Images[item.ImageIndex];
                    }
                }
            }

            // Room is made for the list's image size plus a 2-pixel gap; the list's ImageSize is
            // used instead of the image's own size.
            if (itemImage != null)
                itemWidth  += _SmallImageList.ImageSize.Width + 2;

            // The bounds stored here serve for hit testing until the next paint. Text 40 wide with
            // a 16-pixel image gives 40 + 18 + 8 = 66 pixels.
            item.Bounds = new Rectangle(startingLeft, itemContainer.Top, itemWidth + 8, itemContainer.Height);

            // Without an image, a 1 by 1 size is passed, so the centering math adds only one
            // pixel.
            RenderActionItem_Single(dc, item, itemImage, format, size, itemImage != null ? _SmallImageList.ImageSize : new Size(1, 1));

            format.Dispose();
        }

        private void RenderActionItem_Checkbox(Graphics dc, CollapsableActionItem item, int startingLeft)
        {
            int itemWidth;
            SizeF size;
            Bitmap itemImage;
            var format      = new StringFormat(StringFormatFlags.NoWrap);
            Rectangle itemContainer;

            itemContainer   = new Rectangle(
                ActionArea.Left,
                ActionArea.Top + BUFFER + _ActionShadowHeight,
                ActionArea.Width,
                ActionArea.Height - BUFFER - _ActionShadowHeight - BUFFER - BUFFER);
            itemImage = null;

            format.LineAlignment = StringAlignment.Center;
            format.Alignment     = _AutoSizeActionItems ? StringAlignment.Center : item.Alignment;
            size                 = dc.MeasureString(item.Text, _ActionFont, new Size(item.Bounds.Width, item.Bounds.Height), format);
            // Sizing matches RenderActionItem_Button; the checkbox glyph takes the place of the
            // list image.
            itemWidth            = _AutoSizeActionItems ? (int)Math.Ceiling(size.Width) : _ActionItemWidth;

            // A new bitmap is made each paint; it is passed on for drawing and disposed after.
            itemImage = new Bitmap(StrataRenderingBasics.CheckBoxSize.Width, StrataRenderingBasics.CheckBoxSize.Height);
            var graphics = Graphics.FromImage(itemImage);

            if (item.Checked)
            {
                // The glyph reflects the item's Checked value at paint time; ManageMouseUp_Actions
                // flips that value on each completed click.
                StrataRenderingBasics.DrawCheckBox(graphics, new Point(0, 0), StrataCheckBoxSupportType.TwoState, StrataCheckedState.Checked);
            }
            else
            {
                StrataRenderingBasics.DrawCheckBox(graphics, new Point(0, 0), StrataCheckBoxSupportType.TwoState, StrataCheckedState.Unchecked);
            }

            graphics.Dispose();

            if (itemImage != null)
                itemWidth  += StrataRenderingBasics.CheckBoxSize.Width + 2;

            item.Bounds = new Rectangle(startingLeft, itemContainer.Top, itemWidth + 8, itemContainer.Height);

            RenderActionItem_Single(dc, item, itemImage, format, size, StrataRenderingBasics.CheckBoxSize);

            itemImage.Dispose();
            format.Dispose();
        }

        private void RenderActionItem_Separator(Graphics dc, CollapsableActionItem item, int startingLeft)
        {
            var actionRectangle = new Rectangle(
                ActionArea.Left,
                ActionArea.Top + BUFFER + _ActionShadowHeight,
                ActionArea.Width,
                (ActionArea.Height - BUFFER - _ActionShadowHeight - BUFFER - BUFFER));
            var linePen = new Pen(StrataRenderingBasics.GetColorByBrightness(false, new[] { _ap.HeaderTitleColor, _ap.HeaderLineColor, _ap.HeaderAlternateTitleColor }));
            
            // A separator takes 3 pixels, starting 2 pixels after the running left edge, with a
            // single vertical line at its left. Its bounds still move the next item along.
            item.Bounds = new Rectangle(startingLeft + 2, actionRectangle.Top, 3, actionRectangle.Height);

            dc.DrawLine(linePen, item.Bounds.Left, item.Bounds.Top, item.Bounds.Left, item.Bounds.Bottom);

            linePen.Dispose();
        }

        /// <summary>Will render the action items on the body.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        private void RenderActionItems(Graphics dc)
        {
            // The graphics state is saved so the high-quality smoothing used for the rounded item
            // outlines does not affect what is drawn afterwards.
            var gs = dc.Save();
            // Items are laid out left to right, starting 4 pixels in from the action area's left
            // edge.
            int startingLeft = ActionArea.Left + BUFFER + BUFFER;

            dc.SmoothingMode = SmoothingMode.HighQuality;

            foreach (var actionItem in _Actions)
            {
                if (!actionItem.Visible)
                {
                    // Hidden items get empty bounds so mouse hit tests and region invalidation
                    // miss them, and they take up no space in the row.
                    actionItem.Bounds = new Rectangle(0, 0, 0, 0);
                    continue;
                }

                switch (actionItem.ItemType)
                {
                    case CollapsableActionType.Separator:
                        {
                            RenderActionItem_Separator(dc, actionItem, startingLeft);
                            break;
                        }
                    case CollapsableActionType.Checkbox:
                        {
                            RenderActionItem_Checkbox(dc, actionItem, startingLeft);
                            break;
                        }
                    default:
                        {
                            RenderActionItem_Button(dc, actionItem, startingLeft);
                            break;
                        }
                }

                // Each item's new bounds set where the next one begins, 4 pixels further on; an
                // item 66 wide starting at 4 makes the next start at 74.
                startingLeft = actionItem.Bounds.Right + (BUFFER + BUFFER);
            }

            dc.Restore(gs);
        }

        /// <summary>Will render the border that surrounds the container.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        private void RenderBorder(Graphics dc)
        {
            var borderPen = new Pen(_ap.BorderColor);
            // Width and Height minus 1 keep the one-pixel outline inside the client area, matching
            // the 1-pixel side padding.
            dc.DrawRectangle(borderPen, new Rectangle(0, 0, Width - 1, Height - 1));
            borderPen.Dispose();
        }

        /// <summary>Will render the button on the container.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        private void RenderButton(Graphics dc)
        {
            // An expanded body shows an Up arrow and a collapsed body a Down arrow;
            // InvertCollapseArrowDirection swaps the drawing only.
            StrataRenderingBasics.DrawCollapsableButton(
                dc, 
                ButtonArea, 
                _ButtonState, 
                _IsBodyShown ? (_InvertCollapseArrowDirection ? StrataCollapsableButtonDirection.Down : StrataCollapsableButtonDirection.Up) : (_InvertCollapseArrowDirection ? StrataCollapsableButtonDirection.Up : StrataCollapsableButtonDirection.Down), 
                new Size(9, 5));
        }

        /// <summary>Will render the header on the container.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        private void RenderHeader(Graphics dc)
        {
            // Checked for the same reason as in RenderActionArea: the gradient brush below cannot
            // be built on an empty rectangle.
            if (HeaderArea.Width <= 0 || HeaderArea.Height <= 0)
            {
                return;
            }

            var backgroundBrush = new LinearGradientBrush(HeaderArea, _ap.HeaderAlternateGradientBegin, _ap.HeaderAlternateGradientEnd, _ap.HeaderAlternateGradientDirection);
            var textBrush       = new SolidBrush(_ap.HeaderAlternateTitleColor);
            var format          = new StringFormat(StringFormatFlags.NoWrap);
            // The separator under the text band is 2 pixels thick above an action area and 1 pixel
            // otherwise.
            var linePen         = new Pen(_ap.HeaderAlternateLineColor, _ShowActionArea ? BUFFER : 1);

            dc.FillRectangle(backgroundBrush, HeaderArea);

            format.Alignment      = StringAlignment.Near;
            format.LineAlignment  = StringAlignment.Center;
            format.Trimming       = StringTrimming.Word;

            // The glass overlay covers only the text band, not the action area below it.
            using (var image = ApplicationTheme.RenderGlassOverlay(HeaderTextAreaUnbuffered))
            {
                dc.DrawImage(image, 0, 0, HeaderTextAreaUnbuffered.Width, HeaderTextAreaUnbuffered.Height);
            }

            if (_HeaderImage != null)
            {
                // Vertical centering uses integer division before the ceiling, so an odd
                // difference rounds down.
                var imageTop = (int)Math.Ceiling((double)((HeaderTextAreaUnbuffered.Height - _HeaderImage.Height) / 2));

                dc.DrawImage(_HeaderImage, 
                    2 + _HeaderImageOffset.X,
                    imageTop + _HeaderImageOffset.Y, 
                    _HeaderImage.Width,
                    _HeaderImage.Height);
            }

            dc.DrawLine(linePen,
                0,
                HeaderTextAreaUnbuffered.Bottom,
                Width,
                HeaderTextAreaUnbuffered.Bottom);

            // The header text uses the buffered band, so it starts after the header image and
            // stays clear of the image's X offset.
            dc.DrawString(_HeaderText, _HeaderFont, textBrush, HeaderTextArea, format);

            /* If we have a header detail text that isn't empty, then we need to try to show it.
             * but only if the size will allow it to show.  A separate rectangle is used for the
             * detail text.
             */
            if (!String.IsNullOrEmpty(_HeaderDetailText))
            {
                // The detail text starts 4 pixels after the measured header text and takes the
                // rest of the width; it is skipped when the header text leaves no room.
                var size = dc.MeasureString(_HeaderText, _HeaderFont, HeaderTextArea.Width, format);
                var detailTextArea = new Rectangle(
                    HeaderTextArea.Left + (int)size.Width + BUFFER + BUFFER,
                    HeaderTextArea.Top,
                    HeaderTextArea.Width - (int)size.Width - BUFFER - BUFFER,
                    HeaderTextArea.Height);

                if (detailTextArea.Width > 0 && detailTextArea.Height > 0)
                {
                    dc.DrawString(_HeaderDetailText, _HeaderDetailFont, textBrush, detailTextArea, format);
                }
            }

            // The action row is drawn only when expanded, because collapsing cuts the control to
            // the text band plus footer, which excludes the action area.
            if (_IsBodyShown && _ShowActionArea)
            {
                RenderActionArea(dc);
            }

            linePen.Dispose();
            textBrush.Dispose();
            format.Dispose();
            backgroundBrush.Dispose();
        }

        /// <summary>Will render the notification area.</summary>
        /// <param name="dc">The device context on which the rendering is to occur.</param>
        private void RenderNotificationArea(Graphics dc)
        {
            var area        = NotificationArea;
            Rectangle textArea;
            var format      = new StringFormat();
            var textBrush   = new SolidBrush(_NotificationTextColor);
            var bgBrush     = new SolidBrush(_NotificationBackColor);
            var borderPen   = new Pen(_ap.BorderColor);

            format.Alignment    = StringAlignment.Near;
            format.LineAlignment= StringAlignment.Center;
            format.Trimming     = StringTrimming.EllipsisWord;

            // The text sits right of the optional image and is inset by BUFFER from the top of the
            // footer.
            textArea = new Rectangle(
                BUFFER + (_NotificationImage == null ? 0 : _NotificationImage.Width + BUFFER),
                BUFFER + area.Top,
                area.Width - (_NotificationImage == null ? 0 : _NotificationImage.Width + BUFFER),
                area.Height - BUFFER);

            dc.FillRectangle(bgBrush, area);
            
            // The top separator line is drawn only when expanded; collapsed, the footer sits
            // directly under the header.
            if (_IsBodyShown)
            {
                dc.DrawLine(borderPen, area.Left, area.Top, area.Right, area.Top);
            }

            dc.DrawString(_NotificationText, _NotificationFont, textBrush, textArea, format);

            if (_NotificationImage != null)
            {
                int top;

                switch (_NotificationImageAlignment)
                {
                    case StrataVerticalAlignment.Center:
                        {
                            // Center puts the image in the middle of the footer, Bottom puts it
                            // BUFFER above the bottom edge, and Top puts it BUFFER below the text
                            // rectangle's top, which is 4 pixels into the footer.
                            top = area.Top + (int)Math.Ceiling((double)(area.Height - _NotificationImage.Height) / 2);
                            break;
                        }
                    case StrataVerticalAlignment.Bottom:
                        {
                            top = area.Bottom - _NotificationImage.Height - BUFFER;
                            break;
                        }
                    default: // Top
                        {
                            top = textArea.Top + BUFFER;
                            break;
                        }
                }

                dc.DrawImage(_NotificationImage, BUFFER, top, _NotificationImage.Width, _NotificationImage.Height);
            }

            borderPen.Dispose();
            format.Dispose();
            textBrush.Dispose();
            bgBrush.Dispose();
        }

        /// <summary>Will restore visibility state the container had prior to collapse.</summary>
        private void RestoreControlsVisibilityState()
        {
            foreach (var control in _ControlVisibilitySavedStates)
            {
                // Each child gets back the visibility it had when it was hidden at collapse.
                control.Key.Visible = control.Value;
            }

            // The list is cleared so a later collapse starts from fresh states.
            _ControlVisibilitySavedStates.Clear();
        }

        /// <summary>Will save the visibility state of the controls within this container, then hide all child
        /// controls in order to prevent rendering from occurring.</summary>
        private void SaveControlVisibilityStatesAndHide()
        {
            // Clearing first stops Add from meeting keys left from an earlier collapse.
            _ControlVisibilitySavedStates.Clear();

            foreach (Control c in Controls)
            {
                _ControlVisibilitySavedStates.Add(c, c.Visible);
                // Every direct child is hidden, so nothing draws over the collapsed header or
                // footer, even where a child's bounds reach into them.
                c.Visible = false;
            }
        }
        #endregion

        #region Overriden Methods
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                    // Any exception from unhooking is swallowed so base.Dispose still runs.
                    RemoveHandlers();
                }
                catch (Exception)
                {}
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Raised only by ManageMouseUp_Actions, after a checkbox item's Checked value has been
        /// flipped.
        /// </summary>
        protected virtual void OnActionItemClicked(CollapsableActionItem item)
        {
            if (ActionItemClicked != null)
            {
                ActionItemClicked(this, new CollapsableActionItemClickedEventArgs(item));
            }
        }

        protected virtual void OnCollapsed()
        {
            // Runs after the control has been resized, so children are hidden once the collapsed
            // size is in place; their visibility is stored first for OnOpened.
            SaveControlVisibilityStatesAndHide();

            if (Collapsed != null)
            {
                Collapsed(this, System.EventArgs.Empty);
            }
        }

        protected virtual bool OnCollapsing()
        {
            // Returns true when no handler is attached, or when none set Cancel; false stops the
            // IsBodyShown setter before any state changes.
            var e = new CancelEventArgs();

            if (Collapsing != null)
            {
                Collapsing(this, e);
            }

            return !e.Cancel;
        }

        protected override void OnCreateControl()
        {
            base.OnCreateControl();

            // Handlers are attached here instead of in the constructor, together with the theme
            // subscription that RemoveHandlers undoes on dispose.
            AddHandlers();
            _ap = ApplicationTheme.ThemeProperties;
            ApplicationTheme.ApplicationThemeChanged += ApplicationTheme_ApplicationThemeChanged;

            if (_ap == null)
            {
                _ap = new CoolBreezeTheme();
            }

            AdjustPadding();
            // The creation-time size becomes the restore size, because
            // AdjustControlDimensionsToBodyState would otherwise restore an empty size when
            // opening a control that started collapsed.
            _PreCollapseSize = Size;
            _IsLoaded = true;

            // Applies an IsBodyShown value of false set before creation, now that _IsLoaded
            // permits resizing.
            AdjustControlDimensionsToBodyState();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            // The button takes priority; action items are checked only when the press did not land
            // on a hovered button.
            if (!ManageMouseDown_Button(e))
            {
                ManageMouseDown_Actions(e);
            }
        }

        protected override void OnMouseLeave(System.EventArgs e)
        {
            base.OnMouseLeave(e);

            // Leaving the control clears every hover and press, so nothing stays highlighted once
            // the pointer has gone.
            if (_ButtonState != StrataCollapsableButtonState.Normal)
            {
                _ButtonState = StrataCollapsableButtonState.Normal;
            }

            _Actions.ResetActionStatesToNormal();

            Invalidate();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            
            // Action items are checked unless the button has just become Hover on this move.
            if (!ManageMouseMove_Button(e))
            {
                ManageMouseMove_Actions(e);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);

            // Same priority as OnMouseDown: when the release toggled the body, the action items
            // are not tested.
            if (!ManageMouseUp_Button(e))
            {
                ManageMouseUp_Actions(e);
            }

            // Always reset states of any actions that are in pressed state.
            foreach (var item in _Actions)
            {
                // Items that ManageMouseUp_Actions moved to Hover are no longer Down, so this
                // catches only presses released somewhere else, and it repaints just their bounds.
                if (item.Status == StrataElementStatus.Down)
                {
                    item.Status = StrataElementStatus.Normal;
                    Invalidate(StrataRenderingBasics.CreateInvalidationRegion(item.Bounds));
                }
            }
        }

        protected virtual void OnOpened()
        {
            RestoreControlsVisibilityState();

            if (Opened != null)
            {
                Opened(this, System.EventArgs.Empty);
            }
        }

        protected virtual bool OnOpening()
        {
            var e = new CancelEventArgs();

            if (Opening != null)
            {
                Opening(this, e);
            }

            return !e.Cancel;
        }

        /// <summary>
        /// Left empty because OnStrataPaint clears the whole surface with the theme background
        /// itself.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
        }

        protected override void OnResize(System.EventArgs e)
        {
            // Padding is recomputed on every resize because the footer height depends on the
            // wrapped width of the notification text.
            base.OnResize(e);

            AdjustPadding();
            Invalidate();
        }

        protected override void OnStrataPaint(PaintEventArgs e)
        {
            // The text rendering hint is set before the size check, so it applies to every drawing
            // call in this pass.
            e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit;
            if ((Width <= 0) || (Height <= 0))
            {
                return;
            }

            // Paint order matters: background, header (including the action row), the button over
            // the header, the footer, and the border last, so it frames everything.
            e.Graphics.Clear(_ap.SolidBackground);

            RenderHeader(e.Graphics);
            RenderButton(e.Graphics);

            if (_ShowNotificationArea)
                RenderNotificationArea(e.Graphics);

            RenderBorder(e.Graphics);
        }

        /// <summary>
        /// Signature of ActionItemClicked; the event args carry the clicked CollapsableActionItem.
        /// </summary>
        public delegate void ActionItemClickedHandler(object sender, CollapsableActionItemClickedEventArgs e);
        #endregion

        #region Reset
        /// <summary>
        /// The Reset* and ShouldSerialize* pairs follow the Windows Forms designer convention:
        /// Reset restores a default from the property grid, and ShouldSerialize decides whether a
        /// value is written to designer code.
        /// </summary>
        private void ResetActionFont()
        {
            _ActionFont = new Font("Segoe UI", 9.0f, FontStyle.Regular, GraphicsUnit.Point);
            Invalidate();
        }

        private void ResetHeaderFont()
        {
            _HeaderFont = new Font("Segoe UI", 12.0f, FontStyle.Bold, GraphicsUnit.Point);
            Invalidate();
        }

        private void ResetHeaderImage()
        {
            _HeaderImage = null;
            Invalidate();
        }

        private void ResetHeaderImageOffset()
        {
            _HeaderImageOffset = new Point(0, 0);
            Invalidate();
        }

        private void ResetNotificationBackColor()
        {
            _NotificationBackColor = Color.FromArgb(255, 255, 255, 200);
            Invalidate();
        }

        private void ResetNotificationFont()
        {
            _NotificationFont = new Font("Segoe UI", 8.0f, FontStyle.Regular, GraphicsUnit.Point);
            Invalidate();
        }

        private void ResetNotificationImage()
        {
            _NotificationImage = null;
            Invalidate();
        }

        private void ResetNotificationTextColor()
        {
            _NotificationTextColor = Color.Black;
        }

        private void ResetSmallImageList()
        {
            _SmallImageList = null;
            Invalidate();
        }
        #endregion

        #region Should Serializes
        private bool ShouldSerializeActionFont()
        {
            // Fonts are compared by value with a freshly built default, so only a font that
            // differs in family, size, style or unit is serialized.
            return !_ActionFont.Equals(new Font("Segoe UI", 9.0f, FontStyle.Regular, GraphicsUnit.Point));
        }

        private bool ShouldSerializeHeaderDetailFont()
        {
            return !_HeaderDetailFont.Equals(new Font("Segoe UI", 8.0f, FontStyle.Regular, GraphicsUnit.Point));
        }

        private bool ShouldSerializeHeaderFont()
        {
            return !_HeaderFont.Equals(new Font("Segoe UI", 12.0f, FontStyle.Bold, GraphicsUnit.Point));
        }

        private bool ShouldSerializeHeaderImage()
        {
            return _HeaderImage != null;
        }

        private bool ShouldSerializeHeaderImageOffset()
        {
            return _HeaderImageOffset != new Point(0, 0);
        }

        private bool ShouldSerializeNotificationBackColor()
        {
            // The default back color has to match both the field initializer and
            // ResetNotificationBackColor for this check to hold.
            return _NotificationBackColor != Color.FromArgb(255, 255, 255, 200);
        }

        private bool ShouldSerializeNotificationFont()
        {
            return !_NotificationFont.Equals(new Font("Segoe UI", 8.0f, FontStyle.Regular, GraphicsUnit.Point));
        }

        private bool ShouldSerializeNotificationTextColor()
        {
            return _NotificationTextColor != Color.Black;
        }

        private bool ShouldSerializeNotificationImage()
        {
            return _NotificationImage != null;
        }

        private bool ShouldSerializeSmallImageList()
        {
            return _SmallImageList != null;
        }
        #endregion
    }
}
