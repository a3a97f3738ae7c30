/*
 * Orders boxed Color values by their HSL brightness, darkest first, for non-generic sorts such as
 * Array.Sort.
 */
using System;
using System.Collections;
using System.Drawing;

namespace VelmeNex.StrataFrame.UI.Rendering.Sorting
{
    public class ColorBrightnessSorter : IComparer
    {
        public int Compare(System.Object x, System.Object y)
        {
            Color color1 = (Color)x;
            Color color2 = (Color)y;

            return color1.GetBrightness().CompareTo(color2.GetBrightness());
        }
    }
}
