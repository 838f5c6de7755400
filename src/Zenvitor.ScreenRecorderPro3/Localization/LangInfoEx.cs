/*
 * Wraps a loaded LangInfo in a subclass by copying its display name, file and language name. Also
 * offers a helper that turns a GDI+ bitmap into a WPF image source.
 */
using System;
using System.ComponentModel;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.ScreenRecorderPro3.Localization
{
    internal class LangInfoEx : LangInfo
    {
        public LangInfoEx(LangInfo langInfo)
        {
            if (langInfo == null)
                throw new ArgumentNullException("LangInfo for LangInfoEx");


            this.DisplayName = langInfo.DisplayName;
            this.File = langInfo.File;
            this.LanguageName = langInfo.LanguageName;
        }
        private static ImageSource ChangeBitmapToImageSource(System.Drawing.Bitmap bitmap)
        {
            if (bitmap == null) return null;

            // GetHbitmap returns a GDI handle owned by the caller, so it is freed with
            // DeleteObject once the WPF source exists; a failed delete throws.
            var hBitmap = bitmap.GetHbitmap();

            var imageSource = Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero,
                System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());

            if (!GDI32.DeleteObject(hBitmap))
            {
                throw new Win32Exception("GDI32. DeleteObject Failed");
            }

            return imageSource;
        }
    }
}
