/*
 * Converts colors to and from hex strings in ARGB and ABGR byte order; parsing goes through
 * ColorTranslator.FromHtml and yields Color.Empty on any failure.
 */
using System;
using System.Drawing;

namespace Zenvitor.Infrastructure.Extension
{
    public static class ColorExt
    {
        /// <summary>
        /// Always writes FF after the prefix, then red, green, blue: Color (10,20,30) gives
        /// #FF0A141E.
        /// </summary>
        public static string ToRGBHex(this Color color, string prefix = "#")
        {
            //RGB Hex投射时，永远不要Alpha的值，因为投射即是不透明。
            //需要考虑的复杂了，地球人都知道，RGB Hex保持了颜色，却丢弃了Alpha.
            return $"{prefix}FF{color.R:X2}{color.G:X2}{color.B:X2}";
        }

        public static string ToARGBHex(this Color color, string prefix="#")
        {
            return $"{prefix}{color.A:X2}{color.R:X2}{color.G:X2}{color.B:X2}";
        }
        public static Color FromArgbString(this string strColor,string prefix ="#")
        {
            try
            {
                // TrimStart strips any leading run of the prefix's characters, not the prefix as
                // one string.
                return System.Drawing.ColorTranslator.FromHtml("#"+strColor.Trim().TrimStart(prefix.ToCharArray()).Trim());
            }
            catch (Exception)
            {
                return Color.Empty;
                
            }
          
        }


        public static string ToAbgrString(this Color color,string prefix="&H")
        {
            return $"{prefix}{color.A:X2}{color.B:X2}{color.G:X2}{color.R:X2}";
        }
        public static Color FromAbgrString(this string strColor, string prefix = "&H")
        {
            try
            {
                Color c = System.Drawing.ColorTranslator.FromHtml("#" + strColor.Trim().TrimStart(prefix.ToCharArray()).Trim());
                // FromHtml read the string as ARGB, so swapping R and B restores the channels:
                // &HFF0000FF gives opaque red.
                return Color.FromArgb(c.A,c.B,c.G,c.R);
            }
            catch (Exception)
            {
                return Color.Empty;
            }
        }
    }
}
