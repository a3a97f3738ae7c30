/*
 * Sets the theme, then builds one window: a collapsible container holding a three-column list view
 * with two groups, which Application.Run shows until the form closes. AddOrder makes each row,
 * with a two-state check box that starts unchecked, a link sub-item and a sub-item made from the
 * order's progress, and the link handler names the row whose link was clicked.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using VelmeNex.StrataFrame.UI;
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Windows.Forms;

namespace VelmeNex.StrataFrame.UI.Example;

/// <summary>
/// A form with a collapsible container holding a list view: two groups of orders with a check
/// box, a link and a progress bar, painted with the CoolBreeze theme.
/// </summary>
internal static class Program
{
    [STAThread]
    private static void Main()
    {
        // Set before any control is created, so ThemeProperties is already non-null when the
        // controls below are built.
        ApplicationTheme.ThemeProperties = new CoolBreezeTheme();

        var container = new StrataCollapsableContainer { Dock = DockStyle.Fill, HeaderText = "Orders", HeaderDetailText = "two groups" };
        container.Actions.Add(new CollapsableActionItem { Text = "Refresh" });

        var list = new StrataListView { Dock = DockStyle.Fill };
        list.Columns.Add(new StrataListViewColumn { Text = "Order", Width = 160 });
        list.Columns.Add(new StrataListViewColumn { Text = "Details", Width = 140 });
        list.Columns.Add(new StrataListViewColumn { Text = "Progress", Width = 120 });

        var open = new StrataListViewGroup("Open");
        var shipped = new StrataListViewGroup("Shipped");
        list.Groups.Add(open);
        list.Groups.Add(shipped);

        AddOrder(list, open, "Order 1001", 30);
        AddOrder(list, open, "Order 1002", 75);
        AddOrder(list, shipped, "Order 0998", 100);

        // The handler casts e.Item to a sub-item and shows its Parent's text, so a click on the
        // first row's link reads Details of Order 1001.
        list.ListItemLinkClicked += e => MessageBox.Show("Details of " + ((StrataListViewSubItem)e.Item).Parent.Text);
        container.Controls.Add(list);

        var form = new Form { Text = "VelmeNex StrataFrame UI", ClientSize = new Size(480, 320) };
        form.Controls.Add(container);
        Application.Run(form);
    }

    private static void AddOrder(StrataListView list, StrataListViewGroup group, string text, int progress)
    {
        var item = new StrataListViewItem(text, "", StrataCheckBoxSupportType.TwoState, StrataCheckedState.Unchecked) { Group = group };
        item.SubItems.Add("details", StrataEmbeddedControlType.Link);
        item.SubItems.Add("", progress, 100, true, true, true);
        list.Items.Add(item);
    }
}
