using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Text;
using System.Drawing.Imaging;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;

namespace VelmeNex.StrataFrame.UI.Imaging
{
    /// <summary>
    /// Encodes images to single or multi-page TIFF documents and extracts their pages.
    /// </summary>
    public class TIFFEncoder
    {
        #region Public Functions

        /// <summary>
        /// Convert a Bitmap Image to a bitonal tiff
        /// </summary>
        /// <param name="original"></param>
        /// <returns></returns>
        public static Bitmap ConvertToBitonal(Bitmap original)
        {
            Bitmap source = null;

            // If original bitmap is not already in 32 BPP, ARGB format, then convert
            if (original.PixelFormat != PixelFormat.Format32bppArgb)
            {
                // Redrawing into 32bpp ARGB gives the loop below a fixed 4-byte pixel layout,
                // whatever the input format.
                source = new Bitmap(original.Width, original.Height, PixelFormat.Format32bppArgb);
                source.SetResolution(original.HorizontalResolution, original.VerticalResolution);
                using (Graphics g = Graphics.FromImage(source))
                {
                    g.DrawImageUnscaled(original, 0, 0);
                }
            }
            else
            {
                source = original;
            }

            // Lock source bitmap in memory
            BitmapData sourceData = source.LockBits(new Rectangle(0, 0, source.Width, source.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);

            // Copy image data to binary array
            int imageSize = sourceData.Stride * sourceData.Height;
            byte[] sourceBuffer = new byte[imageSize];
            Marshal.Copy(sourceData.Scan0, sourceBuffer, 0, imageSize);

            // Unlock source bitmap
            source.UnlockBits(sourceData);

            // Create destination bitmap
            Bitmap destination = new Bitmap(source.Width, source.Height, PixelFormat.Format1bppIndexed);
            // The resolution is taken from the original, so a resolution set on the input before
            // the call, such as the 200 dpi set in Save, carries through.
            destination.SetResolution(original.HorizontalResolution, original.VerticalResolution);

            // Lock destination bitmap in memory
            BitmapData destinationData = destination.LockBits(new Rectangle(0, 0, destination.Width, destination.Height), ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed);

            // Create destination buffer
            imageSize = destinationData.Stride * destinationData.Height;
            byte[] destinationBuffer = new byte[imageSize];

            int sourceIndex = 0;
            int destinationIndex = 0;
            int pixelTotal = 0;
            byte destinationValue = 0;
            int pixelValue = 128;
            int height = source.Height;
            int width = source.Width;
            // The sum of three channels ranges from 0 to 765; above 500 means a light pixel, set
            // as a 1 bit. For example, 180+170+160 = 510 gives white.
            int threshold = 500;

            // Iterate lines
            for (int y = 0; y < height; y++)
            {
                sourceIndex = y * sourceData.Stride;
                destinationIndex = y * destinationData.Stride;
                destinationValue = 0;
                pixelValue = 128;

                // Iterate pixels
                for (int x = 0; x < width; x++)
                {
                    // Compute pixel brightness (i.e. total of Blue, Green and Red, the first
                    // three bytes of each pixel in memory)
                    pixelTotal = sourceBuffer[sourceIndex] + sourceBuffer[sourceIndex + 1] + sourceBuffer[sourceIndex + 2];
                    if (pixelTotal > threshold)
                    {
                        // pixelValue is the bit mask, moving from the most significant bit: 128
                        // for the first pixel of a byte down to 1 for the eighth.
                        destinationValue += (byte)pixelValue;
                    }
                    if (pixelValue == 1)
                    {
                        destinationBuffer[destinationIndex] = destinationValue;
                        destinationIndex++;
                        destinationValue = 0;
                        pixelValue = 128;
                    }
                    else
                    {
                        pixelValue >>= 1;
                    }
                    sourceIndex += 4;
                }
                // A row whose width is not a multiple of 8 leaves a partly filled byte, which is
                // written here. For example, width 10 leaves 2 pixels in a second byte.
                if (pixelValue != 128)
                {
                    destinationBuffer[destinationIndex] = destinationValue;
                }
            }

            // Copy binary image data to destination bitmap
            Marshal.Copy(destinationBuffer, 0, destinationData.Scan0, imageSize);

            // Unlock destination bitmap
            destination.UnlockBits(destinationData);

            // The 32bpp copy made above is no longer needed; the caller's bitmap stays theirs.
            if (source != original)
                source.Dispose();

            return destination;
        }

        /// <summary>
        /// Extracts specified image type information
        /// </summary>
        private static ImageCodecInfo GetCodec(string type)
        {
            ImageCodecInfo info = null;
            ImageCodecInfo[] codecs = ImageCodecInfo.GetImageEncoders();

            foreach (ImageCodecInfo codec in codecs)
            {
                // Matches the codec's FormatDescription exactly, such as "TIFF". No match returns
                // null, which Save then passes on to the encoder.
                if (codec.FormatDescription.Equals(type))
                {
                    info = codec;
                    break;
                }
            }

            return info;
        }

        /// <summary>
        /// Extracts frames from a Multi-Frame Tiff.
        /// </summary>
        /// <param name="pathAndFileName">Path and file name of the tiff file to extract the frames from.</param>
        /// <returns>An array of images corresponding to the individual pages of the tiff.</returns>
        public static Image[] ExtractFramesToUniqueImages(string pathAndFileName)
        {
            if (!File.Exists(pathAndFileName))
                return new Image[] { };

            // The pages are copies, so the image loaded here is released once they are made.
            using (Image image = Image.FromFile(pathAndFileName))
                return ExtractFramesToUniqueImages(image);
        }

        /// <summary>
        /// Extracts frames from a Multi-Frame Tiff.
        /// </summary>
        /// <param name="image">The tiff image to extract the frames from.</param>
        /// <returns>An array of images corresponding to the individual pages of the tiff.</returns>
        public static Image[] ExtractFramesToUniqueImages(Image image)
        {
            List<Image> images = new List<Image>();
            // Only the first frame dimension is used; for TIFF this is the page dimension.
            System.Drawing.Imaging.FrameDimension dimension = new System.Drawing.Imaging.FrameDimension(image.FrameDimensionsList[0]);

            for (int i = 0; i < GetPageCount(image); i++)
            {
                image.SelectActiveFrame(dimension, i);

                // A fresh 32bpp bitmap per page means the pages no longer depend on the source
                // image, which stays owned by the caller.
                Bitmap page = new Bitmap(image.Width, image.Height);
                page.SetResolution(image.HorizontalResolution, image.VerticalResolution);

                Graphics graphics = Graphics.FromImage(page);
                graphics.InterpolationMode = InterpolationMode.NearestNeighbor;
                graphics.DrawImageUnscaled(image, 0, 0, image.Width, image.Height);
                graphics.Dispose();

                images.Add(page);
            }

            return images.ToArray();
        }

        /// <summary>
        /// Decodes the amount of pages contained in a multi-frame bitmap
        /// </summary>
        public static int GetPageCount(System.Drawing.Image image)
        {
            System.Drawing.Imaging.FrameDimension dimension = new System.Drawing.Imaging.FrameDimension(image.FrameDimensionsList[0]);
            return image.GetFrameCount(dimension);
        }

        /// <summary>
        /// Builds and saves a TIFF document containing the set of supplied images to a stream.
        /// </summary>
        /// <param name="images">Images to encode</param>
        /// <param name="outputStream">Stream to save too</param>
        /// <param name="optimizeForFaxing">
        /// If true the TIFF codec will also convert images to 32 formant over to the bitmap 
        /// fax format (one bit per pixel) creating a smaller and better quality fax document
        /// </param>
        public static bool Save(Image[] images, Stream outputStream, bool optimizeForFaxing)
        {
            // One-entry parameter set for the single-page case; extraParameters carries
            // compression plus the save flag for multi-page output.
            EncoderParameters parameters = new EncoderParameters(1);

            EncoderParameters extraParameters = new EncoderParameters(2);

            ImageCodecInfo codec = GetCodec("TIFF");
            EncoderValue compression = EncoderValue.CompressionLZW;

            // Check for valid state
            if (images == null)
            {
                return false;
            }

            // Convert to bit fax friendly format
            if (optimizeForFaxing)
            {
                // Both the resolution change and the bitonal replacement happen in the caller's
                // array, so the caller's images are altered and array slots are swapped for new
                // bitmaps.
                for (int i = 0; i < images.Length; i++)
                {
                    // End if parameter is null
                    if (images[i] == null)
                        break;

                    // Change resolution friednly to -fax (i.e. 200dpi)
                    ((Bitmap)images[i]).SetResolution(200f, 200f);

                    // Convert to fax friendly format
                    images[i] = ConvertToBitonal((Bitmap)images[i]);
                }
                // CCITT Group 4 compression requires 1bpp images, which is why the conversion
                // above must run first.
                compression = EncoderValue.CompressionCCITT4;
            }

            // Save as multipage
            if (images.Length == 1)
            {
                parameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Compression, (int)compression);
                images[0].Save(outputStream, codec, parameters);
            }
            else if (images.Length > 1)
            {
                // Save the first page
                extraParameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Compression, (int)compression);
                // The first page opens a multi-frame document; each SaveAdd appends a page, and
                // the final Flush writes the file.
                extraParameters.Param[1] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (int)EncoderValue.MultiFrame);
                images[0].Save(outputStream, codec, extraParameters);

