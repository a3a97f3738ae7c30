/*
 * Draws small Windows Forms widgets with GDI+: check boxes, radio dots, collapse and plus/minus
 * buttons, progress bars, glass highlights and combo drop-down buttons. It also supplies the path,
 * color, bitmap and hex helpers those drawings use. The public drawing methods take their colors
 * from ApplicationTheme.ThemeProperties, or from a new CoolBreezeTheme when that is null. They
 * pick the light or dark end of each color pair with GetColorByBrightness and outline their shapes
 * with the CreateRoundedRectangle family. Most drawing methods bracket their work with
 * Graphics.Save and Restore, so smoothing and clip changes do not reach the caller. The static
 * CheckBoxSize and RadioButtonSize values are read at every draw, so changing them affects all
 * later glyphs.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.Windows.Forms.VisualStyles;
using System.Windows.Forms;

using VelmeNex.StrataFrame.UI.Rendering.Enums;
using VelmeNex.StrataFrame.UI.Rendering.Sorting;

using VelmeNex.StrataFrame.UI.Windows.Forms;
using System.Text;

namespace VelmeNex.StrataFrame.UI.Rendering
{
    /// <summary>
    /// Every member is static, so the two glyph sizes are shared by every caller in the process.
    /// None of the drawing methods keep the Graphics, pens or brushes past the call.
    /// </summary>
    public static class StrataRenderingBasics
    {
        #region Class Members

        public const int BUFFER = 2; 
        /// <summary>
        /// Backing field for CheckBoxSize, read by each DrawCheckBox call. DrawCheckBox insets the
        /// inner box 2 pixels per side, so the default 12×12 outer box gives an 8×8 inner box for
        /// the check, X or partial fill.
        /// </summary>
        static Size _CheckBoxSize = new Size(12, 12);
        /// <summary>
        /// Backing field for RadioButtonSize, read by each DrawRadioGroup call. DrawRadioGroup
        /// insets the checked dot 3 pixels per side, so the default 12×12 circle holds a 6×6 dot.
        /// </summary>
        static Size _RadioButtonSize = new Size(12, 12);
        
        /// <summary>
        /// Win32 SetFocus from user32, exposed to callers only through SetFocusApi. It moves
        /// keyboard focus to the given window handle and returns the handle that had focus before.
        /// </summary>
        [DllImport("user32")]
        static extern IntPtr SetFocus(IntPtr hWnd);

        #endregion Class Members

        
        #region Class Methods

        #region Internal Methods

            /// <summary>
            /// Draws a two-segment tick inside the inner box of a check box: a short stroke down
            /// from the left middle, then a long stroke up to the top right. It uses green, or dark
            /// gray when grayScale is set.
            /// </summary>
            internal static void DrawCheckBoxCheck(Graphics dc, Rectangle bounds, bool grayScale)
            {
                // For an 8×8 box at (x,y), middle = ceil(8/2) = 4 and middleLeft = ceil(8/3) = 3.
                // The tick then runs (x+1,y+4) → (x+3,y+7) → (x+7,y), because Bottom and Right lie
                // one pixel past the last row and column.
                int middle = (int)Math.Ceiling((double)bounds.Height / 2);
                int middleLeft = (int)Math.Ceiling((double)bounds.Width / 3);

                // The state is saved because SmoothingMode is changed below. Restoring it at the
                // end hands the caller back the Graphics unchanged.
                GraphicsState _graphicsState = dc.Save();
                // The 2-pixel pen with HighQuality smoothing gives the tick anti-aliased edges.
                // The pen is disposed before the state is restored.
                Pen _pen = new Pen((grayScale ? Color.DarkGray : Color.Green), 2);
                dc.SmoothingMode = SmoothingMode.HighQuality;
                
                Point start = new Point(bounds.Left + 1, bounds.Top + middle);
                Point middlePoint = new Point(bounds.Left + middleLeft, bounds.Bottom - 1);

                Point[] points = new Point[3]
                                     {
                                         start,
                                         middlePoint,
                                         new Point(bounds.Right - 1, bounds.Top)
                                     };

                // DrawLines joins the three points into one connected polyline, so the bend at
                // middlePoint has no gap.
                dc.DrawLines(_pen, points);

                _pen.Dispose();

                dc.Restore(_graphicsState);
            }
            
            /// <summary>
            /// Draws a red X, or dark gray when grayScale is set, from corner to corner of the
            /// inner box for the Failed state. Each stroke is inset one pixel so the 2-pixel pen
            /// stays inside the box edges.
            /// </summary>
            internal static void DrawCheckBoxFailedX(Graphics dc, Rectangle bounds, bool grayScale)
            {
                GraphicsState _gState = dc.Save();
                Pen _p = new Pen((grayScale ? Color.DarkGray : Color.DarkRed), 2);
                dc.SmoothingMode = SmoothingMode.HighQuality;

                Point startLeftTop = new Point(bounds.X + 1, bounds.Top + 1);
                Point endRightBottom = new Point(bounds.Right - 1, bounds.Bottom - 1);
                Point startRightTop = new Point(bounds.Right - 1, bounds.Top + 1);
                Point endLeftBottom = new Point(bounds.X + 1, bounds.Bottom - 1);

                // The two diagonals are drawn as separate two-point polylines. One polyline
                // through all four points would add a third, horizontal stroke between them.
                dc.DrawLines(_p, new Point[2] { startLeftTop, endRightBottom });
                dc.DrawLines(_p, new Point[2] { startRightTop, endLeftBottom });


                _p.Dispose();
                dc.Restore(_gState);
            }

            /// <summary>
            /// Fills the whole inner box with a diagonal gradient for the Partial state and
            /// outlines it with the theme's HeaderAlternateLineColor. Unlike the check and X
            /// helpers, it neither saves the Graphics state nor changes smoothing.
            /// </summary>
            internal static void DrawCheckBoxPartial(Graphics dc, Rectangle bounds, ApplicationThemeProperties ap, bool grayScale)
            {
                Pen _linePen = new Pen(ap.HeaderAlternateLineColor);
                // The gradient starts at the lighter of the two header-alternate colors and ends
                // at the darker. GetColorByBrightness is called once for each end, on a fresh
                // params array each time. Grayscale mode replaces both ends with Gray and
                // DarkGray.
                Brush _backBrush = new LinearGradientBrush(bounds,
                                                           (grayScale ? Color.Gray : GetColorByBrightness(true, ap.HeaderAlternateGradientBegin, ap.HeaderAlternateGradientEnd)),
                                                           (grayScale ? Color.DarkGray : GetColorByBrightness(false, ap.HeaderAlternateGradientBegin, ap.HeaderAlternateGradientEnd)), 
                                                           LinearGradientMode.ForwardDiagonal);

                dc.FillRectangle(_backBrush, bounds);
                dc.DrawRectangle(_linePen, bounds);

                _linePen.Dispose();
                _backBrush.Dispose();
            }

            /// <summary>
            /// Draws an up or down chevron across buttonArrowArea. It strokes the same points
            /// twice: first a wide translucent white halo, then the arrow itself in the darkest
            /// color of arrowColorPool.
            /// </summary>
            internal static void DrawCollapseButtonArrow(Graphics dc, Rectangle buttonArrowArea, StrataCollapsableButtonDirection buttonDirection, Color[] arrowColorPool)
            {
                // GetColorByBrightness sorts arrowColorPool in place, so the caller's array comes
                // back reordered. An empty pool makes that call throw.
                Pen _arrowLinePen = new Pen(GetColorByBrightness(false, arrowColorPool), 3);
                // The 5-pixel white pen at alpha 100 is drawn under the 3-pixel arrow pen. This
                // leaves a 1-pixel light rim on each side of the arrow.
                Pen _shadowPen = new Pen(Color.FromArgb(100, Color.White), 5);

                Rectangle bounds = buttonArrowArea;

                // This changes the caller's SmoothingMode without restoring it.
                // DrawCollapsableButton, the shown caller, restores its own saved state
                // afterwards.
                dc.SmoothingMode = SmoothingMode.AntiAlias;

                PointF[] points;
                // Up puts the apex at the top center and the two ends at the bottom corners. Any
                // other direction flips the apex to the bottom center and the ends to the top
                // corners.
                if (buttonDirection == StrataCollapsableButtonDirection.Up)
                    points = new PointF[3] 
                                             { new PointF(bounds.Left, bounds.Bottom), 
                                               new PointF(bounds.Left + (bounds.Width / 2f), bounds.Top), 
                                               new PointF(bounds.Right, bounds.Bottom) };
                else
                    points = new PointF[3] 
                                             { new PointF(bounds.Left, bounds.Top), 
                                               new PointF(bounds.Left + (bounds.Width / 2f), bounds.Bottom), 
                                               new PointF(bounds.Right, bounds.Top) };

                // The halo must be drawn first so the darker arrow lands on top of it.
                dc.DrawLines(_shadowPen, points);
                dc.DrawLines(_arrowLinePen, points);

                _arrowLinePen.Dispose();
                _shadowPen.Dispose();
            }

            /// <summary>
            /// Fills a small downward-pointing triangle, 7 pixels wide and 4 tall, centered in
            /// renderArea. It is the drop-down glyph for DrawVistaStyleComboDropDown.
            /// </summary>
            internal static void RenderGlyphImage(Graphics dc, Color glyphColor, Rectangle renderArea)
            {
                GraphicsPath _p = new GraphicsPath();
                SolidBrush _glyphInner = new SolidBrush(glyphColor);

                int startLeft = 0;
                int startTop = 0;
                int basePixels = 7;
                int topPixels = 4;

                // The glyph is centered with Math.Floor, so an odd leftover goes to the right and
                // bottom. For a 17×20 area, startLeft = Left + floor(10/2) = Left + 5 and startTop
                // = Top + floor(16/2) = Top + 8.
                startLeft = renderArea.Left + Convert.ToInt32(Math.Floor((double)(renderArea.Width - basePixels) / 2));
                startTop = renderArea.Top + Convert.ToInt32(Math.Floor((double)(renderArea.Height - topPixels) / 2));

                // Build our glyph.
                _p.AddLine(startLeft, startTop, startLeft + basePixels, startTop);
                // The second edge runs from the top-right corner down to the tip at (startLeft+3,
                // startTop+4), which makes the triangle point downward.
                _p.AddLine(startLeft + basePixels, startTop, startLeft + 3, startTop + topPixels);
                _p.AddLine(startLeft, startTop, startLeft, startTop);
                // CloseAllFigures joins the tip back to the top-left start, so FillPath fills a
                // closed triangle.
                _p.CloseAllFigures();

                dc.FillPath(_glyphInner, _p);
                _p.Dispose();
                _glyphInner.Dispose();
            }

        #endregion Internal Methods


        #region Public Methods


            /// <summary>
            /// Writes two uppercase hex digits per byte, high nibble first. For example, a byte
            /// 0x2F becomes "2F" and an empty array gives an empty string. The byte order of the
            /// array is kept.
            /// </summary>
            public static string ByteArrayToHexString(byte[] Bytes)
            {
                StringBuilder Result = new StringBuilder();
                string HexAlphabet = "0123456789ABCDEF";

                foreach (byte B in Bytes)
                {
                    // B >> 4 takes the high nibble (0–15) and B & 0xF the low nibble. Each indexes
                    // the 16-character alphabet directly, so no range check is needed.
                    Result.Append(HexAlphabet[B >> 4]);
                    Result.Append(HexAlphabet[B & 0xF]);
                }

                return Result.ToString();
            }

            /// <summary>
            /// Converts one color to gray with the weighted sum 0.3·R + 0.59·G + 0.11·B, keeping
            /// the original alpha. ImageToGrayscale applies the same weights pixel by pixel.
            /// </summary>
            public static Color ColorToGrayscale(Color colorIn)
            {
                // The cast to Int32 truncates rather than rounds. Pure red (255,0,0) gives 76.5 →
                // 76, and white gives 255 because the weights sum to 1.0.
                int average = (Int32)((colorIn.R * 0.3) + (colorIn.G * 0.59) + (colorIn.B * 0.11));
                return Color.FromArgb(colorIn.A, average, average, average);
            }

            /// <summary>
            /// Returns a new array in the same order, with each color passed through
            /// ColorToGrayscale. The input array is not modified; a null array throws when the
            /// foreach starts.
            /// </summary>
            public static Color[] ColorsToGrayscale(Color[] colorsIn)
            {
                List<Color> ret = new List<Color>();
                
                foreach (Color c in colorsIn)
                {
                    ret.Add(ColorToGrayscale(c));
                }

                return ret.ToArray();
            }

            /// <summary>
            /// Wraps the rectangle in a new Region. The caller owns the Region and must dispose it.
            /// </summary>
            public static Region CreateInvalidationRegion(Rectangle area)
            {
                return new Region(area);
            }

            /// <summary>
            /// Builds the filled part of a progress bar that is not yet full. The left corners are
            /// rounded and the right edge is square, so the bar looks cut off where progress stops.
            /// </summary>
            internal static GraphicsPath CreateProgressPartialPath(RectangleF bounds, int curve)
            {                
                GraphicsPath _path = new GraphicsPath();
                                
                // A curve of exactly 0 gives a plain rectangle with no arcs at all.
                if (curve == 0)
                    _path.AddRectangle(bounds);
                else
                {
                    // Any nonzero curve below 2 is raised to 2, because each corner arc is drawn
                    // in a curve×curve square and a smaller square degenerates.
                    if (curve < 2)
                        curve = 2;
                    // The arc sweeps from 180° to 270°, the top-left quarter. Its bounding square
                    // is curve wide, so the visible radius is curve/2.
                    _path.AddArc(new RectangleF(bounds.Left, bounds.Top, curve, curve), 180, 90);
                    _path.AddLine(bounds.Left + curve, bounds.Top, bounds.Right, bounds.Top);

                    // The right edge is a straight line from top to bottom, and no right-hand arcs
                    // are added.
                    _path.AddLine(bounds.Right, bounds.Top, bounds.Right, bounds.Bottom);
                    _path.AddLine(bounds.Right, bounds.Bottom, bounds.Left + curve, bounds.Bottom);

                    // The bottom-left arc sweeps 90° to 180°, and closing the figure joins it back
                    // to the first arc.
                    _path.AddArc(new RectangleF(bounds.Left, bounds.Bottom - curve, curve, curve), 90, 90);
                }
                _path.CloseAllFigures();

                return _path;
            }

            /// <summary>
            /// Converts the integer rectangle to a RectangleF and uses the all-corners overload, so
            /// both versions produce the same path.
            /// </summary>
            public static GraphicsPath CreateRoundedRectangle(Rectangle bounds, int curve)
            {
                return CreateRoundedRectangle(new RectangleF(bounds.Left, bounds.Top, bounds.Width, bounds.Height), curve);
            }

            /// <summary>
            /// Builds a closed path with all four corners rounded, clockwise from the top-left arc.
            /// Each corner arc sits in a curve×curve square at its corner.
            /// </summary>
            public static GraphicsPath CreateRoundedRectangle(RectangleF bounds, int curve)
            {
                GraphicsPath _path = new GraphicsPath();

                // The path is always rounded here, even for curve 0, because values below 2 are
                // raised to 2. Callers that want square corners must use the overload that takes
                // corner options, or an ordinary rectangle.
                if (curve < 2)
                    curve = 2;
                _path.AddArc(new RectangleF(bounds.Left, bounds.Top, curve, curve), 180, 90);
                // The straight edges end curve pixels from each corner, while each arc ends
                // curve/2 from it. GraphicsPath joins consecutive segments in one figure, so the
                // short gaps are bridged automatically.
                _path.AddLine(bounds.Left + curve, bounds.Top, bounds.Right - curve, bounds.Top);
                _path.AddArc(new RectangleF(bounds.Right - curve, bounds.Top, curve, curve), 270, 90);

                _path.AddLine(bounds.Right, bounds.Top + curve, bounds.Right, bounds.Bottom - curve);
                _path.AddArc(new RectangleF(bounds.Right - curve, bounds.Bottom - curve, curve, curve), 0, 90);

                _path.AddLine(bounds.Left + curve, bounds.Bottom, bounds.Right - curve, bounds.Bottom);
                _path.AddArc(new RectangleF(bounds.Left, bounds.Bottom - curve, curve, curve), 90, 90);

                // Closing the figure adds the left edge, from the bottom-left arc back up to the
                // top-left arc. No explicit left-edge line is added here.
                _path.CloseAllFigures();

                return _path;
            }

            /// <summary>
            /// Rounds only the corners flagged in corners. All four sides are drawn, starting from
            /// the left side.
            /// </summary>
            public static GraphicsPath CreateRoundedRectangle(RectangleF bounds, int curve, StrataRoundedCornerOptions corners)
            {
                return CreateRoundedRectangle(bounds, curve, corners, StrataRoundedCornerSidesToInclude.All, StrataRoundedCornerSideToStartOn.Left);
            }


            /// <summary>
            /// Builds a path side by side in rotating order from sideToStartOn. For each side it
            /// adds that side's leading corner arc when that corner is flagged in corners, and its
            /// straight edge when the side is flagged in sidesToInclude. DrawGlassEffect uses it to
            /// round only the top or bottom corners of its bands.
            /// </summary>
            public static GraphicsPath CreateRoundedRectangle(RectangleF bounds, int curve, 
                                                                        StrataRoundedCornerOptions corners, 
                                                                        StrataRoundedCornerSidesToInclude sidesToInclude,
                                                                        StrataRoundedCornerSideToStartOn sideToStartOn)
            {
                GraphicsPath _path = new GraphicsPath();
                // This starting value is overwritten below. The real buffer is derived from curve
                // after curve is clamped.
                float curveLineBuffer = curve;
                List<StrataRoundedCornerSideToStartOn> drawingDirectionQueue = new List<StrataRoundedCornerSideToStartOn>();

                // The queue lists four sides starting at sideToStartOn and wrapping after 3. A
                // start value of 2 therefore gives the order 2, 3, 0, 1. The code relies on the
                // four side values being 0 through 3; a value outside that range matches no switch
                // case and adds nothing.
                int cycles = (int)sideToStartOn;
                for (int counter = 0; counter <= 3; counter++)
                {
                    drawingDirectionQueue.Add((StrataRoundedCornerSideToStartOn)cycles);
                    cycles++;
                    if (cycles > 3)
                        cycles = 0;
                }

                if (curve < 2)
                    curve = 2;
                // curve / 2 is integer division before it widens to float. A curve of 5 gives a
                // buffer of 2, not 2.5, and the buffer trims the straight edges next to rounded
                // corners.
                curveLineBuffer = curve / 2;

                // Each helper appends to the same path in queue order. Changing the order changes
                // where the figure starts and how GraphicsPath connects the segments.
                foreach (StrataRoundedCornerSideToStartOn s in drawingDirectionQueue)
                {
                    switch (s)
                    {
                        case StrataRoundedCornerSideToStartOn.Left:
                            StrataRenderingBasics.CreateRoundedRectangle_LeftSide(_path, bounds, curve, curveLineBuffer, corners, sidesToInclude);
                            break;
                        case StrataRoundedCornerSideToStartOn.Top:
                            StrataRenderingBasics.CreateRoundedRectangle_TopSide(_path, bounds, curve, curveLineBuffer, corners, sidesToInclude);
                            break;
                        case StrataRoundedCornerSideToStartOn.Right:
                            StrataRenderingBasics.CreateRoundedRectangle_RightSide(_path, bounds, curve, curveLineBuffer, corners, sidesToInclude);
                            break;
                        case StrataRoundedCornerSideToStartOn.Bottom:
                            StrataRenderingBasics.CreateRoundedRectangle_BottomSide(_path, bounds, curve, curveLineBuffer, corners, sidesToInclude);
                            break;
                    }
                }

                // The figure is closed only when every side is included. A partial set of sides
                // stays an open outline, suitable for DrawPath but not for a predictable fill.
                if (sidesToInclude == StrataRoundedCornerSidesToInclude.All)
                    _path.CloseAllFigures();

                return _path;
            }

            /// <summary>
            /// Adds the bottom-right arc (0° to 90°) when that corner is rounded, then the bottom
            /// edge when Bottom is in sidesToInclude. The edge stops curveLineBuffer short of each
            /// rounded corner at its ends.
            /// </summary>
            private static void CreateRoundedRectangle_BottomSide(GraphicsPath shape, RectangleF bounds, int curve, float curveLineBuffer,
                                                                        StrataRoundedCornerOptions corners,
                                                                        StrataRoundedCornerSidesToInclude sidesToInclude)
            {
                float startPoint = 0;

                // startPoint is where the bottom edge meets the right corner: pulled in by the
                // buffer when that corner is rounded, otherwise the full Right.
                if ((corners & StrataRoundedCornerOptions.BottomRight) == StrataRoundedCornerOptions.BottomRight)
                {
                    shape.AddArc(new RectangleF(bounds.Right - curve, bounds.Bottom - curve, curve, curve), 0, 90);
                    startPoint = bounds.Right - curveLineBuffer;
                }
                else
                    startPoint = bounds.Right;

                // The bottom line is written left to right, toward startPoint. Its left end is
                // likewise pulled in when the bottom-left corner is rounded.
                if ((sidesToInclude & StrataRoundedCornerSidesToInclude.Bottom) == StrataRoundedCornerSidesToInclude.Bottom)
                {
                    if ((corners & StrataRoundedCornerOptions.BottomLeft) == StrataRoundedCornerOptions.BottomLeft)
                    {
                        shape.AddLine(bounds.Left + curveLineBuffer, bounds.Bottom, startPoint, bounds.Bottom);
                    }
                    else
                        shape.AddLine(bounds.Left, bounds.Bottom, startPoint, bounds.Bottom);
                }
            }

            /// <summary>
            /// Adds the bottom-left arc (90° to 180°) when that corner is rounded and prepares the
            /// vertical left edge. The edge runs from startPoint near the bottom up to the top,
            /// pulled in by curveLineBuffer at a rounded top-left corner.
            /// </summary>
            private static void CreateRoundedRectangle_LeftSide(GraphicsPath shape, RectangleF bounds, int curve, float curveLineBuffer,
                                                                        StrataRoundedCornerOptions corners,
                                                                        StrataRoundedCornerSidesToInclude sidesToInclude)
            {
                float startPoint = 0;

                // startPoint is the lower end of the left edge, lifted by the buffer when the
                // bottom-left corner is rounded.
                if ((corners & StrataRoundedCornerOptions.BottomLeft) == StrataRoundedCornerOptions.BottomLeft)
                {
                    shape.AddArc(new RectangleF(bounds.Left, bounds.Bottom - curve, curve, curve), 90, 90);
                    startPoint = bounds.Bottom - curveLineBuffer;
                }
                else
                    startPoint = bounds.Bottom;

                if ((sidesToInclude & StrataRoundedCornerSidesToInclude.Left) == 0)
                {
                    if ((corners & StrataRoundedCornerOptions.TopLeft) == StrataRoundedCornerOptions.TopLeft)
                    {
                        shape.AddLine(bounds.Left, startPoint, bounds.Left, bounds.Top + curveLineBuffer);
                    }
                    else
                        shape.AddLine(bounds.Left, startPoint, bounds.Left, bounds.Top);
                }
            }

            /// <summary>
            /// Adds the top-right arc (270° to 360°) when that corner is rounded, then the right
            /// edge from top to bottom when Right is in sidesToInclude. Each end is pulled in by
            /// curveLineBuffer at a rounded corner.
            /// </summary>
            private static void CreateRoundedRectangle_RightSide(GraphicsPath shape, RectangleF bounds, int curve, float curveLineBuffer,
                                                                        StrataRoundedCornerOptions corners,
                                                                        StrataRoundedCornerSidesToInclude sidesToInclude)
            {
                float startPoint = 0;

                // startPoint is the upper end of the right edge, lowered by the buffer when the
                // top-right corner is rounded.
                if ((corners & StrataRoundedCornerOptions.TopRight) == StrataRoundedCornerOptions.TopRight)
                {
                    shape.AddArc(new RectangleF(bounds.Right - curve, bounds.Top, curve, curve), 270, 90);
                    startPoint = bounds.Top + curveLineBuffer;
                }
                else
                    startPoint = bounds.Top;

                // The right edge stops curveLineBuffer above the bottom only when the bottom-right
                // corner is rounded.
                if ((sidesToInclude & StrataRoundedCornerSidesToInclude.Right) == StrataRoundedCornerSidesToInclude.Right)
                {
                    if ((corners & StrataRoundedCornerOptions.BottomRight) == StrataRoundedCornerOptions.BottomRight)
                    {
                        shape.AddLine(bounds.Right, startPoint, bounds.Right, bounds.Bottom - curveLineBuffer);
                    }
                    else
                        shape.AddLine(bounds.Right, startPoint, bounds.Right, bounds.Bottom);
                }
            }

            /// <summary>
            /// Adds the top-left arc (180° to 270°) when that corner is rounded, then the top edge
            /// left to right when Top is in sidesToInclude. Each end is pulled in by
            /// curveLineBuffer at a rounded corner.
            /// </summary>
            private static void CreateRoundedRectangle_TopSide(GraphicsPath shape, RectangleF bounds, int curve, float curveLineBuffer,
                                                                        StrataRoundedCornerOptions corners, 
                                                                        StrataRoundedCornerSidesToInclude sidesToInclude)
            {
                float startPoint = 0;

                // startPoint is the left end of the top edge, moved right by the buffer when the
                // top-left corner is rounded.
                if ((corners & StrataRoundedCornerOptions.TopLeft) == StrataRoundedCornerOptions.TopLeft)
                {
                    shape.AddArc(new RectangleF(bounds.Left, bounds.Top, curve, curve), 180, 90);
                    startPoint = bounds.Left + curveLineBuffer;
                }
                else
                    startPoint = bounds.Left;

                // The top edge reaches the full Right only when the top-right corner is square.
                if ((sidesToInclude & StrataRoundedCornerSidesToInclude.Top) == StrataRoundedCornerSidesToInclude.Top)
                {
                    if ((corners & StrataRoundedCornerOptions.TopRight) == StrataRoundedCornerOptions.TopRight)
                    {
                        shape.AddLine(startPoint, bounds.Top, bounds.Right - curveLineBuffer, bounds.Top);
                    }
                    else
                        shape.AddLine(startPoint, bounds.Top, bounds.Right, bounds.Top);
                }
            }

            
            /// <summary>
            /// Casts to Bitmap and forwards. An Image that is not a Bitmap, such as a Metafile,
            /// throws InvalidCastException.
            /// </summary>
            public static Bitmap DitherImage(Image imageToDither)
            {
                return DitherImage((Bitmap)imageToDither);
            }

            /// <summary>
            /// Returns a new bitmap of the same size. Pixels where both x and y are even are copied
            /// unchanged; every other pixel keeps its RGB and has its alpha halved. In each 2×2
            /// block, one pixel stays at full strength and three fade, giving a checkered,
            /// washed-out look. The source bitmap is not changed.
            /// </summary>
            public static Bitmap DitherImage(Bitmap imageToDither)
            {
                Color orgColor;
                Bitmap ditheredImage = new Bitmap(imageToDither.Width, imageToDither.Height);

                for (int x = 0; x < imageToDither.Width; x++)
                {
                    for (int y = 0; y < imageToDither.Height; y++)
                    {
                        orgColor = imageToDither.GetPixel(x, y);
                        // Only one pixel in four meets both even tests. For (0,0), (2,0) and (0,2)
                        // the pixel is kept, while (1,0), (0,1) and (1,1) are faded.
                        if ((x % 2 == 0) && (y % 2 == 0))
                        {
                            // We don't touch the pixel.
                            ditheredImage.SetPixel(x, y, orgColor);
                        }
                        else
                        {
                            // Integer division halves the alpha, so 255 becomes 127 and 1 becomes
                            // 0. Fully transparent pixels stay at 0.
                            Color newColor = Color.FromArgb((orgColor.A == 0 ? 0 : (orgColor.A / 2)), orgColor);

                            // Update the pixel with Alpha.
                            ditheredImage.SetPixel(x, y, newColor);
                        }
                    }
                }

                return ditheredImage;
            }

            /// <summary>
            /// Casts to Bitmap and forwards. A non-Bitmap Image throws InvalidCastException.
            /// </summary>
            public static Bitmap DitherOrGrayScaleImage(Image image, bool dither, bool grayScale)
            {
                return DitherOrGrayScaleImage((Bitmap)image, dither, grayScale);
            }

            /// <summary>
            /// Chooses among three results: the input itself, a grayscale copy (dithered or not),
            /// or a dithered color copy.
            /// </summary>
            public static Bitmap DitherOrGrayScaleImage(Bitmap image, bool dither, bool grayScale)
            {
                Bitmap ret;

                // With both flags off, the same Bitmap instance is returned, not a copy. Disposing
                // the result also disposes the caller's image.
                if ((!grayScale) && (!dither))
                    return image;
                
                // Grayscale takes precedence, and ImageToGrayscale applies the dither itself.
                // Dithering alone goes through DitherImage.
                if (grayScale)
                {
                    ret = ImageToGrayscale(image, dither);
                }
                else
                    ret = DitherImage(image);

                return ret;
            }

            /// <summary>
            /// Draws an enabled-colored check box by calling the full overload with grayScale
            /// false.
            /// </summary>
            public static void DrawCheckBox(Graphics dc, Point glyphLocation, StrataCheckBoxSupportType supportType, StrataCheckedState state)
            {
                DrawCheckBox(dc, glyphLocation, supportType, state, false);
            }

            /// <summary>
            /// Draws a check box glyph with its top-left corner at glyphLocation, sized by
            /// CheckBoxSize. The outer box is white with a translucent theme border. Unless the box
            /// is read-only, a gradient inner box is drawn, and the state mark (check, partial fill
            /// or X) goes inside the inner box. An Unchecked state draws no mark.
            /// </summary>
            public static void DrawCheckBox(Graphics dc, Point glyphLocation, StrataCheckBoxSupportType supportType, StrataCheckedState state, bool grayScale)
            {
                GraphicsState _dcState = dc.Save();
                Rectangle _outerBox = new Rectangle(glyphLocation.X, glyphLocation.Y, _CheckBoxSize.Width, _CheckBoxSize.Height);
                // The inner box is 2 pixels inside the outer box on every side. The default 12×12
                // gives (x+2, y+2, 8, 8), and that rectangle is passed to the state helpers.
                Rectangle _innerBox = new Rectangle(_outerBox.Left + 2, _outerBox.Top + 2, _outerBox.Width - 4, _outerBox.Height - 4);
                // Reading the theme once and falling back to CoolBreezeTheme keeps every color
                // lookup below from dereferencing a null theme.
                ApplicationThemeProperties _ap = ApplicationTheme.ThemeProperties;
                if (_ap == null)
                        _ap = new CoolBreezeTheme();

                // The outer brush fades diagonally from the border color at alpha 150 to the same
                // color at alpha 40. It is also reused through _innerPen to outline the inner box.
                Brush _outerBoxBrush = new LinearGradientBrush(_outerBox, (grayScale ? Color.FromArgb(150, Color.Gray) : Color.FromArgb(150, _ap.BorderColor)), (grayScale ? Color.FromArgb(40, Color.Gray) : Color.FromArgb(40, _ap.BorderColor)), LinearGradientMode.ForwardDiagonal);
                Pen _outerBorderPen = new Pen((grayScale ? Color.Gray : Color.FromArgb(200, _ap.BorderColor)));
                Pen _innerPen = new Pen(_outerBoxBrush);
                Brush _innerBoxBrush = new LinearGradientBrush(_innerBox, (grayScale ? Color.FromArgb(120, Color.Gray) : GetColorByBrightness(false, _ap.BodyGradientBegin, _ap.BodyGradientEnd)), (grayScale ? Color.LightGray : GetColorByBrightness(true, _ap.BodyGradientBegin, _ap.BodyGradientEnd)), LinearGradientMode.ForwardDiagonal);

                // SmoothingMode.None keeps the 1-pixel box edges crisp. The state helpers switch
                // to HighQuality within their own saved state.
                dc.SmoothingMode = SmoothingMode.None;

                // Outer border render.
                dc.FillRectangle(Brushes.White, _outerBox);
                dc.DrawRectangle(_outerBorderPen, _outerBox);

                // A ReadOnly check box shows only the white outer box with its border. The state
                // mark is still drawn on top of it.
                if (supportType != StrataCheckBoxSupportType.ReadOnly)
                {
                    // Inner box render.
                    dc.FillRectangle(_innerBoxBrush, _innerBox);
                    dc.DrawRectangle(_innerPen, _innerBox);
                }

                // Only one of these three tests can match, because each checks a different state.
                // Any other state draws no mark.
                if (state == StrataCheckedState.Checked)
                    DrawCheckBoxCheck(dc, _innerBox, grayScale);

                if (state == StrataCheckedState.Partial)
                    DrawCheckBoxPartial(dc, _innerBox, _ap, grayScale);

                if (state == StrataCheckedState.Failed)
                    DrawCheckBoxFailedX(dc, _innerBox, grayScale);

                _outerBorderPen.Dispose();
                _outerBoxBrush.Dispose();
                _innerPen.Dispose();
                _innerBoxBrush.Dispose();
                // Restoring last returns the caller's SmoothingMode and transforms as they were
                // before the call.
                dc.Restore(_dcState);
            }

            /// <summary>
            /// Draws a collapsable button.
            /// </summary>
            public static void DrawCollapsableButton(Graphics dc, Rectangle buttonArea, StrataCollapsableButtonState buttonState, StrataCollapsableButtonDirection buttonDirection, Size buttonArrowSize)
            {
                DrawCollapsableButton(dc, buttonArea, buttonState, buttonDirection, buttonArrowSize, false);
            }

            /// <summary>
            /// Builds the color pools from the current theme, or from CoolBreezeTheme when no theme
            /// is set, and forwards to the pool-based overload.
            /// </summary>
            public static void DrawCollapsableButton(Graphics dc, Rectangle buttonArea, StrataCollapsableButtonState buttonState, StrataCollapsableButtonDirection buttonDirection, Size buttonArrowSize, bool hideBackOnNormalState)
            {                
                // The fallback theme is created per call when ApplicationTheme.ThemeProperties is
                // null.
                ApplicationThemeProperties _ap = (ApplicationTheme.ThemeProperties == null ? new CoolBreezeTheme() : ApplicationTheme.ThemeProperties);

                // The background pool holds three colors, and the border and arrow pools hold two
                // each. The receiving overload takes only the lightest or darkest of each pool, so
                // the order given here does not matter.
                DrawCollapsableButton(dc, buttonArea, buttonState, buttonDirection, buttonArrowSize, hideBackOnNormalState,
                                               new Color[3] { _ap.HeaderAlternateGradientBegin,
                                                              _ap.HeaderAlternateGradientEnd,
                                                              _ap.HeaderGradientBegin },
                                               new Color[2] { _ap.BorderColor,
                                                              Color.FromArgb(128, _ap.HeaderAlternateTitleColor) },
                                               new Color[2] { _ap.BorderColor,
                                                              _ap.HeaderAlternateTitleColor });
            }

            /// <summary>
            /// Draws a round collapse button in buttonArea: a vertical gradient ellipse, a white
            /// inner sheen for Hover and Down, a border ellipse, and a centered chevron of
            /// buttonArrowSize. Colors come from the three pools through GetColorByBrightness,
            /// which reorders the passed arrays in place.
            /// </summary>
            public static void DrawCollapsableButton(Graphics dc, Rectangle buttonArea, StrataCollapsableButtonState buttonState, StrataCollapsableButtonDirection buttonDirection, Size buttonArrowSize, bool hideBackOnNormalState, Color[] backgroundColorPool, Color[] borderColorPool, Color[] arrowColorPool)
            {
                GraphicsState _gfxState = dc.Save();
                Pen _outerBorderPen = new Pen(GetColorByBrightness(false, borderColorPool));
                // Both constructor colors are placeholders, because InterpolationColors below
                // replaces the gradient with a three-stop blend.
                LinearGradientBrush _outerBackgroundBrush = new LinearGradientBrush(buttonArea, Color.White, Color.White, LinearGradientMode.Vertical);

                // The arrow rectangle is centered in the button. With a 16×16 area and an 8×4
                // arrow, it starts 4 pixels right and 6 pixels down from the button's corner.
                Rectangle _buttonArrowArea = new Rectangle(buttonArea.Left + (int)Math.Ceiling((double)((buttonArea.Width - buttonArrowSize.Width) / 2)),
                                                                    buttonArea.Top + (int)Math.Ceiling((double)((buttonArea.Height - buttonArrowSize.Height) / 2)),
                                                                    buttonArrowSize.Width,
                                                                    buttonArrowSize.Height);

                // In the Down state, the top stop is half-transparent white, the lightest
                // background moves down to 40%, and the darkest background drops to alpha 200.
                // Other states use opaque white, the lightest color at 30% and the opaque darkest
                // color. This makes a pressed button look flatter and lighter.
                ColorBlend _buttonDownBlend = new ColorBlend(3);
                _buttonDownBlend.Colors = new Color[3] { (buttonState == StrataCollapsableButtonState.Down ? Color.FromArgb(128, Color.White) : Color.White),
                                                         GetColorByBrightness(true, backgroundColorPool),
                                                         Color.FromArgb((buttonState == StrataCollapsableButtonState.Down ? 200 : 255), GetColorByBrightness(false, backgroundColorPool))
                                                       };
                _buttonDownBlend.Positions = new float[3] { 0F, 
                                                            (buttonState == StrataCollapsableButtonState.Down ? 0.4F : 0.3F), 
                                                            1F
                                                          };

                _outerBackgroundBrush.InterpolationColors = _buttonDownBlend;

                dc.SmoothingMode = SmoothingMode.HighQuality;
                // The condition reduces to: draw unless hideBackOnNormalState is set and the
                // button is Normal. A hidden normal button shows only its arrow.
                if (!hideBackOnNormalState || (hideBackOnNormalState && (buttonState != StrataCollapsableButtonState.Normal)))
                    dc.FillEllipse(_outerBackgroundBrush, buttonArea);

                // Hover and Down add a white wash fading from alpha 120 at the top to 0 at the
                // bottom, over the background.
                if (buttonState != StrataCollapsableButtonState.Normal)
                {
                    ColorBlend _buttonInnerShadowBlend = new ColorBlend(3);
                    LinearGradientBrush _buttonInnerShadow = new LinearGradientBrush(buttonArea, Color.White, Color.White, LinearGradientMode.Vertical);
                    _buttonInnerShadowBlend.Colors = new Color[3] {Color.FromArgb(120, Color.White),
                                                                   Color.FromArgb(60, Color.White),
                                                                   Color.FromArgb(0, Color.White)};
                    _buttonInnerShadowBlend.Positions = new float[3] { 0F,
                                                                       0.4F,
                                                                       1F };
                    _buttonInnerShadow.InterpolationColors = _buttonInnerShadowBlend;

                    dc.FillEllipse(_buttonInnerShadow, buttonArea);
                    _buttonInnerShadow.Dispose();
                }

                // The border follows the same rule as the background fill, so a hidden normal
                // button has no outline either.
                if (!hideBackOnNormalState || (hideBackOnNormalState && (buttonState != StrataCollapsableButtonState.Normal)))
                    dc.DrawEllipse(_outerBorderPen, buttonArea);

                // The arrow helper sets AntiAlias directly on dc, which the Restore call below
                // undoes.
                DrawCollapseButtonArrow(dc, _buttonArrowArea, buttonDirection, arrowColorPool);

                // The state is restored before the pen and brush are disposed, which is allowed
                // because neither is referenced by the restored state.
                dc.Restore(_gfxState);

                _outerBorderPen.Dispose();
                _outerBackgroundBrush.Dispose();                                
            }

            /// <summary>
            /// Forwards with auto color detection off, white as the base color and no clip path.
            /// </summary>
            public static void DrawGlassEffect(Graphics dc, RectangleF objectArea, bool roundedCorners, int cornerCurve, StrataGlassEffectRenderStyle renderStyle, float absolutePixelValue, bool applyFogToBottomArea, bool isPressed)
            {
                DrawGlassEffect(dc, objectArea, roundedCorners, cornerCurve, renderStyle, absolutePixelValue, applyFogToBottomArea, isPressed, false, Color.White, null);
            }

            /// <summary>
            /// Forwards with preventAutoColorInvert false, so an exactly white base color, when
            /// detection is on, inverts the gradients.
            /// </summary>
            public static void DrawGlassEffect(Graphics dc, RectangleF objectArea, bool roundedCorners, int cornerCurve, StrataGlassEffectRenderStyle renderStyle, float absolutePixelValue, bool applyFogToBottomArea, bool isPressed, bool autoDetermineGlassColor, Color baseColorToUseForAutodetermination, GraphicsPath clipPath)
            {
                DrawGlassEffect(dc, objectArea, roundedCorners, cornerCurve, renderStyle, absolutePixelValue, applyFogToBottomArea, isPressed, autoDetermineGlassColor, baseColorToUseForAutodetermination, clipPath, false);
            }

            /// <summary>
            /// Draws the Vista-style glass effect in a flexible manner.
            /// <para>NOTE: Default glass color is white.  However, when you use AutoDetermineGlassColor (third parameter to true) and the color passed in for baseColorToUseForAutodetermination
            /// is white, Strata will use LightGray background and take into account that you're using a light background and invert the color blends to give the appearance of seeing
            /// the glass in a light environment over a light background.  If your glass effect is a light background over a dark color, it will leave the glass effect white and render
            /// it normally because the light base color overrides the LigthGray detection.
            /// </para>
            /// <para>If you don't want the AutoDetermineGlassColor to override your colors in the gradients with LightGrey inverted colors based the conditions presented in the previous
            /// note, just don't use AutoDetermineGlassColor parameter (third, optional parameter set to false or unspecified).
            /// </para>
            /// </summary>
            /// <param name="autoDetermineGlassColor">Automatically determines the glass color to use based on the Color passed in as baseColorToUseForAutodetermination.</param>
            /// <param name="baseColorToUseForAutodetermination">If autoDetermineGlassColor is true, any color will decide the base glass color to use.  If this value is 100% white, LightGray will be used instead.</param>
            public static void DrawGlassEffect(Graphics dc, RectangleF objectArea, bool roundedCorners, int cornerCurve, StrataGlassEffectRenderStyle renderStyle, float absolutePixelValue, bool applyFogToBottomArea, bool isPressed, bool autoDetermineGlassColor, Color baseColorToUseForAutodetermination, GraphicsPath clipPath, bool preventAutoColorInvert)
            {
                // None returns before Save, so nothing is drawn and no state needs restoring.
                if (renderStyle == StrataGlassEffectRenderStyle.None)
                    return;

                GraphicsState _state = dc.Save();

                // The clip is set inside the saved state, so Restore at the end removes it again.
                if (clipPath != null)
                    dc.SetClip(clipPath);

                GraphicsPath _shape, _fogShape;
                LinearGradientBrush _glassBrush, _fogBrush;
                float glassArea;
                Color baseColor = Color.White, compareColor = Color.White;
                bool reverseGlassGradient = false;

                // Detection matches only exact opaque white, with all four channels equal to
                // Color.White. Any other base color, even near-white, keeps the default white
                // glass.
                if (autoDetermineGlassColor)
                    if ((baseColorToUseForAutodetermination.A == compareColor.A) &&
                        (baseColorToUseForAutodetermination.R == compareColor.R) &&
                        (baseColorToUseForAutodetermination.G == compareColor.G) &&
                        (baseColorToUseForAutodetermination.B == compareColor.B))
                    {
                        baseColor = Color.LightGray;
                        if (!preventAutoColorInvert)
                            reverseGlassGradient = true;
                    }

                // glassArea is the height of the top highlight band. For a 40-pixel-tall area,
                // Top25Percent gives 10, and TopAbsoluteValue uses absolutePixelValue as given.
                // Unlisted styles fall back to half the height.
                switch (renderStyle)
                {
                    case StrataGlassEffectRenderStyle.Top15Percent:
                        glassArea = objectArea.Height * 0.15F;
                        break;
                    case StrataGlassEffectRenderStyle.Top25Percent:
                        glassArea = objectArea.Height * 0.25F;
                        break;
                    case StrataGlassEffectRenderStyle.Top35Percent:
                        glassArea = objectArea.Height * 0.35F;
                        break;
                    case StrataGlassEffectRenderStyle.Top45Percent:
                        glassArea = objectArea.Height * 0.45F;
                        break;
                    case StrataGlassEffectRenderStyle.Top50Percent:
                        glassArea = objectArea.Height * 0.50F;
                        break;
                    case StrataGlassEffectRenderStyle.TopAbsoluteValue:
                        glassArea = absolutePixelValue;
                        break;
                    default:
                        glassArea = objectArea.Height * 0.50F;
                        break;
                }

                // The inverted look swaps the bands: a 25% band on a 40-pixel area becomes a
                // 30-pixel top band, leaving the lower 10 pixels for the fog band below.
                if (reverseGlassGradient)
                    glassArea = objectArea.Height - glassArea;

                // Only the top corners are rounded here, since the band's bottom lies inside the
                // object. Without rounding, the None option gives a square-cornered outline.
                if (roundedCorners)
                    _shape = StrataRenderingBasics.CreateRoundedRectangle(new RectangleF(objectArea.Left, objectArea.Top, objectArea.Width, glassArea), cornerCurve, StrataRoundedCornerOptions.TopLeft | StrataRoundedCornerOptions.TopRight);
                else
                    _shape = StrataRenderingBasics.CreateRoundedRectangle(new RectangleF(objectArea.Left, objectArea.Top, objectArea.Width, glassArea), cornerCurve, StrataRoundedCornerOptions.None);

                // Normal glass fades from alpha 175 to 80, or 100 to 40 when pressed. The inverted
                // version is faint, fading from 20 to 80, or 0 to 20 when pressed. The alpha is
                // applied to baseColor, which is white or LightGray.
                _glassBrush = new LinearGradientBrush(new RectangleF(objectArea.Left, objectArea.Top, objectArea.Width, glassArea), Color.FromArgb((reverseGlassGradient ? (isPressed ? 0 : 20) : (isPressed ? 100 : 175)), baseColor), Color.FromArgb((reverseGlassGradient ? (isPressed ? 20 : 80) : (isPressed ? 40 : 80)), baseColor), LinearGradientMode.Vertical);

                // In inverted mode, the top band is painted only when fog is also requested.
                // Otherwise just the lower band receives the bright gradient.
                if ((!reverseGlassGradient) || (reverseGlassGradient & applyFogToBottomArea))
                    dc.FillPath(_glassBrush, _shape);

                // The lower band is drawn whenever the look is inverted or fog is requested, and
                // its alphas are the top band's values swapped.
                if (reverseGlassGradient | applyFogToBottomArea)
                {
                    // The extra pixel leaves a one-row gap between the bands. With a 10-pixel top
                    // band on a 40-pixel area, the fog starts at Top + 11 and is 29 pixels tall.
                    glassArea += 1;

                    if (roundedCorners)
                        _fogShape = StrataRenderingBasics.CreateRoundedRectangle(new RectangleF(objectArea.Left, objectArea.Top + glassArea, objectArea.Width, objectArea.Height - glassArea), cornerCurve, StrataRoundedCornerOptions.BottomLeft | StrataRoundedCornerOptions.BottomRight);
                    else
                        _fogShape = StrataRenderingBasics.CreateRoundedRectangle(new RectangleF(objectArea.Left, objectArea.Top + glassArea, objectArea.Width, objectArea.Height - glassArea), cornerCurve, StrataRoundedCornerOptions.None);

                    // Normal fog fades from alpha 20 to 80, or 0 to 20 when pressed. Inverted mode
                    // gives the lower band the bright 175→80 (100→40 pressed) gradient instead.
                    _fogBrush = new LinearGradientBrush(new RectangleF(objectArea.Left, objectArea.Top + glassArea, objectArea.Width, objectArea.Height - glassArea), Color.FromArgb((reverseGlassGradient ? (isPressed ? 100 : 175) : (isPressed ? 0 : 20)), baseColor), Color.FromArgb((reverseGlassGradient ? (isPressed ? 40 : 80) : (isPressed ? 20 : 80)), baseColor), LinearGradientMode.Vertical);

                    dc.FillPath(_fogBrush, _fogShape);
                    _fogShape.Dispose();
                    _fogBrush.Dispose();
                }

                // Restore removes the clip and smoothing changes. The main shape and brush exist
                // on every path that reaches here, so they are always disposed.
                dc.Restore(_state);
                _shape.Dispose();
                _glassBrush.Dispose();
            }

            /// <summary>
            /// Uses the current theme, or CoolBreezeTheme when none is set. The border color and
            /// header-alternate title color serve as line colors, and the body gradient as the
            /// background.
            /// </summary>
            public static void DrawPlusMinusButton(Graphics dc, Rectangle buttonBounds, StrataCollapsableButtonState buttonState, StrataCollapsableButtonPlusMinus buttonType)
            {
                ApplicationThemeProperties _ap = (ApplicationTheme.ThemeProperties == null ? new CoolBreezeTheme() : ApplicationTheme.ThemeProperties);

                DrawPlusMinusButton(dc, buttonBounds, buttonState, buttonType, _ap.BorderColor, _ap.HeaderAlternateTitleColor, _ap.BodyGradientBegin, _ap.BodyGradientEnd);
            }

            public static void DrawPlusMinusButton(Graphics dc, Rectangle buttonBounds, StrataCollapsableButtonState buttonState, StrataCollapsableButtonPlusMinus buttonType, Color lineColor, Color lineColorDark, Color backStartColor, Color backStopColor)
            {
                DrawPlusMinusButton(dc, buttonBounds, buttonState, buttonType, lineColor, lineColorDark, backStartColor, backStopColor, false);
            }

            /// <summary>
            /// Draws a square plus or minus button, rounded with curve 5 unless drawFlat is set. It
            /// fills the background by state, draws the border, then draws the symbol twice: a wide
            /// translucent white stroke under a narrower stroke in the darker of the two line
            /// colors.
            /// </summary>
            public static void DrawPlusMinusButton(Graphics dc, Rectangle buttonBounds, StrataCollapsableButtonState buttonState, StrataCollapsableButtonPlusMinus buttonType, Color lineColor, Color lineColorDark, Color backStartColor, Color backStopColor, bool drawFlat)
            {
                Pen _outerBorderPen = new Pen(Color.FromArgb(200, lineColor), 1);
                Brush _buttonBackground;
                GraphicsPath _shape;

                // The center uses Math.Ceiling, so odd sizes lean right and down. A 9-pixel-wide
                // button at Left 0 has centerX = ceil(4.5) = 5.
                int centerX = buttonBounds.Left + (int)Math.Ceiling((double)buttonBounds.Width / 2);
                int centerY = buttonBounds.Top + (int)Math.Ceiling((double)buttonBounds.Height / 2);

                Color[] lineColors = new Color[2] { lineColor, lineColorDark };
                // Buttons narrower than 8 pixels get a 1-pixel symbol over a 2-pixel halo; wider
                // ones get 2 over 4.
                Pen _symbolEdge = new Pen(GetColorByBrightness(false, lineColors), (buttonBounds.Width < 8 ? 1 : 2));
                Pen _symbolBack = new Pen(Color.FromArgb(100, Color.White), (buttonBounds.Width < 8 ? 2 : 4));

                GraphicsState _dcState = dc.Save();

                // The flat mode outlines the exact bounds. Otherwise CreateRoundedRectangle with
                // curve 5 rounds all four corners.
                if (drawFlat)
                {
                    _shape = new GraphicsPath();
                    _shape.AddRectangle(buttonBounds);
                }
                else
                    _shape = CreateRoundedRectangle(buttonBounds, 5);

                // Check to see what type of button we're trying to render.
                switch (buttonState)
                {
                    // Hover and Down share a gradient that runs from dark to light. Every other
                    // state runs from light to dark.
                    case StrataCollapsableButtonState.Hover:
                    case StrataCollapsableButtonState.Down:
                        if (drawFlat)
                            _buttonBackground = new SolidBrush(backStartColor);
                        else
                            _buttonBackground = new LinearGradientBrush(buttonBounds,
                                                                    GetColorByBrightness(false, backStartColor, backStopColor),
                                                                    GetColorByBrightness(true, backStartColor, backStopColor),
                                                                    LinearGradientMode.ForwardDiagonal);
                        break;
                    default:
                        if (drawFlat)
                            _buttonBackground = new SolidBrush(backStopColor);
                        else
                            _buttonBackground = new LinearGradientBrush(buttonBounds,
                                                                        GetColorByBrightness(true, backStartColor, backStopColor),
                                                                        GetColorByBrightness(false, backStartColor, backStopColor),
                                                                        LinearGradientMode.ForwardDiagonal);
                        break;
                }

                // The background is filled before any smoothing change, so its edge follows the
                // path with the Graphics object's current mode.
                dc.FillPath(_buttonBackground, _shape);

                // The rounded border is anti-aliased, then smoothing is turned off so the symbol
                // lines stay sharp on whole pixels.
                dc.SmoothingMode = SmoothingMode.HighQuality;
                dc.DrawPath(_outerBorderPen, _shape);
                dc.SmoothingMode = SmoothingMode.None;
                // The bars start 3 pixels in from the left or top and end 2 pixels in from the
                // right or bottom. The minus bar is always drawn, and the vertical bar is added
                // only for Plus.
                dc.DrawLine(_symbolBack, buttonBounds.Left + 2 + 1, centerY, buttonBounds.Right - 2, centerY);
                if (buttonType == StrataCollapsableButtonPlusMinus.Plus)
                    dc.DrawLine(_symbolBack, centerX, buttonBounds.Top + 2 + 1, centerX, buttonBounds.Bottom - 2);

                // Drawing the darker strokes after the white halo leaves a light outline around
                // the symbol.
                dc.DrawLine(_symbolEdge, buttonBounds.Left + 2 + 1, centerY, buttonBounds.Right - 2, centerY);
                if (buttonType == StrataCollapsableButtonPlusMinus.Plus)
                    dc.DrawLine(_symbolEdge, centerX, buttonBounds.Top + 2 + 1, centerX, buttonBounds.Bottom - 2);

                _symbolEdge.Dispose();
                _symbolBack.Dispose();
                _shape.Dispose();
                _buttonBackground.Dispose();
                _outerBorderPen.Dispose();
                dc.Restore(_dcState);
            }

            /// <summary>
            /// Forwards with no background fill colors and no custom bar colors.
            /// </summary>
            public static void DrawProgressBar(Graphics dc, Rectangle bounds, int value, int maximum, int borderCurve, bool showPercent, bool fullThemeSupport, string percentTextPrefix, int progressBarMaxHeight)
            {
                DrawProgressBar(dc, bounds, value, maximum, borderCurve, showPercent, fullThemeSupport, percentTextPrefix, progressBarMaxHeight, null, null);
            }

            public static void DrawProgressBar(Graphics dc, Rectangle bounds, int value, int maximum, int borderCurve, bool showPercent, bool fullThemeSupport, string percentTextPrefix, int progressBarMaxHeight, Color? backFillColor1, Color? backFillColor2)
            {
                DrawProgressBar(dc, bounds, value, maximum, borderCurve, showPercent, fullThemeSupport, percentTextPrefix, progressBarMaxHeight, backFillColor1, backFillColor2, null, null);
            }

            /// <summary>
            /// Draws a horizontal progress bar in bounds: a white rounded track, an optional
            /// vertical background gradient, a filled portion proportional to value/maximum, an
            /// optional centered percent label, and the border on top. The track is limited to
            /// progressBarMaxHeight and centered vertically when bounds is taller.
            /// </summary>
            public static void DrawProgressBar(Graphics dc, Rectangle bounds, int value, int maximum, int borderCurve, bool showPercent, bool fullThemeSupport, string percentTextPrefix, 
                                                    int progressBarMaxHeight, Color? backFillColor1, Color? backFillColor2, Color? barFillColor1, Color? barFillColor2)
            {
                // Zero or negative sizes return before the Graphics state is saved or any GDI
                // object is created.
                if ((bounds.Width <= 0) || (bounds.Height <= 0))
                    return;

                GraphicsState _dcState = dc.Save();

                // We build this here to ensure that we have a different theme property later on.  If I set the property to
                // ApplicationTheme.ThemeProperties and that equals null, I will get errors later on in setting color values.
                ApplicationThemeProperties _ap = (ApplicationTheme.ThemeProperties == null ? new CoolBreezeTheme() : ApplicationTheme.ThemeProperties);

                // One pixel is taken off the width and height so the 1-pixel border drawn at Right
                // and Bottom stays inside bounds.
                Rectangle _outerBox = new Rectangle(bounds.Left, bounds.Top, bounds.Width - 1, bounds.Height - 1);
                GraphicsPath _shape;
                Brush _borderBrush = new SolidBrush(GetColorByBrightness(false, _ap.BorderColor, Color.FromArgb(128, _ap.HeaderAlternateTitleColor)));
                Pen _outerBorderPen = new Pen(_borderBrush);

                // The track height is at least 6 pixels, whatever the caller passes.
                if (progressBarMaxHeight < 6)
                    progressBarMaxHeight = 6;

                // For a 21-pixel-tall bounds with a maximum height of 10, the 20-pixel box becomes
                // 10 tall and moves down round((21 − 1 − 10) / 2) = 5 pixels.
                if (_outerBox.Height > progressBarMaxHeight)
                    _outerBox = new Rectangle(bounds.Left, bounds.Top + (int)Math.Round((double)(bounds.Height - 1 - progressBarMaxHeight) / 2), bounds.Width - 1, progressBarMaxHeight);

                _shape = CreateRoundedRectangle(_outerBox, borderCurve);

                // Values above maximum are clamped, so the bar never overflows. A negative value
                // gives a negative fill width, and the fill step below is skipped.
                if (value > maximum)
                    value = maximum;

                GraphicsPath _p;
                RectangleF _progressRect;
                double _progressValue;
                Brush _fillerBrush;

                // The fraction is computed in double. With a 199-pixel box, value 25 and maximum
                // 100, it is 0.25 and the filled width is 49.75 pixels.
                double _percent = (double)value / maximum;

                // calculate the width of the colored (filled) area
                _progressValue = _outerBox.Width * _percent;

                // make a rectangle for the filled area
                _progressRect = new RectangleF(_outerBox.Left, _outerBox.Top,
                                               (float)_progressValue, _outerBox.Height);

                // A full bar uses the whole track shape, rounded at both ends, or a plain
                // rectangle when borderCurve is 0. A partial bar uses the left-rounded,
                // right-square path from CreateProgressPartialPath.
                if (value == maximum)
                {
                    if (borderCurve == 0)
                    {
                        _p = new GraphicsPath();
                        _p.AddRectangle(_outerBox);
                    }
                    else
                        _p = CreateRoundedRectangle(_outerBox, borderCurve);
                }
                else
                    _p = CreateProgressPartialPath(_progressRect, borderCurve);


                // Draw our filler
                dc.FillPath(Brushes.White, _shape);

                // Do we draw a backFill?
                if ((backFillColor1 != null) && (backFillColor2 != null))
                {
                    // The background gradient is drawn only when both colors are supplied. It runs
                    // top to bottom across the outer box, over the white base.
                    LinearGradientBrush _backFillBrush = new LinearGradientBrush(_outerBox, (Color)backFillColor1, (Color)backFillColor2, LinearGradientMode.Vertical);
                    dc.FillPath(_backFillBrush, _shape);
                    _backFillBrush.Dispose();
                }


                // Fill only that portion of the box 
                // suitably.
                if (_progressRect.Width > 0)
                {
                    // Without full theme support, both custom bar colors must be given to replace
                    // the built-in light-to-bright green gradient. With full theme support, the
                    // theme's lighter header-alternate and background colors are used instead.
                    if (!fullThemeSupport)
                    {
                        // We're using a bright, light green filler right now.
                        // but if we specifically pick our own colors, let's go with that instead.
                        if ((barFillColor1 != null) && (barFillColor2 != null))
                            _fillerBrush = new LinearGradientBrush(_progressRect, (Color)barFillColor1, (Color)barFillColor2, LinearGradientMode.Vertical);
                        else
                            _fillerBrush = new LinearGradientBrush(_progressRect, Color.FromArgb(255, 229, 245, 219), Color.FromArgb(255, 0, 255, 0), LinearGradientMode.Vertical);
                    }
                    else
                    {
                        // We'll use whatever colors the theme says we should be using.
                        _fillerBrush = new LinearGradientBrush(_progressRect,
                                                               GetColorByBrightness(true, _ap.HeaderAlternateGradientBegin, _ap.SolidBackground),
                                                               GetColorByBrightness(true, _ap.HeaderAlternateGradientEnd, _ap.HeaderAlternateGradientBegin),
                                                               LinearGradientMode.Vertical);
                    }

                    // The fill path may be the full track, so the fill is drawn before the border,
                    // which covers its outer pixel.
                    dc.FillPath(_fillerBrush, _p);
                    _fillerBrush.Dispose();
                }

                // The label starts at the system default font and drops 0.5 point at a time until
                // the font's line height fits the bar height.
                if (showPercent == true)
                {
                    float percentFontSize = SystemFonts.DefaultFont.Size;
                    // Each font the loop replaces is disposed; the last one is disposed below.
                    Font _percentFont = new Font(SystemFonts.DefaultFont, FontStyle.Regular);
                    // _progressRect always has the outer box's height, so the label is sized to
                    // the track and not to the filled width.
                    while (_percentFont.Height > _progressRect.Height)
                    {
                        percentFontSize = percentFontSize - 0.5F;
                        _percentFont.Dispose();
                        _percentFont = new Font(SystemFonts.DefaultFont.FontFamily, percentFontSize, FontStyle.Regular, SystemFonts.DefaultFont.Unit);
                    }

                    StringFormat format = new StringFormat(StringFormatFlags.NoWrap);
                    format.Alignment = StringAlignment.Center;
                    format.LineAlignment = StringAlignment.Center;
                    format.Trimming = StringTrimming.EllipsisCharacter;

                    // The label is the rounded whole percent, such as "25%". A non-empty prefix is
                    // placed before it with a space, such as "Copying 25%".
                    string _percentText = String.Format("{0}%", ((int)Math.Round(_percent * 100)).ToString("n0"));
                    if (!String.IsNullOrEmpty(percentTextPrefix))
                        _percentText = String.Format("{0} {1}", percentTextPrefix, _percentText);

                    // The label is centered on the whole track, not the filled part, in the border
                    // color. Text too wide for the track is cut with an ellipsis rather than
                    // wrapped.
                    dc.DrawString(_percentText, _percentFont, _borderBrush, _outerBox, format);
                    format.Dispose();
                    _percentFont.Dispose();
                }

                // The border is drawn last, anti-aliased, over the fill and label edges.
                dc.SmoothingMode = SmoothingMode.HighQuality;
                dc.DrawPath(_outerBorderPen, _shape);

                _borderBrush.Dispose();
                _p.Dispose();
                _shape.Dispose();
                _outerBorderPen.Dispose();
                dc.Restore(_dcState);
            }

            /// <summary>
            /// Draws a radio glyph at glyphLocation sized by RadioButtonSize. A white circle with a
            /// border is always drawn; the Checked state adds an inner dot filled with a radial
            /// gradient. The gradient is gray, green, or theme colors depending on grayScale and
            /// fullThemeSupport.
            /// </summary>
            public static void DrawRadioGroup(Graphics dc, Point glyphLocation, StrataRadioSupportType supportType, StrataRadioState state, bool grayScale, bool fullThemeSupport)
            {
                GraphicsState _dcState = dc.Save();
                Rectangle _outerBox = new Rectangle(glyphLocation.X, glyphLocation.Y, _RadioButtonSize.Width, _RadioButtonSize.Height);
                // The dot is 3 pixels inside the circle on each side, so the default 12×12 gives a
                // 6×6 dot at (x+3, y+3).
                Rectangle _innerBox = new Rectangle(_outerBox.Left + 3, _outerBox.Top + 3, _outerBox.Width - 6, _outerBox.Height - 6);
                ApplicationThemeProperties _ap = ApplicationTheme.ThemeProperties;
                if (_ap == null)
                    _ap = new CoolBreezeTheme();

                // The outer border uses the theme border color at alpha 200 or Gray. The dot
                // outline uses the opaque border color or DarkGray.
                Pen _outerBorderPen = new Pen((grayScale ? Color.Gray : Color.FromArgb(200, _ap.BorderColor)));
                Pen _innerPen = new Pen((grayScale ? Color.DarkGray : _ap.BorderColor));

                dc.SmoothingMode = SmoothingMode.HighQuality;

                // Outer border render.
                dc.FillEllipse(Brushes.White, _outerBox);
                dc.DrawEllipse(_outerBorderPen, _outerBox);

                // Only Checked adds the dot. Every other state leaves just the empty circle.
                if (state == StrataRadioState.Checked)
                {
                    ColorBlend _buttonCenterBlend = new ColorBlend(3);
                    GraphicsPath _p = new GraphicsPath();
                    _p.AddEllipse(_innerBox);
                    _p.CloseAllFigures();

                    // For a PathGradientBrush, blend position 0 is the path outline and 1 its
                    // center point. The first color therefore rings the edge and white sits at the
                    // center. All three color schemes use stops at 0, 0.4 and 1.
                    if (grayScale)
                    {
                        _buttonCenterBlend.Colors = new Color[3] { Color.Gray,
                                                                   Color.LightGray,
                                                                   Color.White };

                        _buttonCenterBlend.Positions = new float[3] { 0.0F, 0.4F, 1.0F };
                    }
                    else
                    {
                        if (!fullThemeSupport)
                        {
                            _buttonCenterBlend.Colors = new Color[3] { Color.FromArgb(255, 0, 180, 0),
                                                                       Color.FromArgb(255, 0, 255, 0),
                                                                       Color.White
                                                                     };

                            _buttonCenterBlend.Positions = new float[3] { 0.0F,
                                                                      0.4F,
                                                                      1.0F
                                                                    };
                        }
                        else
                        {
                            _buttonCenterBlend.Colors = new Color[3] { GetColorByBrightness(true, _ap.HeaderAlternateGradientEnd, _ap.HeaderAlternateGradientBegin),
                                                                       GetColorByBrightness(true, _ap.HeaderAlternateGradientBegin, _ap.SolidBackground),
                                                                       Color.White
                                                                     };

                            _buttonCenterBlend.Positions = new float[3] { 0.0F,
                                                                          0.4F,
                                                                          1.0F
                                                                        };
                        }
                    }

                    // The brush starts with its center at the ellipse's center, which the next
                    // lines move toward the top-left.
                    PathGradientBrush _buttonCenter = new PathGradientBrush(_p);

                    _buttonCenter.InterpolationColors = _buttonCenterBlend;
                    // The gradient centre moves 15% of the way toward the dot's top-left corner.
                    // This gives an up-left highlight wherever the glyph is drawn.
                    _buttonCenter.CenterPoint = new PointF((_buttonCenter.CenterPoint.X - ((_buttonCenter.CenterPoint.X - _innerBox.Left) * 0.15F)), (_buttonCenter.CenterPoint.Y - ((_buttonCenter.CenterPoint.Y - _innerBox.Top) * 0.15F)));

                    dc.FillPath(_buttonCenter, _p);
                    dc.DrawPath(_innerPen, _p);

                    _buttonCenter.Dispose();
                    _p.Dispose();
                }

                _outerBorderPen.Dispose();
                _innerPen.Dispose();

                dc.Restore(_dcState);
            }

            /// <summary>
            /// Draws a drop-down button for a combo box in the given area. It fills the background,
            /// paints two stacked gradient halves whose colors depend on dropDownState, centers the
            /// triangle glyph, and draws the border. It does not save the Graphics state and
            /// changes no rendering mode.
            /// </summary>
            public static void DrawVistaStyleComboDropDown(Graphics dc, Rectangle dropDownArea, ComboBoxState dropDownState)
            {
                Pen dropDownBorder = new Pen(Color.FromArgb(200, SystemColors.WindowFrame), 1);
                SolidBrush _dropDownBackground = null;
                // Each half is floor((h − 4) / 2) tall, starting 2 pixels in. For a 21-pixel area,
                // the top half covers Top+2 to Top+10 and the bottom half Top+10 to Top+18.
                Rectangle workingTopButton = new Rectangle(dropDownArea.Left + 2, dropDownArea.Top + 2, dropDownArea.Width - 4, Convert.ToInt32(Math.Floor((double)(dropDownArea.Height - 4) / 2)));
                // The bottom half starts where the top half ends and has the same size, so the two
                // halves meet without overlap.
                Rectangle workingBottomButton = new Rectangle(workingTopButton.Left, workingTopButton.Bottom, workingTopButton.Width, workingTopButton.Height);

                LinearGradientBrush _topPoolBrush = null;
                LinearGradientBrush _bottomPoolBrush = null;

                // The Pressed state gets a blue-gray backing; every other state gets near-white.
                // This backing shows at the 1-pixel margin around the halves.
                if (dropDownState == ComboBoxState.Pressed)
                    _dropDownBackground = new SolidBrush(Color.FromArgb(170, 193, 206));
                else
                    _dropDownBackground = new SolidBrush(Color.FromArgb(252, 252, 252));

                dc.FillRectangle(_dropDownBackground, new Rectangle(dropDownArea.Left + 1, dropDownArea.Top + 1, dropDownArea.Width - 2, dropDownArea.Height - 2));

                // Each state pairs a lighter top half with a darker bottom half, except Disabled,
                // which uses one flat gray for both. Unlisted states use the neutral gray default.
                switch (dropDownState)
                {
                    case ComboBoxState.Disabled:
                        _topPoolBrush = new LinearGradientBrush(workingTopButton, Color.FromArgb(244, 244, 244), Color.FromArgb(244, 244, 244), LinearGradientMode.Vertical);
                        _bottomPoolBrush = new LinearGradientBrush(workingBottomButton, Color.FromArgb(244, 244, 244), Color.FromArgb(244, 244, 244), LinearGradientMode.Vertical);
                        break;
                    case ComboBoxState.Hot:
                        _topPoolBrush = new LinearGradientBrush(workingTopButton, Color.FromArgb(234, 246, 253), Color.FromArgb(217, 240, 252), LinearGradientMode.Vertical);
                        _bottomPoolBrush = new LinearGradientBrush(workingBottomButton, Color.FromArgb(188, 229, 252), Color.FromArgb(164, 217, 245), LinearGradientMode.Vertical);
                        break;
                    case ComboBoxState.Pressed:
                        _topPoolBrush = new LinearGradientBrush(workingTopButton, Color.FromArgb(222, 237, 246), Color.FromArgb(201, 231, 247), LinearGradientMode.Vertical);
                        _bottomPoolBrush = new LinearGradientBrush(workingBottomButton, Color.FromArgb(152, 209, 239), Color.FromArgb(102, 175, 215), LinearGradientMode.Vertical);
                        break;
                    default:
                        _topPoolBrush = new LinearGradientBrush(workingTopButton, Color.FromArgb(242, 242, 242), Color.FromArgb(235, 235, 235), LinearGradientMode.Vertical);
                        _bottomPoolBrush = new LinearGradientBrush(workingBottomButton, Color.FromArgb(219, 219, 219), Color.FromArgb(207, 207, 207), LinearGradientMode.Vertical);
                        break;
                }

                dc.FillRectangle(_topPoolBrush, workingTopButton);
                dc.FillRectangle(_bottomPoolBrush, workingBottomButton);

                // The glyph is centered in the whole area rather than in either half. It is drawn
                // gray when disabled and black otherwise.
                if (dropDownState == ComboBoxState.Disabled)
                    StrataRenderingBasics.RenderGlyphImage(dc, Color.FromArgb(175, 175, 175), dropDownArea);
                else
                    StrataRenderingBasics.RenderGlyphImage(dc, Color.Black, dropDownArea);

                // The border is drawn after the fills so it is not painted over.
                dc.DrawRectangle(dropDownBorder, dropDownArea);

                _dropDownBackground.Dispose();
                _topPoolBrush.Dispose();
                _bottomPoolBrush.Dispose();
                dropDownBorder.Dispose();
            }

            /// <summary>
            /// Takes a set of colors and returns the brightest or darkest one, depending on parameters.
            /// </summary>
            /// <param name="getLightest">Returns the lightest color if true, otherwise returns darkest.</param>
            /// <param name="colors">Set to compare.</param>
            /// <returns>One color from the original pool.</returns>
            public static Color GetColorByBrightness(bool getLightest, params Color[] colors)
            {
                // The colors array is sorted in place with ColorBrightnessSorter. When the caller
                // passes an array rather than separate colors, that array comes back reordered. An
                // empty array makes the index below throw.
                ColorBrightnessSorter sortColors = new ColorBrightnessSorter();
                Array.Sort(colors, sortColors);

                // After sorting, the last element is taken as the lightest and the first as the
                // darkest. With a single color, both choices return it.
                if (getLightest)
                    return colors[colors.Length - 1];
                else
                    return colors[0];
            }

            /// <summary>
            /// Returns the state a click should move to. TwoState toggles Checked to Unchecked and
            /// any other state to Checked. ThreeState cycles Checked → Partial → Unchecked →
            /// Checked. Any other support type, such as ReadOnly, returns the current state
            /// unchanged.
            /// </summary>
            public static StrataCheckedState GetNextCheckedState(StrataCheckBoxSupportType supportType, StrataCheckedState currentState)
            {
                StrataCheckedState ret = currentState;

                // This isn't all that flexible, but if we need more flexibility, do a "switch"
                if (supportType == StrataCheckBoxSupportType.TwoState)
                {
                    // Under TwoState, a current Partial or Failed state also becomes Checked.
                    if (currentState == StrataCheckedState.Checked)
                        ret = StrataCheckedState.Unchecked;
                    else
                        ret = StrataCheckedState.Checked;
                }
                else
                    if (supportType == StrataCheckBoxSupportType.ThreeState)
                    {
                        // Under ThreeState, Failed and Unchecked both fall to the default branch
                        // and become Checked.
                        switch (currentState)
                        {
                            case StrataCheckedState.Checked:
                                ret = StrataCheckedState.Partial;
                                break;
                            case StrataCheckedState.Partial:
                                ret = StrataCheckedState.Unchecked;
                                break;
                            default:
                                ret = StrataCheckedState.Checked;
                                break;
                        }
                    }

                return ret;
            }

            public static byte[] HexStringToByteArray(String Hex)
            {
                // Two characters make one byte, so the input must have an even length. Each
                // character must be a digit or a letter A to F in either case; other characters
                // index outside the lookup table or read a wrong value.
                byte[] Bytes = new byte[Hex.Length / 2];
                int[] HexValue = new int[] { 0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x0A, 0x0B, 0x0C, 0x0D, 0x0E, 0x0F };

                int x = 0, i = 0;
                for (i = 0; i < Hex.Length; i += 2)
                {
                    // Each character is upper-cased, 48 is subtracted from its code, and the
                    // result indexes HexValue. The first character's value is shifted into the
                    // high nibble and OR-ed with the second's.
                    Bytes[x] = (byte)(HexValue[Char.ToUpper(Hex[i + 0]) - 48] << 4 | HexValue[Char.ToUpper(Hex[i + 1]) - 48]);
                    x++;
                }

                return Bytes;
            }

            /// <summary>
            /// Returns a copy of image in which every pixel exactly equal to colorToReplace becomes
            /// replacementColor. The source bitmap is left as it was.
            /// </summary>
            public static Bitmap ImageReplaceColor(Bitmap image, Color colorToReplace, Color replacementColor)
            {
                // new Bitmap(image) makes an independent copy, so SetPixel below never changes the
                // caller's bitmap.
                Bitmap colorimage = new Bitmap(image);
                Color realColor;

                for (int x = 0; x < colorimage.Width; x++)
                {
                    for (int y = 0; y < colorimage.Height; y++)
                    {
                        realColor = colorimage.GetPixel(x, y);
                        // ToArgb compares all four channels, so a pixel that matches in RGB but
                        // differs in alpha is not replaced.
                        if (realColor.ToArgb() == colorToReplace.ToArgb())
                        {
                            colorimage.SetPixel(x, y, replacementColor);
                        }
                    }
                }
                return colorimage;
            }

            /// <summary>
            /// Casts to Bitmap and converts without dithering. A non-Bitmap Image throws
            /// InvalidCastException.
            /// </summary>
            public static Bitmap ImageToGrayscale(Image imageToConvert)
            {
                return ImageToGrayscale((Bitmap)imageToConvert, false);
            }
            public static Bitmap ImageToGrayscale(Image imageToConvert, bool ditherImage)
            {
                return ImageToGrayscale((Bitmap)imageToConvert, ditherImage);
            }

            /// <summary>
            /// Returns a new bitmap in which each pixel is grayed with the same 0.3/0.59/0.11
            /// weights as ColorToGrayscale, keeping its alpha. With ditherImage set, the
            /// DitherImage pattern is applied to the gray values in the same pass.
            /// </summary>
            public static Bitmap ImageToGrayscale(Bitmap imageToConvert, bool ditherImage)
            {
                Color grayColor;
                Color orgColor;

                Bitmap newImage = new Bitmap(imageToConvert.Width, imageToConvert.Height);

                for (int x = 0; x < imageToConvert.Width; x++)
                {
                    for (int y = 0; y < imageToConvert.Height; y++)
                    {
                        orgColor = imageToConvert.GetPixel(x, y);
                        // The weighted sum is truncated. A pixel (100, 150, 200) gives 30 + 88.5 +
                        // 22 = 140.5, which becomes 140.
                        int average = (Int32)((orgColor.R * 0.3) + (orgColor.G * 0.59) + (orgColor.B * 0.11));
                        grayColor = Color.FromArgb(orgColor.A, average, average, average);
                        if (!ditherImage)
                        {
                            newImage.SetPixel(x, y, grayColor);
                        }
                        else
                        {
                            // As in DitherImage, only pixels where both x and y are even keep full
                            // alpha; the other three in each 2×2 block are halved.
                            if ((y % 2 == 0) && (x % 2 == 0))
                            {
                                // We don't touch the pixel.
                                newImage.SetPixel(x, y, grayColor);
                            }
                            else
                            {
                                // The halved alpha comes from the source pixel while RGB comes
                                // from the gray color. A source alpha of 200 gives a gray pixel at
                                // alpha 100.
                                Color newColor = Color.FromArgb((orgColor.A == 0 ? 0 : (orgColor.A / 2)), grayColor);

                                // Update the pixel with Alpha.
                                newImage.SetPixel(x, y, newColor);
                            }
                        }
                    }
                }

                return newImage;
            }

            /// <summary>
            /// Subtracts each RGB channel from 255 and keeps alpha. For example, (10, 200, 255)
            /// becomes (245, 55, 0), and inverting twice returns the original color.
            /// </summary>
            public static Color InvertColor(Color colorIn)
            {
                return Color.FromArgb(colorIn.A,
                                      (Color.White.R - colorIn.R),
                                      (Color.White.G - colorIn.G),
                                      (Color.White.B - colorIn.B));
            }

            /// <summary>
            /// Returns a new array in the same order with each color inverted by InvertColor. The
            /// input array is unchanged.
            /// </summary>
            public static Color[] InvertColors(Color[] colorsIn)
            {
                List<Color> ret = new List<Color>();
                
                foreach (Color c in colorsIn)
                {
                    ret.Add(InvertColor(c));
                }

                return ret.ToArray();
            }

            /// <summary>
            /// Public wrapper over the user32 SetFocus import. It returns the handle that held
            /// focus before the call.
            /// </summary>
            public static IntPtr SetFocusApi(IntPtr hWnd)
            {
                return SetFocus(hWnd);
            }

        #endregion Public Methods
        
        #endregion Class Methods
            
        #region Public Properties

        /// <summary>
        /// Size of the outer check box used by every later DrawCheckBox call. The inner box is 4
        /// pixels smaller in each dimension.
        /// </summary>
        public static Size CheckBoxSize
        {
            get { return StrataRenderingBasics._CheckBoxSize; }
            set
            {
                // Assigning the current size returns early, so setting an equal value is a no-op.
                if (StrataRenderingBasics._CheckBoxSize == value)
                    return;
                StrataRenderingBasics._CheckBoxSize = value;
            }
        }

        /// <summary>
        /// Size of the outer radio circle used by every later DrawRadioGroup call. The checked dot
        /// is 6 pixels smaller in each dimension.
        /// </summary>
        public static Size RadioButtonSize
        {
            get { return StrataRenderingBasics._RadioButtonSize; }
            set { StrataRenderingBasics._RadioButtonSize = value; }
        }
        #endregion Public Properties
    }
}
