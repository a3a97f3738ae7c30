using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading;
using System.Windows.Forms;
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Rendering;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Windows.Forms.EventArgs;
using Timer = System.Threading.Timer;

namespace VelmeNex.StrataFrame.UI.Windows.Forms;

#region Controller Class

/// <summary>
/// Hit testing depends on painting. Check box, radio and link rectangles exist only after a row has
/// been drawn, so a row that was never painted cannot be clicked through its embedded controls. The
/// two scroll bars are child controls laid over the owner-drawn surface.
/// </summary>
[ToolboxBitmap(
    typeof(VelmeNex.StrataFrame.UI.Icons.IconFinder),
    "StrataListView.bmp"
)]
[ToolboxItem(
    true
)]
public class StrataListView : StrataUserControlBase
{
    #region Members

    private const int BUFFER = 2;

    /// <summary>
    /// Category names group the public properties and events of this control under separate
    /// headings in the designer's property grid.
    /// </summary>
    private const string LV_APPEAR = "StrataFrame: Appearance";
    private const string LV_BEHAVIOR = "StrataFrame: Behavior";
    private const string LV_EMBEDDED = "StrataFrame: Embedded Options";
    private const string LV_EVENTS = "StrataFrame: Events";
    private const string LV_FONTS = "StrataFrame: Fonts";
    private const string LV_THEME = "StrataFrame: Theme";

    private bool _AllowCheckedRadioGroupToBeUncheckedByMouse = false;

    private bool _GridLineHorizontal;
    
    /// <summary>
    /// Pixels added to the footer text's left edge and also subtracted from the footer's measured
    /// width, so a larger offset both indents the footer and narrows it.
    /// </summary>
    private int _FooterXOffset = 0;
    
    private bool _ForceFocusOnMouseEnter = false;
    
    private StrataSortDirection _GroupAutoSortDirection = StrataSortDirection.Ascending;

    private bool _GroupCollapseButtonHideBackOnNormalStates = false;

    private StrataListGroupRenderStyle _GroupRenderStyle = StrataListGroupRenderStyle.LineBelow;

    /// <summary>
    /// Re-entrancy guard for UpdateItemBounds. It is true only while the item collection is
    /// computing bounds, so a nested call made during that pass returns at once.
    /// </summary>
    private bool _IsInUpdateBounds = false;
    
    /// <summary>
    /// Modifier state captured in OnKeyDown and cleared in OnKeyUp. Mouse selection reads these
    /// flags rather than the live keyboard, so Ctrl and Shift clicks work only after the key press
    /// reached this control while it had focus.
    /// </summary>
    private bool _IsCtrlDown = false;
    
    private bool _IsShiftDown = false;
    
    /// <summary>
    /// Set by BeginUpdate and cleared by EndUpdate. While it is set, painting returns early and the
    /// add, change and remove handlers ignore item events, so a batch of changes costs a single
    /// layout at the end.
    /// </summary>
    private bool _IsInUpdate = false;
    
    /// <summary>
    /// True from a mouse down on a column's resize grip until the next mouse up. In between, every
    /// mouse move resizes that column and skips all hover handling.
    /// </summary>
    private bool _IsMouseDownColumnResizing = false;
    
    /// <summary>
    /// Set when a double click lands on a row, so that ManageMouseUp swallows the one mouse up that
    /// follows instead of treating it as a second selection click.
    /// </summary>
    private bool _IsMouseUpHandled = false;
    
    /// <summary>
    /// Drag state for a column resize: the column being dragged, the mouse X at the press, and the
    /// column's width at the press. The new width is the start width plus the distance the mouse
    /// has moved.
    /// </summary>
    private StrataListViewColumn _MouseMoveColumn;
    
    private int _MouseMoveColumnStart = 0;
    
    private int _MouseMoveColumnWidth = 0;
    
    /// <summary>
    /// Makes the layout pass in OnVisibleChanged run only the first time the control becomes
    /// visible.
    /// </summary>
    private bool _OnVisibleChangeHandled = false;
    
    /// <summary>
    /// When true, OnSelectedItemChanged starts the timer below instead of raising the event. The
    /// selection is painted at once and the event follows after _SelectionDelayTimeout
    /// milliseconds.
    /// </summary>
    private bool _SelectionDelay = false;
    
    /// <summary>
    /// One-shot timer for the delayed selection event. It is replaced on every new selection and
    /// disposed and set to null by its callback once it has fired.
    /// </summary>
    private Timer _SelectionDelayThread;
    
    private bool _ShowDistinctGroupingsOnSelection = false;
    
    private ImageList _SmallImageList;
    
    /// <summary>
    /// Index of the column whose left edge starts the footer text. The footer background still
    /// spans every column from column 0.
    /// </summary>
    private int _StartFooterAtColumnIndex = 0;
    
    private bool _SupportMultiSelect = false;
    
    /// <summary>
    /// Set when EndUpdate runs before the window handle exists. OnHandleCreated then performs the
    /// layout and scroll update that EndUpdate skipped.
    /// </summary>
    private bool _UpdateOnHandleCreation = false;

    /// <summary>
    /// The _Draw fields hold the colors and gradient actually used for the current paint.
    /// SetThemeProperties copies them from the public properties on each paint and then may
    /// override them from the theme.
    /// </summary>
    private Color _DrawBackgroundColorBegin;

    private Color _DrawBackgroundColorEnd;

    private LinearGradientMode _DrawBackgroundGradientDirection;

    private Color _DrawBorderColor;

    /// <summary>
    /// Active theme colors. When the application theme supplies none, the constructor and the
    /// theme-change handler fall back to a CoolBreezeTheme instance, so rendering never reads a
    /// null theme.
    /// </summary>
    private ApplicationThemeProperties _ap = ApplicationTheme.ThemeProperties;

