/*
 * Pairs a lookup key with a font for list view text, creating a default font on first read when
 * none has been set.
 */
using System.ComponentModel;
using System.Drawing;

namespace VelmeNex.StrataFrame.UI.Collections
{
    public class StrataListViewFontItem
    {
        private string _Key = string.Empty;
        private Font _TextFont;

        #region Public Properties
        [Description("The unique key associated with the font item")]
        public string Key
        {
            get { return _Key; }
            set
            {
                _Key = value;
            }
        }
        [Description("The font that is associated with this key")]
        public Font TextFont
        {
            get
            {
                // Assigning null does not stick: the next read creates a fresh 9-point regular
                // font.
                if (_TextFont == null)
                    _TextFont = new Font("Segoe UI", 9f, FontStyle.Regular, GraphicsUnit.Point);
                return _TextFont; 
            }
            set
            {
                _TextFont = value;
            }
        }
        #endregion
    }
}
