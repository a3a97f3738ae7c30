/*
 * Keeps the program's current theme in two static fields and raises ApplicationThemeChanged from
 * both setters, so controls that listen can read the new value and repaint.
 * ApplicationThemeProperties carries the colours and gradient modes, and CoolBreezeTheme assigns
 * all 23 of them in its constructor. RenderGlassOverlay stands apart from that state and draws a
 * fading white highlight into a new bitmap.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace VelmeNex.StrataFrame.UI
{
    public enum ApplicationThemeName
    {
        Default = 0,
        AeroGlass = 1
    }

    public enum ApplicationThemeSupport
    {
        None = 0,
        Full = 1
    }

    /// <summary>
    /// The theme the program has set; controls read it and follow ApplicationThemeChanged.
    /// </summary>
    public static class ApplicationTheme
    {
        private static ApplicationThemeProperties _ThemeProperties;
        /// <summary>
        /// Starts at Default, the enum's zero value, until the setter runs.
        /// </summary>
        private static ApplicationThemeName _Theme;

        /// <summary>Raised after ThemeProperties or Theme is set, with the new value in place.</summary>
        public static event EventHandler ApplicationThemeChanged;

        /// <summary>Null until the program sets a theme.</summary>
        public static ApplicationThemeProperties ThemeProperties
        {
            get { return _ThemeProperties; }
            set
            {
                // The field is assigned before the event is raised, so a handler reading
                // ThemeProperties sees the new theme. The event fires on every set, even of the
                // same object or of null, and its sender is null because the class is static.
                _ThemeProperties = value;
                ApplicationThemeChanged?.Invoke(null, EventArgs.Empty);
            }
        }

        public static ApplicationThemeName Theme
        {
            get { return _Theme; }
            set
            {
                _Theme = value;
                ApplicationThemeChanged?.Invoke(null, EventArgs.Empty);
            }
        }

        /// <summary>
        /// A new translucent glass highlight of the given size, brightest at the top and gone by
        /// the middle; the caller disposes it.
        /// </summary>
        public static Image RenderGlassOverlay(Rectangle bounds)
        {
            // Math.Max keeps each side at least one pixel, since Bitmap throws on a zero or
            // negative size; empty bounds give a 1 by 1 image.
            var image = new Bitmap(Math.Max(1, bounds.Width), Math.Max(1, bounds.Height));
            using (var g = Graphics.FromImage(image))
            {
                // Only the top half is filled, so the lower half keeps the new bitmap's
                // transparent pixels. A height of 30 gives a 15-row band, while a height of 1
                // would give 0 by integer division and is raised to 1.
                var upperHalf = new Rectangle(0, 0, image.Width, Math.Max(1, image.Height / 2));
                // Alpha runs from 110 at the top to 20 at the band's lower edge, both over white.
                using (var brush = new LinearGradientBrush(upperHalf, Color.FromArgb(110, Color.White), Color.FromArgb(20, Color.White), LinearGradientMode.Vertical))
                {
                    g.FillRectangle(brush, upperHalf);
                }
            }
            return image;
        }
    }

    /// <summary>The colours and gradient directions that the controls paint with.</summary>
    public class ApplicationThemeProperties
    {
        /// <summary>
        /// A plain instance leaves every Color at Color.Empty and every LinearGradientMode at
        /// Horizontal, the enum's zero value, until something sets them.
        /// </summary>
        public Color BodyGradientBegin { get; set; }
        public Color BodyGradientEnd { get; set; }
        public Color BorderColor { get; set; }
        public Color HeaderGradientBegin { get; set; }
        public Color HeaderGradientEnd { get; set; }
        public Color HeaderLineColor { get; set; }
        public Color HeaderTitleColor { get; set; }
        public Color HeaderAlternateGradientBegin { get; set; }
        public Color HeaderAlternateGradientEnd { get; set; }
        public LinearGradientMode HeaderAlternateGradientDirection { get; set; }
        public Color HeaderAlternateLineColor { get; set; }
        public Color HeaderAlternateTitleColor { get; set; }
        public Color MenuStripGradientBegin { get; set; }
        public Color MenuStripGradientEnd { get; set; }
        public LinearGradientMode MenuStripGradientDirection { get; set; }
        public Color SolidBackground { get; set; }
        public Color StatusStripGradientBegin { get; set; }
        public Color StatusStripGradientEnd { get; set; }
        public LinearGradientMode ThemedLinkMenuItemBackNormalDirection { get; set; }
        public Color ThemedLinkMenuItemBorderColor { get; set; }
        public Color ThemedLinkMenuItemTextNormalColor { get; set; }
        public Color ToolstripDropDownOverGradientEnd { get; set; }
        public Color ToolstripDropDownTextOver { get; set; }
    }

    /// <summary>The built-in light blue theme that every control falls back to.</summary>
    public class CoolBreezeTheme : ApplicationThemeProperties
    {
        /// <summary>
        /// Object initializers run after this constructor, so a property set in one, as the tests
        /// do with SolidBackground, replaces the value given here.
        /// </summary>
        public CoolBreezeTheme()
        {
            BodyGradientBegin = Color.FromArgb(250, 252, 255);
            BodyGradientEnd = Color.FromArgb(221, 234, 248);
            // BorderColor, HeaderLineColor and ThemedLinkMenuItemBorderColor get the same blue but
            // are separate properties, so changing one leaves the others as they are.
            BorderColor = Color.FromArgb(101, 147, 207);
            HeaderGradientBegin = Color.FromArgb(227, 239, 255);
            HeaderGradientEnd = Color.FromArgb(175, 210, 255);
            HeaderLineColor = Color.FromArgb(101, 147, 207);
            HeaderTitleColor = Color.FromArgb(21, 66, 139);
            HeaderAlternateGradientBegin = Color.FromArgb(89, 135, 214);
            HeaderAlternateGradientEnd = Color.FromArgb(4, 57, 148);
            HeaderAlternateGradientDirection = LinearGradientMode.Vertical;
            HeaderAlternateLineColor = Color.FromArgb(0, 45, 150);
            HeaderAlternateTitleColor = Color.White;
            MenuStripGradientBegin = Color.FromArgb(227, 239, 255);
            MenuStripGradientEnd = Color.FromArgb(196, 221, 255);
            MenuStripGradientDirection = LinearGradientMode.Vertical;
            SolidBackground = Color.FromArgb(213, 228, 242);
            StatusStripGradientBegin = Color.FromArgb(227, 239, 255);
            StatusStripGradientEnd = Color.FromArgb(173, 209, 255);
            ThemedLinkMenuItemBackNormalDirection = LinearGradientMode.Vertical;
            ThemedLinkMenuItemBorderColor = Color.FromArgb(101, 147, 207);
            ThemedLinkMenuItemTextNormalColor = Color.FromArgb(21, 66, 139);
            ToolstripDropDownOverGradientEnd = Color.FromArgb(255, 213, 140);
            ToolstripDropDownTextOver = Color.Black;
        }
    }
}
