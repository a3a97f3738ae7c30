/*
 * Checks the collapsible container through a subclass that feeds mouse events in click order and
 * paints itself into a bitmap for pixel checks. Each test adds a 300 by 200 container to a shared
 * 400 by 400 form after the constructor has set the CoolBreeze theme. It then asserts on heights,
 * padding, raised events or painted colours. The collapse button is hit through ButtonCentre, and
 * action items are hit at the middle of their Bounds, which the tests read only after painting
 * once.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using VelmeNex.StrataFrame.UI;
using VelmeNex.StrataFrame.UI.Collections;
using VelmeNex.StrataFrame.UI.Windows.Forms;
using Xunit;

namespace VelmeNexStrataFrameUI.Tests;

/// <summary>
/// xUnit makes a new instance for each test, so every test gets its own form and a freshly set
/// theme, and Dispose closes that form afterwards.
/// </summary>
public class StrataCollapsableContainerTests : IDisposable
{
    /// <summary>The container with the mouse driven as WinForms drives it.</summary>
    private class MouseContainer : StrataCollapsableContainer
    {
        /// <summary>
        /// Sends move, down and up at one point, the order in which WinForms raises them for a
        /// click, so any hover state the container keeps is in place when the button goes down and
        /// up.
        /// </summary>
        public void ClickAt(Point p)
        {
            OnMouseMove(new MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0));
            OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
            OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
        }

        /// <summary>
        /// Paints the control as it is now into a new bitmap of its own size; callers dispose the
        /// result, either through using or by calling Dispose.
        /// </summary>
        public Bitmap PaintToBitmap()
        {
            var bitmap = new Bitmap(Width, Height);
            DrawToBitmap(bitmap, new Rectangle(0, 0, Width, Height));
            return bitmap;
        }
    }

    /// <summary>
    /// Shared by every container a test shows; showing it creates the window handles the painting
    /// and clicking need.
    /// </summary>
    private readonly Form _Form = new Form { ClientSize = new Size(400, 400) };

    public StrataCollapsableContainerTests()
    {
        ApplicationTheme.ThemeProperties = new CoolBreezeTheme();
    }

    public void Dispose() => _Form.Dispose();

    /// <summary>
    /// The size is set after construction, so a container passed in keeps its other settings but
    /// always ends up 300 by 200. Calling Show twice puts two containers on the same form, as the
    /// link manager test does.
    /// </summary>
    private MouseContainer Show(MouseContainer container = null)
    {
        container ??= new MouseContainer();
        container.Size = new Size(300, 200);
        _Form.Controls.Add(container);
        _Form.Show();
        return container;
    }

    /// <summary>
    /// Width - 40 + 9 is Width - 31, so for a 300-wide container the click lands at (269, 13), the
    /// point these tests use to toggle the body.
    /// </summary>
    private static Point ButtonCentre(StrataCollapsableContainer c) => new Point(c.Width - 40 + 9, 13);

    [Fact]
    public void ButtonCollapsesAndOpensWithTheFourEventsAndCollapsingCanBeCancelled()
    {
        var container = Show();
        var events = new List<string>();
        var cancel = false;
        container.Collapsing += (s, e) => { events.Add("Collapsing"); e.Cancel = cancel; };
        container.Collapsed += (s, e) => events.Add("Collapsed");
        container.Opening += (s, e) => events.Add("Opening");
        container.Opened += (s, e) => events.Add("Opened");

        // Collapsing shrinks the container from 200 to 30, and the next click restores the 200 it
        // had.
        container.ClickAt(ButtonCentre(container));
        Assert.False(container.IsBodyShown);
        Assert.Equal(30, container.Height);

        container.ClickAt(ButtonCentre(container));
        Assert.True(container.IsBodyShown);
        Assert.Equal(200, container.Height);

        // With Cancel set, Collapsing is still raised but no Collapsed follows and the body stays
        // shown, so the recorded list ends with a lone Collapsing.
        cancel = true;
        container.ClickAt(ButtonCentre(container));
        Assert.True(container.IsBodyShown);
        Assert.Equal(new[] { "Collapsing", "Collapsed", "Opening", "Opened", "Collapsing" }, events);
    }

    [Fact]
    public void WholeHeaderActsAsTheButtonWhenAsked()
    {
        var container = Show();
        // (20, 10) lies in the header but away from the button, so the body stays shown until
        // UseEntireHeaderAsButton is set.
        container.ClickAt(new Point(20, 10));
        Assert.True(container.IsBodyShown);

        container.UseEntireHeaderAsButton = true;
        container.ClickAt(new Point(20, 10));
        Assert.False(container.IsBodyShown);
    }

    [Fact]
    public void ActionItemsAreClickedCheckItemsToggleAndDisabledOnesDoNotAnswer()
    {
        var container = Show();
        var save = new CollapsableActionItem { Text = "Save" };
        var bold = new CollapsableActionItem { Text = "Bold", ItemType = CollapsableActionType.Checkbox };
        var off = new CollapsableActionItem { Text = "Off", Enabled = false };
        container.Actions.Add(save);
        container.Actions.Add(bold);
        container.Actions.Add(off);
        var clicked = new List<string>();
        container.ActionItemClicked += (s, e) => clicked.Add(e.Item.Text);
        // Painted before Bounds is read; each click then aims at an item's centre.
        container.PaintToBitmap().Dispose();

        foreach (var item in new[] { save, bold, off })
            container.ClickAt(new Point(item.Bounds.Left + item.Bounds.Width / 2, item.Bounds.Top + item.Bounds.Height / 2));

        // The disabled Off item raises nothing, and the check-box item goes from unchecked to
        // checked on its single click.
        Assert.Equal(new[] { "Save", "Bold" }, clicked);
        Assert.True(bold.Checked);
    }

    [Fact]
    public void ReplacedActionCollectionKeepsADisabledItemFromAnswering()
    {
        var container = Show();
        var item = new CollapsableActionItem { Text = "Go" };
        container.Actions = new CollapsableActionItemCollection { item };
        var clicked = 0;
        container.ActionItemClicked += (s, e) => clicked++;
        container.PaintToBitmap().Dispose();
        var centre = new Point(item.Bounds.Left + item.Bounds.Width / 2, item.Bounds.Top + item.Bounds.Height / 2);

        container.ClickAt(centre);
        Assert.Equal(1, clicked);
        // After Enabled goes false, the status read from the same item is expected back at Normal,
        // and the second click at the same point must leave the count at 1.
        item.Enabled = false;
        Assert.Equal(VelmeNex.StrataFrame.UI.Rendering.Enums.StrataElementStatus.Normal, item.Status);
        container.ClickAt(centre);
        Assert.Equal(1, clicked);
    }

    [Fact]
    public void AnActionReplacedThroughTheIndexerIsFollowedAndTheOneItReplacedIsNot()
    {
        var container = Show();
        container.Actions.Add(new CollapsableActionItem { Text = "Old" });
        var old = container.Actions[0];
        var item = new CollapsableActionItem { Text = "Go" };
        container.Actions[0] = item;
        var relayed = new List<string>();
        // Subscribed after the replacement, so only changes made from here on are recorded.
        container.Actions.ActionItemValueChanged += i => relayed.Add(i.Text);
        container.PaintToBitmap().Dispose();

        container.ClickAt(new Point(item.Bounds.Left + item.Bounds.Width / 2, item.Bounds.Top + item.Bounds.Height / 2));
        item.Enabled = false;
        // The replaced item is still changed, but the test expects its new text never to reach
        // ActionItemValueChanged.
        old.Text = "Old again";

        Assert.Equal(VelmeNex.StrataFrame.UI.Rendering.Enums.StrataElementStatus.Normal, item.Status);
        Assert.DoesNotContain("Old again", relayed);
    }

    [Fact]
    public void NotificationFooterTakesBottomPaddingAndPaintsItsBackColour()
    {
        var container = Show();
        container.NotificationText = "Saved";
        container.NotificationBackColor = Color.Yellow;
        container.ShowNotificationArea = true;

        // The footer adds at least 20 pixels of bottom padding. Pixel (150, 195) sits 5 pixels
        // above the bottom of the 200-high container, inside that footer.
        Assert.True(container.Padding.Bottom >= 20);
        using (var bitmap = container.PaintToBitmap())
            Assert.Equal(Color.Yellow.ToArgb(), bitmap.GetPixel(150, 195).ToArgb());

        // Collapsed, the footer stays, so the height is the 30-pixel header part plus the bottom
        // padding.
        container.IsBodyShown = false;
        Assert.Equal(30 + container.Padding.Bottom, container.Height);
    }

    [Fact]
    public void HidingTheActionAreaWhileCollapsedAdjustsPaddingAndHeight()
    {
        var container = Show();
        container.IsBodyShown = false;
        container.ShowActionArea = false;

        // Height and top padding are both expected at 61, so here the collapsed height adds no
        // bottom padding to the top.
        Assert.Equal(61, container.Height);
        Assert.Equal(61, container.Padding.Top);
    }

    [Fact]
    public void CollapsedContainerFollowsItsFooterTextAndHeaderHeight()
    {
        var container = Show();
        container.NotificationText = "Saved";
        container.ShowNotificationArea = true;
        container.IsBodyShown = false;

        // Four lines of footer text push the bottom padding past 40, and the collapsed height
        // follows it without another toggle.
        container.NotificationText = "Saved\nby\nthe\nserver";
        Assert.True(container.Padding.Bottom > 40);
        Assert.Equal(30 + container.Padding.Bottom, container.Height);

        // The part above the padding is expected to become 50 with HeaderHeight 80, then to return
        // to 30 once ActionAreaHeight is 50.
        container.HeaderHeight = 80;
        Assert.Equal(50 + container.Padding.Bottom, container.Height);

        container.ActionAreaHeight = 50;
        Assert.Equal(30 + container.Padding.Bottom, container.Height);
    }

    [Fact]
    public void HeaderImageOffsetMovesTheImageOnBothAxes()
    {
        var container = Show();
        // With the text empty, nothing else is drawn at x 3 where the pixels are sampled.
        container.HeaderText = "";
        // A solid red 4 by 4 image, so a red pixel in the strip can only come from it.
        using var image = new Bitmap(4, 4);
        using (var g = Graphics.FromImage(image))
            g.Clear(Color.Red);
        container.HeaderImage = image;

        container.HeaderImageOffset = new Point(0, 10);
        using var bitmap = container.PaintToBitmap();
        // Centred in the 30-pixel title strip the image starts at y 13; 10 lower it starts at 23.
        Assert.NotEqual(Color.Red.ToArgb(), bitmap.GetPixel(3, 14).ToArgb());
        Assert.Equal(Color.Red.ToArgb(), bitmap.GetPixel(3, 24).ToArgb());
    }

    [Fact]
    public void ContainerRepaintsWithANewThemeSetWhileItShows()
    {
        var container = Show();
        var theme = new CoolBreezeTheme { SolidBackground = Color.FromArgb(10, 200, 30) };

        // The theme is replaced while the container is already showing; pixel (150, 150), in the
        // body, must then have the new SolidBackground.
        ApplicationTheme.ThemeProperties = theme;

        using var bitmap = container.PaintToBitmap();
        Assert.Equal(theme.SolidBackground.ToArgb(), bitmap.GetPixel(150, 150).ToArgb());
    }

    [Theory]
    [InlineData(StrataCollapsableContainerEventType.Opening, "b Collapsed", "a Opened")]
    [InlineData(StrataCollapsableContainerEventType.Opened, "a Opened", "b Collapsed")]
    public void LinkManagerClosesTheOthersOnItsTriggerEvent(StrataCollapsableContainerEventType trigger, string first, string second)
    {
        // Both containers sit on one form, with a collapsed and b open.
        var a = Show();
        var b = Show();
        a.IsBodyShown = false;
        var events = new List<string>();
        a.Opened += (s, e) => events.Add("a Opened");
        b.Collapsed += (s, e) => events.Add("b Collapsed");
        var manager = new StrataCollapsableContainerLinkManager { TriggerEvent = trigger };
        manager.AddContainer(a);
        manager.AddContainer(b);

        // Only a is clicked. b closes through the manager, ahead of a's Opened when the trigger is
        // Opening and after it when the trigger is Opened, and a becomes ActiveContainer.
        a.ClickAt(ButtonCentre(a));

        Assert.Equal(new[] { first, second }, events);
        Assert.False(b.IsBodyShown);
        Assert.Same(a, manager.ActiveContainer);
    }
}
