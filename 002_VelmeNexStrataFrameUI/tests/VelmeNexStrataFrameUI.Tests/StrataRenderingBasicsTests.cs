/*
 * Tests the static drawing, colour, image, hex and check-state helpers of the rendering class.
 * Shapes are drawn onto square bitmaps cleared to black. Tests then check that two states or
 * positions give different or identical pixels, or that chosen pixels stayed black. The
 * constructor sets the shared theme before each test, as the list tests do.
 */
using System;
using System.Drawing;
using System.Windows.Forms.VisualStyles;
using VelmeNex.StrataFrame.UI;
using VelmeNex.StrataFrame.UI.Rendering;
using VelmeNex.StrataFrame.UI.Rendering.Enums;
using Xunit;

namespace VelmeNexStrataFrameUI.Tests;

public class StrataRenderingBasicsTests
{
    public StrataRenderingBasicsTests()
    {
        ApplicationTheme.ThemeProperties = new CoolBreezeTheme();
    }

    /// <summary>
    /// The caller owns the returned size-by-size bitmap. The graphics object is disposed before the
    /// bitmap is returned.
    /// </summary>
    private static Bitmap Draw(int size, Action<Graphics> draw)
    {
        var bitmap = new Bitmap(size, size);
        using (var g = Graphics.FromImage(bitmap))
        {
            g.Clear(Color.Black);
            draw(g);
        }
        return bitmap;
    }

    /// <summary>
    /// Loops over a's dimensions only, so b must be at least as large. It returns true at the first
    /// pixel that differs.
    /// </summary>
    private static bool Differs(Bitmap a, Bitmap b)
    {
        for (int x = 0; x < a.Width; x++)
            for (int y = 0; y < a.Height; y++)
                if (a.GetPixel(x, y) != b.GetPixel(x, y))
                    return true;
        return false;
    }

    /// <summary>
    /// Each pair draws one glyph in two states at the same spot, and the two bitmaps must differ in
    /// at least one pixel.
    /// </summary>
    [Fact]
    public void GlyphsDrawTheirStates()
    {
        using var unchecked_ = Draw(12, g => StrataRenderingBasics.DrawCheckBox(g, Point.Empty, StrataCheckBoxSupportType.TwoState, StrataCheckedState.Unchecked));
        using var checked_ = Draw(12, g => StrataRenderingBasics.DrawCheckBox(g, Point.Empty, StrataCheckBoxSupportType.TwoState, StrataCheckedState.Checked));
        Assert.True(Differs(unchecked_, checked_));

        using var off = Draw(12, g => StrataRenderingBasics.DrawRadioGroup(g, Point.Empty, StrataRadioSupportType.Normal, StrataRadioState.Unchecked, false, true));
        using var on = Draw(12, g => StrataRenderingBasics.DrawRadioGroup(g, Point.Empty, StrataRadioSupportType.Normal, StrataRadioState.Checked, false, true));
        Assert.True(Differs(off, on));

        using var up = Draw(20, g => StrataRenderingBasics.DrawCollapsableButton(g, new Rectangle(0, 0, 19, 19), StrataCollapsableButtonState.Hover, StrataCollapsableButtonDirection.Up, new Size(9, 5)));
        using var down = Draw(20, g => StrataRenderingBasics.DrawCollapsableButton(g, new Rectangle(0, 0, 19, 19), StrataCollapsableButtonState.Hover, StrataCollapsableButtonDirection.Down, new Size(9, 5)));
        Assert.True(Differs(up, down));

        using var plus = Draw(10, g => StrataRenderingBasics.DrawPlusMinusButton(g, new Rectangle(0, 0, 9, 9), StrataCollapsableButtonState.Normal, StrataCollapsableButtonPlusMinus.Plus));
        using var minus = Draw(10, g => StrataRenderingBasics.DrawPlusMinusButton(g, new Rectangle(0, 0, 9, 9), StrataCollapsableButtonState.Normal, StrataCollapsableButtonPlusMinus.Minus));
        Assert.True(Differs(plus, minus));
    }