    private bool _AllowColumnResize = true;
    private bool _AutoSizeFooterText = true;
    private Color _BackgroundColorBegin = Color.White;
    private Color _BackgroundColorEnd = Color.WhiteSmoke;
    private Color _BorderColor = Color.Black;
    private LinearGradientMode _BackgroundGradientDirection = LinearGradientMode.ForwardDiagonal;
    /// <summary>
    /// The same column collection is handed to _Items in the constructor, so items and subitems
    /// resolve their Column and bounds against these columns.
    /// </summary>
    private StrataListViewColumnCollection _Columns = new();
    private bool _ColumnsClickable = true;
    private int _ColumnHeight = 24;
    private Font _ColumnFont = new("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point);
    private StrataListViewFontItemCollection _CustomFonts = new();
    private int _GridLineOpacity = 128;
    private StrataListViewGroupCollection _Groups = new();
    private Font _FooterFont = new("Segoe UI", 8, FontStyle.Regular, GraphicsUnit.Point);
    private bool _GroupAutoSort = true;
    private Size _GroupCollapseButtonArrowSize = new(width: 7, height: 4);
    private Size _GroupCollapseButtonSize = new(width: 13, height: 13);
    private StrataListGroupCollapseButtonLocation _GroupCollapseButtonLocation = StrataListGroupCollapseButtonLocation.Left;
    private StrataListGroupCollapseType _GroupCollapseSupport = StrataListGroupCollapseType.CollapsableButton;
    private string _GroupDefaultText = "Default";
    private Font _GroupFont = new("Segoe UI", 9, FontStyle.Bold, GraphicsUnit.Point);
    private int _GroupHeight = 20;
    private Font _HeaderFont = new("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Point);
    private HScrollBar _HScroll = new();
    private int _ItemFooterHeight = 36;
    private int _ItemFooterTextOpacity = 200;
    private int _ItemHeaderHeight = 24;
    private bool _ItemHeaderIsStationary = true;
    private int _ItemHeight = 20;
    private StrataListViewItemCollection _Items = new();
    private Color _LinkColor = Color.Blue;
    private string _NoListItemsMessage = "No list items available.";
    private Color _NoListItemsMessageColor = Color.Black;
    private int _ProgressBarMaxHeight = 14;
    /// <summary>
    /// Alpha, from 0 to 255, of the selected-row fill. Values of 50 or less also keep the normal
    /// text color on selected rows instead of the theme's highlight text color.
    /// </summary>
    private int _RowSelectionOpacity = 255;
    /// <summary>
    /// Milliseconds before a delayed selection event is raised. The property setter accepts only
    /// values from 100 to 3000.
    /// </summary>
    private int _SelectionDelayTimeout = 500;
    private bool _ShowBorder = true;
    private bool _ShowGroups = true;
    private bool _ShowHeader = true;
    private bool _ShowNoListItemsMessage = true;
    private Font _TextFont = new("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point);
    private ApplicationThemeSupport _ThemeSupport = ApplicationThemeSupport.Full;
    /// <summary>
    /// Created as ListVScrollBar so that a click on the bar does not select it and the list keeps
    /// the focus.
    /// </summary>
    private VScrollBar _VScroll = new ListVScrollBar();

    #endregion

    /// <summary>
    /// The list's vertical scroll bar, which a click does not select, as a Windows scroll bar
    /// without a tab stop: a selected child would keep the focus from the list for good.
    /// </summary>
    private class ListVScrollBar : VScrollBar
    {
        /// <summary>
        /// Turning off the Selectable style keeps a mouse click on the bar from moving focus to it.
        /// </summary>
        public ListVScrollBar() => SetStyle(ControlStyles.Selectable, false);
    }

    /// <summary>
    /// Both bars start visible on purpose. SetScrollValues reports a change only when it flips a
    /// bar's visibility, so starting visible lets it hide a bar that an empty list does not need
    /// and reposition the other.
    /// </summary>
    public StrataListView()
    {
        _VScroll.Visible = true;
        _HScroll.Visible = true;

        PositionScrollBar();

        // The column height is pushed into the column collection, which uses it for the header
        // bounds. The items get the same columns so cell layout follows column widths and
        // scrolling.
        _Columns.ColumnHeight = _ColumnHeight;
        _Items.Columns = _Columns;

        // Fallback for a missing application theme, so _ap is never null when rendering.
        if (_ap == null)
        {
            _ap = new CoolBreezeTheme();
        }

        Controls.Add(_VScroll);
        Controls.Add(_HScroll);

        SetScrollValues();
        // AddHandlers wires only the collection and scroll bar events. The application theme event
        // is subscribed later, in OnCreateControl.
        AddHandlers();

        // Selectable lets the list take focus for keyboard input. StandardClick and
        // StandardDoubleClick enable the click events. ResizeRedraw repaints the whole control on
        // every size change.
        SetStyle(ControlStyles.Selectable, true);
        SetStyle(ControlStyles.StandardClick, true);
        SetStyle(ControlStyles.StandardDoubleClick, true);
        SetStyle(ControlStyles.ResizeRedraw, true);
    }

    #region Events

    #region Delegates

    /// <summary>
    /// Unlike the framework pattern, the two item delegates below pass only the event arguments and
    /// no sender.
    /// </summary>
    public delegate void ColumnClickedEventHandler(object sender, ListColumnClickedEventArgs e);

    public delegate void ListItemCheckedChangedHandler(ListItemCheckedEventArgs e);

    public delegate void ListItemLinkClickedHandler(ListItemLinkClickedEventArgs e);

    #endregion

    [Category(LV_EVENTS)]
    public event ColumnClickedEventHandler ColumnClicked;

    [Category(LV_EVENTS)]
    [Description("Raised when the checked state of an item changes via user interaction.")]
    public event ListItemCheckedChangedHandler ListItemCheckedChanged;

    [Category(LV_EVENTS)]
    [Description("Raised when the checked state of a radio button is changed.")]
    public event ListItemCheckedChangedHandler ListItemRadioChanged;

    [Category(LV_EVENTS)]
    [Description("Raised when an embedded link item is clicked.")]
    public event ListItemLinkClickedHandler ListItemLinkClicked;

    [Category(LV_EVENTS)]
    public event EventHandler SelectedItemChanged;

    /// <summary>
    /// During a batch update nothing happens here, because EndUpdate lays out and repaints once. A
    /// change that alters an item's size re-lays out every row and the scroll ranges. Any other
    /// change repaints only the rectangle of the changed item.
    /// </summary>
    private void _Items_ListItemChanged(object sender, ListItemChangedEventArgs e)
    {
        if (_IsInUpdate)
        {
            return;
        }

        if (e.IsDimensionChanging)
        {
            UpdateItemBounds();
            SetScrollValues();
            Invalidate();

            return;
        }

        // Only the item's last computed bounds are repainted, which is enough because its size did
        // not change.
        Invalidate(StrataRenderingBasics.CreateInvalidationRegion(e.Item.Bounds));
    }

    /// <summary>
    /// Scrolls horizontally by shifting every column left by the bar's value. For example, a value
    /// of 40 gives StartingLeft -40. Cells are laid out from column bounds, so the header and all
    /// rows move together.
    /// </summary>
    private void _HScroll_Scroll(object sender, ScrollEventArgs e)
    {
        // Events that arrive while the bar is hidden are ignored, so a hidden bar cannot leave the
        // columns offset.
        if (!_HScroll.Visible)
        {
            return;
        }

        _Columns.StartingLeft = -_HScroll.Value;
        Invalidate();
    }

    /// <summary>
    /// Keeps keyboard and wheel input on the list even when the scroll bar gets focus through code.
    /// </summary>
    private void _VScroll_GotFocus(object sender, System.EventArgs e)
    {
        // A click does not select the scroll bar (ListVScrollBar). Focus given to it in code is
        // handed to the list, for the keyboard and the wheel, where the platform lets a container
        // take the focus from its active child; Mono gives it back to the bar.
        if (!Focused)
        {
            Focus();
        }
    }

    /// <summary>
    /// Unlike the add, change and remove handlers, this one also runs during a batch update.
    /// </summary>
    private void _Items_ListItemsCleared(object sender, System.EventArgs e)
    {
        SetScrollValues();
        Invalidate();
    }

    /// <summary>
    /// During a batch update removals are ignored, because EndUpdate redoes the layout.
    /// </summary>
    private void _Items_ListItemRemoved(object sender, ListItemRemovedEventArgs e)
    {
        if (_IsInUpdate)
        {
            return;
        }

        // The rows below the removed one move up; SetScrollValues lays them out again.
        SetScrollValues();
        Invalidate();

        // The selection is reported as changed only when the removed item was one of the selected
        // items.
        if (e.Item.Selected)
        {
            OnSelectedItemChanged();
        }
    }

    /// <summary>
    /// Only the column geometry is recomputed here. Repainting is left to whoever changed the
    /// column.
    /// </summary>
    private void _Columns_ColumnValueChanged(object sender, System.EventArgs e)
    {
        _Columns.UpdateColumnBounds();
    }

    /// <summary>
    /// Re-reads the theme on each application theme change, with the same fallback as the
    /// constructor, and repaints with the new colors.
    /// </summary>
    private void ApplicationTheme_ApplicationThemeChanged(object sender, System.EventArgs e)
    {
        _ap = ApplicationTheme.ThemeProperties;

        if (_ap == null)
        {
            _ap = new CoolBreezeTheme();
        }

        Invalidate();
    }

    /// <summary>
    /// Ignored during a batch update. Otherwise each added item recomputes the scroll ranges, which
    /// also re-lays out all rows.
    /// </summary>
    private void _Items_ListItemAdded(object sender, ListItemAddedEventArgs e)
    {
        if (_IsInUpdate)
        {
            return;
        }

        SetScrollValues();
        Invalidate();
    }

    private void _Items_ListItemSelected(object sender, ListItemSelectedEventArgs e)
    {
        // Shift-selection takes the first other selected item (in collection order) as the
        // anchor; the clicked item is already selected here. It clears everything, then selects
        // the inclusive range between the anchor and the clicked item. Example: anchor at index 7
        // and a click on index 3 select indices 3 through 7.
        if (_SupportMultiSelect && _IsShiftDown)
        {
            // SelectedItems is built in collection order, so the anchor is the topmost selected
            // item other than the one just clicked.
            var anchor = Array.Find(SelectedItems, item => item != e.Item);

            // With nothing else selected no range is built and the click acts as a single
            // selection.
            if (anchor != null)
            {
                var start = _Items.IndexOf(anchor);
                var end = _Items.IndexOf(e.Item);

                // Every item, the clicked one included, is cleared before the range is set, so
                // earlier selections outside the range are dropped.
                foreach (StrataListViewItem item in _Items)
                {
                    item.ResetSelected();
                }

                var topEntry = end > start ? start : end;
                var bottomEntry = end > start ? end : start;

                // Rows in the range are set through SelectedRaw rather than through the Selected
                // setter.
                for (var i = topEntry; i <= bottomEntry; i++)
                {
                    _Items[i].SelectedRaw = true;
                }
            }
        }
        else if (!_SupportMultiSelect || !_IsCtrlDown)
        {
            // Single-select mode, or multi-select without Ctrl: every other item is cleared and
            // the clicked item stays the only selection. With multi-select and Ctrl held, neither
            // branch runs and the item joins the existing selection.
            foreach (StrataListViewItem item in _Items)
            {
                if (item != e.Item)
                {
                    item.ResetSelected();
                }
            }
        }

        // Raised once per selection, after the range or the clearing is complete, whichever branch
        // ran.
        OnSelectedItemChanged();
    }

    /// <summary>
    /// Only a repaint is needed here. RenderTextItems calls UpdateItemBounds on each paint using
    /// the current scroll value, so the rows move on the next paint.
    /// </summary>
    private void _VScroll_Scroll(object sender, ScrollEventArgs e)
    {
        if (!_VScroll.Visible)
        {
            return;
        }

        Invalidate();
    }

    /// <summary>
    /// Collects every cell whose embedded control is a link, in collection order and with each item
    /// ahead of its own subitems. A new array is built on each call, and items that are hidden or
    /// in collapsed groups are included.
    /// </summary>
    internal StrataListViewItemBase[] LinkItems
    {
        get
        {
            List<StrataListViewItemBase> links = [];

            foreach (StrataListViewItem item in _Items)
            {
                if (item.EmbeddedControlType == StrataEmbeddedControlType.Link)
                {
                    links.Add(item);
                }

                foreach (StrataListViewSubItem sub in item.SubItems)
                {
                    if (sub.EmbeddedControlType == StrataEmbeddedControlType.Link)
                    {
                        links.Add(sub);
                    }
                }
            }

            return links.ToArray();
        }
    }

    /// <summary>
    /// Height of all item bounds plus all group row heights when groups are shown. For example, ten
    /// 20-pixel rows in two 20-pixel groups give 240. Item bounds come from the last
    /// UpdateItemBounds, so callers run layout first, as SetScrollValues_Vertical does.
    /// </summary>
    [Browsable(false)]
    internal int TotalHeightOfAllListItems
    {
        get
        {
            var count = 0;

            foreach (StrataListViewItem item in _Items)
            {
                count += item.Bounds.Height;
            }

            if (_Items.IsGrouped && _ShowGroups)
            {
                foreach (StrataListViewGroup group in _Groups)
                {
                    count += group.Bounds.Height;
                }
            }

            return count;
        }
    }

    /// <summary>
    /// Sum of the current column widths, for example 100 + 150 + 80 = 330. It is read after
    /// UpdateColumnBounds in the horizontal scroll code.
    /// </summary>
    [Browsable(false)]
    internal int TotalWidthOfAllColumns
    {
        get
        {
            var count = 0;

            foreach (StrataListViewColumn column in _Columns)
            {
                count += column.Bounds.Width;
            }

            return count;
        }
    }

    /// <summary>
    /// Must stay paired with RemoveHandlers, which detaches the same handlers plus the theme
    /// handler during Dispose.
    /// </summary>
    private void AddHandlers()
    {
        _Columns.ColumnValueChanged += _Columns_ColumnValueChanged;
        _Items.ListItemAdded += _Items_ListItemAdded;
        _Items.ListItemChanged += _Items_ListItemChanged;
        _Items.ListItemSelected += _Items_ListItemSelected;
        _Items.ListItemsCleared += _Items_ListItemsCleared;
        _Items.ListItemRemoved += _Items_ListItemRemoved;
        _VScroll.Scroll += _VScroll_Scroll;
        _VScroll.GotFocus += _VScroll_GotFocus;
        _HScroll.Scroll += _HScroll_Scroll;
    }

    /// <summary>
    /// A one-shot timer: its due time is the delay timeout and its period is infinite, so the
    /// callback runs once on a thread pool thread. Invalidate paints the new selection immediately,
    /// before the event fires.
    /// </summary>
    private void CreateSelectionDelayThread()
    {
        // One timer at a time: a selection within the delay replaces the timer of the one before,
        // so the callback's timer is always the one that fired.
        _SelectionDelayThread?.Dispose();
        _SelectionDelayThread = new Timer(OnSelectedItemChangedThreaded, null, _SelectionDelayTimeout, Timeout.Infinite);
        Invalidate();
    }

    /// <summary>
    /// A double click on a column's resize grip fits that column to its widest cell. Each cell's
    /// width is its measured text rounded up, plus the item's LeftMargin, plus the image width and
    /// 2 pixels when an image is set. The column then gets the maximum plus 20. Example: text of
    /// 83.4 pixels with a 4-pixel margin gives 88, a 16-pixel image makes it 106, and the column
    /// becomes 126. An empty list gives a width of 20.
    /// </summary>
    private bool ManageMouseDoubleClick_ColumnsResize(MouseEventArgs e)
    {
        var result = false;

        // The grip only exists while the header is shown, the columns are clickable and resizing
        // is allowed, the same checks as on mouse down and mouse move.
        if (!_ShowHeader || !_ColumnsClickable)
        {
            return false;
        }

        if (!_AllowColumnResize)
        {
            return false;
        }

        foreach (StrataListViewColumn column in _Columns)
        {
            if (column.SelectionRight.Contains(e.Location))
            {
                result = true;

                // A temporary Graphics object for text measurement. It is disposed once the new
                // width is set.
                var g = CreateGraphics();
                var index = _Columns.IndexOf(column);
                var maxWidth = 0;

                foreach (StrataListViewItem item in _Items)
                {
                    int size;

                    if (index == 0)
                    {
                        var stringSize = g.MeasureString(item.Text, _TextFont);

                        size = (int)Math.Ceiling(stringSize.Width) + item.LeftMargin;

                        if (_SmallImageList != null)
                        {
                            if (item.ImageIndex >= 0 || !string.IsNullOrEmpty(item.ImageKey))
                            {
                                size += _SmallImageList.ImageSize.Width + 2;
                            }
                        }
                    }
                    else
                    {
                        // Column N shows subitem N - 1, because column 0 shows the item's own
                        // text. Every item is expected to have a subitem for the column being
                        // fitted.
                        var stringSize = g.MeasureString(item.SubItems[index - 1].Text, _TextFont);

                        size = (int)Math.Ceiling(stringSize.Width) + item.LeftMargin;

                        if (_SmallImageList != null)
                        {
                            if (item.SubItems[index - 1].ImageIndex >= 0 || !string.IsNullOrEmpty(item.SubItems[index - 1].ImageKey))
                            {
                                size += _SmallImageList.ImageSize.Width + 2;
                            }
                        }
                    }

                    if (size > maxWidth)
                    {
                        maxWidth = size;
                    }
                }

                // Twenty pixels of padding are added to the widest measured cell.
                column.Width = maxWidth + 20;

                _Columns.UpdateColumnBounds();
                g.Dispose();
                Invalidate();

                // Only the first column whose grip contains the point is fitted.
                break;
            }
        }

        return result;
    }

    /// <summary>
    /// A press on a group row's button takes priority. Otherwise the resize flag is set from
    /// whether the press was on a column grip, so every ordinary press also clears any stale drag.
    /// </summary>
    private void ManageMouseDown(MouseEventArgs e)
    {
        if (ManageMouseDown_Groups(e))
        {
            return;
        }

        _IsMouseDownColumnResizing = ManageMouseDown_ColumnsResize(e);
    }

    /// <summary>
    /// A press on a grip records the column, the press X and the starting width.
    /// ManageMouseMove_ColumnsResizing computes the new width from these values.
    /// </summary>
    private bool ManageMouseDown_ColumnsResize(MouseEventArgs e)
    {
        var selected = false;

        if (!_ShowHeader || !_ColumnsClickable)
        {
            return false;
        }

        if (!_AllowColumnResize)
        {
            return false;
        }

        foreach (StrataListViewColumn column in _Columns)
        {
            if (column.SelectionRight.Contains(e.Location))
            {
                selected = true;
                _MouseMoveColumn = column;
                _MouseMoveColumnStart = e.X;
                _MouseMoveColumnWidth = column.Width;

                break;
            }
        }

        // The cursor is reset on every qualifying press, to the resize arrows on a grip and to the
        // normal arrow anywhere else.
        Cursor = selected ? Cursors.SizeWE : Cursors.Arrow;

        return selected;
    }

    /// <summary>
    /// Only a group row already in Hover turns to Down. Hover is set by mouse moves, so a press
    /// that arrives without a prior move over the row does nothing.
    /// </summary>
    private bool ManageMouseDown_Groups(MouseEventArgs e)
    {
        var result = false;
        var repaintRequired = false;

        if (_GroupCollapseSupport == StrataListGroupCollapseType.None)
        {
            return false;
        }

        foreach (StrataListViewGroup group in _Groups)
        {
            if (IsOnGroupRow(group, e.Location) && (group.ButtonState == StrataCollapsableButtonState.Hover))
            {
                group.ButtonState = StrataCollapsableButtonState.Down;
                result = true;
                repaintRequired = true;

                break;
            }
        }

        if (repaintRequired)
        {
            Invalidate();
        }

        return result;
    }

    /// <summary>
    /// While the header is shown, a point on it is on no group row, so a group scrolled behind the
    /// header does not take the mouse from the columns.
    /// </summary>
    private bool IsOnGroupRow(StrataListViewGroup group, Point location)
    {
        return group.Bounds.Contains(location) && !(_ShowHeader && ColumnArea.Contains(location));
    }

    /// <summary>
    /// Up and Down move the selection by one row. Down steps from the last selected item and Up
    /// from the first. The Selected setter goes through _Items_ListItemSelected, so without Ctrl or
    /// Shift the previous selection is cleared. With Shift in multi-select mode the range is
    /// extended instead.
    /// </summary>
    private void ManageKeystroke(KeyEventArgs e)
    {
        switch (e.KeyCode)
        {
            case Keys.Up:
            case Keys.Down:
                {
                    // With nothing selected, either arrow selects the first item and scrolls it
                    // into view.
                    if (SelectedItems.Length == 0)
                    {
                        if (_Items.Count > 0)
                        {
                            _Items[0].Selected = true;
                            Invalidate();
                            EnsureVisible(_Items[0]);
                        }

                        break;
                    }

                    if (e.KeyCode == Keys.Down)
                    {
                        var index = _Items.IndexOf(SelectedItems[SelectedItems.Length - 1]);

                        // At the last row Down does nothing, and at row 0 Up does nothing. The
                        // selection does not wrap.
                        if (index == _Items.Count - 1)
                        {
                            break;
                        }

                        _Items[index + 1].Selected = true;
                        Invalidate();
                        EnsureVisible(_Items[index + 1]);
                    }
                    else if (e.KeyCode == Keys.Up)
                    {
                        var index = _Items.IndexOf(SelectedItems[0]);

                        if (index == 0)
                        {
                            break;
                        }

                        _Items[index - 1].Selected = true;
                        Invalidate();
                        EnsureVisible(_Items[index - 1]);
                    }

                    break;
                }

            default:
                {
                    break;
                }
        }
    }

    /// <summary>
    /// The order of the chain sets priority: an active resize drag, then group rows, then resize
    /// grips, then column hover, then links. Each step runs only when the steps before it returned
    /// false.
    /// </summary>
    private void ManageMouseMove(MouseEventArgs e)
    {
        var handled = false;

        if (_IsMouseDownColumnResizing)
        {
            ManageMouseMove_ColumnsResizing(e);

            return;
        }

        // Group hover is checked only when items are grouped and groups are shown.
        if (_Items.IsGrouped && _ShowGroups)
        {
            handled = ManageMouseMove_Groups(e);
        }

        if (!handled)
        {
            handled = ManageMouseMove_ColumnsResize(e);
        }

        if (!handled)
        {
            handled = ManageMouseMove_Columns(e);
        }

        if (!handled)
        {
            handled = ManageMouseMove_Links(e);
        }
    }

    /// <summary>
    /// A column gets Hover only when the mouse enters it from Normal. That clears hover on all
    /// columns and repaints just the header strip. Moving within a column that is already hovered
    /// returns false, so link hover is still checked below.
    /// </summary>
    private bool ManageMouseMove_Columns(MouseEventArgs e)
    {
        var result = false;
        var repaintRequired = false;

        if (!_ColumnsClickable)
        {
            return false;
        }

        foreach (StrataListViewColumn column in _Columns)
        {
            if (column.Bounds.Contains(e.Location) && (column.State == StrataElementStatus.Normal))
            {
                _Columns.ResetAllColumnStatesToNormal();
                column.State = StrataElementStatus.Hover;
                Invalidate(StrataRenderingBasics.CreateInvalidationRegion(ColumnArea));
                result = true;

                break;
            }
        }

        // When no new column was entered, columns the mouse has left go back to Normal, and the
        // header is repainted only if one of them changed.
        if (!result)
        {
            foreach (StrataListViewColumn column in _Columns)
            {
                if (!column.Bounds.Contains(e.Location) && (column.State == StrataElementStatus.Hover))
                {
                    repaintRequired = true;
                    column.State = StrataElementStatus.Normal;
                }
            }

            if (repaintRequired)
            {
                Invalidate(StrataRenderingBasics.CreateInvalidationRegion(ColumnArea));
            }
        }

        return result;
    }

    /// <summary>
    /// Shows the resize cursor over a grip and the arrow elsewhere. The arrow set here can be
    /// replaced later in the same move by the link check.
    /// </summary>
    private bool ManageMouseMove_ColumnsResize(MouseEventArgs e)
    {
        var selected = false;

        if (!_ShowHeader || !_ColumnsClickable)
        {
            return false;
        }

        if (!_AllowColumnResize)
        {
            return false;
        }

        foreach (StrataListViewColumn column in _Columns)
        {
            if (column.SelectionRight.Contains(e.Location))
            {
                selected = true;

                break;
            }
        }

        Cursor = selected ? Cursors.SizeWE : Cursors.Arrow;

        return selected;
    }

    /// <summary>
    /// The new width is the start width plus the horizontal distance moved, with a floor of 10.
    /// Example: start 120 at X 300 and the mouse now at 250 gives 70, while the mouse at 150 gives
    /// -30, which becomes 10.
    /// </summary>
    private void ManageMouseMove_ColumnsResizing(MouseEventArgs e)
    {
        var width = _MouseMoveColumnWidth + (e.X - _MouseMoveColumnStart);

        if (width < 10)
        {
            width = 10;
        }

        _MouseMoveColumn.Width = width;
        // SetScrollValues recomputes the column bounds in its horizontal pass and may show or hide
        // the horizontal bar for the new total width.
        SetScrollValues();
        Invalidate();
    }

    /// <summary>
    /// The first group row under the mouse that is in Normal becomes Hover and shows the hand
    /// cursor, and the loop stops there. Rows the mouse has left go back to Normal. A row under the
    /// mouse that is already Hover or Down also returns true, which keeps the column and link
    /// checks from running over it.
    /// </summary>
    private bool ManageMouseMove_Groups(MouseEventArgs e)
    {
        var result = false;
        var repaintRequired = false;

        if ((_GroupCollapseSupport == StrataListGroupCollapseType.None) || !_ShowGroups)
        {
            return false;
        }

        foreach (StrataListViewGroup group in _Groups)
        {
            if (IsOnGroupRow(group, e.Location) && (group.ButtonState == StrataCollapsableButtonState.Normal))
            {
                group.ButtonState = StrataCollapsableButtonState.Hover;
                Cursor = Cursors.Hand;
                result = true;
                repaintRequired = true;

                break;
            }

            if (!IsOnGroupRow(group, e.Location) && (group.ButtonState != StrataCollapsableButtonState.Normal))
            {
                group.ButtonState = StrataCollapsableButtonState.Normal;
                repaintRequired = true;
            }
            else if (IsOnGroupRow(group, e.Location) && (group.ButtonState != StrataCollapsableButtonState.Normal))
            {
                result = true;
            }
        }

        if (repaintRequired)
        {
            Invalidate();
        }

        return result;
    }

    /// <summary>
    /// The hand cursor shows over any link, but true is returned only when a link switches from
    /// Normal to Hover. All other links are reset first, so at most one link is in Hover at a time.
    /// </summary>
    private bool ManageMouseMove_Links(MouseEventArgs e)
    {
        var result = false;
        var linkFound = false;
        var repaintRequired = false;
        var links = LinkItems;

        foreach (StrataListViewItemBase item in links)
        {
            if (item.LinkBounds.Contains(e.Location))
            {
                linkFound = true;

                if (item.MouseStatus == StrataElementStatus.Normal)
                {
                    ResetAllLinkItemsToNormalStates(links);
                    item.MouseStatus = StrataElementStatus.Hover;
                    Invalidate();
                    result = true;

                    break;
                }
            }
        }

        // With no new hover, links the mouse has left lose their hover and the control repaints
        // only if one of them changed.
        if (!result)
        {
            foreach (StrataListViewItemBase item in links)
            {
                if (!item.LinkBounds.Contains(e.Location) && (item.MouseStatus == StrataElementStatus.Hover))
                {
                    repaintRequired = true;
                    item.MouseStatus = StrataElementStatus.Normal;
                }
            }

            if (repaintRequired)
            {
                Invalidate();
            }
        }

        if (linkFound)
        {
            Cursor = Cursors.Hand;
        }
        else
        {
            Cursor = Cursors.Arrow;
        }

        return result;
    }

    /// <summary>
    /// A mouse up that ends a resize drag, or that follows a double click on a row, is consumed
    /// without any other effect. Otherwise columns, groups and items are tried in turn. A click
    /// that none of them handles clears the whole selection.
    /// </summary>
    private void ManageMouseUp(MouseEventArgs e)
    {
        var handled = false;

        if (_IsMouseDownColumnResizing)
        {
            _IsMouseDownColumnResizing = false;

            return;
        }

        if (_IsMouseUpHandled)
        {
            _IsMouseUpHandled = false;

            return;
        }

        handled = ManageMouseUp_Columns(e);

        if (!handled)
        {
            handled = ManageMouseUp_Groups(e);
        }

        if (!handled)
        {
            handled = ManageMouseUp_Items(e);
        }

        if (!handled)
        {
            SelectNone();
        }
    }

    /// <summary>
    /// Cells are tested in collection order, each item's own check box before its subitems, and
    /// only the first hit counts. None and ReadOnly check boxes are never toggled. A hit also
    /// selects the row and then raises ListItemCheckedChanged with the kind of cell.
    /// </summary>
    private bool ManageMouseUp_CheckBoxes(MouseEventArgs e)
    {
        var result = false;

        foreach (StrataListViewItem item in _Items)
        {
            if ((item.CheckSupport != StrataCheckBoxSupportType.None) && (item.CheckSupport != StrataCheckBoxSupportType.ReadOnly))
            {
                if (item.CheckBoxBounds.Contains(e.Location))
                {
                    result = true;
                    // The next state is derived from the cell's support type and its current
                    // state.
                    item.CheckedState = StrataRenderingBasics.GetNextCheckedState(item.CheckSupport, item.CheckedState);

                    if (!item.Selected)
                    {
                        item.Selected = true;
                    }

                    Invalidate();
                    OnListItemCheckedChanged(item, StrataCheckedListItemType.ListItem);

                    break;
                }
            }

            if (result)
            {
                break;
            }

            foreach (StrataListViewSubItem subItem in item.SubItems)
            {
                if ((subItem.CheckSupport != StrataCheckBoxSupportType.None) && (subItem.CheckSupport != StrataCheckBoxSupportType.ReadOnly))
                {
                    if (subItem.CheckBoxBounds.Contains(e.Location))
                    {
                        result = true;
                        subItem.CheckedState = StrataRenderingBasics.GetNextCheckedState(subItem.CheckSupport, subItem.CheckedState);

                        if (!item.Selected)
                        {
                            item.Selected = true;
                        }

                        Invalidate();
                        OnListItemCheckedChanged(subItem, StrataCheckedListItemType.SubItem);

                        break;
                    }
                }
            }

            if (result)
            {
                break;
            }
        }

        return result;
    }

    /// <summary>
    /// A click on a sortable column that is not the active one makes it active and ascending. A
    /// click on the active column flips its direction. SortedColumn and SortedDirection mirror the
    /// choice for callers. ColumnClicked is raised after the direction is set and before the items
    /// are sorted, and a non-sortable column raises only the event.
    /// </summary>
    private bool ManageMouseUp_Columns(MouseEventArgs e)
    {
        if (!_ShowHeader)
        {
            return false;
        }

        if (!_ColumnsClickable)
        {
            return false;
        }

        var columnClicked = false;

        foreach (StrataListViewColumn column in _Columns)
        {
            if (column.Bounds.Contains(e.Location))
            {
                if (column.IsSortable)
                {
                    SortedColumn = Columns.IndexOf(column);

                    if (!column.IsActiveSortColumn)
                    {
                        _Columns.ResetActiveSortColumn();
                        column.IsActiveSortColumn = true;
                        column.SortDirection = StrataSortDirection.Ascending;
                        SortedDirection = StrataSortDirection.Ascending;
                    }
                    else
                    {
                        if (column.SortDirection == StrataSortDirection.Ascending)
                        {
                            column.SortDirection = StrataSortDirection.Descending;
                            SortedDirection = StrataSortDirection.Descending;
                        }
                        else
                        {
                            column.SortDirection = StrataSortDirection.Ascending;
                            SortedDirection = StrataSortDirection.Ascending;
                        }
                    }
                }

                columnClicked = true;
                OnColumnClicked(new ListColumnClickedEventArgs(column));

                if (!column.IsSortable)
                {
                    break;
                }

                // Sorts with no arguments, after the column's active state and direction have been
                // set above. The rows are then re-laid out.
                _Items.Sort();
                UpdateItemBounds();

                // The first selected row is kept in view after sorting. EnsureVisible repaints, so
                // only the other branch needs to invalidate.
                if (SelectedItems.Length > 0)
                {
                    EnsureVisible(SelectedItems[0]);
                }
                else
                {
                    Invalidate();
                }

                break;
            }
        }

        return columnClicked;
    }

    /// <summary>
    /// The collapse state toggles only for a row whose button is Down, that is, one pressed after a
    /// hover on the same row. The whole group row is the hit area, not just the drawn button.
    /// </summary>
    private bool ManageMouseUp_Groups(MouseEventArgs e)
    {
        var result = false;
        var repaintRequired = false;

        if (_GroupCollapseSupport == StrataListGroupCollapseType.None)
        {
            return false;
        }

        foreach (StrataListViewGroup group in _Groups)
        {
            if (IsOnGroupRow(group, e.Location) && (group.ButtonState == StrataCollapsableButtonState.Down))
            {
                group.ButtonState = StrataCollapsableButtonState.Normal;
                result = true;
                repaintRequired = true;
                group.IsCollapsed = !group.IsCollapsed;
                UpdateItemBounds();
                SetScrollValues();

                break;
            }
        }

        if (repaintRequired)
        {
            Invalidate();
        }

        return result;
    }

    /// <summary>
    /// A click on a link selects its row if needed and raises ListItemLinkClicked. The cell kind is
    /// reported as ListItem only when the runtime type is exactly StrataListViewItem.
    /// </summary>
    private bool ManageMouseUp_Links(MouseEventArgs e)
    {
        var result = false;

        foreach (StrataListViewItemBase item in LinkItems)
        {
            if (item.LinkBounds.Contains(e.Location))
            {
                result = true;

                if (item.GetType() == typeof(StrataListViewItem))
                {
                    if (!((StrataListViewItem)item).Selected)
                    {
                        ((StrataListViewItem)item).Selected = true;
                    }
                }
                else
                {
                    if (!((StrataListViewSubItem)item).Parent.Selected)
                    {
                        ((StrataListViewSubItem)item).Parent.Selected = true;
                    }
                }

                Invalidate();

                if (item.GetType() == typeof(StrataListViewItem))
                {
                    OnListItemLinkClicked(item, StrataCheckedListItemType.ListItem);
                }
                else
                {
                    OnListItemLinkClicked(item, StrataCheckedListItemType.SubItem);
                }

                break;
            }
        }

        return result;
    }

    /// <summary>
    /// Embedded controls take priority over the row: check boxes first, then radio buttons, then
    /// links. A click that hits none of them but lands in a row selects that row.
    /// </summary>
    private bool ManageMouseUp_Items(MouseEventArgs e)
    {
        var result = false;

        result = ManageMouseUp_CheckBoxes(e);

        if (!result)
        {
            result = ManageMouseUp_RadioButtons(e);
        }

        if (!result)
        {
            result = ManageMouseUp_Links(e);
        }

        if (!result)
        {
            foreach (StrataListViewItem item in _Items)
            {
                if (item.Bounds.Contains(e.Location))
                {
                    result = true;

                    // Without Ctrl, a click on a row that is already selected among others must
                    // still raise the selection, which clears the others.
                    if (!_IsCtrlDown && (SelectedItems.Length > 1))
                    {
                        item.SelectedRaw = false;
                    }

                    // With Ctrl held the row's selection toggles. Without Ctrl the row becomes
                    // selected, and the selection handler clears the others.
                    item.Selected = _IsCtrlDown ? !item.Selected : true;
                    Invalidate();

                    break;
                }
            }
        }

        return result;
    }

    /// <summary>
    /// Radio hits are tested against CheckBoxBounds, which RenderTextColumn_RadioButton also fills.
    /// A click on an already checked radio returns false when unchecking is not allowed, so the
    /// row-click step in ManageMouseUp_Items still selects the row.
    /// </summary>
    private bool ManageMouseUp_RadioButtons(MouseEventArgs e)
    {
        var result = false;

        foreach (StrataListViewItem item in _Items)
        {
            if ((item.RadioSupport != StrataRadioSupportType.None) && (item.RadioSupport != StrataRadioSupportType.ReadOnly))
            {
                if (item.CheckBoxBounds.Contains(e.Location))
                {
                    if (item.RadioState == StrataRadioState.Checked && !_AllowCheckedRadioGroupToBeUncheckedByMouse)
                    {
                        return false;
                    }

                    result = true;
                    // Flips the radio. When unchecking is allowed, a second click leaves the
                    // column with no checked radio.
                    item.RadioState = item.RadioState == StrataRadioState.Checked
                                                              ? StrataRadioState.Unchecked
                                                              : StrataRadioState.Checked;

                    // Passes the clicked item and column index 0, the item's own column, to the
                    // collection so the radios in the rest of that column can be cleared.
                    _Items.ClearAllRadioStatesExcept(item, 0);

                    if (!item.Selected)
                    {
                        item.Selected = true;
                    }

                    Invalidate();
                    OnListItemRadioChanged(item, StrataCheckedListItemType.ListItem);

                    break;
                }
            }

            if (result)
            {
                break;
            }

            foreach (StrataListViewSubItem subItem in item.SubItems)
            {
                if ((subItem.RadioSupport != StrataRadioSupportType.None) && (subItem.RadioSupport != StrataRadioSupportType.ReadOnly))
                {
                    if (subItem.CheckBoxBounds.Contains(e.Location))
                    {
                        if (subItem.RadioState == StrataRadioState.Checked && !_AllowCheckedRadioGroupToBeUncheckedByMouse)
                        {
                            return false;
                        }

                        result = true;
                        subItem.RadioState = subItem.RadioState == StrataRadioState.Checked
                                                                     ? StrataRadioState.Unchecked
                                                                     : StrataRadioState.Checked;

                        // For a subitem, the column index of the subitem's own column is passed
                        // instead of 0.
                        _Items.ClearAllRadioStatesExcept(item, _Columns.IndexOf(subItem.Column));

                        if (!item.Selected)
                        {
                            item.Selected = true;
                        }

                        Invalidate();
                        OnListItemRadioChanged(subItem, StrataCheckedListItemType.SubItem);

                        break;
                    }
                }
            }

            if (result)
            {
                break;
            }
        }

        return result;
    }

    /// <summary>
    /// Lays out the bars inside the 1-pixel border when it is shown. Example: a 300 by 200 control
    /// with a border and 17-pixel bars puts the vertical bar at left 282, top 1, height 198, and
    /// the horizontal bar at left 1, top 182, width 281. The horizontal bar is narrowed by the
    /// vertical bar's width only while the vertical bar is visible.
    /// </summary>
    private void PositionScrollBar()
    {
        _VScroll.Left = _ShowBorder ? Width - (_VScroll.Width + 1) : Width - _VScroll.Width;
        _VScroll.Top = _ShowBorder ? 1 : 0;
        _VScroll.Height = _ShowBorder ? Height - 2 : Height;

        _HScroll.Left = _ShowBorder ? 1 : 0;
        _HScroll.Top = _ShowBorder ? Height - (_HScroll.Height + 1) : Height - _HScroll.Height;
        _HScroll.Width = _ShowBorder ? _VScroll.Visible ? Width - 2 - _VScroll.Width : Width - 2 : _VScroll.Visible ? Width - _VScroll.Width : Width;
    }

    /// <summary>
    /// Also detaches the theme handler that OnCreateControl attached.
    /// </summary>
    private void RemoveHandlers()
    {
        _Columns.ColumnValueChanged -= _Columns_ColumnValueChanged;
        _Items.ListItemAdded -= _Items_ListItemAdded;
        _Items.ListItemChanged -= _Items_ListItemChanged;
        _Items.ListItemSelected -= _Items_ListItemSelected;
        _Items.ListItemsCleared -= _Items_ListItemsCleared;
        _Items.ListItemRemoved -= _Items_ListItemRemoved;
        _VScroll.Scroll -= _VScroll_Scroll;
        _VScroll.GotFocus -= _VScroll_GotFocus;
        _HScroll.Scroll -= _HScroll_Scroll;

        ApplicationTheme.ApplicationThemeChanged -= ApplicationTheme_ApplicationThemeChanged;
    }

    /// <summary>
    /// Fills the client area with the effective gradient and then draws the border at Width - 1 and
    /// Height - 1, because DrawRectangle draws its right and bottom edges one pixel outside the
    /// given size.
    /// </summary>
    private void RenderBackground(Graphics dc)
    {
        var background = new LinearGradientBrush(ClientRectangle, _DrawBackgroundColorBegin, _DrawBackgroundColorEnd, _DrawBackgroundGradientDirection);
        var gs = dc.Save();
        var border = new Pen(_DrawBorderColor, 1);

        dc.FillRectangle(background, ClientRectangle);

        if (_ShowBorder)
        {
            dc.SmoothingMode = SmoothingMode.None;
            dc.DrawRectangle(border, new Rectangle(0, 0, Width - 1, Height - 1));
        }

        background.Dispose();
        border.Dispose();
        dc.Restore(gs);
    }

    private void RenderColumnHeader(Graphics dc, StrataListViewColumn column)
    {
        // Both gradient colors are MenuStripGradientEnd, so a column in its normal state gets a
        // flat fill.
        var background = new LinearGradientBrush(
            rect: column.Bounds,
            color1: _ap.MenuStripGradientEnd,
            color2: _ap.MenuStripGradientEnd,
            linearGradientMode: _ap.ThemedLinkMenuItemBackNormalDirection
        );

        var gs = dc.Save();
        var border = new Pen(Color.FromArgb(128, _ap.ThemedLinkMenuItemBorderColor), 1);
        var borderArea = new Rectangle(column.Bounds.Left, column.Bounds.Top, column.Bounds.Width - 1, column.Bounds.Height - 1);
        var textArea = new Rectangle(column.Bounds.Left + 2, column.Bounds.Top + 2, column.Bounds.Width - 1 - 4, column.Bounds.Height - 1 - 4);
        var text = new SolidBrush(_ap.ThemedLinkMenuItemTextNormalColor);
        var format = new StringFormat(StringFormatFlags.NoWrap);

        format.Alignment = column.Alignment;
        format.LineAlignment = StringAlignment.Center;
        format.Trimming = StringTrimming.EllipsisCharacter;

        dc.FillRectangle(background, column.Bounds);
        dc.SmoothingMode = SmoothingMode.None;
        // White lines on the top and left edges and a theme-colored line on the right edge give
        // each column a raised look.
        dc.DrawLine(Pens.White, borderArea.Left, borderArea.Top, borderArea.Right - 1, borderArea.Top);
        dc.DrawLine(Pens.White, borderArea.Left, borderArea.Top, borderArea.Left, borderArea.Bottom - 1);
        dc.DrawLine(border, borderArea.Right, borderArea.Top, borderArea.Right, borderArea.Bottom);

        using (var glassOverlay = ApplicationTheme.RenderGlassOverlay(borderArea))
        {
            dc.DrawImage(glassOverlay, borderArea.Left, borderArea.Top, borderArea.Width, borderArea.Height);
        }

        // The text is inset 2 pixels on each side, does not wrap, is trimmed with an ellipsis and
        // follows the column's alignment.
        dc.DrawString(column.Text, _ColumnFont, text, textArea, format);

        dc.Restore(gs);
        format.Dispose();
        border.Dispose();
        text.Dispose();
        background.Dispose();
    }

    private void RenderColumnHeader_Hover(Graphics dc,
        StrataListViewColumn column)
    {
        // The hover state differs from RenderColumnHeader only here: the fill runs from
        // MenuStripGradientBegin to MenuStripGradientEnd instead of being flat.
        var background = new LinearGradientBrush(
            rect: column.Bounds,
            color1: _ap.MenuStripGradientBegin,
            color2: _ap.MenuStripGradientEnd,
            linearGradientMode: _ap.ThemedLinkMenuItemBackNormalDirection
        );

        var gs = dc.Save();
        var border = new Pen(Color.FromArgb(128, _ap.ThemedLinkMenuItemBorderColor), 1);
        var borderArea = new Rectangle(column.Bounds.Left, column.Bounds.Top, column.Bounds.Width - 1, column.Bounds.Height - 1);
        var textArea = new Rectangle(column.Bounds.Left + 2, column.Bounds.Top + 2, column.Bounds.Width - 1 - 4, column.Bounds.Height - 1 - 4);
        var text = new SolidBrush(_ap.ThemedLinkMenuItemTextNormalColor);
        var format = new StringFormat(StringFormatFlags.NoWrap);

        format.Alignment = column.Alignment;
        format.LineAlignment = StringAlignment.Center;
        format.Trimming = StringTrimming.EllipsisCharacter;

        dc.FillRectangle(background, column.Bounds);
        dc.SmoothingMode = SmoothingMode.None;
        dc.DrawLine(Pens.White, borderArea.Left, borderArea.Top, borderArea.Right - 1, borderArea.Top);
        dc.DrawLine(Pens.White, borderArea.Left, borderArea.Top, borderArea.Left, borderArea.Bottom - 1);
        dc.DrawLine(border, borderArea.Right, borderArea.Top, borderArea.Right, borderArea.Bottom);

        using (var glassOverlay = ApplicationTheme.RenderGlassOverlay(borderArea))
        {
            dc.DrawImage(glassOverlay, borderArea.Left, borderArea.Top, borderArea.Width, borderArea.Height);
        }

        dc.DrawString(column.Text, _ColumnFont, text, textArea, format);

        dc.Restore(gs);
        format.Dispose();
        border.Dispose();
        text.Dispose();
        background.Dispose();
    }

    private void RenderGridLineHorizontal(Graphics dc, int topPosition)
    {
        var pen = new Pen(Color.FromArgb(_GridLineOpacity, _ap.ThemedLinkMenuItemBorderColor), 1);

        // The line runs from just inside the border to the right edge of the render area, at the
        // given Y.
        dc.DrawLine(pen, _ShowBorder ? 1 : 0, topPosition, RenderArea.Width, topPosition);

        pen.Dispose();
    }

    /// <summary>
    /// Positions the collapse button on every paint. On the left it sits 8 pixels in. On the right
    /// it starts two button widths from the right edge, 26 pixels for the 13-pixel default. It is
    /// centered vertically: a 20-pixel row and a 13-pixel button give floor(7 / 2) = 3, so the
    /// button starts at top + 3.
    /// </summary>
    private void RenderGroupItem(Graphics dc, Rectangle renderBounds, StrataListViewGroup group)
    {
        if (_GroupCollapseSupport != StrataListGroupCollapseType.None)
        {
            if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Left)
            {
                group.ButtonBounds = new Rectangle(renderBounds.Left + 8, renderBounds.Top + (int)Math.Floor((double)(renderBounds.Height - _GroupCollapseButtonSize.Height) / 2), _GroupCollapseButtonSize.Width, _GroupCollapseButtonSize.Height);
            }
            else
            {
                group.ButtonBounds = new Rectangle(renderBounds.Right - (_GroupCollapseButtonSize.Width * 2), renderBounds.Top + (int)Math.Floor((double)(renderBounds.Height - _GroupCollapseButtonSize.Height) / 2), _GroupCollapseButtonSize.Width, _GroupCollapseButtonSize.Height);
            }
        }
        else
        {
            // Without collapse support the button has empty bounds, so the row styles keep their
            // text area at its full width.
            group.ButtonBounds = new Rectangle(0, 0, 0, 0);
        }

        switch (_GroupRenderStyle)
        {
            case StrataListGroupRenderStyle.LineBelow:
                RenderGroupItem_LineBelow(dc, renderBounds, group);

                break;

            case StrataListGroupRenderStyle.LineBeside:
                RenderGroupItem_LineBeside(dc, renderBounds, group);

                break;

            case StrataListGroupRenderStyle.RoundedRectangle:
                RenderGroupItem_RoundedRectangle(dc, renderBounds, group);

                break;
        }

        // The button is drawn after the row style so it sits on top. A collapsed group shows the
        // Down arrow or the plus sign, and an expanded group shows Up or minus.
        switch (_GroupCollapseSupport)
        {
            case StrataListGroupCollapseType.CollapsableButton:
                StrataRenderingBasics.DrawCollapsableButton(
                    dc,
                    group.ButtonBounds,
                    group.ButtonState,
                    group.IsCollapsed ? StrataCollapsableButtonDirection.Down : StrataCollapsableButtonDirection.Up,
                    _GroupCollapseButtonArrowSize,
                    _GroupCollapseButtonHideBackOnNormalStates
                );

                break;

            case StrataListGroupCollapseType.PlusMinus:
                StrataRenderingBasics.DrawPlusMinusButton(
                    dc,
                    group.ButtonBounds,
                    group.ButtonState,
                    group.IsCollapsed ? StrataCollapsableButtonPlusMinus.Plus : StrataCollapsableButtonPlusMinus.Minus
                );

                break;
        }

        // The flag is cleared for every group at the start of each paint by ResetRenderedFlags.
        group.IsRendered = true;
    }

    private void RenderGroupItem_LineBelow(Graphics dc, Rectangle renderBounds, StrataListViewGroup group)
    {
        // The text area starts at a fixed X of 4, not at renderBounds.Left. A left button pushes
        // the text 4 pixels past the button's right edge. A right button ends the text 8 pixels
        // before the button's left edge.
        var textArea = new Rectangle(4, renderBounds.Top, renderBounds.Width - 8, renderBounds.Height);

        if (_GroupCollapseSupport != StrataListGroupCollapseType.None)
        {
            if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Left)
            {
                textArea = new Rectangle(group.ButtonBounds.Right + 4, renderBounds.Top, renderBounds.Width - group.ButtonBounds.Right - 8, renderBounds.Height);
            }
            else
            {
                textArea = new Rectangle(4, renderBounds.Top, renderBounds.Width - (renderBounds.Width - group.ButtonBounds.Left) - 8, renderBounds.Height);
            }
        }

        var format = new StringFormat(StringFormatFlags.NoWrap);
        var gs = dc.Save();
        // A horizontal gradient brush, 2 pixels tall, blends from one of the header alternate
        // colors toward one of the effective background colors. It is used as the pen for the line
        // on the row's bottom pixel.
        var backgroundLine = new LinearGradientBrush(
            rect: new Rectangle(renderBounds.Left, 0, renderBounds.Width + 2, 2),
            color1: StrataRenderingBasics.GetColorByBrightness(
                false,
                _ap.HeaderAlternateGradientBegin,
                _ap.HeaderAlternateGradientEnd
            ),
            color2: StrataRenderingBasics.GetColorByBrightness(
                true,
                _DrawBackgroundColorEnd,
                _DrawBackgroundColorBegin
            ),
            linearGradientMode: LinearGradientMode.Horizontal
        );

        var border = new Pen(backgroundLine, 1);
        var text = new SolidBrush(group.TextColor);

        format.Alignment = group.Alignment;
        format.LineAlignment = StringAlignment.Center;

        dc.SmoothingMode = SmoothingMode.None;
        // Smoothing is off for the one-pixel line and back on for the text.
        dc.DrawLine(border, renderBounds.Left, renderBounds.Bottom - 1, renderBounds.Right, renderBounds.Bottom - 1); // Line Below
        dc.SmoothingMode = SmoothingMode.HighQuality;
        dc.DrawString(group.Text, _GroupFont, text, textArea, format); // Group Text

        border.Dispose();
        backgroundLine.Dispose();
        format.Dispose();
        text.Dispose();
        dc.Restore(gs);
    }

    private void RenderGroupItem_LineBeside(Graphics dc, Rectangle renderBounds, StrataListViewGroup group)
    {
        var textArea = new Rectangle(4, renderBounds.Top, renderBounds.Width - 8, renderBounds.Height);

        if (_GroupCollapseSupport != StrataListGroupCollapseType.None)
        {
            if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Left)
            {
                textArea = new Rectangle(group.ButtonBounds.Right + 4, renderBounds.Top, renderBounds.Width - group.ButtonBounds.Right - 8, renderBounds.Height);
            }
            else
            {
                textArea = new Rectangle(4, renderBounds.Top, renderBounds.Width - (renderBounds.Width - group.ButtonBounds.Left) - 8, renderBounds.Height);
            }
        }

        var format = new StringFormat(StringFormatFlags.NoWrap);
        var gs = dc.Save();
        var lineColor = new SolidBrush(StrataRenderingBasics.GetColorByBrightness(false, _ap.HeaderAlternateGradientBegin, _ap.HeaderAlternateGradientEnd));
        var border = new Pen(lineColor, 1);
        var text = new SolidBrush(group.TextColor);
        SizeF textSize;
        // The line sits at the vertical middle of the text area, rounded up. A 20-pixel row at top
        // 100 puts it at 110.
        var lineTop = textArea.Top + (int)Math.Ceiling((double)textArea.Height / 2);
        var textCenter = textArea.Left + (textArea.Width / 2);

        format.Alignment = group.Alignment;
        format.LineAlignment = StringAlignment.Center;

        dc.SmoothingMode = SmoothingMode.HighQuality;
        dc.DrawString(group.Text, _GroupFont, text, textArea, format); // Group Text
        dc.SmoothingMode = SmoothingMode.None;

        // The text is measured after drawing, with the same format, so the beside lines can stop
        // just short of the drawn text.
        textSize = dc.MeasureString(group.Text, _GroupFont, new SizeF(textArea.Width, textArea.Height), format);

        switch (_GroupCollapseSupport)
        {
            case StrataListGroupCollapseType.None:

                // ------------------------------------------

                switch (group.Alignment)
                {
                    case StringAlignment.Near:
                        dc.DrawLine(border, textArea.Left + textSize.Width + 2, lineTop, renderBounds.Right - 4, lineTop); // Line Beside
                        break;

                    case StringAlignment.Center:
                        dc.DrawLine(border, textArea.Left + 2, lineTop, textCenter - (textSize.Width / 2) - 4, lineTop); // Line Left
                        dc.DrawLine(border, textCenter + (textSize.Width / 2) + 4, lineTop, textArea.Right - 4, lineTop); // Line Right
                        break;

                    case StringAlignment.Far:
                        dc.DrawLine(border, textArea.Left + 2, lineTop, textArea.Right - textSize.Width - 4, lineTop);  // Line Beside
                        break;

                    default:
                        dc.DrawLine(border, textArea.Left + textSize.Width + 2, lineTop, renderBounds.Right - 4, lineTop); // Line Beside
                        break;
                }

                break;

            // ------------------------------------------

            default:

                // ------------------------------------------

                switch (group.Alignment)
                {
                    case StringAlignment.Near:
                        if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Right)
                        {
                            dc.DrawLine(border, textArea.Left + textSize.Width + 2, lineTop, group.ButtonBounds.Left - 4, lineTop);  // Line Beside
                        }
                        else
                        {
                            dc.DrawLine(border, textArea.Left + textSize.Width + 2, lineTop, renderBounds.Right - 4, lineTop);  // Line Beside
                        }

                        break;

                    case StringAlignment.Center:
                        if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Right)
                        {
                            dc.DrawLine(border, textArea.Left + 2, lineTop, textCenter - (textSize.Width / 2) - 4, lineTop); // Line Left
                            dc.DrawLine(border, textCenter + (textSize.Width / 2) + 4, lineTop, group.ButtonBounds.Left - 4, lineTop); // Line Right
                        }
                        else
                        {
                            dc.DrawLine(border, group.ButtonBounds.Right + 2, lineTop, textCenter - (textSize.Width / 2) - 4, lineTop); // Line Left
                            dc.DrawLine(border, textCenter + (textSize.Width / 2) + 4, lineTop, textArea.Right - 4, lineTop); // Line Right
                        }

                        break;

                    case StringAlignment.Far:
                        if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Right)
                        {
                            dc.DrawLine(border, textArea.Left + 2, lineTop, textArea.Right - textSize.Width - 4, lineTop);  // Line Beside
                        }
                        else
                        {
                            dc.DrawLine(border, group.ButtonBounds.Right + 2, lineTop, textArea.Right - textSize.Width - 4, lineTop);  // Line Beside
                        }

