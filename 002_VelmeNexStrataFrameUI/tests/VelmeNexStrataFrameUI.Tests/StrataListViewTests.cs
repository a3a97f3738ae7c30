/*
 * Tests for the list view control, which drive it through a subclass that calls its protected
 * mouse, keyboard and paint handlers directly. Each test gets a new instance and so a new 320x240
 * form holding a 300x200 list. The list has a 150-wide Name column and a 100-wide Value column,
 * and the constructor shows the form before the test body runs. Small helpers add rows, pick a
 * point in the Name column at a row's vertical middle, and read back selected indexes and item
 * texts. Several tests paint to a bitmap before they read Bounds or click, and the assertions read
 * sizes, pixels, selection and raised events.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using VelmeNex.StrataFrame.UI;
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Windows.Forms;
using Xunit;

namespace VelmeNexStrataFrameUI.Tests;

/// <summary>
/// xUnit builds a fresh instance for every test and calls Dispose afterwards, so the form and list
/// never carry state from one test to the next.
/// </summary>
public class StrataListViewTests : IDisposable
{
    /// <summary>The list with the mouse and keyboard driven as WinForms drives them.</summary>
    private class TestList : StrataListView
    {
        /// <summary>
        /// Sends a move with no button held, zero clicks and zero wheel delta, the same event a
        /// hovering pointer produces.
        /// </summary>
        public void MoveTo(Point p) => OnMouseMove(new MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0));

        /// <summary>
        /// Presses the modifier before the click and releases it after, so the list sees Ctrl or
        /// Shift held across both the mouse down and the mouse up.
        /// </summary>
        public void ClickAt(Point p, Keys modifier = Keys.None)
        {
            if (modifier != Keys.None)
                OnKeyDown(new KeyEventArgs(modifier));
            // The move comes first so the list receives the pointer at p before the press, in the
            // order a real pointer produces.
            MoveTo(p);
            OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
            OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
            if (modifier != Keys.None)
                OnKeyUp(new KeyEventArgs(modifier));
        }

        /// <summary>
        /// Only one move, with the left button held, comes between the press at from and the
        /// release at to, so a drag of any length arrives as a single step.
        /// </summary>
        public void Drag(Point from, Point to)
        {
            MoveTo(from);
            OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, from.X, from.Y, 0));
            OnMouseMove(new MouseEventArgs(MouseButtons.Left, 0, to.X, to.Y, 0));
            OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, to.X, to.Y, 0));
        }

        public void Press(Keys key)
        {
            OnKeyDown(new KeyEventArgs(key));
            OnKeyUp(new KeyEventArgs(key));
        }

        /// <summary>
        /// IsInputKey is the WinForms hook that decides whether arrow keys reach the control or
        /// move focus. This property is true only when both plain Down and Shift+Up are accepted.
        /// </summary>
        public bool TakesArrowKeys => IsInputKey(Keys.Down) && IsInputKey(Keys.Up | Keys.Shift);

        /// <summary>
        /// DrawToBitmap renders the control at its own 300x200 size. The caller owns and disposes
        /// the returned bitmap.
        /// </summary>
        public Bitmap PaintToBitmap()
        {
            var bitmap = new Bitmap(Width, Height);
            DrawToBitmap(bitmap, new Rectangle(0, 0, Width, Height));
            return bitmap;
        }
    }

    /// <summary>
    /// Combining the key code with the modifier flag makes the KeyEventArgs report ControlKey as
    /// KeyCode and Control as Modifiers at the same time; Shift is built the same way.
    /// </summary>
    private const Keys Ctrl = Keys.ControlKey | Keys.Control;
    private const Keys Shift = Keys.ShiftKey | Keys.Shift;
    private readonly Form _Form = new Form { ClientSize = new Size(320, 240) };
    private readonly TestList _List = new TestList { Size = new Size(300, 200) };

    public StrataListViewTests()
    {
        // The theme is set on the type, so it is shared by all tests. It is reset here because one
        // test replaces it with a red-bordered theme.
        ApplicationTheme.ThemeProperties = new CoolBreezeTheme();
        _List.Columns.Add(new StrataListViewColumn { Text = "Name", Width = 150 });
        _List.Columns.Add(new StrataListViewColumn { Text = "Value", Width = 100 });
        _Form.Controls.Add(_List);
        // Showing the form creates the window handles the list needs before any event is sent to
        // it.
        _Form.Show();
    }

    public void Dispose() => _Form.Dispose();

    /// <summary>
    /// Each row gets exactly one sub-item, the value, which falls under the Value column.
    /// </summary>
    private StrataListViewItem Add(string text, string value = "")
    {
        var item = new StrataListViewItem(text, "");
        item.SubItems.Add(value);
        _List.Items.Add(item);
        return item;
    }

    private void AddRows(int count)
    {
        for (int i = 0; i < count; i++)
            Add("item " + i, i.ToString());
    }

    /// <summary>
    /// x = 60 always lies in the Name column, which spans 0 to 150. y is the row's middle by
    /// integer division, so a row with Top 44 and Height 20 gives y = 54.
    /// </summary>
    private static Point Centre(StrataListViewItem item) => new Point(60, item.Bounds.Top + item.Bounds.Height / 2);

    /// <summary>
    /// Indexes are reported in the order SelectedItems enumerates, and the assertions compare them
    /// in that order.
    /// </summary>
    private int[] Selected() => _List.SelectedItems.Select(i => _List.Items.IndexOf(i)).ToArray();

    private string[] Texts() => Enumerable.Range(0, _List.Items.Count).Select(i => _List.Items[i].Text).ToArray();

    /// <summary>
    /// One group holds a two-state checked row with a progress sub-item, a row with a header and
    /// footer plus a link sub-item, and a checked radio row.
    /// </summary>
    [Fact]
    public void ItemsWithEmbeddedControlsHeadersAndFootersLayOutAndPaint()
    {
        var fruit = new StrataListViewGroup("Fruit");
        _List.Groups.Add(fruit);
        var check = new StrataListViewItem("check", "", StrataCheckBoxSupportType.TwoState, StrataCheckedState.Checked) { Group = fruit };
        check.SubItems.Add("50%", 50, 100, true, true, true);
        var headed = new StrataListViewItem("Header", "headed", "A footer under the row", "", StrataCheckBoxSupportType.None, StrataCheckedState.Unchecked) { Group = fruit };
        headed.SubItems.Add("link", StrataEmbeddedControlType.Link);
        var radio = new StrataListViewItem("radio", "", StrataRadioSupportType.Normal, StrataRadioState.Checked) { Group = fruit };
        radio.SubItems.Add("x");
        _List.Items.Add(check);
        _List.Items.Add(headed);
        _List.Items.Add(radio);

        // The bitmap is painted before the Bounds are read.
        using var bitmap = _List.PaintToBitmap();

        // A plain check row is 20 pixels high. The headed row must exceed 44 pixels, the rows must
        // stack with no gap, and the group's caption must end where its first row starts.
        Assert.Equal(20, check.Bounds.Height);
        Assert.True(headed.Bounds.Height > 20 + 24);
        Assert.Equal(headed.Bounds.Bottom, radio.Bounds.Top);
        Assert.Equal(fruit.Bounds.Bottom, check.Bounds.Top);
    }

    /// <summary>
    /// Values are cherry 1, apple 3, banana 2, so sorting by name and sorting by value give
    /// different orders.
    /// </summary>
    [Fact]
    public void ColumnClicksSortAscendingThenDescendingAndANewColumnStartsAscending()
    {
        Add("cherry", "1");
        Add("apple", "3");
        Add("banana", "2");
        StrataListViewColumn clicked = null;
        _List.ColumnClicked += (s, e) => clicked = e.Column;
        // y = 12 lies inside the 24-pixel header row. x = 75 falls in the Name column (0 to 150)
        // and x = 200 falls in the Value column (150 to 250).
        var name = new Point(75, 12);
        var value = new Point(200, 12);

        _List.ClickAt(name);
        Assert.Same(_List.Columns[0], clicked);
        Assert.Equal(new[] { "apple", "banana", "cherry" }, Texts());
        _List.ClickAt(name);
        Assert.Equal(new[] { "cherry", "banana", "apple" }, Texts());
        // A first click on Value sorts ascending by value: cherry 1, banana 2, apple 3. That
        // equals the current name-descending order, so the texts do not change.
        _List.ClickAt(value);
        Assert.Equal(new[] { "cherry", "banana", "apple" }, Texts());
        // Going back to Name starts ascending again rather than continuing the earlier descending
        // state.
        _List.ClickAt(name);
        Assert.Equal(new[] { "apple", "banana", "cherry" }, Texts());
        Assert.Equal(StrataSortDirection.Ascending, _List.SortedDirection);
    }

    /// <summary>
    /// Four clicks give four selection changes: 2 is selected, Ctrl adds 5, a plain click on 2
    /// drops 5, and Ctrl on 2 clears it.
    /// </summary>
    [Fact]
    public void MouseSelectsTogglesWithCtrlAndAPlainClickLeavesOneSelected()
    {
        AddRows(8);
        _List.SupportMultiSelect = true;
        var changes = 0;
        _List.SelectedItemChanged += (s, e) => changes++;

        _List.ClickAt(Centre(_List.Items[2]));
        _List.ClickAt(Centre(_List.Items[5]), Ctrl);
        Assert.Equal(new[] { 2, 5 }, Selected());
        _List.ClickAt(Centre(_List.Items[2]));
        Assert.Equal(new[] { 2 }, Selected());
        _List.ClickAt(Centre(_List.Items[2]), Ctrl);
        Assert.Empty(Selected());
        Assert.Equal(4, changes);
    }

    /// <summary>
    /// The plain click sets the anchor and Shift selects through to the clicked row. Anchor 7 with
    /// Shift on 3 gives 3 to 7; anchor 1 with Shift on 4 gives 1 to 4.
    /// </summary>
    [Fact]
    public void ShiftClickSelectsTheRangeFromTheAnchorAboveOrBelow()
    {
        AddRows(8);
        _List.SupportMultiSelect = true;

        _List.ClickAt(Centre(_List.Items[7]));
        _List.ClickAt(Centre(_List.Items[3]), Shift);
        Assert.Equal(new[] { 3, 4, 5, 6, 7 }, Selected());

        _List.ClickAt(Centre(_List.Items[1]));
        _List.ClickAt(Centre(_List.Items[4]), Shift);
        Assert.Equal(new[] { 1, 2, 3, 4 }, Selected());
    }

    /// <summary>
    /// With nothing selected, Down picks row 0. The three further Downs from row 0 stop at the last
    /// row, 2, and then Up steps back to 1.
    /// </summary>
    [Fact]
    public void ArrowKeysMoveTheSelection()
    {
        AddRows(3);
        Assert.True(_List.TakesArrowKeys);

        _List.Press(Keys.Down);
        Assert.Equal(new[] { 0 }, Selected());
        _List.Press(Keys.Down);
        _List.Press(Keys.Down);
        _List.Press(Keys.Down);
        Assert.Equal(new[] { 2 }, Selected());
        _List.Press(Keys.Up);
        Assert.Equal(new[] { 1 }, Selected());
    }

    /// <summary>
    /// The list is painted so the group header has bounds, then the click lands 8 pixels into the
    /// header at its vertical middle.
    /// </summary>
    [Fact]
    public void GroupHeaderClickCollapsesItsItems()
    {
        var groupA = new StrataListViewGroup("A");
        var groupB = new StrataListViewGroup("B");
        _List.Groups.Add(groupA);
        _List.Groups.Add(groupB);
        var a = new StrataListViewItem("a1", "") { Group = groupA };
        _List.Items.Add(a);
        _List.Items.Add(new StrataListViewItem("b1", "") { Group = groupB });
        _List.PaintToBitmap().Dispose();
        var header = groupA.Bounds;

        _List.ClickAt(new Point(header.Left + 8, header.Top + header.Height / 2));

        Assert.True(groupA.IsCollapsed);
        Assert.False(groupB.IsCollapsed);
        // Items in the collapsed group get empty bounds, and group B moves up so it starts where
        // A's header ends.
        Assert.Equal(Rectangle.Empty, a.Bounds);
        Assert.Equal(header.Bottom, groupB.Bounds.Top);
    }

    /// <summary>
    /// Group A gets items 0 to 4 and group B gets items 5 to 29. The list is scrolled to the bottom
    /// and then back up to item 6.
    /// </summary>
    [Fact]
    public void AGroupRowScrolledBehindTheHeaderLeavesTheColumnGripToTheHeader()
    {
        var groupA = new StrataListViewGroup("A");
        var groupB = new StrataListViewGroup("B");
        _List.Groups.Add(groupA);
        _List.Groups.Add(groupB);
        for (int i = 0; i < 30; i++)
        {
            var item = new StrataListViewItem("item " + i, "") { Group = i < 5 ? groupA : groupB };
            item.SubItems.Add(i.ToString());
            _List.Items.Add(item);
        }
        _List.ScrollToBottom();
        _List.PaintToBitmap().Dispose();
        _List.EnsureVisible(_List.Items[6]);
        _List.PaintToBitmap().Dispose();
        // Group B's row sits under the column header at (148, 12), 2 pixels inside the Name
        // column's right edge at 150.
        Assert.True(groupB.Bounds.Contains(148, 12));

        // Dragging 40 pixels right makes the Name column 150 + 40 = 190 wide. B must stay
        // expanded, so the header's column edge takes the press and B's row does not.
        _List.Drag(new Point(148, 12), new Point(188, 12));

        Assert.Equal(190, _List.Columns[0].Width);
        Assert.False(groupB.IsCollapsed);
    }

    /// <summary>
    /// Hovering one group row and then another must leave only the last one highlighted, so the
    /// first hover mark must be cleared.
    /// </summary>
    [Fact]
    public void HoveringOneGroupRowAfterAnotherLeavesOnlyTheLastHighlighted()
    {
        var groupA = new StrataListViewGroup("A");
        var groupB = new StrataListViewGroup("B");
        _List.Groups.Add(groupA);
        _List.Groups.Add(groupB);
        _List.Items.Add(new StrataListViewItem("a1", "") { Group = groupA });
        _List.Items.Add(new StrataListViewItem("b1", "") { Group = groupB });
        // The collapse button of B, on the left of its row.
        int[] ButtonOfB()
        {
            using var bitmap = _List.PaintToBitmap();
            // The pixels of a 40-pixel strip at the left of B's row are read as ARGB values,
            // column by column, so two paints can be compared exactly.
            return Enumerable.Range(groupB.Bounds.Left, 40).SelectMany(x => Enumerable.Range(groupB.Bounds.Top, groupB.Bounds.Height)
                .Select(y => bitmap.GetPixel(x, y).ToArgb())).ToArray();
        }
        var normal = ButtonOfB();
        // The point lies 60 pixels into B's row, past the strip that is compared.
        var b = new Point(groupB.Bounds.Left + 60, groupB.Bounds.Top + groupB.Bounds.Height / 2);

        _List.MoveTo(b);
        Assert.NotEqual(normal, ButtonOfB());
        _List.MoveTo(new Point(groupA.Bounds.Left + 60, groupA.Bounds.Top + groupA.Bounds.Height / 2));
        // Once the pointer moves to A, B's strip must match its unhovered pixels again.
        Assert.Equal(normal, ButtonOfB());

        _List.ClickAt(b);
        Assert.True(groupB.IsCollapsed);
    }

    /// <summary>
    /// A new column is swapped in through the name indexer, replacing the column at index 0.
    /// </summary>
    [Fact]
    public void AColumnReplacedByNameTakesItsPlaceAndReportsItsWidth()
    {
        _List.Columns[0].Name = "Name";
        var old = _List.Columns[0];
        var name = new StrataListViewColumn { Name = "Name", Text = "Name", Width = 150 };
        var reported = new System.Collections.Generic.List<object>();
        _List.Columns.ColumnValueChanged += (s, e) => reported.Add(s);

        _List.Columns["Name"] = name;
        // The replacement takes the old column's place: it becomes a child of the collection and
        // lies at the origin, 150 wide and 24 high.
        Assert.Same(_List.Columns, name.Parent);
        Assert.Equal(new Rectangle(0, 0, 150, 24), name.Bounds);
        // Only the new column's width change is reported, with the column as sender. The detached
        // old column changing to 10 reports nothing. The Value column's left edge then follows the
        // new width of 120.
        name.Width = 120;
        old.Width = 10;

        Assert.Equal(new object[] { name }, reported);
        Assert.Equal(120, _List.Columns[1].Bounds.Left);
    }

    /// <summary>
    /// A second selection within the delay of the first must raise the event only once, timed from
    /// the second selection.
    /// </summary>
    [Fact]
    public void ASelectionWithinTheDelayOfAnotherRaisesTheEventOnceTheDelayAfterItself()
    {
        AddRows(2);
        var raised = 0;
        _List.SelectedItemChanged += (s, e) => raised++;
        _List.SelectionDelay = true;
        _List.SelectionDelayTimeout = 600;
        // Runs the message loop in 10 ms steps so the list's delay timer can fire while the test
        // waits on wall-clock time.
        void PumpFor(int milliseconds)
        {
            var end = DateTime.Now.AddMilliseconds(milliseconds);
            while (DateTime.Now < end)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }
        }

        // The first click is at t=0 and the second at about 300 ms. At about 750 ms no event has
        // fired, although 600 ms from the first click has passed. By about 1150 ms, more than 600
        // ms after the second click, exactly one event has fired.
        _List.ClickAt(Centre(_List.Items[0]));
        PumpFor(300);
        _List.ClickAt(Centre(_List.Items[1]));
        PumpFor(450);
        Assert.Equal(0, raised);
        PumpFor(400);
        Assert.Equal(1, raised);
    }

    /// <summary>
    /// A check row, two radio rows with radio A checked, and a link row are added, and each event
    /// handler records its kind and the item text.
    /// </summary>
    [Fact]
    public void CheckBoxRadioAndLinkClicksRaiseTheirEvents()
    {
        var check = new StrataListViewItem("check", "", StrataCheckBoxSupportType.TwoState, StrataCheckedState.Unchecked, true, null);
        var radioA = new StrataListViewItem("a", "", StrataRadioSupportType.Normal, StrataRadioState.Checked) { UseColumnItemBoundsForCheckBoxSelection = true };
        var radioB = new StrataListViewItem("b", "", StrataRadioSupportType.Normal, StrataRadioState.Unchecked) { UseColumnItemBoundsForCheckBoxSelection = true };
        var link = new StrataListViewItem("open the link", "", StrataEmbeddedControlType.Link);
        foreach (var item in new[] { check, radioA, radioB, link })
            _List.Items.Add(item);
        var events = new System.Collections.Generic.List<string>();
        _List.ListItemCheckedChanged += e => events.Add("checked " + e.Item.Text);
        _List.ListItemRadioChanged += e => events.Add("radio " + e.Item.Text);
        _List.ListItemLinkClicked += e => events.Add("link " + e.Item.Text);
        _List.PaintToBitmap().Dispose();

        // Each click is followed by a paint before the next click.
        _List.ClickAt(Centre(check));
        _List.PaintToBitmap().Dispose();
        _List.ClickAt(Centre(radioB));
        _List.PaintToBitmap().Dispose();
        // The link row is clicked at x = 20, near its left edge.
        _List.ClickAt(new Point(20, Centre(link).Y));

        // Events must arrive in click order. Checking radio B clears radio A, and the link click
        // also leaves the link row as the only selection.
        Assert.Equal(new[] { "checked check", "radio b", "link open the link" }, events);
        Assert.Equal(StrataCheckedState.Checked, check.CheckedState);
        Assert.Equal(StrataRadioState.Unchecked, radioA.RadioState);
        Assert.Same(link, _List.SelectedItems.Single());
    }

    [Fact]
    public void ARadioInAColumnClearsTheOthersPastAnItemWithoutThatColumn()
    {
        // Builds a row whose only sub-item, in the Value column, is a radio with the given state.
        StrataListViewItem Radio(string text, StrataRadioState state)
        {
            var item = new StrataListViewItem(text, "");
            item.SubItems.Add("", "", StrataRadioSupportType.Normal, state);
            item.SubItems[0].UseColumnItemBoundsForCheckBoxSelection = true;
            _List.Items.Add(item);
            return item;
        }
        var first = Radio("first", StrataRadioState.Unchecked);
        _List.Items.Add(new StrataListViewItem("no sub-items", ""));
        var last = Radio("last", StrataRadioState.Checked);
        _List.PaintToBitmap().Dispose();

        // The click at x = 200 lands in the Value column, on the first row's radio.
        _List.ClickAt(new Point(200, Centre(first).Y));

        // The click checks the first radio and clears the last one, even though the row between
        // them has no sub-items.
        Assert.Equal(StrataRadioState.Checked, first.SubItems[0].RadioState);
        Assert.Equal(StrataRadioState.Unchecked, last.SubItems[0].RadioState);
    }

    [Fact]
    public void EnsureVisibleScrollsAnItemAboveIntoView()
    {
        // Sixty rows overflow the 200-pixel list, so after scrolling to the bottom row 5 lies
        // above or below the visible area.
        AddRows(60);
        _List.ScrollToBottom();
        _List.PaintToBitmap().Dispose();
        Assert.True(_List.Items[5].Bounds.Top < 0 || _List.Items[5].Bounds.Top > 200);

        _List.EnsureVisible(_List.Items[5]);
        _List.PaintToBitmap().Dispose();

        // Range(Top, Height - 20) covers Top to Top + Height - 21, so the row's top must lie in
        // the render area at least 20 pixels above its bottom.
        Assert.Contains(_List.Items[5].Bounds.Top, Enumerable.Range(_List.RenderArea.Top, _List.RenderArea.Height - 20));
    }

    [Fact]
    public void SearchAfterScrollingShowsTheMatchesAndClearSearchBringsAllBack()
    {
        AddRows(60);
        _List.ScrollToBottom();

        // Searching column 0 for "item 1" matches item 1 and items 10 to 19, which makes 11 rows.
        _List.Search(0, "item 1");
        _List.PaintToBitmap().Dispose();
        var matches = Enumerable.Range(0, 60).Where(i => _List.Items[i].IsVisibile).ToArray();
        Assert.Equal(11, matches.Length);
        // Although the list was scrolled to the bottom, the first match must sit at the top of the
        // render area.
        Assert.Equal(_List.RenderArea.Top, _List.Items[matches[0]].Bounds.Top);

        _List.ClearSearch();
        // Once the search is cleared, every row must be visible again.
        Assert.True(_List.Items.Cast<StrataListViewItem>().All(i => i.IsVisibile));
    }

    /// <summary>
    /// A separate form and list are built so the ungrouped item is added before the form has ever
    /// been shown.
    /// </summary>
    [Fact]
    public void ItemWithoutAGroupAddedBeforeTheFormShowsIsShownUnderTheDefaultGroup()
    {
        using var form = new Form { ClientSize = new Size(320, 240) };
        var list = new TestList { Size = new Size(300, 200) };
        list.Columns.Add(new StrataListViewColumn { Text = "Name", Width = 150 });
        var herbs = new StrataListViewGroup("Herbs");
        list.Groups.Add(herbs);
        list.Items.Add(new StrataListViewItem("Basil", "") { Group = herbs });
        var chicory = new StrataListViewItem("Chicory", "");
        list.Items.Add(chicory);
        form.Controls.Add(list);

        form.Show();

        // After the form is shown, the ungrouped item belongs to one of the list's groups, has
        // been laid out, and can be selected by a click.
        Assert.Contains(chicory.Group, list.Groups.Cast<StrataListViewGroup>());
        Assert.NotEqual(Rectangle.Empty, chicory.Bounds);
        list.ClickAt(Centre(chicory));
        Assert.Same(chicory, list.SelectedItems.Single());
    }

    [Fact]
    public void RowsHiddenBySearchInAGroupWithNoMatchCanNotBeClicked()
    {
        var roots = new StrataListViewGroup("Roots");
        var spices = new StrataListViewGroup("Spices");
        _List.Groups.Add(roots);
        _List.Groups.Add(spices);
        var lovage = new StrataListViewItem("Lovage", "") { Group = roots };
        var saffron = new StrataListViewItem("Saffron", "") { Group = spices };
        _List.Items.Add(lovage);
        _List.Items.Add(saffron);
        _List.PaintToBitmap().Dispose();

        // Searching column 0 for "sa" leaves Lovage with empty bounds in its group, and Saffron
        // can still be clicked.
        _List.Search(0, "sa");
        _List.PaintToBitmap().Dispose();
        Assert.Equal(Rectangle.Empty, lovage.Bounds);
        _List.ClickAt(Centre(saffron));
        Assert.Same(saffron, _List.SelectedItems.Single());

        // With the same text, a search on column index 5, past the two columns, leaves Saffron
        // with empty bounds as well.
        _List.Search(5, "sa");
        Assert.Equal(Rectangle.Empty, saffron.Bounds);
    }

    [Fact]
    public void AClickOnTheScrollBarLeavesTheKeyboardWithTheList()
    {
        AddRows(30);
        var bar = _List.Controls.OfType<VScrollBar>().Single();
        // WndProc is protected on Control, so reflection is used to feed the scroll bar raw window
        // messages.
        var wndProc = typeof(Control).GetMethod("WndProc", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);

        // The left button goes down and up on the bar, as the window system sends it.
        foreach (var message in new[] { 0x201, 0x202 })
            wndProc.Invoke(bar, new object[] { Message.Create(bar.Handle, message, (IntPtr)1, (IntPtr)(100 << 16 | 5)) });

        // After the click on its scroll bar, the list must still hold the keyboard focus.
        Assert.True(_List.Focused);
    }

    [Fact]
    public void HidingOneItemMovesTheRowsBelowUp()
    {
        AddRows(3);
        var top = _List.Items[1].Bounds.Top;

        _List.Items[1].IsVisibile = false;

        // With item 1 hidden, item 2 moves up to the top item 1 had.
        Assert.Equal(top, _List.Items[2].Bounds.Top);
    }

    [Fact]
    public void EndUpdateBringsTheColumnsBackWithTheHorizontalScroll()
    {
        // A 400-wide Name column is wider than the 300-wide list, which gives the horizontal bar
        // something to scroll.
        _List.Columns[0].Width = 400;
        AddRows(3);
        // The user drags the horizontal bar right by 100.
        var bar = _List.Controls.OfType<HScrollBar>().Single();
        bar.Value = 100;
        // Setting Value on a scroll bar raises no Scroll event, so OnScroll is invoked to deliver
        // the user's thumb move.
        typeof(ScrollBar).GetMethod("OnScroll", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
            .Invoke(bar, new object[] { new ScrollEventArgs(ScrollEventType.ThumbPosition, 100) });
        // After the scroll the column's left edge is -100, written as Left + 1 == -99.
        Assert.Equal(-99, _List.Columns[0].Bounds.Left + 1);

        _List.BeginUpdate();
        Add("late");
        _List.EndUpdate();

        // Adding a row inside BeginUpdate and EndUpdate brings the columns back to a left edge of
        // 0.
        Assert.Equal(0, _List.Columns[0].Bounds.Left);
    }

    [Fact]
    public void RemovedItemLeavesTheListAndNoLongerTouchesItsSelection()
    {
        AddRows(3);
        _List.ClickAt(Centre(_List.Items[0]));
        var removed = _List.Items[2];
        var top = removed.Bounds.Top;
        var repaints = 0;
        _List.Invalidated += (s, e) => repaints++;

        _List.Items.RemoveAt(2);
        // Selecting the removed item must not enter the list's selection, so only row 0 stays
        // selected.
        removed.Selected = true;

        Assert.True(repaints > 0);
        Assert.Equal(new[] { 0 }, Selected());
        Add("new");
        // A new row takes the removed row's place at the same top.
        Assert.Equal(top, _List.Items[2].Bounds.Top);
    }

    [Fact]
    public void ClearingItemsAndChangingTheThemeRepaint()
    {
        var repaints = 0;
        _List.Invalidated += (s, e) => repaints++;

        // Clearing the items repaints the list, and a theme change repaints it exactly once.
        _List.Items.Clear();
        Assert.True(repaints > 0);

        repaints = 0;
        ApplicationTheme.ThemeProperties = new CoolBreezeTheme { BorderColor = Color.Red };
        Assert.Equal(1, repaints);
        using var bitmap = _List.PaintToBitmap();
        // Pixel (0, 100) lies on the list's left border halfway down, which must now be drawn in
        // the new red border colour.
        Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(0, 100).ToArgb());
    }

    [Fact]
    public void SubItemAddedToAnItemInTheListGetsItsColumn()
    {
        var item = new StrataListViewItem("apple", "");
        _List.Items.Add(item);
        // The sub-item is added after its item has joined the list, and after a paint it must be
        // bound to the Value column.
        item.SubItems.Add("late");

        using var bitmap = _List.PaintToBitmap();

        Assert.Same(_List.Columns[1], item.SubItems[0].Column);
    }

    [Fact]
    public void FooterRowIsDrawnWhereItsBoundsAreWithAFooterOffset()
    {
        // A footer offset of 150 with a 200-wide Name column gives the first row's long footer a
        // narrow band to wrap into.
        _List.FooterXOffset = 150;
        _List.Columns[0].Width = 200;
        _List.Items.Add(new StrataListViewItem("", "first", "a footer long enough to wrap over several lines in the narrow space left", "", StrataCheckBoxSupportType.None, StrataCheckedState.Unchecked));
        var second = Add("second");

        _List.ClickAt(Centre(second));
        using var bitmap = _List.PaintToBitmap();

        Assert.Same(second, _List.SelectedItems.Single());
        // Pixel x = 120 on the selected second row must show the theme's selection gradient end
        // colour, so the first row's footer must not paint over it.
        Assert.Equal(new CoolBreezeTheme().ToolstripDropDownOverGradientEnd.ToArgb(), bitmap.GetPixel(120, Centre(second).Y).ToArgb());
    }

    [Fact]
    public void RightAlignedGroupCaptionIsAsWideAsALeftAlignedOne()
    {
        var group = new StrataListViewGroup("Fruit and vegetables") { TextColor = Color.Red };
        _List.Groups.Add(group);
        _List.Items.Add(new StrataListViewItem("apple", "") { Group = group });

        int CaptionWidth(StringAlignment alignment)
        {
            group.Alignment = alignment;
            using var bitmap = _List.PaintToBitmap();
            // The caption is drawn red, so a pixel column counts as caption when any pixel in the
            // group row has red above 150 and green below 100. The width is the last such column
            // minus the first.
            var columns = Enumerable.Range(0, bitmap.Width).Where(x => Enumerable.Range(group.Bounds.Top, group.Bounds.Height)
                .Any(y => bitmap.GetPixel(x, y).R > 150 && bitmap.GetPixel(x, y).G < 100)).ToArray();
            return columns.Last() - columns.First();
        }

        // The right-aligned caption must be within 2 pixels of the width of the left-aligned one.
        Assert.InRange(CaptionWidth(StringAlignment.Far), CaptionWidth(StringAlignment.Near) - 2, CaptionWidth(StringAlignment.Near) + 2);
    }

    [Fact]
    public void ColumnEdgeDoesNotResizeWithTheHeaderHidden()
    {
        AddRows(3);
        _List.ShowHeader = false;
        _List.PaintToBitmap().Dispose();
        var y = Centre(_List.Items[0]).Y;
        // With the header hidden, the first row's middle falls between 1 and 23, the band the
        // header would occupy.
        Assert.InRange(y, 1, 23);

        // Dragging from x = 148 without a header leaves the width at 150. With the header shown,
        // the same drag 58 pixels left gives 150 - 58 = 92.
        _List.Drag(new Point(148, y), new Point(90, y));
        Assert.Equal(150, _List.Columns[0].Width);

        _List.ShowHeader = true;
        _List.Drag(new Point(148, 12), new Point(90, 12));
        Assert.Equal(92, _List.Columns[0].Width);
    }
}