    [Fact]
    public void ProgressBarFillsUpToItsValue()
    {
        // The bar spans y 40 to 60 and is half full at 50 of 100, so y = 50 runs through it, x =
        // 25 lies in the filled part and x = 75 does not.
        using var bar = Draw(100, g => StrataRenderingBasics.DrawProgressBar(g, new Rectangle(0, 40, 100, 20), 50, 100, 0, false, true, "", 20));
        Assert.NotEqual(bar.GetPixel(25, 50), bar.GetPixel(75, 50));
        using var empty = Draw(100, g => StrataRenderingBasics.DrawProgressBar(g, new Rectangle(0, 40, 100, 20), 0, 100, 0, false, true, "", 20));
        // The unfilled part at x = 75 must look the same at values 0 and 50.
        Assert.Equal(empty.GetPixel(75, 50), bar.GetPixel(75, 50));
    }

    [Fact]
    public void GlassComboAndRoundedShapesDraw()
    {
        // With the Top50Percent style, the upper half of the 40-pixel square is painted at y = 5
        // and the lower half stays black at y = 35.
        using var glass = Draw(40, g => StrataRenderingBasics.DrawGlassEffect(g, new RectangleF(0, 0, 40, 40), true, 6, StrataGlassEffectRenderStyle.Top50Percent, 0, false, false));
        Assert.NotEqual(Color.Black.ToArgb(), glass.GetPixel(20, 5).ToArgb());
        Assert.Equal(Color.Black.ToArgb(), glass.GetPixel(20, 35).ToArgb());

        using var combo = Draw(20, g => StrataRenderingBasics.DrawVistaStyleComboDropDown(g, new Rectangle(0, 0, 17, 20), ComboBoxState.Hot));
        Assert.NotEqual(Color.Black.ToArgb(), combo.GetPixel(8, 5).ToArgb());

        // With a corner radius of 10, the corner point (0.5, 0.5) falls outside the path, while
        // the centre and the middle of the top edge fall inside.
        using var path = StrataRenderingBasics.CreateRoundedRectangle(new Rectangle(0, 0, 40, 40), 10);
        Assert.False(path.IsVisible(0.5f, 0.5f));
        Assert.True(path.IsVisible(20, 20));
        Assert.True(path.IsVisible(20, 0.5f));
    }

    [Fact]
    public void RadioDotHighlightIsTheSameWhereverTheGlyphIsDrawn()
    {
        // The same checked radio is drawn at the origin and at (40, 40), and the two 12x12 areas
        // must match pixel for pixel.
        using var atOrigin = Draw(12, g => StrataRenderingBasics.DrawRadioGroup(g, Point.Empty, StrataRadioSupportType.Normal, StrataRadioState.Checked, false, false));
        using var moved = Draw(60, g => StrataRenderingBasics.DrawRadioGroup(g, new Point(40, 40), StrataRadioSupportType.Normal, StrataRadioState.Checked, false, false));
        for (int x = 0; x < 12; x++)
            for (int y = 0; y < 12; y++)
                Assert.Equal(atOrigin.GetPixel(x, y), moved.GetPixel(40 + x, 40 + y));
    }

    [Fact]
    public void ColourHelpersPickInvertAndGrey()
    {
        // With these arguments, true picks the second colour and false picks the first.
        Assert.Equal(Color.White, StrataRenderingBasics.GetColorByBrightness(true, Color.Navy, Color.White, Color.Gray));
        Assert.Equal(Color.Navy, StrataRenderingBasics.GetColorByBrightness(false, Color.Navy, Color.White, Color.Gray));
        // Alpha 200 is kept and each channel becomes 255 minus itself: 10 gives 245, 20 gives 235
        // and 30 gives 225.
        Assert.Equal(Color.FromArgb(200, 245, 235, 225), StrataRenderingBasics.InvertColor(Color.FromArgb(200, 10, 20, 30)));
        // Pure red turns into grey 76 at full alpha.
        Assert.Equal(Color.FromArgb(255, 76, 76, 76), StrataRenderingBasics.ColorToGrayscale(Color.FromArgb(255, 0, 0)));
    }