                for (int i = 1; i < images.Length; i++)
                {
                    // End if parameter is null
                    if (images[i] == null)
                        break;

                    extraParameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Compression, (int)compression);
                    extraParameters.Param[1] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (int)EncoderValue.FrameDimensionPage);
                    // Pages are always added through images[0], which holds the open multi-frame
                    // encoder.
                    images[0].SaveAdd(images[i], extraParameters);
                }

                // Index 0 is reused for the flush flag while the array still has two entries.
                extraParameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (int)EncoderValue.Flush);
                images[0].SaveAdd(extraParameters);
            }

            return true;
        }

        /// <summary>
        /// Builds and saves a multi-page TIFF document containing
        /// the set of supplied images.
        /// </summary>
        /// <param name="images">Images to encode</param>
        /// <param name="pathAndFileName">Path and filename of save the TIFF to</param>
        /// <param name="optimizeForFaxing">
        /// If true the TIFF codec will also convert images to 32 formant over to the bitmap 
        /// fax format (one bit per pixel) creating a smaller and better quality fax document
        /// </param>
        public static bool Save(Image[] images, string pathAndFileName, bool optimizeForFaxing)
        {
            // FileMode.Create truncates an existing file; the stream is closed even if Save throws.
            using (System.IO.FileStream outputFile = new System.IO.FileStream(pathAndFileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite))
                return Save(images, outputFile, optimizeForFaxing);
        }

        #endregion

    }
}
