/*
 * Installs one theme as the application theme, renders a collapsable container and a grouped list
 * view into bitmaps, and checks that sampled pixels carry that theme's background and border
 * colours.
 */
using System.Drawing;
using VelmeNex.StrataFrame.UI;
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Windows.Forms;
using Xunit;

namespace VelmeNexStrataFrameUI.Tests;

public class ThemePaintTests
{
    [Fact]
    public void ControlsPaintWithTheApplicationThemeColours()
    {
        var theme = new CoolBreezeTheme();
        // The theme is set before either control is created or drawn, because every assertion
        // compares against this theme's colours.
        ApplicationTheme.ThemeProperties = theme;

        using var container = new StrataCollapsableContainer { Size = new Size(200, 150) };
        using var bitmap = new Bitmap(200, 150);
        container.DrawToBitmap(bitmap, new Rectangle(0, 0, 200, 150));
        // The point (100, 120) lies in the lower middle of the 200×150 area and must show the
        // theme's solid background.
        Assert.Equal(theme.SolidBackground.ToArgb(), bitmap.GetPixel(100, 120).ToArgb());
        // Column x = 0 is the control's left edge, so that pixel must be the border colour.
        Assert.Equal(theme.BorderColor.ToArgb(), bitmap.GetPixel(0, 120).ToArgb());

        using var list = new StrataListView { Size = new Size(200, 150) };
        list.Columns.Add(new StrataListViewColumn { Text = "Name", Width = 150 });
        list.Groups.Add(new StrataListViewGroup("Fruit"));
        list.Items.Add(new StrataListViewItem("apple", "") { Group = list.Groups[0] });
        using var listBitmap = new Bitmap(200, 150);
        list.DrawToBitmap(listBitmap, new Rectangle(0, 0, 200, 150));
        Assert.Equal(theme.BorderColor.ToArgb(), listBitmap.GetPixel(0, 100).ToArgb());
    }
}