                        break;

                    default:
                        if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Right)
                        {
                            dc.DrawLine(border, textArea.Left + textSize.Width + 2, lineTop, group.ButtonBounds.Left - 4, lineTop);  // Line Beside
                        }
                        else
                        {
                            dc.DrawLine(border, textArea.Left + textSize.Width + 2, lineTop, renderBounds.Right - 4, lineTop);  // Line Beside
                        }

                        break;
                }

                break;
        }

        border.Dispose();
        lineColor.Dispose();
        format.Dispose();
        text.Dispose();
        dc.Restore(gs);
    }

    private void RenderGroupItem_RoundedRectangle(Graphics dc, Rectangle renderBounds, StrataListViewGroup group)
    {
        var textArea = new Rectangle(4, renderBounds.Top, renderBounds.Width - 8, renderBounds.Height);

        if (_GroupCollapseSupport != StrataListGroupCollapseType.None)
        {
            if (_GroupCollapseButtonLocation == StrataListGroupCollapseButtonLocation.Left)
            {
                textArea = new Rectangle(group.ButtonBounds.Right + 4, renderBounds.Top, renderBounds.Width - group.ButtonBounds.Right - 8, renderBounds.Height);
            }
            else
            {
                textArea = new Rectangle(4, renderBounds.Top, renderBounds.Width - (renderBounds.Width - group.ButtonBounds.Left) - 8, renderBounds.Height);
            }
        }

        var format = new StringFormat(StringFormatFlags.NoWrap);
        // The rounded shape is inset 2 pixels from the left, 1 pixel from the top and bottom, and
        // 1 pixel from the right, with a corner radius of 5.
        var highlightArea = new Rectangle(renderBounds.Left + 2, renderBounds.Top + 1, renderBounds.Width - 3, renderBounds.Height - 2);
        var renderingPath = StrataRenderingBasics.CreateRoundedRectangle(highlightArea, 5);
        var border = new Pen(_ap.BorderColor, 1);
        var highlight = new Pen(Color.FromArgb(128, Color.White));
        var text = new SolidBrush(group.TextColor);
        var brushHover = new LinearGradientBrush(
            rect: renderBounds,
            color1: Color.FromArgb(100, Color.White),
            color2: Color.FromArgb(10, Color.White),
            linearGradientMode: LinearGradientMode.Vertical
        );

        var background = new LinearGradientBrush(renderBounds, 
            StrataRenderingBasics.GetColorByBrightness(
                true, 
                _ap.StatusStripGradientBegin, 
                _ap.StatusStripGradientEnd),
            StrataRenderingBasics.GetColorByBrightness(
                false, 
                _ap.StatusStripGradientBegin, 
                _ap.StatusStripGradientEnd),
            LinearGradientMode.Vertical);

        format.Alignment = group.Alignment;
        format.LineAlignment = StringAlignment.Center;

        dc.FillPath(background, renderingPath);

        // While the mouse is over the group row, the button state is not Normal, so the whole
        // rounded row gets the white hover wash.
        if (group.ButtonState != StrataCollapsableButtonState.Normal)
        {
            dc.FillPath(brushHover, renderingPath);
        }

        dc.DrawString(group.Text, _GroupFont, text, textArea, format);
        dc.DrawPath(border, renderingPath);
        // A half-transparent white line and a quarter arc along the top edge form a highlight
        // inside the border.
        dc.DrawLine(highlight, highlightArea.Left + 5, highlightArea.Top + 1, highlightArea.Right - 5, highlightArea.Top + 1);
        dc.DrawArc(highlight, new RectangleF(highlightArea.Right - 6, highlightArea.Top + 1, 5, 5), 270, 90);

        brushHover.Dispose();
        format.Dispose();
        text.Dispose();
        highlight.Dispose();
        border.Dispose();
        renderingPath.Dispose();
        background.Dispose();
    }

    /// <summary>
    /// Draws the column header strip: the background, each column in its hover or normal style, a
    /// bottom rule and the sort glyph, clipped to the header height. With a border shown, a
    /// container shifts the drawing by one pixel.
    /// </summary>
    private void RenderHeader(Graphics dc)
    {
        if (!_ShowHeader)
        {
            return;
        }

        var background = new LinearGradientBrush(
            rect: ColumnArea,
            color1: _ap.MenuStripGradientEnd,
            color2: _ap.MenuStripGradientEnd,
            linearGradientMode: _ap.MenuStripGradientDirection
        );

        var gs = dc.Save();
        var border = new Pen(Color.FromArgb(128, _ap.ThemedLinkMenuItemBorderColor), 1);

        if (_ShowBorder)
        {
            dc.BeginContainer(new Rectangle(1, 1, Width, Height), ClientRectangle, GraphicsUnit.Pixel);
        }

        dc.SetClip(new Rectangle(0, 0, Width - (_ShowBorder ? 2 : 0), _ColumnHeight));
        dc.FillRectangle(background, ColumnArea);

        foreach (StrataListViewColumn column in _Columns)
        {
            if (column.State == StrataElementStatus.Hover)
            {
                RenderColumnHeader_Hover(dc, column);
            }
            else
            {
                RenderColumnHeader(dc, column);
            }
        }

        dc.DrawLine(border, ColumnArea.Left, ColumnArea.Bottom - 1, ColumnArea.Right, ColumnArea.Bottom - 1);

        RenderSortGlyph(dc);

        dc.Restore(gs);
        border.Dispose();
        background.Dispose();
    }

    /// <summary>
    /// Draws a 7 by 4 triangle centered at the top of the active sort column, pointing up for
    /// ascending and down for descending. Example: a column at left 100 with width 80 gives glyph
    /// left 100 + 73 / 2 = 136 and a tip at X 139. The ascending triangle is one pixel larger on
    /// each side.
    /// </summary>
    private void RenderSortGlyph(Graphics dc)
    {
        if (_Columns.ActiveSortColumn == null)
        {
            return;
        }

        var column = _Columns.ActiveSortColumn;
        var glyph = new GraphicsPath();
        var glyphArea = new Rectangle(
            (int)Math.Ceiling((double)(column.Bounds.Left + ((column.Bounds.Width - 7) / 2))),
            column.Bounds.Top + 2,
            7,
            4);
        var middle = glyphArea.Left + (glyphArea.Width / 2);
        var brush = new SolidBrush(Color.FromArgb(128, _ap.ThemedLinkMenuItemBorderColor));
        var pen = new Pen(Color.FromArgb(128, _ap.ThemedLinkMenuItemBorderColor), 1);

        if (column.SortDirection == StrataSortDirection.Ascending)
        {
            // Points up

            glyph.AddLine(glyphArea.Left - 1, glyphArea.Bottom, glyphArea.Right + 1, glyphArea.Bottom);
            glyph.AddLine(glyphArea.Right + 1, glyphArea.Bottom, middle, glyphArea.Top - 1);
            glyph.AddLine(middle, glyphArea.Top - 1, glyphArea.Left - 1, glyphArea.Bottom);
        }
        else
        {
            // Points down

            glyph.AddLine(glyphArea.Left, glyphArea.Top, glyphArea.Right, glyphArea.Top);
            glyph.AddLine(glyphArea.Right, glyphArea.Top, middle, glyphArea.Bottom);
            glyph.AddLine(middle, glyphArea.Bottom, glyphArea.Left, glyphArea.Top);
        }

        glyph.CloseAllFigures();

        dc.FillPath(brush, glyph);

        pen.Dispose();
        brush.Dispose();
        glyph.Dispose();
    }

    /// <summary>
    /// Draws one cell, the item or one of its subitems: the selection or background fill, then an
    /// optional image, check box, radio, progress bar or link, and then the text. The selection
    /// fill's alpha is RowSelectionOpacity, lowered by 50 with a floor of 0 when distinct groupings
    /// are on, so 255 becomes 205 and 30 becomes 0.
    /// </summary>
    private void RenderTextColumn(Graphics dc, Rectangle itemArea, StrataListViewItemBase item)
    {
        var format = new StringFormat(StringFormatFlags.NoWrap);
        var background = new SolidBrush(Color.FromArgb(_ShowDistinctGroupingsOnSelection ? (_RowSelectionOpacity - 50 > 0 ? _RowSelectionOpacity - 50 : 0) : _RowSelectionOpacity, _ap.ToolstripDropDownOverGradientEnd));
        Brush text;
        Rectangle renderArea;
        StrataListViewItem parent;
        Rectangle checkArea = new(0, 0, 0, 0);
        Rectangle textArea = new(0, 0, 0, 0);
        Image image = null;
        var imageY = 0;
        var imageX = 0;

        // --------------------------------

        Image imageRender;
        var renderImage = true;

        // --------------------------------
        // Item Level Override

        var itemBackground = item.BackgroundColor == Color.Empty ? null : new SolidBrush(item.BackgroundColor);

        // --------------------------------

        format.Alignment = item.Column.Alignment;
        format.LineAlignment = StringAlignment.Center;
        format.Trimming = StringTrimming.EllipsisCharacter;

        // For a subitem, the selection and image flags come from its parent row.
        if (item.GetType() == typeof(StrataListViewItem))
        {
            parent = (StrataListViewItem)item;
        }
        else
        {
            parent = ((StrataListViewSubItem)item).Parent;
        }

        // At an opacity of 0 a selected row shows the cell's own background color if it has one.
        // Otherwise the brush rebuilt below has an alpha of 0, so nothing visible is filled and,
        // since 0 is not above 50, the text keeps its normal color.
        if (parent.Selected && _RowSelectionOpacity == 0)
        {
            background.Dispose();
            background = item.BackgroundColor == Color.Empty ? null : new SolidBrush(item.BackgroundColor);
            text = new SolidBrush(item.TextColor);

            if (background == null)
            {
                // User is operating in invisible mode ... show users back back color in all signs save text, highlight when selected only for text
                text.Dispose();
                text = parent.Selected && (_RowSelectionOpacity > 50) ? new SolidBrush(_ap.ToolstripDropDownTextOver) : new SolidBrush(item.TextColor);
                background = new SolidBrush(Color.FromArgb(_ShowDistinctGroupingsOnSelection ? (_RowSelectionOpacity - 50 > 0 ? _RowSelectionOpacity - 50 : 0) : _RowSelectionOpacity, _ap.ToolstripDropDownOverGradientEnd));
            }
        }
        else
        {
            text = parent.Selected && (_RowSelectionOpacity > 50) ? new SolidBrush(_ap.ToolstripDropDownTextOver) : new SolidBrush(item.TextColor);
        }

        // The fill covers the full column width, while itemArea is inset 2 pixels on each side for
        // the content.
        renderArea = new Rectangle(item.Column.Bounds.Left, itemArea.Top, item.Column.Bounds.Width, itemArea.Height);

        // A selected row's fill takes precedence over a cell's own background color.
        if (parent.Selected)
        {
            dc.FillRectangle(background, renderArea);
        }
        else if (itemBackground != null)
        {
            dc.FillRectangle(itemBackground, renderArea);
        }

        // ----------------------------------------------
        // Small Image Support

        if ((item.CheckSupport == StrataCheckBoxSupportType.None) && (_SmallImageList != null))
        {
            // Images show only for cells without check box support. An image key takes precedence
            // over an index, and an index outside the image list gives no image.
            if ((item.ImageIndex >= 0) || !string.IsNullOrEmpty(item.ImageKey))
            {
                if (!string.IsNullOrEmpty(item.ImageKey))
                {
                    if (_SmallImageList.Images.ContainsKey(item.ImageKey))
                    {
                        image = _SmallImageList.Images[item.ImageKey];
                    }
                }

                if (image == null)
                {
                    if (item.ImageIndex >= 0 && (_SmallImageList.Images.Count - 1 >= item.ImageIndex))
                    {
                        image = _SmallImageList.Images[item.ImageIndex];
                    }
                }
            }
        }

        // ----------------------------------------------

        if (((item.EmbeddedControlType == StrataEmbeddedControlType.Checkbox) &&
             (item.CheckSupport != StrataCheckBoxSupportType.None)) ||
            ((item.EmbeddedControlType == StrataEmbeddedControlType.RadioButton) &&
             (item.RadioSupport != StrataRadioSupportType.None)))
        {
            // The layout depends on the content: a check box or radio slot when one is enabled,
            // otherwise an image slot, otherwise plain text. A visible progress bar gets a text
            // area inset 2 pixels on every side and the left margin.
            RenderTextColumn_BuildInternalBoundsWithCheckBox(dc: dc,
                item: item,
                itemArea: itemArea,
                checkBounds: out checkArea,
                textArea: out textArea,
                format: format,
                checkOrRadioSize: item.EmbeddedControlType == StrataEmbeddedControlType.RadioButton
                                      ? StrataRenderingBasics.RadioButtonSize
                                      : StrataRenderingBasics.CheckBoxSize);
        }

        else if (image != null)
        {
            RenderTextColumn_BuildInternalBoundsWithImage(
                dc: dc,
                item: item,
                itemArea: itemArea,
                imageBounds: out checkArea,
                textArea: out textArea,
                format: format);
        }

        else
        {
            if ((item.EmbeddedControlType == StrataEmbeddedControlType.ProgressBar) && item.ProgressVisible)
            {
                textArea = new Rectangle(
                    itemArea.Left + item.LeftMargin + 2,
                    itemArea.Top + 2,
                    itemArea.Width - (item.LeftMargin + 4),
                    itemArea.Height - 4
                );
            }
            else
            {
                textArea = new Rectangle(
                    itemArea.Left + item.LeftMargin,
                    itemArea.Top,
                    itemArea.Width - item.LeftMargin,
                    itemArea.Height
                );
            }
        }

        // ----------------------------------------------

        if ((item.EmbeddedControlType == StrataEmbeddedControlType.ProgressBar) && item.ProgressVisible)
        {
            // A visible progress bar suppresses both the image and the text.
            renderImage = false;
        }
        else
        {
            renderImage = true;
        }

        if (renderImage && (image != null))
        {
            // Centers the image in its slot. A 20-pixel slot and a 16-pixel image give an offset
            // of 2. The image is drawn at the image list's size from the full source bitmap.
            imageY = checkArea.Top + (int)Math.Ceiling((double)((checkArea.Height - image.Height) / 2));
            imageRender = StrataRenderingBasics.DitherOrGrayScaleImage(image, parent.RenderImagesAsDithered, parent.RenderImagesAsGrayScale);
            imageX = checkArea.Left;

            dc.DrawImage(imageRender,
                         new Rectangle(imageX, imageY, _SmallImageList.ImageSize.Width, _SmallImageList.ImageSize.Height),
                         new Rectangle(0, 0, image.Width, image.Height),
                         GraphicsUnit.Pixel);

            imageRender.Dispose();
        }

        if ((item.EmbeddedControlType == StrataEmbeddedControlType.Checkbox) && (item.CheckSupport != StrataCheckBoxSupportType.None))
        {
            RenderTextColumn_Checkbox(dc, item, checkArea, parent, itemArea);
        }
        else if ((item.EmbeddedControlType == StrataEmbeddedControlType.RadioButton) && (item.RadioSupport != StrataRadioSupportType.None))
        {
            RenderTextColumn_RadioButton(dc, item, checkArea, parent, itemArea);
        }
        else if ((item.EmbeddedControlType == StrataEmbeddedControlType.ProgressBar) && item.ProgressVisible)
        {
            StrataRenderingBasics.DrawProgressBar(dc,
                textArea,
                item.ProgressValue,
                item.ProgressMaximum,
                5,
                item.ProgressShowPercent,
                item.ProgressFullThemeSupport,
                item.ProgressPercentPrefixText,
                _ProgressBarMaxHeight);
        }
        else if (item.EmbeddedControlType == StrataEmbeddedControlType.Link)
        {
            // A link draws its own text in the link font and color, so the plain text draw below
            // is skipped.
            RenderTextColumn_Link(dc, item, parent, textArea, format, itemArea);
            renderImage = false;
        }

        if (renderImage)
        {
            // A cell's custom font key is used only when CustomFonts has that key. Otherwise the
            // list's text font is used.
            dc.DrawString(item.Text, string.IsNullOrEmpty(item.TextCustomFontKey) ? _TextFont : _CustomFonts.HasKey(item.TextCustomFontKey) ? _CustomFonts[item.TextCustomFontKey].TextFont : _TextFont, text, textArea, format);
        }

        if (itemBackground != null)
        {
            itemBackground.Dispose();
        }

        if (image != null)
        {
            image.Dispose();
        }

        text.Dispose();
        background.Dispose();
        format.Dispose();
    }

    private void RenderTextColumn_BuildInternalBoundsWithCheckBox(Graphics dc,
        StrataListViewItemBase item, Rectangle itemArea, out Rectangle checkBounds, out Rectangle textArea,
        StringFormat format, Size checkOrRadioSize)
    {
        // The left margin is applied to a local copy of the area, so the caller's rectangle is
        // unchanged.
        itemArea.X += item.LeftMargin;
        itemArea.Width -= item.LeftMargin;

        SizeF textSize;
        var center = itemArea.Left + (int)Math.Ceiling((double)(itemArea.Width / 2));

        // The text is measured with the list's text font even when the cell uses a custom font.
        // Only the centered layout reads the width.
        textSize = dc.MeasureString(item.Text, _TextFont, new SizeF(itemArea.Width, itemArea.Height), format);

        switch (item.Column.Alignment)
        {
            case StringAlignment.Near:

                // Checkbox Left of Text

                checkBounds = new Rectangle(itemArea.Left, itemArea.Top,
                    checkOrRadioSize.Width + 2, itemArea.Height);
                textArea = new Rectangle(checkBounds.Right, itemArea.Top,
                    itemArea.Width - checkBounds.Width, itemArea.Height);

                break;

            case StringAlignment.Center:

                // Checkbox Left of Text (Text is Center of area and not scrubbed)
                checkBounds = new Rectangle(
                    x: (int)(center - (textSize.Width > 0 ? textSize.Width + 2 : 0)) - (int)Math.Ceiling((double)(checkOrRadioSize.Width / 2)),
                    y: itemArea.Top,
                    width: checkOrRadioSize.Width,
                    height: itemArea.Height
                );

                textArea = new Rectangle(checkBounds.Right + 2, itemArea.Top, itemArea.Width - checkBounds.Right, itemArea.Height);

                break;

            case StringAlignment.Far:

                // Checkbox Right of Text

                checkBounds = new Rectangle(itemArea.Right - checkOrRadioSize.Width - 2, itemArea.Top, checkOrRadioSize.Width + 2, itemArea.Height);
                textArea = new Rectangle(itemArea.Left, itemArea.Top, itemArea.Width - checkBounds.Width - 2, itemArea.Height);

                break;

            default:

                // Checkbox Left of Text

                checkBounds = new Rectangle(itemArea.Left, itemArea.Top, checkOrRadioSize.Width + 2, itemArea.Height);
                textArea = new Rectangle(checkBounds.Right, itemArea.Top, itemArea.Width - checkBounds.Width, itemArea.Height);

                break;
        }
    }

    /// <summary>
    /// Uses the same layout rules as the check box version, with the image list's image width in
    /// place of the box size.
    /// </summary>
    private void RenderTextColumn_BuildInternalBoundsWithImage(Graphics dc,
        StrataListViewItemBase item, Rectangle itemArea, out Rectangle imageBounds, out Rectangle textArea,
        StringFormat format)
    {
        itemArea.X += item.LeftMargin;
        itemArea.Width -= item.LeftMargin;

        SizeF textSize;
        var center = itemArea.Left + (int)Math.Ceiling((double)(itemArea.Width / 2));

        textSize = dc.MeasureString(item.Text, _TextFont, new SizeF(itemArea.Width, itemArea.Height), format);

        switch (item.Column.Alignment)
        {
            case StringAlignment.Near:

                // Image Left of Text

                imageBounds = new Rectangle(itemArea.Left, itemArea.Top,
                    _SmallImageList.ImageSize.Width + 2, itemArea.Height);
                textArea = new Rectangle(imageBounds.Right, itemArea.Top,
                    itemArea.Width - imageBounds.Width, itemArea.Height);

                break;

            case StringAlignment.Center:

                // Image Left of Text (Text is Center of area and not scrubbed)
                imageBounds = new Rectangle(
                    x: (int)(center - (textSize.Width > 0 ? textSize.Width + 2 : 0)) - (int)Math.Ceiling((double)(_SmallImageList.ImageSize.Width / 2)),
                    y: itemArea.Top,
                    width: _SmallImageList.ImageSize.Width,
                    height: itemArea.Height
                );
                textArea = new Rectangle(imageBounds.Right + 2, itemArea.Top,
                    itemArea.Width - imageBounds.Right, itemArea.Height);

                break;

            case StringAlignment.Far:

                // Image Right of Text

                imageBounds = new Rectangle(itemArea.Right - _SmallImageList.ImageSize.Width - 2, itemArea.Top,
                    _SmallImageList.ImageSize.Width + 2, itemArea.Height);
                textArea = new Rectangle(itemArea.Left, itemArea.Top,
                    itemArea.Width - imageBounds.Width - 2, itemArea.Height);

                break;

            default:

                // Image Left of Text

                imageBounds = new Rectangle(itemArea.Left, itemArea.Top,
                    _SmallImageList.ImageSize.Width + 2, itemArea.Height);
                textArea = new Rectangle(imageBounds.Right, itemArea.Top,
                    itemArea.Width - imageBounds.Width, itemArea.Height);

                break;
        }
    }

    private void RenderTextColumn_Checkbox(Graphics dc, StrataListViewItemBase item, Rectangle checkArea,
        StrataListViewItem listItem, Rectangle itemArea)
    {
        itemArea.X += item.LeftMargin;
        itemArea.Width -= item.LeftMargin;

        // Centers the box vertically: a 20-pixel slot and a 13-pixel box give (20 - 13) / 2 = 3,
        // so the box starts at top + 3.
        var y = checkArea.Top + (int)Math.Ceiling((double)((checkArea.Height - StrataRenderingBasics.CheckBoxSize.Height) / 2));

        // The rectangle stored here is what ManageMouseUp_CheckBoxes tests clicks against, so the
        // box is clickable only after it has been drawn.
        item.CheckBoxBounds = new Rectangle(checkArea.Left, y,
            StrataRenderingBasics.CheckBoxSize.Width, StrataRenderingBasics.CheckBoxSize.Height);

        StrataRenderingBasics.DrawCheckBox(dc, new Point(item.CheckBoxBounds.Left, item.CheckBoxBounds.Top),
            item.CheckSupport, item.CheckedState, listItem.RenderImagesAsGrayScale);

        // With this option the whole cell, minus the left margin, becomes the click target instead
        // of just the box.
        if (item.UseColumnItemBoundsForCheckBoxSelection)
        {
            item.CheckBoxBounds = itemArea;
        }
    }

    private void RenderTextColumn_Link(Graphics dc, StrataListViewItemBase item, StrataListViewItem listItem, Rectangle textArea, StringFormat format, Rectangle itemArea)
    {
        itemArea.X += item.LeftMargin;
        itemArea.Width -= item.LeftMargin;

        // On a selected row with an opacity above 50 the link takes the theme's highlight text
        // color; otherwise it uses LinkColor.
        var text = listItem.Selected && (_RowSelectionOpacity > 50) ? new SolidBrush(_ap.ToolstripDropDownTextOver) : new SolidBrush(_LinkColor);
        Font linkFont;

        switch (item.LinkUnderlineStyle)
        {
            case StrataLinkUnderlineStyle.AlwaysOn:
                {
                    linkFont = new Font(_TextFont, FontStyle.Underline);

                    break;
                }

            case StrataLinkUnderlineStyle.HoverOnly:
                {
                    // HoverOnly underlines only while the mouse is over the link, as tracked by
                    // ManageMouseMove_Links.
                    if (item.MouseStatus == StrataElementStatus.Normal)
                    {
                        linkFont = new Font(_TextFont, _TextFont.Style);
                    }
                    else
                    {
                        linkFont = new Font(_TextFont, FontStyle.Underline);
                    }

                    break;
                }

            case StrataLinkUnderlineStyle.NeverOn:
                {
                    linkFont = new Font(_TextFont, FontStyle.Regular);

                    break;
                }

            default:
                {
                    linkFont = new Font(_TextFont, _TextFont.Style);

                    break;
                }
        }

        dc.DrawString(item.Text, linkFont, text, textArea, format);
        // The clickable link area is the whole text slot, not just the width of the drawn text.
        item.LinkBounds = textArea;

        linkFont.Dispose();
        text.Dispose();
    }

    private void RenderTextColumn_RadioButton(Graphics dc, StrataListViewItemBase item, Rectangle checkArea,
        StrataListViewItem listItem, Rectangle itemArea)
    {
        itemArea.X += item.LeftMargin;
        itemArea.Width -= item.LeftMargin;

        // Centered vertically the same way as the check box, using the radio button size.
        var y = checkArea.Top + (int)Math.Ceiling((double)((checkArea.Height - StrataRenderingBasics.RadioButtonSize.Height) / 2));

        item.CheckBoxBounds = new Rectangle(checkArea.Left, y,
            StrataRenderingBasics.RadioButtonSize.Width, StrataRenderingBasics.RadioButtonSize.Height);

        StrataRenderingBasics.DrawRadioGroup(dc, new Point(item.CheckBoxBounds.Left, item.CheckBoxBounds.Top),
            item.RadioSupport, item.RadioState, listItem.RenderImagesAsGrayScale, item.RadioFullThemeSupport);

        if (item.UseColumnItemBoundsForCheckBoxSelection)
        {
            item.CheckBoxBounds = itemArea;
        }
    }

    /// <summary>
    /// Draws a row's footer text and returns the height it used, which RenderTextItems adds to its
    /// running top. The text starts at the StartFooterAtColumnIndex column plus 2 plus
    /// FooterXOffset. Its width is the total column width minus that column's starting left, minus
    /// the offset, minus 3. Example: a 400-pixel total, a start of 100 and an offset of 10 measure
    /// the text at 289 pixels wide and draw it in 287.
    /// </summary>
    private int RenderTextFooter(Graphics dc, int itemTop, StrataListViewItem item)
    {
        Rectangle textArea;
        Rectangle renderArea;
        StringFormat format;
        var background = new SolidBrush(Color.FromArgb(_ShowDistinctGroupingsOnSelection ? (_RowSelectionOpacity - 50 > 0 ? _RowSelectionOpacity - 50 : 0) : _RowSelectionOpacity, _ap.ToolstripDropDownOverGradientEnd));
        Brush text;
        var left = 1;
        SizeF sizeNeeded;
        var areaHeight = 0;
        var startingLeft = _Columns.GetStartingLeft(_StartFooterAtColumnIndex);

        // ----------------------------------------

        // Set colors

        text = item.Selected && (_RowSelectionOpacity > 50) ? new SolidBrush(Color.FromArgb(_ItemFooterTextOpacity, _ap.ToolstripDropDownTextOver)) : new SolidBrush(Color.FromArgb(_ItemFooterTextOpacity, item.FooterTextColor));

        // Set string format

        format = new StringFormat();
        format.Alignment = StringAlignment.Near;
        format.LineAlignment = StringAlignment.Near;
        format.Trimming = StringTrimming.EllipsisWord;
        format.FormatFlags = StringFormatFlags.LineLimit;

        // ----------------------------------------

        // Set boundaries

        left = _Columns[_StartFooterAtColumnIndex].Bounds.Left;
        sizeNeeded = dc.MeasureString(item.FooterText, _FooterFont, TotalWidthOfAllColumns - startingLeft - _FooterXOffset - 1, format);

        // With auto-size, the height is the measured text height rounded up. Otherwise every
        // footer gets the fixed ItemFooterHeight.
        areaHeight = _AutoSizeFooterText ? (int)Math.Ceiling(sizeNeeded.Height) : _ItemFooterHeight;

        // ----------------------------------------

        // Text area

        textArea = new Rectangle(left + 2 + _FooterXOffset, itemTop, TotalWidthOfAllColumns - startingLeft - _FooterXOffset - 1 - 2, areaHeight);

        // Complete area

        renderArea = new Rectangle(_Columns[0].Bounds.Left, itemTop, TotalWidthOfAllColumns, areaHeight);

        // ----------------------------------------
        // Paint background on footer

        if (item.Selected)
        {
            dc.FillRectangle(background, renderArea);
        }

        // ----------------------------------------
        // Paint text for footer

        dc.DrawString(item.FooterText, _FooterFont, text, textArea, format);

        background.Dispose();
        text.Dispose();
        format.Dispose();

        return areaHeight;
    }

    /// <summary>
    /// Draws the optional header band above a row. A stationary header starts at the border edge
    /// and ignores horizontal scrolling; otherwise it follows column 0.
    /// </summary>
    private void RenderTextHeader(Graphics dc, int itemTop, StrataListViewItem item)
    {
        Rectangle renderArea;
        StringFormat format;
        // Unlike cells and footers, the header's selection fill always uses the full
        // RowSelectionOpacity. With distinct groupings on, the header therefore shows darker than
        // the row body below it.
        var background = new SolidBrush(Color.FromArgb(_RowSelectionOpacity, _ap.ToolstripDropDownOverGradientEnd));
        Brush text;
        var width = TotalWidthOfAllColumns + _Columns[0].Bounds.Left - (_ShowBorder ? 1 : 0);
        Image headerImage = null;

        text = item.Selected && (_RowSelectionOpacity > 50) ? new SolidBrush(_ap.ToolstripDropDownTextOver) : new SolidBrush(item.HeaderTextColor);

        if (_ItemHeaderIsStationary)
        {
            renderArea = new Rectangle(_ShowBorder ? 1 : 0, itemTop, width, _ItemHeaderHeight);
        }
        else
        {
            renderArea = new Rectangle(_Columns[0].Bounds.Left, itemTop, TotalWidthOfAllColumns, _ItemHeaderHeight);
        }

        format = new StringFormat(StringFormatFlags.NoWrap);
        format.Alignment = StringAlignment.Near;
        format.LineAlignment = StringAlignment.Center;
        format.Trimming = StringTrimming.EllipsisWord;

        // ----------------------------------------------
        // Small Image Support

        if (_SmallImageList != null)
        {
            if ((item.HeaderImageIndex >= 0) || !string.IsNullOrEmpty(item.HeaderImageKey))
            {
                if (!string.IsNullOrEmpty(item.HeaderImageKey))
                {
                    if (_SmallImageList.Images.ContainsKey(item.HeaderImageKey))
                    {
                        headerImage = _SmallImageList.Images[item.HeaderImageKey];
                    }
                }

                if (headerImage == null)
                {
                    if (item.HeaderImageIndex >= 0 && (_SmallImageList.Images.Count - 1 >= item.HeaderImageIndex))
                    {
                        headerImage = _SmallImageList.Images[item.HeaderImageIndex];
                    }
                }
            }
        }

        if (item.Selected)
        {
            dc.FillRectangle(background, renderArea);
        }
        else if (!item.Selected)
        {
            if (item.HeaderBackgroundColorOverwrite != null) // use Nullable of type so compare against null not Color.Empty
            {
                var highlight = new SolidBrush(item.HeaderBackgroundColorOverwrite.Value);

                dc.FillRectangle(highlight, renderArea);

                highlight.Dispose();
            }
        }

        Rectangle textArea;

        if (headerImage != null)
        {
            // With an image, the text starts 4 pixels past the image width and the image is drawn
            // 2 pixels in, centered vertically.
            textArea = new Rectangle(renderArea.Left + headerImage.Width + 4, renderArea.Top, renderArea.Width - (headerImage.Width + 4), renderArea.Height);
        }
        else
        {
            textArea = renderArea;
        }

        // ----------------------------------------------

        if (headerImage != null)
        {
            var headerDitherImage = StrataRenderingBasics.DitherOrGrayScaleImage(headerImage, item.RenderImagesAsDithered, item.RenderImagesAsGrayScale);
            dc.DrawImage(headerDitherImage, 2 + renderArea.Left, renderArea.Top + ((renderArea.Height - headerImage.Height) / 2), headerImage.Width, headerImage.Height);
            headerDitherImage.Dispose();
            // The image list hands out a new bitmap on each access, also when it is not dithered.
            headerImage.Dispose();
        }

        dc.DrawString(item.HeaderText, _HeaderFont, text, textArea, format);

        background.Dispose();
        text.Dispose();
        format.Dispose();
    }

    /// <summary>
    /// Lays out and draws the visible rows. The running top starts at the render area's top minus
    /// the vertical scroll value and grows by each group row, header, row and footer, in the same
    /// order the layout uses. The visible window extends two item heights below the render area so
    /// partly visible rows at the bottom are still drawn.
    /// </summary>
    private void RenderTextItems(Graphics dc)
    {
        Rectangle itemArea;
        var top = RenderArea.Top - _VScroll.Value;
        GraphicsState gs;
        var noRender = true;
        Rectangle invalidationArea;
        var left = RenderArea.X;
        var renderTop = RenderArea.Top;
        var width = RenderArea.Width;
        var height = RenderArea.Height;
        var lineTop = RenderArea.Top;

        gs = dc.Save();
        invalidationArea = new Rectangle(left, renderTop, width, height + _ItemHeight * 2);

        dc.SetClip(RenderArea);
        // Layout runs on every paint and embedded bounds are cleared before drawing, so the hit
        // rectangles rebuilt by this paint describe only rows drawn in it.
        UpdateItemBounds();
        _Items.ClearAllEmbeddedItemBounds();

        // The empty-list message is drawn at the top-left of the render area; the loop below then
        // has no rows to draw.
        if (_ShowNoListItemsMessage && (_Items.Count == 0))
        {
            var noListItems = new SolidBrush(_NoListItemsMessageColor);
            var noListItemsFormat = new StringFormat();

            noListItemsFormat.Alignment = StringAlignment.Near;
            noListItemsFormat.LineAlignment = StringAlignment.Near;
            noListItemsFormat.Trimming = StringTrimming.EllipsisWord;

            dc.DrawString(_NoListItemsMessage, _TextFont, noListItems, RenderArea, noListItemsFormat);

            noListItemsFormat.Dispose();
            noListItems.Dispose();
        }

        _Groups.ResetRenderedFlags();

        // When grouped with groups shown, each group in use draws its row and then its items.
        // Otherwise the body runs once, ignores the group filter and draws every item, and the
        // breaks at the end stop the loop.
        foreach (StrataListViewGroup group in _Groups)
        {
            if (_Items.IsGrouped && _ShowGroups)
            {
                if (!_Items.IsGroupInUse(group))
                {
                    // No items contain this group so there is no point in rendering it and incorrectly showing list items against an unused group
                    continue;
                }

                var renderArea = new Rectangle(
                    group.Bounds.Left,
                    top,
                    group.Bounds.Width - 2,
                    _GroupHeight
                );

                RenderGroupItem(dc, renderArea, group);
                // Resets the flag after each group row, so no grid line is drawn between a group
                // row and its first item.
                noRender = true;
                top += _GroupHeight;
            }

            foreach (StrataListViewItem item in _Items)
            {
                // A row is drawn only when it is visible after search and, with groups shown,
                // belongs to this group and the group is expanded.
                if ((!_ShowGroups || !_Items.IsGrouped || (item.Group == group)) &&
                    (!_ShowGroups || !_Items.IsGrouped || !item.Group.IsCollapsed) &&
                    (item.IsVisibile))
                {
                    // Items outside of the visible area are skipped, but still move the position forward.
                    if (!invalidationArea.Contains(new Point(x: item.Bounds.Left + 1, y: item.Bounds.Top + 1)) &&
                        !invalidationArea.Contains(new Point(x: item.Bounds.Left + 1, y: item.Bounds.Bottom - 1)))
                    {
                        // Skipped rows still advance the position by their row height, header and
                        // footer, using the item's stored FooterHeight because skipped footers are
                        // not measured.
                        top += _ItemHeight + item.AdditionalItemHeight +
                                                (!string.IsNullOrEmpty(item.HeaderText) ? _ItemHeaderHeight : 0) +
                                                (!string.IsNullOrEmpty(item.FooterText) ? item.FooterHeight : 0);
                        continue;
                    }

                    if (_GridLineHorizontal && !noRender)
                    {
                        // The grid line is placed at the row's top, above its header band, and is
                        // drawn only when a row was drawn just before it.
                        lineTop = top;
                    }

                    // ----------------------------------------------

                    if (!string.IsNullOrEmpty(item.HeaderText))
                    {
                        RenderTextHeader(dc, top, item);
                        top += _ItemHeaderHeight;
                    }

                    // Cells are inset 2 pixels on each side within their column.
                    itemArea =
                        new Rectangle(item.Column.Bounds.Left + 2, top, item.Column.Bounds.Width - 4,
                            _ItemHeight + item.AdditionalItemHeight);
                    RenderTextColumn(dc, itemArea, item);

                    foreach (StrataListViewSubItem subItem in item.SubItems)
                    {
                        itemArea = new Rectangle(subItem.Column.Bounds.Left + 2, top, subItem.Column.Bounds.Width - 4, _ItemHeight + item.AdditionalItemHeight);
                        RenderTextColumn(dc, itemArea, subItem);
                    }

                    if (_GridLineHorizontal && !noRender)
                    {
                        RenderGridLineHorizontal(dc, lineTop);
                    }

                    noRender = false;

                    top += _ItemHeight + item.AdditionalItemHeight;

                    if (!string.IsNullOrEmpty(item.FooterText))
                    {
                        top += RenderTextFooter(dc, top, item);
                    }
                }
            }

            if (!_Items.IsGrouped)
            {
                break;
            }

            if (!_ShowGroups)
            {
                break;
            }
        }

        dc.Restore(gs);
    }

    private void ResetAllLinkItemsToNormalStates(StrataListViewItemBase[] links)
    {
        foreach (StrataListViewItemBase item in links)
        {
            item.MouseStatus = StrataElementStatus.Normal;
        }
    }

    /// <summary>
    /// Clears every item and then raises SelectedItemChanged even when nothing was selected before.
    /// </summary>
    private void SelectNone()
    {
        foreach (StrataListViewItem item in _Items)
        {
            item.ResetSelected();
        }

        Invalidate();
        OnSelectedItemChanged();
    }

    /// <summary>
    /// Resets the effective colors to the public property values before SetThemeProperties may
    /// override them.
    /// </summary>
    private void SetDrawingProperties()
    {
        _DrawBackgroundColorBegin = _BackgroundColorBegin;
        _DrawBackgroundColorEnd = _BackgroundColorEnd;
        _DrawBorderColor = _BorderColor;

        _DrawBackgroundGradientDirection = _BackgroundGradientDirection;
    }

    /// <summary>
    /// Runs on the UI thread. The vertical pass runs first because the horizontal pass reads the
    /// vertical bar's new visibility. The bars are repositioned and the control repainted only when
    /// a bar was shown or hidden.
    /// </summary>
    private void SetScrollValues()
    {
        if (InvokeRequired)
        {
            Invoke(new NoParmsDelegate(SetScrollValues)); // Prevents cross thread issues - some can still occur

            return;
        }

        var scrollVertical = SetScrollValues_Vertical();
        var scrollHorizontal = SetScrollValues_Horizontal();
        var scroll = scrollVertical || scrollHorizontal;

        if (scroll)
        {
            PositionScrollBar();
            Invalidate();
        }
    }

    /// <summary>
    /// Hides the bar when the columns fit beside the vertical bar. Example: a width of 300, a
    /// visible 17-pixel bar and 330 pixels of columns need a bar. The theoretical maximum is 330 -
    /// 300 + 17 = 47 and Maximum becomes 47 + 60 = 107 with 20-pixel rows.
    /// </summary>
    private bool SetScrollValues_Horizontal()
    {
        var change = false;

        _Columns.UpdateColumnBounds();

        var total = TotalWidthOfAllColumns;
        var theoreticalMaximum = TotalWidthOfAllColumns - ColumnArea.Width;

        if (_VScroll.Visible)
        {
            theoreticalMaximum += _VScroll.Width;
        }

        _HScroll.SmallChange = _ItemHeight;
        _HScroll.LargeChange = _ItemHeight;

        if (total <= ColumnArea.Width - (_VScroll.Visible ? _VScroll.Width : 0))
        {
            if (_HScroll.Visible)
            {
                // The columns go back to their unscrolled position when the bar is hidden.
                _Columns.StartingLeft = 0;
                _HScroll.Visible = false;
                change = true;
            }
        }
        else
        {
            // The value is clamped to the new maximum first, but only when that maximum lies
            // within the bar's current range.
            if ((_HScroll.Value > theoreticalMaximum) &&
                (theoreticalMaximum >= _HScroll.Minimum) &&
                (theoreticalMaximum <= _HScroll.Maximum))
            {
                _HScroll.Value = theoreticalMaximum;
            }

            _HScroll.Maximum = theoreticalMaximum + (_ItemHeight * 3);

            if (!_HScroll.Visible)
            {
                // A newly shown bar keeps its current value and the columns are shifted to match.
                _Columns.StartingLeft = -_HScroll.Value;
                _HScroll.Visible = true;
                change = true;
            }
        }

        return change;
    }

    private bool SetScrollValues_Vertical()
    {
        var change = false;

        UpdateItemBounds();

        var total = TotalHeightOfAllListItems;
        var visible = RenderArea.Height;
        var theoreticalMaximum = total;

        // LargeChange is the number of whole rows that fit, times the row height. A 150-pixel area
        // and 20-pixel rows give 7 × 20 = 140; an area smaller than one row falls back to one row.
        var largeChange = _ItemHeight * (int)Math.Floor((double)(RenderArea.Height / _ItemHeight));

        _VScroll.SmallChange = _ItemHeight;
        _VScroll.LargeChange = largeChange > 0 ? largeChange : _ItemHeight;

        // When the content fits, the bar is hidden and reset to 0 so the rows start at the top.
        if (total - visible <= 0)
        {
            if (_VScroll.Visible)
            {
                _VScroll.Visible = false;
                change = true;

                if (_VScroll.Minimum >= 0)
                {
                    _VScroll.Value = 0;
                }
            }
        }
        else
        {
            // Maximum is the content height plus the header height plus a quarter of the render
            // area, minus one row. With 400 pixels of content, a 24-pixel header and a 150-pixel
            // area that is 400 + 24 + 37 - 20 = 441. WinForms lets the value reach Maximum -
            // LargeChange + 1, here 302.
            theoreticalMaximum += _ShowHeader ? _ColumnHeight : 0;

            theoreticalMaximum += (int)Math.Ceiling((double)(RenderArea.Height / 4));

            if (_VScroll.Value > theoreticalMaximum)
            {
                _VScroll.Value = Math.Max(0, theoreticalMaximum);
            }

            // We are allowing for extra room to occur at the bottom of the non-visible area. This helps keep the item
            // being selected inside of the render area because there are no exterior 'pixel shifts' that will cause
            // an item to resize itself to possibly appear behind the header.

            _VScroll.Maximum = theoreticalMaximum - _ItemHeight;

            if (!_VScroll.Visible)
            {
                _VScroll.Visible = true;
                change = true;
            }
        }

        return change;
    }

    /// <summary>
    /// With theme support None, or under the AeroGlass theme, the user's colors stay in effect.
    /// Otherwise the background becomes white to whitesmoke and the border takes the theme color,
    /// and Full support also forces a forward diagonal gradient.
    /// </summary>
    private void SetThemeProperties()
    {
        SetDrawingProperties();

        if ((_ThemeSupport == ApplicationThemeSupport.None) || (ApplicationTheme.Theme == ApplicationThemeName.AeroGlass))
        {
            return;
        }

        _DrawBackgroundColorBegin = Color.White;
        _DrawBackgroundColorEnd = Color.WhiteSmoke;
        _DrawBorderColor = _ap.BorderColor;

        if (_ThemeSupport == ApplicationThemeSupport.Full)
        {
            _DrawBackgroundGradientDirection = LinearGradientMode.ForwardDiagonal;
        }
    }

    /// <summary>
    /// Positions every item and group from the scrolled top of the render area, using the current
    /// row, header, footer and group sizes. The guard drops nested calls made while this pass is
    /// running.
    /// </summary>
    private void UpdateItemBounds()
    {
        if (_IsInUpdateBounds)
        {
            return;
        }

        _IsInUpdateBounds = true;

        _Items.UpdateAllItemBounds(
            RenderArea.Top - _VScroll.Value,
            _ItemHeight,
            RenderArea.Width,
            _ItemHeaderHeight,
            _FooterFont,
            FooterAreaWidth,
            _AutoSizeFooterText,
            _ItemFooterHeight,
            _GroupHeight,
            _Groups,
            _ShowGroups);

        _IsInUpdateBounds = false;
    }

    #endregion

    #region Overrides

    /// <summary>
    /// Handler removal errors are ignored so disposal always proceeds. All five font fields are
    /// disposed, including fonts a caller assigned through the properties, so a font passed in is
    /// owned by the control afterwards.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            try
            {
                RemoveHandlers();
            }
            catch (Exception)
            {
            }

            _ColumnFont.Dispose();
            _TextFont.Dispose();
            _FooterFont.Dispose();
            _GroupFont.Dispose();
            _HeaderFont.Dispose();

            _CustomFonts.Clear();
            // After disposal CustomFonts returns null.
            _CustomFonts = null;
        }

        base.Dispose(disposing);
    }

    protected virtual void OnColumnClicked(ListColumnClickedEventArgs e)
    {
        if (ColumnClicked != null)
        {
            ColumnClicked(this, e);
        }
    }

    /// <summary>
    /// Theme changes are followed only when a theme was present at control creation. Otherwise the
    /// fallback theme stays in effect and no handler is attached.
    /// </summary>
    protected override void OnCreateControl()
    {
        base.OnCreateControl();

        if (ApplicationTheme.ThemeProperties != null)
        {
            ApplicationTheme.ApplicationThemeChanged += ApplicationTheme_ApplicationThemeChanged;
            _ap = ApplicationTheme.ThemeProperties;
        }
    }

    protected override void OnHandleCreated(System.EventArgs e)
    {
        base.OnHandleCreated(e);

        // Performs the layout that EndUpdate deferred because the window handle did not exist yet.
        if (_UpdateOnHandleCreation)
        {
            UpdateItemBounds();
            SetScrollValues();
            Invalidate();
        }
    }

    protected override void OnLoad(System.EventArgs e)
    {
        base.OnLoad(e);

        // The groups collection is marked loaded only at run time, not in the designer.
        if (!DesignMode)
        {
            _Groups.IsLoaded = true;
        }
    }

    protected override void OnKeyDown(KeyEventArgs e)
    {
        base.OnKeyDown(e);

        // The modifiers are recorded from each key press before the arrow keys are handled.
        _IsCtrlDown = e.Control;
        _IsShiftDown = e.Shift;

        ManageKeystroke(e);
    }

    protected override bool IsInputKey(Keys keyData)
    {
        // The arrows move the selection, so they must reach OnKeyDown instead of moving focus.
        var key = keyData & Keys.KeyCode;

        return (key == Keys.Up) || (key == Keys.Down) || base.IsInputKey(keyData);
    }

    protected override void OnKeyUp(KeyEventArgs e)
    {
        base.OnKeyUp(e);

        // Releasing any key clears both modifier flags. Releasing Shift while Ctrl is still held
        // also clears Ctrl until Ctrl is pressed again.
        _IsCtrlDown = false;
        _IsShiftDown = false;
    }

    protected virtual void OnListItemCheckedChanged(StrataListViewItemBase item, StrataCheckedListItemType itemType)
    {
        if (ListItemCheckedChanged != null)
        {
            ListItemCheckedChanged(new ListItemCheckedEventArgs(item, itemType));
        }
    }

    protected virtual void OnListItemLinkClicked(StrataListViewItemBase item, StrataCheckedListItemType itemType)
    {
        if (ListItemLinkClicked != null)
        {
            ListItemLinkClicked(new ListItemLinkClickedEventArgs(item, itemType));
        }
    }

    protected virtual void OnListItemRadioChanged(StrataListViewItemBase item, StrataCheckedListItemType itemType)
    {
        if (ListItemRadioChanged != null)
        {
            ListItemRadioChanged(new ListItemCheckedEventArgs(item, itemType));
        }
    }

    /// <summary>
    /// A double click may fit a column to its content. Afterwards, if the point is on a row, the
    /// mouse up that follows the double click is marked handled so it does not reselect or toggle
    /// the row.
    /// </summary>
    protected override void OnMouseDoubleClick(MouseEventArgs e)
    {
        base.OnMouseDoubleClick(e);

        ManageMouseDoubleClick_ColumnsResize(e);

        foreach (StrataListViewItem item in _Items)
        {
            if (item.Bounds.Contains(e.Location))
            {
                _IsMouseUpHandled = true;

                return;
            }
        }
    }

    protected override void OnMouseDown(MouseEventArgs e)
    {
        base.OnMouseDown(e);

        ManageMouseDown(e);
    }

    protected override void OnMouseEnter(System.EventArgs e)
    {
        base.OnMouseEnter(e);

        // With this option the list takes focus whenever the mouse enters it, which also enables
        // wheel scrolling without a click.
        if (_ForceFocusOnMouseEnter)
        {
            Focus();
        }
    }

    /// <summary>
    /// Clears the column and group hover states and restores the arrow cursor. Only the header
    /// strip is repainted, and only when a column lost its hover.
    /// </summary>
    protected override void OnMouseLeave(System.EventArgs e)
    {
        var repaintRequired = false;

        base.OnMouseLeave(e);

        // ----------------------------------
        // Column States

        foreach (StrataListViewColumn column in _Columns)
        {
            if (column.State == StrataElementStatus.Hover)
            {
                column.State = StrataElementStatus.Normal;
                repaintRequired = true;
            }
        }

        // ----------------------------------
        // Group States (Collapse / Plus Minus)

        _Groups.ResetAllButtonStates();

        // ----------------------------------

        Cursor = Cursors.Arrow;

        if (repaintRequired)
        {
            Invalidate(StrataRenderingBasics.CreateInvalidationRegion(ColumnArea));
        }
    }

    protected override void OnMouseMove(MouseEventArgs e)
    {
        base.OnMouseMove(e);

        ManageMouseMove(e);
    }

    protected override void OnMouseUp(MouseEventArgs e)
    {
        // The click is processed before the base call, so MouseUp subscribers already see the
        // updated selection and check states.
        ManageMouseUp(e);
        base.OnMouseUp(e);
    }

    /// <summary>
    /// Scrolls only when the vertical bar is visible and the list has focus. One notch, a Delta of
    /// 120, moves 120 pixels: a value of 100 with a Delta of -120 becomes 220. The result is
    /// clamped between 0 and Maximum - LargeChange.
    /// </summary>
    protected override void OnMouseWheel(MouseEventArgs e)
    {
        if (!_VScroll.Visible)
        {
            return;
        }

        if (!Focused)
        {
            return;
        }

        var delta = e.Delta;
        var newValue = _VScroll.Value + (-delta);

        if (newValue < 0)
        {
            newValue = 0;
        }

        if (newValue > _VScroll.Maximum - _VScroll.LargeChange)
        {
            newValue = _VScroll.Maximum - _VScroll.LargeChange;
        }

        _VScroll.Value = newValue;

        Invalidate();
    }

    protected override void OnPaintBackground(PaintEventArgs e)
    {
        // To prevent overlapping graphics.  We render everything ourself at runtime.
    }

    protected override void OnResize(System.EventArgs e)
    {
        base.OnResize(e);

        UpdateItemBounds();
        SetScrollValues();
        PositionScrollBar();
    }

    /// <summary>
    /// With SelectionDelay on, every selection restarts the timer, so a quick series of selections
    /// raises one event after the last of them.
    /// </summary>
    protected virtual void OnSelectedItemChanged()
    {
        if (_SelectionDelay)
        {
            CreateSelectionDelayThread();

            return;
        }

        if (SelectedItemChanged != null)
        {
            SelectedItemChanged(this, System.EventArgs.Empty);
        }
    }

    /// <summary>
    /// Runs on a thread pool thread. It stops the timer, raises SelectedItemChanged through Invoke
    /// when off the UI thread, and then disposes the timer and clears the field.
    /// </summary>
    private void OnSelectedItemChangedThreaded(object state)
    {
        lock (_SelectionDelayThread)
        {
            _SelectionDelayThread.Change(Timeout.Infinite, Timeout.Infinite);

            if (InvokeRequired)
            {
                // Invoke blocks this thread until the UI thread's handlers have finished.
                Invoke(new ThreadedSelectionCallback(OnSelectedItemChangedThreadedInvoked), new[] { state });
            }
            else if (SelectedItemChanged != null)
            {
                SelectedItemChanged(this, System.EventArgs.Empty);
            }

            _SelectionDelayThread.Dispose();
            _SelectionDelayThread = null;
        }
    }

    /// <summary>
    /// Delegate used to marshal the delayed selection event onto the UI thread.
    /// </summary>
    internal delegate void ThreadedSelectionCallback(object sender);

    private void OnSelectedItemChangedThreadedInvoked(object state)
    {
        if (SelectedItemChanged != null)
        {
            SelectedItemChanged(this, System.EventArgs.Empty);
        }
    }

    protected override void OnVisibleChanged(System.EventArgs e)
    {
        base.OnVisibleChanged(e);

        // The first time the control becomes visible it lays out the rows and scroll bars, which
        // may not have fitted the final size before then.
        if (Visible && !_OnVisibleChangeHandled) // We only manage this the first time to prevent lag
        {
            UpdateItemBounds();
            SetScrollValues();
            Invalidate();

            _OnVisibleChangeHandled = true;
        }
    }

    protected override void OnStrataPaint(PaintEventArgs e)
    {
        // Nothing is painted during a batch update or while the control has no area.
        if (_IsInUpdate)
        {
            return;
        }

        if ((Height <= 0) || (Width <= 0))
        {
            return;
        }

        SetThemeProperties();

        // ClearType grid fitting applies to all the text drawn in this paint.
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;

        RenderBackground(e.Graphics);
        RenderHeader(e.Graphics);
        RenderTextItems(e.Graphics);
        GC.Collect();
    }

    #endregion

    #region Public Methods/Functions

    /// <summary>
    /// Updates do not nest: a single EndUpdate ends the batch no matter how many times BeginUpdate
    /// was called.
    /// </summary>
    public void BeginUpdate()
    {
        _IsInUpdate = true;
    }

    /// <summary>
    /// A group that is not in the collection is ignored.
    /// </summary>
    public void CollapseGroup(StrataListViewGroup group)
    {
        var index = _Groups.IndexOf(group);

        if (index < 0)
        {
            return;
        }

        CollapseGroup(index);
    }

    public void CollapseGroup(int index)
    {
        if (_GroupCollapseSupport == StrataListGroupCollapseType.None)
        {
            return;
        }

        // Indexes past the end of the collection are ignored. Collapsing moves the rows below the
        // group up and may hide the bar.
        if (_Groups.Count - 1 >= index)
        {
            _Groups[index].IsCollapsed = true;
            UpdateItemBounds();
            SetScrollValues();
            Invalidate();
        }
    }

    public void CollapseGroups()
    {
        CollapseGroups(false);
    }

    /// <summary>
    /// Collapses every group and re-lays out. When scrolling to the bottom is requested, the value
    /// is set to Maximum minus the render height, and any error from that assignment, for example a
    /// negative result, is ignored.
    /// </summary>
    public void CollapseGroups(bool scrollToBottomAfterCollapse)
    {
        if (_GroupCollapseSupport == StrataListGroupCollapseType.None)
        {
            return;
        }

        foreach (StrataListViewGroup group in _Groups)
        {
            group.IsCollapsed = true;
        }

        UpdateItemBounds();
        SetScrollValues();

        if (scrollToBottomAfterCollapse)
        {
            try
            {
                if (_VScroll.Visible)
                {
                    _VScroll.Value = _VScroll.Maximum - RenderArea.Height;
                }
            }
            catch
            {
            }
        }

        Invalidate();
    }

    /// <summary>
    /// Sorts, ends the batch, and then either defers layout to handle creation or re-lays out at
    /// once. After a batch the list always scrolls back to the top-left corner.
    /// </summary>
    public void EndUpdate()
    {
        _Items.Sort();
        _IsInUpdate = false;

        if (!IsHandleCreated)
        {
            _UpdateOnHandleCreation = true;

            return;
        }

        UpdateItemBounds();
        _VScroll.Value = _VScroll.Minimum;
        _HScroll.Value = _HScroll.Minimum;
        _Columns.StartingLeft = -_HScroll.Value;
        SetScrollValues();
        Invalidate();
    }

    public void EnsureVisible(StrataListViewItem item)
    {
        UpdateItemBounds();

        // The item's bounds are shrunk by one pixel on each side, so a row whose edges touch the
        // render area still counts as visible.
        var shrunken = new Rectangle(item.Bounds.Left + 1, item.Bounds.Top + 1, item.Bounds.Width - 2, item.Bounds.Height - 2);

        var theoreticalMaximum = 0;

        if (!RenderArea.Contains(shrunken))
        {
            // The target scroll position leaves two rows of space above the item; the bounds are
            // on screen, so the current scroll value is added back. A negative result has its
            // sign flipped.
            theoreticalMaximum = item.Bounds.Top + _VScroll.Value - (_ItemHeight * 2);

            if (theoreticalMaximum < 0)
            {
                theoreticalMaximum *= -1;
            }

            if (theoreticalMaximum > _VScroll.Maximum - RenderArea.Height)
            {
                theoreticalMaximum = _VScroll.Maximum - RenderArea.Height;
            }

            if (theoreticalMaximum < _VScroll.Minimum)
            {
                theoreticalMaximum = _VScroll.Minimum;
            }

            if (theoreticalMaximum > _VScroll.Maximum)
            {
                theoreticalMaximum = _VScroll.Maximum;
            }

            _VScroll.Value = theoreticalMaximum;
        }

        Invalidate();
    }

    /// <summary>
    /// Expands every group, re-lays out and may hide the vertical bar when everything now fits.
    /// </summary>
    public void ExpandGroups()
    {
        if (_GroupCollapseSupport == StrataListGroupCollapseType.None)
        {
            return;
        }

        foreach (StrataListViewGroup group in _Groups)
        {
            group.IsCollapsed = false;
        }

        UpdateItemBounds();
        SetScrollValues();
        Invalidate();
    }

    public void ExpandGroup(StrataListViewGroup group)
    {
        var index = _Groups.IndexOf(group);

        if (index < 0)
        {
            return;
        }

        ExpandGroup(index);
    }

    public void ExpandGroup(int index)
    {
        if (_GroupCollapseSupport == StrataListGroupCollapseType.None)
        {
            return;
        }

        if (_Groups.Count - 1 >= index)
        {
            _Groups[index].IsCollapsed = false;
            UpdateItemBounds();
            SetScrollValues();
            Invalidate();
        }
    }

    /// <summary>
    /// Any state other than Unchecked counts as checked. For a subitem column the parent rows are
    /// returned, and column 0 tests the items themselves.
    /// </summary>
    public StrataListViewItem[] GetCheckedItems(int columnIndex)
    {
        List<StrataListViewItem> result = [];

        foreach (StrataListViewItem item in _Items)
        {
            if (columnIndex == 0)
            {
                if (item.CheckedState != StrataCheckedState.Unchecked)
                {
                    result.Add(item);
                }
            }
            else
            {
                if (item.SubItems[columnIndex - 1].CheckedState != StrataCheckedState.Unchecked)
                {
                    result.Add(item);
                }
            }
        }

        return result.ToArray();
    }

    /// <summary>
    /// The scan stops at the first row without radio support in that column, so only the rows
    /// before it are considered. The first checked row found is returned, or null when none is
    /// checked.
    /// </summary>
    public StrataListViewItem GetActiveRadioItem(int columnIndex)
    {
        List<StrataListViewItem> result = [];

        foreach (StrataListViewItem item in _Items)
        {
            if (columnIndex == 0)
            {
                if (item.RadioSupport == StrataRadioSupportType.None)
                {
                    break;
                }
            }
            else
            {
                if (item.SubItems[columnIndex - 1].RadioSupport == StrataRadioSupportType.None)
                {
                    break;
                }
            }

            if (columnIndex == 0)
            {
                if (item.RadioState == StrataRadioState.Checked)
                {
                    result.Add(item);
                }
            }
            else
            {
                if (item.SubItems[columnIndex - 1].RadioState == StrataRadioState.Checked)
                {
                    result.Add(item);
                }
            }
        }

        if (result.Count == 0)
        {
            return null;
        }

        return result[0];
    }

    public void ScrollToBottom()
    {
        try
        {
            // Errors from setting the value are ignored, for example when Maximum minus the render
            // height is negative.
            if (_VScroll.Visible)
            {
                _VScroll.Value = _VScroll.Maximum - RenderArea.Height;
                Invalidate();
            }
        }
        catch
        {
        }
    }

    public void ScrollToTop()
    {
        try
        {
            _VScroll.Value = 0;
            Invalidate();
        }
        catch
        {
        }
    }

    /// <summary>
    /// Looks the group up by its text through the collection's indexer and applies the state, then
    /// re-lays out.
    /// </summary>
    public void SetGroupCollapseState(string groupText, bool collapsed)
    {
        if (_GroupCollapseSupport == StrataListGroupCollapseType.None)
        {
            return;
        }

        _Groups[groupText].IsCollapsed = collapsed;

        UpdateItemBounds();
        SetScrollValues();
        Invalidate();
    }

    /// <summary>
    /// Sets the vertical bar's width and repositions both bars, then recomputes the scroll ranges.
    /// </summary>
    public void SetScrollBarWidth(int verticalScrollWidth)
    {
        _VScroll.Width = verticalScrollWidth;
        PositionScrollBar();

        SetScrollValues();
        UpdateItemBounds();
    }

    #endregion

    #region Sorting and Searching (Client Methods)

    /// <summary>
    /// Both values are null until the first sort, whether from a header click or from Sort.
    /// </summary>
    public int? SortedColumn
    {
        get;
        private set;
    }

    public StrataSortDirection? SortedDirection
    {
        get;
        private set;
    }

    /// <summary>
    /// Shows every row again and scrolls back to the top.
    /// </summary>
    public void ClearSearch()
    {
        foreach (StrataListViewItem item in _Items)
        {
            item.IsVisibile = true;
        }

        // The rows that remain are shown from the top, within their own scroll range.
        _VScroll.Value = _VScroll.Minimum;
        SetScrollValues();
        Invalidate();
    }

    /// <summary>
    /// The search is case-insensitive and lowercases both texts with the current culture. Column 0
    /// searches the item text and column N searches subitem N - 1. A column past the last subitem
    /// hides every row, while an empty search text matches every row.
    /// </summary>
    public void Search(int columnIndexToSearch, string searchText)
    {
        foreach (StrataListViewItem item in _Items)
        {
            if ((columnIndexToSearch == 0) && item.Text.ToLower().Contains(searchText.ToLower()))
            {
                item.IsVisibile = true;
            }
            else if ((columnIndexToSearch > 0) &&
                     (item.SubItems.Count - 1 >= columnIndexToSearch - 1) &&
                     item.SubItems[columnIndexToSearch - 1].Text.ToLower().Contains(searchText.ToLower()))
            {
                item.IsVisibile = true;
            }
            else
            {
                item.IsVisibile = false;
            }
        }

        // The rows that remain are shown from the top, within their own scroll range.
        _VScroll.Value = _VScroll.Minimum;
        SetScrollValues();
        Invalidate();
    }

    /// <summary>
    /// Records the sort for SortedColumn and SortedDirection and sorts by the given column without
    /// touching its state in the column collection. The header glyph follows the collection's
    /// active sort column.
    /// </summary>
    public void Sort(int columnIndex, StrataSortDirection direction)
    {
        SortedColumn = columnIndex;
        SortedDirection = direction;
        _Items.Sort(_Columns[columnIndex], direction);
        UpdateItemBounds();
        Invalidate();
    }

    #endregion

    #region 'Non-xml' Properties

    /// <summary>
    /// Determines if a radio group can be unchecked via the mouse while already checked.  When false, the only way
    /// a radio item becomes unchecked is when another radio button becomes checked.
    /// </summary>
    [Category(LV_EMBEDDED)]
    [Description("Determines if a radio group can be unchecked via the mouse while already checked.  When false, the only way a radio item becomes unchecked is when another radio button becomes checked.")]
    [DefaultValue(false)]
    public bool AllowCheckedRadioGroupToBeUncheckedByMouse
    {
        get { return _AllowCheckedRadioGroupToBeUncheckedByMouse; }
        set { _AllowCheckedRadioGroupToBeUncheckedByMouse = value; }
    }

    /// <summary>
    /// Determines if the columns can be resized.
    /// </summary>
    [Category("StrataFrame: Appearance")]
    [Description("Determines if the columns can be resized.")]
    [DefaultValue(true)]
    public bool AllowColumnResize
    {
        get
        {
            return _AllowColumnResize;
        }

        set
        {
            if (_AllowColumnResize == value)
            {
                return;
            }

            _AllowColumnResize = value;
        }
    }

    /// <summary>
    /// Determines if the height of the footers will be auto-sized.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines if the height of the footers will be auto-sized.")]
    [DefaultValue(true)]
    public bool AutoSizeFooterText
    {
        get
        {
            return _AutoSizeFooterText;
        }

        set
        {
            if (_AutoSizeFooterText == value)
            {
                return;
            }

            _AutoSizeFooterText = value;
        }
    }

    /// <summary>
    /// The beginning background color of the control.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The beginning background color of the control.")]
    public Color BackgroundColorBegin
    {
        get
        {
            return _BackgroundColorBegin;
        }

        set
        {
            if (_BackgroundColorBegin == value)
            {
                return;
            }

            _BackgroundColorBegin = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The ending background color of the control.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The ending background color of the control.")]
    public Color BackgroundColorEnd
    {
        get
        {
            return _BackgroundColorEnd;
        }

        set
        {
            if (_BackgroundColorEnd == value)
            {
                return;
            }

            _BackgroundColorEnd = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The gradient direction of the background.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The gradient direction of the background.")]
    [DefaultValue(typeof(LinearGradientMode), "ForwardDiagonal")]
    public LinearGradientMode BackgroundGradientDirection
    {
        get
        {
            return _BackgroundGradientDirection;
        }

        set
        {
            if (_BackgroundGradientDirection == value)
            {
                return;
            }

            _BackgroundGradientDirection = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The color of the border when rendered.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The color of the border when rendered.")]
    public Color BorderColor
    {
        get
        {
            return _BorderColor;
        }

        set
        {
            if (_BorderColor == value)
            {
                return;
            }

            _BorderColor = value;
            Invalidate();
        }
    }

    [Browsable(false)]
    public Rectangle ColumnArea
    {
        get
        {
            return new Rectangle(0, 0, Width, _ColumnHeight);
        }
    }

    /// <summary>
    /// The columns that will appear within the list.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("The columns that will appear within the list.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public StrataListViewColumnCollection Columns
    {
        get
        {
            return _Columns;
        }
    }

    /// <summary>
    /// Determines if the columns will be clickable.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("Determines if the columns will be clickable.")]
    [DefaultValue(true)]
    public bool ColumnsClickable
    {
        get
        {
            return _ColumnsClickable;
        }

        set
        {
            if (_ColumnsClickable == value)
            {
                return;
            }

            _ColumnsClickable = value;
        }
    }

    /// <summary>
    /// The font that will be used with the columns.
    /// </summary>
    [Category(LV_FONTS)]
    [Description("The font that will be used with the columns.")]
    public Font ColumnFont
    {
        get
        {
            return _ColumnFont;
        }

        set
        {
            if (_ColumnFont == value)
            {
                return;
            }

            _ColumnFont = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The height of the columns.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The height of the columns.")]
    [DefaultValue(24)]
    public int ColumnHeight
    {
        get
        {
            return _ColumnHeight;
        }

        set
        {
            if (_ColumnHeight == value)
            {
                return;
            }

            _ColumnHeight = value;
            // The new height also goes to the column collection, where the header bounds are
            // computed.
            _Columns.ColumnHeight = _ColumnHeight;
            Invalidate();
        }
    }

    /// <summary>
    /// This property allows a collection of fonts to be created for use when populating the list.  Each cell can have
    /// a unique font.  To do so, it can be assigned a key from within this collection which in turn will be used
    /// when rendering that cell.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("This property allows a collection of fonts to be created for use when populating the list.  Each cell can have a unique font.  To do so, it can be assigned a key from within this collection which in turn will be used when rendering that cell.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public StrataListViewFontItemCollection CustomFonts
    {
        get
        {
            return _CustomFonts;
        }
    }

    /// <summary>
    /// Determines if horizontal grid lines will be rendered.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines if horizontal grid lines will be rendered.")]
    [DefaultValue(false)]
    public bool GridLineHorizontal
    {
        get { return _GridLineHorizontal; }
        set
        {
            if (_GridLineHorizontal == value)
            {
                return;
            }
            _GridLineHorizontal = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines the opacity of the grid lines.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines the opacity of the grid lines.")]
    [DefaultValue(128)]
    public int GridLineOpacity
    {
        get
        {
            return _GridLineOpacity;
        }

        set
        {
            if (_GridLineOpacity == value)
            {
                return;
            }

            // Values outside 0 to 255 are ignored without error.
            if ((value >= 0) && (value <= 255))
            {
                _GridLineOpacity = value;
                Invalidate();
            }
        }
    }

    /// <summary>
    /// Returns the total width of the footer area. Call when visibility of columns changes
    /// </summary>
    [Browsable(false)]
    internal int FooterAreaWidth
    {
        // The width available to footer text, passed to layout for measuring. Example: 400 pixels
        // of columns, a start column at 100 and no offset give 299.
        get
        {
            // Default to 10, otherwise it will have issues sizing the string
            var result = 10;

            if (_Columns.Count > 0 && _StartFooterAtColumnIndex >= 0 && _StartFooterAtColumnIndex <= _Columns.Count - 1)
            {
                int startingLeft = _Columns.GetStartingLeft(_StartFooterAtColumnIndex);
                result = TotalWidthOfAllColumns - startingLeft - _FooterXOffset - 1;
            }

            return result;
        }
        
    }

    /// <summary>
    /// The footer font that will be used when a footer is applied to a list item.
    /// </summary>
    [Category(LV_FONTS)]
    [Description("The footer font that will be used when a footer is applied to a list item.")]
    public Font FooterFont
    {
        get
        {
            return _FooterFont;
        }

        set
        {
            if (_FooterFont == value)
            {
                return;
            }

            _FooterFont = value;
        }
    }

    /// <summary>
    /// The X offset in pixels that will be applied to the footer when rendering.  This will be added in addition
    /// to the StartFooterAtColumnIndex property.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The X offset in pixels that will be applied to the footer when rendering.  This will be added in addition to the StartFooterAtColumnIndex property.")]
    [DefaultValue(0)]
    public int FooterXOffset
    {
        get { return _FooterXOffset; }

        set
        {
            if (_FooterXOffset == value)
            {
                return;
            }

            _FooterXOffset = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Forces the list to gain focus when the mouse enters into the area of the list.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("Forces the list to gain focus when the mouse enters into the area of the list.")]
    [DefaultValue(false)]
    public bool ForceFocusOnMouseEnter
    {
        get
        {
            return _ForceFocusOnMouseEnter;
        }

        set
        {
            if (_ForceFocusOnMouseEnter == value)
            {
                return;
            }

            _ForceFocusOnMouseEnter = value;
        }
    }

    /// <summary>
    /// Determines if the groups will be automatically sorted within the internal collection.  If this property is set
    /// to false, groups will be shown in the order they were added to the collection.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines if the groups will be automatically sorted within the internal collection.  If this property is set to false, groups will be shown in the order they were added to the collection.")]
    [DefaultValue(true)]
    public bool GroupAutoSort
    {
        get
        {
            return _GroupAutoSort;
        }

        set
        {
            if (_GroupAutoSort == value)
            {
                return;
            }

            _GroupAutoSort = value;
            // The flag is passed to the group collection, which does the sorting.
            _Groups.AllowSorting = _GroupAutoSort;
        }
    }

    /// <summary>
    /// Determines the sort direction that will be applied if the groups are automatically sorted.  Only referenced
    /// if the GroupAutoSort property is set to True.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines the sort direction that will be applied if the groups are automatically sorted.  Only referenced if the GroupAutoSort property is set to True.")]
    [DefaultValue(typeof(StrataSortDirection), "Ascending")]
    public StrataSortDirection GroupAutoSortDirection
    {
        get
        {
            return _GroupAutoSortDirection;
        }

        set
        {
            if (_GroupAutoSortDirection == value)
            {
                return;
            }

            _GroupAutoSortDirection = value;
            // The direction is passed to the group collection, which applies it when it sorts.
            _Groups.SortDirection = _GroupAutoSortDirection;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines the size of the collapse button for a group item.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines the size of the collapse button for a group item.")]
    [DefaultValue(typeof(Size), "13,13")]
    public Size GroupCollapseButtonSize
    {
        get
        {
            return _GroupCollapseButtonSize;
        }

        set
        {
            if (_GroupCollapseButtonSize == value)
            {
                return;
            }

            _GroupCollapseButtonSize = value;
            // Re-lays out so rows and groups reflect the new button size on the next paint.
            UpdateItemBounds();
            Invalidate();
        }
    }

    /// <summary>
    /// When true, the backdrop of a collapsable button will not be rendered when in a normal state, just the arrow.
    /// This only applies to a collapsable button on a group.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("When true, the backdrop of a collapsable button will not be rendered when in a normal state, jsut the arrow. This only applies to a collapsable button on a group.")]
    [DefaultValue(false)]
    public bool GroupCollapseButtonHideBackOnNormalStates
    {
        get
        {
            return _GroupCollapseButtonHideBackOnNormalStates;
        }

        set
        {
            if (_GroupCollapseButtonHideBackOnNormalStates == value)
            {
                return;
            }

            _GroupCollapseButtonHideBackOnNormalStates = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines the location of the group button when shown.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines the location of the group button when shown.")]
    [DefaultValue(typeof(StrataListGroupCollapseButtonLocation), "Left")]
    public StrataListGroupCollapseButtonLocation GroupCollapseButtonLocation
    {
        get
        {
            return _GroupCollapseButtonLocation;
        }

        set
        {
            if (_GroupCollapseButtonLocation == value)
            {
                return;
            }

            _GroupCollapseButtonLocation = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines the size of the arrow within the collapse button.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines the size of the arrow within the collapse button.")]
    [DefaultValue(typeof(Size), "7,4")]
    public Size GroupCollapseButtonArrowSize
    {
        get
        {
            return _GroupCollapseButtonArrowSize;
        }

        set
        {
            if (_GroupCollapseButtonArrowSize == value)
            {
                return;
            }

            // The arrow must be at least 4 by 3 and strictly smaller than the button in both
            // directions; any other size is ignored.
            if (value.Width >= 4 &&
                value.Height >= 3 &&
                value.Width < _GroupCollapseButtonSize.Width &&
                value.Height < _GroupCollapseButtonSize.Height)
            {
                _GroupCollapseButtonArrowSize = value;
            }
        }
    }

    /// <summary>
    /// Determines the support that will exist for a group item in regards to collapsing.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines the support that will exist for a group item in regards to collapsing.")]
    [DefaultValue(typeof(StrataListGroupCollapseType), "CollapsableButton")]
    public StrataListGroupCollapseType GroupCollapseSupport
    {
        get
        {
            return _GroupCollapseSupport;
        }

        set
        {
            if (_GroupCollapseSupport == value)
            {
                return;
            }

            _GroupCollapseSupport = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The default text that will be used for a default group when a group is not supplied to an item.  This is ONLY
    /// used if a group has been supplied to at least one item within the list.  This is the default text that will be
    /// used for the group for any item not supplied a group while others have groups.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The default text that will be used for a default group when a group is not supplied to an item.  This is ONLY used if a group has been supplied to at least one item within the list.  This is the default text that will be used for the group for any item not supplied a group while others have groups.")]
    [DefaultValue("Default")]
    public string GroupDefaultText
    {
        get { return _GroupDefaultText; }

        set
        {
            if (_GroupDefaultText == value)
            {
                return;
            }

            _GroupDefaultText = value;
            // The text is passed to the group collection.
            _Groups.DefaultText = value;
        }
    }

    /// <summary>
    /// The font that will be used for the text within a group item.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The font that will be used for the text within a group item.")]
    public Font GroupFont
    {
        get
        {
            return _GroupFont;
        }

        set
        {
            if (_GroupFont == value)
            {
                return;
            }

            _GroupFont = value;
        }
    }

    /// <summary>
    /// The height of the group headers if shown.  If no group is associated with an item this property has no effect.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The height of the group headers if shown.  If no group is associated with an item this property has no effect.")]
    [DefaultValue(20)]
    public int GroupHeight
    {
        get { return _GroupHeight; }

        set
        {
            if (_GroupHeight == value)
            {
                return;
            }

            _GroupHeight = value;
            // Re-lays out because the group row height changes every position below it.
            UpdateItemBounds();
            Invalidate();
        }
    }

    /// <summary>
    /// Determines how a group item will render itself.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines how a group item will render itself.")]
    [DefaultValue(typeof(StrataListGroupRenderStyle), "LineBelow")]
    public StrataListGroupRenderStyle GroupRenderStyle
    {
        get
        {
            return _GroupRenderStyle;
        }

        set
        {
            if (_GroupRenderStyle == value)
            {
                return;
            }

            _GroupRenderStyle = value;
            Invalidate();
        }
    }

    /// <summary>
    /// A collection of groups to which list items can be assigned.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("A collection of groups to which list items can be assigned.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public StrataListViewGroupCollection Groups
    {
        get
        {
            return _Groups;
        }

        set
        {
            if (_Groups == value)
            {
                return;
            }

            _Groups = value;
        }
    }

    /// <summary>
    /// The font that will be used for list item headers (when one exists).
    /// </summary>
    [Category(LV_FONTS)]
    [Description("The font that will be used for list item headers (when one exists).")]
    public Font HeaderFont
    {
        get
        {
            return _HeaderFont;
        }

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

    /// <summary>
    /// The height of the footer items when used on a list item.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The height of the footer items when used on a list item.")]
    [DefaultValue(36)]
    public int ItemFooterHeight
    {
        get
        {
            return _ItemFooterHeight;
        }

        set
        {
            // Only repaints. Fixed-height footers are re-measured by the layout that runs on each
            // paint.
            if (_ItemFooterHeight == value) return;

            _ItemFooterHeight = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The opacity of the footer text when used on a list item.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The height of the footer items when used on a list item.")]
    [DefaultValue(200)]
    public int ItemFooterTextOpacity
    {
        get { return _ItemFooterTextOpacity; }

        set
        {
            if (_ItemFooterTextOpacity == value)
            {
                return;
            }

            // Values outside 0 to 255 are ignored.
            if (value >= 0 && value <= 255)
            {
                _ItemFooterTextOpacity = value;
                Invalidate();
            }
        }
    }

    /// <summary>
    /// The height of the item headers when used on a list item.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The height of the item headers when used on a list item.")]
    [DefaultValue(24)]
    public int ItemHeaderHeight
    {
        get
        {
            return _ItemHeaderHeight;
        }

        set
        {
            if (_ItemHeaderHeight == value)
            {
                return;
            }

            _ItemHeaderHeight = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines if an item header will remain stationary on horizontal scrolls.  If there is no horizontal
    /// scroll visible this property is unused.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines if an item header will remain stationary on horizontal scrolls.  If there is no horizontal scroll visible this property is unused.")]
    [DefaultValue(true)]
    public bool ItemHeaderIsStationary
    {
        get
        {
            return _ItemHeaderIsStationary;
        }

        set
        {
            if (_ItemHeaderIsStationary == value)
            {
                return;
            }

            _ItemHeaderIsStationary = value;
        }
    }

    /// <summary>
    /// The height of each item within the list.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The height of each item within the list.")]
    [DefaultValue(20)]
    public int ItemHeight
    {
        get
        {
            return _ItemHeight;
        }

        set
        {
            if (_ItemHeight == value)
            {
                return;
            }

            // Only repaints. The scroll range follows the new height the next time SetScrollValues
            // runs.
            _ItemHeight = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The list items that will appear within the control.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("The list items that will appear within the control.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public StrataListViewItemCollection Items
    {
        get
        {
            return _Items;
        }
    }

    /// <summary>
    /// The normal color of an embedded link.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The normal color of an embedded link.")]
    [DefaultValue(typeof(Color), "Blue")]
    public Color LinkColor
    {
        get { return _LinkColor; }
        set
        {
            if (_LinkColor == value)
            {
                return;
            }
            _LinkColor = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The message that will appear when there are no items in the list and the ShowNoListItemsMessage property is set to true.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("The message that will appear when there are no items in the list and the ShowNoListItemsMessage property is set to true.")]
    [DefaultValue("No list items available.")]
    public string NoListItemsMessage
    {
        get { return _NoListItemsMessage; }

        set
        {
            if (_NoListItemsMessage == value)
            {
                return;
            }

            _NoListItemsMessage = value;

            // The change is repainted only when the message is actually on screen.
            if (_ShowNoListItemsMessage && (_Items.Count == 0))
            {
                Invalidate();
            }
        }
    }

    /// <summary>
    /// The text color of the No List Items Message when being shown.  Requires there to be no items within the list and
    /// the ShowNoListItemsMessage property to be set to True.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The text color of the No List Items Message when being shown.  Requires there to be no items within the list and the ShowNoListItemsMessage property to be set to True.")]
    public Color NoListItemsMessageColor
    {
        get
        {
            return _NoListItemsMessageColor;
        }

        set
        {
            if (_NoListItemsMessageColor == value)
            {
                return;
            }

            _NoListItemsMessageColor = value;

            if (_ShowNoListItemsMessage && (_Items.Count == 0))
            {
                Invalidate();
            }
        }
    }

    /// <summary>
    /// Determines the maximum height of an embedded progress bar.  This applies to all progress bars that appear
    /// within the control versus being managed on a per progress bar basis.
    /// </summary>
    [Category(LV_EMBEDDED)]
    [Description("Determines the maximum height of an embedded proress bar.  This applies to all progress bars that appear within the control versus being managed on a per progress bar basis.")]
    [DefaultValue(14)]
    public int ProgressBarMaxHeight
    {
        get
        {
            return _ProgressBarMaxHeight;
        }

        set
        {
            if (_ProgressBarMaxHeight == value)
            {
                return;
            }

            _ProgressBarMaxHeight = value;
        }
    }

    /// <summary>
    /// The area where rows are drawn: inside the border, beside a visible vertical bar, above a
    /// visible horizontal bar and below the header. Example: a 300 by 200 control with a border, a
    /// visible 17-pixel vertical bar and a 24-pixel header gives (1, 25, 281, 174).
    /// </summary>
    [Browsable(false)]
    public Rectangle RenderArea
    {
        get
        {
            var renderWidth = Width;
            var renderHeight = Height;
            var top = 0;
            var left = 0;

            if (_ShowBorder)
            {
                top = 1;
                left = 1;
                renderWidth -= 2;
                renderHeight -= 2;
            }

            if (_VScroll.Visible)
            {
                renderWidth -= _VScroll.Width;
            }

            if (_HScroll.Visible)
            {
                renderHeight -= _HScroll.Height;
            }

            if (_ShowHeader)
            {
                top += _ColumnHeight;
                renderHeight -= _ColumnHeight;
            }

            return new Rectangle(left, top, renderWidth, renderHeight);
        }
    }

    /// <summary>
    /// Determines the opacity of the row selections.  This controls the background color of a selected list item.  The
    /// valid values are from 0 (invisible) to 255 (fully opaque).
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines the opacity of the row selections.  This controls the background color of a selected list item.  The valid values are from 0 (invisible) to 255 (fully opaque).")]
    [DefaultValue(255)]
    public int RowSelectionOpacity
    {
        get
        {
            return _RowSelectionOpacity;
        }

        set
        {
            if (_RowSelectionOpacity == value)
            {
                return;
            }

            if (value < 0 || value > 255)
            {
                return;
            }

            _RowSelectionOpacity = value;
            Invalidate();
        }
    }

    /// <summary>
    /// A new array on each call, in collection order; the first entry is the topmost selected row.
    /// </summary>
    [Browsable(false)]
    public StrataListViewItem[] SelectedItems
    {
        get
        {
            List<StrataListViewItem> selected = [];

            foreach (StrataListViewItem item in _Items)
            {
                if (item.Selected)
                {
                    selected.Add(item);
                }
            }

            return selected.ToArray();
        }
    }

    /// <summary>
    /// When true, the selection will take place in regards to rendering immediately, however, the selection events
    /// will not be raised for the amount of time specified in the SelectionDelayTimeout property.  An example of
    /// when this may be used is when the code that handles the SelectedItemChanged event navigates to another screen,
    /// the user may lose reference as to their selection.  This allows them to see the selection before the list
    /// goes away.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("When true, the selection will take place in regards to rendering immediately, however, the selection events will not be raised for the amount of time specified in the SelectionDelayTimeout property.  An example of when this may be used is when the code that handles the SelectedItemChanged event navigates to another screen, the user may lose reference as to their selection.  This allows them to see the selection before the list goes away.")]
    [DefaultValue(false)]
    public bool SelectionDelay
    {
        get
        {
            return _SelectionDelay;
        }
        set
        {
            if (_SelectionDelay == value)
            {
                return;
            }

            _SelectionDelay = value;
        }
    }

    /// <summary>
    /// The selection delay timeout is only used when the SelectionDelay property is set to true.  This is the amount of
    /// time, in milliseconds (i.e. 500 is half of a second) before the selection events are fired after a selection takes
    /// place.  The valid values are between 100 - 3000.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("The selection delay timeout is only used when the SelectionDelay property is set to true.  This is the amount of time, in milliseconds (i.e. 500 is half of a second) before the selection events are fired after a selection takes place.  The valid values are between 100 - 3000.")]
    [DefaultValue(500)]
    public int SelectionDelayTimeout
    {
        get
        {
            return _SelectionDelayTimeout;
        }
        set
        {
            if (_SelectionDelayTimeout == value)
            {
                return;
            }

            // Values outside 100 to 3000 are ignored.
            if (value >= 100 && value <= 3000)
            {
                _SelectionDelayTimeout = value;
            }
        }
    }

    /// <summary>
    /// Determines if the border will be shown.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines if the border will be shown.")]
    [DefaultValue(true)]
    public bool ShowBorder
    {
        get
        {
            return _ShowBorder;
        }

        set
        {
            if (_ShowBorder == value)
            {
                return;
            }

            _ShowBorder = value;
            Invalidate();
            // The bars move inside or outside the 1-pixel border.
            PositionScrollBar();
        }
    }

    /// <summary>
    /// When True, the header and body of an item will show distinct back color differences.  This is just a visual
    /// element to have a more distinct break between the groups.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("When True, the header and body of an item will show distinct back color differences.  This is just a visual element to have a more distinct break between the groups.")]
    [DefaultValue(false)]
    public bool ShowDistinctGroupingsOnSelection
    {
        get
        {
            return _ShowDistinctGroupingsOnSelection;
        }

        set
        {
            if (_ShowDistinctGroupingsOnSelection == value)
            {
                return;
            }

            _ShowDistinctGroupingsOnSelection = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines if the groups will be shown within the list even if one has been assigned to a list item.  This is
    /// the trump property that will either show or hide groups.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines if the groups will be shown within the list even if one has been assigned to a list item.  This is the trump property that will either show or hide groups.")]
    [DefaultValue(true)]
    public bool ShowGroups
    {
        get
        {
            return _ShowGroups;
        }

        set
        {
            if (_ShowGroups == value)
            {
                return;
            }

            _ShowGroups = value;
            // Re-lays out and recomputes scrolling because group rows are added or removed from
            // the layout.
            UpdateItemBounds();
            SetScrollValues();
            Invalidate();
        }
    }

    /// <summary>
    /// Determines if the column header will be shown.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines if the column header will be shown.")]
    [DefaultValue(true)]
    public bool ShowHeader
    {
        get
        {
            return _ShowHeader;   
        }

        set
        {
            if (_ShowHeader == value)
            {
                return;
            }

            // Only repaints. RenderArea already depends on this flag, and the scroll range follows
            // on the next SetScrollValues.
            _ShowHeader = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines if the list will show a no items message.  When true, if there are no items within the list a message
    /// set within the NoListItemsMessage property will be rendered (ignoring columns) within the list area.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("Determines if the list will show a no items message.  When true, if there are no items within the list a message set within the NoListItemsMessage property will be rendered (ignoring columns) within the list area.")]
    [DefaultValue(true)]
    public bool ShowNoListItemsMessage
    {
        get
        {
            return _ShowNoListItemsMessage;
        }

        set
        {
            if (_ShowNoListItemsMessage == value)
            {
                return;
            }

            _ShowNoListItemsMessage = value;

            // Repaints only when the list is empty and the message is affected.
            if (_Items.Count == 0)
            {
                Invalidate();
            }
        }
    }

    /// <summary>
    /// The image list that will be referenced when attaching an image to a list element.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("The image list that will be referenced when attaching an image to a list element.")]
    public ImageList SmallImageList
    {
        get { return _SmallImageList; }

        set
        {
            if (_SmallImageList == value)
            {
                return;
            }

            _SmallImageList = value;
        }
    }

    /// <summary>
    /// Determines at what column index the footer will begin rendering.
    /// </summary>
    [Category(LV_APPEAR)]
    [Description("Determines at what column index the footer will begin rendering.")]
    [DefaultValue(0)]
    public int StartFooterAtColumnIndex
    {
        get { return _StartFooterAtColumnIndex; }

        set
        {
            if (_StartFooterAtColumnIndex == value)
            {
                return;
            }

            _StartFooterAtColumnIndex = value;
        }
    }

    /// <summary>
    /// Determines if the list will allow more than one list item to be selected at any one time.
    /// </summary>
    [Category(LV_BEHAVIOR)]
    [Description("Determines if the list will allow more than one list item to be selected at any one time.")]
    [DefaultValue(false)]
    public bool SupportMultiSelect
    {
        get
        {
            return _SupportMultiSelect;
        }

        set
        {
            if (_SupportMultiSelect == value)
            {
                return;
            }

            _SupportMultiSelect = value;
        }
    }

    /// <summary>
    /// The font that will be used with the text items.
    /// </summary>
    [Category(LV_FONTS)]
    [Description("The font that will be used with the text items.")]
    public Font TextFont
    {
        get
        {
            return _TextFont;
        }

        set
        {
            if (_TextFont == value)
            {
                return;
            }

            _TextFont = value;
            Invalidate();
        }
    }

    /// <summary>
    /// Determines the level of StrataFrame theme support on the control.
    /// </summary>
    [Category(LV_THEME)]
    [Description("Determines the level of StrataFrame theme support on the control.")]
    [DefaultValue(typeof(ApplicationThemeSupport), "Full")]
    public ApplicationThemeSupport ThemeSupport
    {
        get { return _ThemeSupport; }

        set
        {
            if (_ThemeSupport == value)
            {
                return;
            }

            _ThemeSupport = value;
            Invalidate();
        }
    }

    /// <summary>
    /// The designer finds the Reset and ShouldSerialize methods by name for each property. They
    /// restore the defaults and keep default values out of the generated code.
    /// </summary>
    private void ResetBackgroundColorBegin()
    {
        _BackgroundColorBegin = Color.White;
        Invalidate();
    }

    private void ResetBackgroundColorEnd()
    {
        _BackgroundColorEnd = Color.WhiteSmoke;
        Invalidate();
    }

    private void ResetBorderColor()
    {
        _BorderColor = Color.Black;
        Invalidate();
    }

    private void ResetColumnFont()
    {
        _ColumnFont = new Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point);
        Invalidate();
    }

    private void ResetFooterFont()
    {
        _FooterFont = new Font("Segoe UI", 8, FontStyle.Regular, GraphicsUnit.Point);
        Invalidate();
    }

    private void ResetGroupFont()
    {
        _GroupFont = new Font("Segoe UI", 9, FontStyle.Bold, GraphicsUnit.Point);
        Invalidate();
    }

    private void ResetHeaderFont()
    {
        _HeaderFont = new Font("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Point);
        Invalidate();
    }

    private void ResetNoListItemsMessageColor()
    {
        _NoListItemsMessageColor = Color.Black;
        Invalidate();
    }

    private void ResetTextFont()
    {
        _TextFont = new Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point);
        Invalidate();
    }

    private bool ShouldSerializeBackgroundColorBegin()
    {
        return _BackgroundColorBegin != Color.White;
    }

    private bool ShouldSerializeBackgroundColorEnd()
    {
        return _BackgroundColorEnd != Color.WhiteSmoke;
    }

    private bool ShouldSerializeBorderColor()
    {
        return _BorderColor != Color.Black;
    }

    private bool ShouldSerializeColumnFont()
    {
        // The current font is compared by value against a font built with the default settings.
        return !_ColumnFont.Equals(new Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point));
    }

    private bool ShouldSerializeFooterFont()
    {
        return !_FooterFont.Equals(new Font("Segoe UI", 8, FontStyle.Regular, GraphicsUnit.Point));
    }

    private bool ShouldSerializeGroupFont()
    {
        return !_GroupFont.Equals(new Font("Segoe UI", 9, FontStyle.Bold, GraphicsUnit.Point));
    }

    private bool ShouldSerializeHeaderFont()
    {
        return !_HeaderFont.Equals(new Font("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Point));
    }

    private bool ShouldSerializeNoListItemsMessageColor()
    {
        return _NoListItemsMessageColor != Color.Black;
    }

    private bool ShouldSerializeTextFont()
    {
        return !_TextFont.Equals(new Font("Segoe UI", 9, FontStyle.Regular, GraphicsUnit.Point));
    }

    #endregion

    /// <summary>
    /// Used by SetScrollValues to call itself again on the UI thread.
    /// </summary>
    public delegate void NoParmsDelegate();
}

#endregion
