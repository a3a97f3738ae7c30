/*
 * Tests the TIFF encoder. One test converts a one-row colour image to 1-bit, one saves a single
 * page to a memory stream and reads it back, and one checks that a missing file and null pages
 * fail without an exception. Every test image is one pixel high, at 96 dpi and 32-bit ARGB.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using VelmeNex.StrataFrame.UI.Imaging;
using Xunit;

namespace VelmeNexStrataFrameUI.Tests;

public class TIFFEncoderTests
{
    /// <summary>
    /// Colours repeat by x modulo their count, so a width of 10 with five colours uses each colour
    /// twice.
    /// </summary>
    private static Bitmap MakeImage(int width, params Color[] colours)
    {
        var image = new Bitmap(width, 1, PixelFormat.Format32bppArgb);
        image.SetResolution(96, 96);
        for (int x = 0; x < width; x++)
            image.SetPixel(x, 0, colours[x % colours.Length]);
        return image;
    }

    /// <summary>
    /// The first three colours each sum to 450 and become black. The last two sum to 600 and 510
    /// and become white.
    /// </summary>
    [Fact]
    public void BitonalConversionAddsRedGreenAndBlueAgainstTheThreshold()
    {
        var colours = new[]
        {
            Color.FromArgb(150, 150, 150), Color.FromArgb(200, 200, 50), Color.FromArgb(50, 200, 200),
            Color.FromArgb(200, 200, 200), Color.FromArgb(255, 255, 0)
        };
        // Ten pixels: the last two share a byte with six padding bits.
        using var bitonal = TIFFEncoder.ConvertToBitonal(MakeImage(10, colours));

        Assert.Equal(PixelFormat.Format1bppIndexed, bitonal.PixelFormat);
        var expected = new[] { 0, 0, 0, 1, 1, 0, 0, 0, 1, 1 };
        for (int x = 0; x < 10; x++)
            Assert.Equal(expected[x] == 1 ? Color.White.ToArgb() : Color.Black.ToArgb(), bitonal.GetPixel(x, 0).ToArgb());
    }

    [Fact]
    public void OnePageSavedWithLzwIsCountedAndExtracted()
    {
        // Red and blue alternate, so pixel 1 is blue, and it must still be blue on the extracted
        // page.
        using var page = MakeImage(12, Color.Red, Color.Blue);
        var stream = new MemoryStream();
        Assert.True(TIFFEncoder.Save(new Image[] { page }, stream, false));

        stream.Position = 0;
        using var tiff = (Bitmap)Image.FromStream(stream);
        Assert.Equal(ImageFormat.Tiff.Guid, tiff.RawFormat.Guid);
        // libgdiplus reads the page back with 0 dpi, which SetResolution refuses.
        tiff.SetResolution(96, 96);
        Assert.Equal(1, TIFFEncoder.GetPageCount(tiff));
        var pages = TIFFEncoder.ExtractFramesToUniqueImages(tiff);
        Assert.Single(pages);
        Assert.Equal(new Size(12, 1), pages[0].Size);
        Assert.Equal(Color.Blue.ToArgb(), ((Bitmap)pages[0]).GetPixel(1, 0).ToArgb());
    }

    [Fact]
    public void MissingFileAndNullPagesAreAnsweredWithoutThrowing()
    {
        // A missing file gives an empty page list, and a null page array makes Save return false.
        Assert.Empty(TIFFEncoder.ExtractFramesToUniqueImages(Path.Combine(Path.GetTempPath(), "no-such-file.tif")));
        Assert.False(TIFFEncoder.Save(null, new MemoryStream(), false));
    }
}