    [Fact]
    public void ImageHelpersReplaceGreyAndDither()
    {
        // The 2x2 image is red everywhere except the blue pixel at (1, 0).
        using var image = new Bitmap(2, 2);
        image.SetPixel(0, 0, Color.Red);
        image.SetPixel(1, 0, Color.Blue);
        image.SetPixel(0, 1, Color.Red);
        image.SetPixel(1, 1, Color.Red);

        // The replacement works on a copy: the copy has green where the red was and keeps the
        // blue, while the source pixel stays red.
        using var replaced = StrataRenderingBasics.ImageReplaceColor(image, Color.Red, Color.Green);
        Assert.Equal(Color.Green.ToArgb(), replaced.GetPixel(0, 1).ToArgb());
        Assert.Equal(Color.Blue.ToArgb(), replaced.GetPixel(1, 0).ToArgb());
        Assert.Equal(Color.Red.ToArgb(), image.GetPixel(0, 1).ToArgb());

        // (0, 0) comes out grey 76 at alpha 255, while (0, 1), also red, comes out at alpha 127.
        // Dithering likewise gives alpha 255 at (0, 0) and 127 at (1, 0), the pixels where x + y
        // is odd.
        using var grey = StrataRenderingBasics.ImageToGrayscale(image, true);
        Assert.Equal(Color.FromArgb(255, 76, 76, 76), grey.GetPixel(0, 0));
        Assert.Equal(Color.FromArgb(127, 76, 76, 76), grey.GetPixel(0, 1));

        using var dithered = StrataRenderingBasics.DitherImage(image);
        Assert.Equal(255, dithered.GetPixel(0, 0).A);
        Assert.Equal(127, dithered.GetPixel(1, 0).A);
    }

    [Fact]
    public void HexStringsRoundTripInBothCases()
    {
        var bytes = new byte[] { 0x00, 0x1F, 0xA0, 0xFF };
        // Output digits are upper case, and lower-case input parses back to the same bytes.
        Assert.Equal("001FA0FF", StrataRenderingBasics.ByteArrayToHexString(bytes));
        Assert.Equal(bytes, StrataRenderingBasics.HexStringToByteArray("001fa0ff"));
    }

    [Fact]
    public void NextCheckStateFollowsTheSupportType()
    {
        // TwoState goes from Checked to Unchecked and from Partial to Checked. ThreeState goes
        // from Checked to Partial, from Partial to Unchecked and from Failed to Checked. ReadOnly
        // keeps Partial.
        Assert.Equal(StrataCheckedState.Unchecked, StrataRenderingBasics.GetNextCheckedState(StrataCheckBoxSupportType.TwoState, StrataCheckedState.Checked));
        Assert.Equal(StrataCheckedState.Checked, StrataRenderingBasics.GetNextCheckedState(StrataCheckBoxSupportType.TwoState, StrataCheckedState.Partial));
        Assert.Equal(StrataCheckedState.Partial, StrataRenderingBasics.GetNextCheckedState(StrataCheckBoxSupportType.ThreeState, StrataCheckedState.Checked));
        Assert.Equal(StrataCheckedState.Unchecked, StrataRenderingBasics.GetNextCheckedState(StrataCheckBoxSupportType.ThreeState, StrataCheckedState.Partial));
        Assert.Equal(StrataCheckedState.Checked, StrataRenderingBasics.GetNextCheckedState(StrataCheckBoxSupportType.ThreeState, StrataCheckedState.Failed));
        Assert.Equal(StrataCheckedState.Partial, StrataRenderingBasics.GetNextCheckedState(StrataCheckBoxSupportType.ReadOnly, StrataCheckedState.Partial));
    }
}
