/*
 * Builds custom mouse cursors from bitmap resources once, when the class is first used, and
 * exposes them as static properties. Each cursor is made by pairing the resource bitmap with a
 * fully transparent mask of a given square size and passing both, with a hotspot, to the native
 * CreateIconIndirect. A cursor whose creation throws is logged and left null, so callers must
 * allow for a null cursor.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.Properties;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    public static class CustomCursors
    {
        /// <summary>
        /// Runs before the first access to any property, so every property has been assigned,
        /// possibly to null, before it is read.
        /// </summary>
        static CustomCursors()
        {
            LoadCustomCursors();
        }

        public static Cursor Cross { get; private set; }

        public static Cursor Text { get; private set; }

        public static Cursor Pen { get; private set; }

        public static Cursor Fill { get; private set; }

        public static Cursor Eraser { get; private set; }

        public static Cursor HighlighterPen { get; private set; }

        public static Cursor SmallDot { get; private set; }
        public static Cursor MidDot { get; private set; }
        public static Cursor LargeDot { get; private set; }

        public static Cursor SizeAll { get; private set; }

        private static void LoadCustomCursors()
        {
            Cross = CreateCursor(Resources.cursor_szj, 32, 16, 16);

            Text = CreateCursor(Resources.cursor_text, 32, 16, 16);

            // The hotspot (4,28) lies near the lower-left of the 32-pixel image, so the click
            // point sits there rather than at the centre as it does for Cross and Text.
            Pen = CreateCursor(Resources.cursor_pen, 32, 4, 28);

            Fill = CreateCursor(Resources.cursor_fill, 32, 4, 21);

            Eraser = CreateCursor(Resources.cursor_eraser, 32, 4, 28);

            HighlighterPen = CreateCursor(Resources.cursor_highlighterpen, 32, 4, 28);

            SmallDot = CreateCursor(Resources.cursor_small, 32, 16, 16);
            MidDot = CreateCursor(Resources.cursor_mid, 32, 16, 16);
            LargeDot = CreateCursor(Resources.cursor_large, 32, 16, 16);

            // This cursor is 24 pixels square, with its hotspot at the centre (12,12).
            SizeAll = CreateCursor(Resources.size_all, 24, 12, 12);
        }

        /// <summary>
        /// The width is used for both mask dimensions, so every cursor is assumed to be square. The
        /// mask takes its resolution from the source bitmap.
        /// </summary>
        private static Cursor CreateCursor(Bitmap cursorBmp, int width, int xHotspot, int yHotspot)
        {
            try
            {
                using (
                    Bitmap bmpMask = ImageOperator.CreateEmptyBitmap(width, width, System.Drawing.Imaging.PixelFormat.Format32bppArgb,
                                                     Color.Transparent, cursorBmp.HorizontalResolution,
                                                     cursorBmp.VerticalResolution))
                {
                    IconInfo iconInfo = new IconInfo();
                    iconInfo.xHotspot = xHotspot;
                    iconInfo.yHotspot = yHotspot;
                    // With fIcon set to false, CreateIconIndirect builds a cursor and honours
                    // xHotspot and yHotspot.
                    iconInfo.fIcon = false;
                    iconInfo.hbmMask = bmpMask.GetHbitmap();
                    iconInfo.hbmColor = cursorBmp.GetHbitmap();
                    IntPtr iconHandle = User32.CreateIconIndirect(ref iconInfo);
                    return new Cursor(iconHandle);
                }
            }
            catch (Exception e)
            {
                // On any exception the failure is logged and null is returned instead of
                // rethrowing, so one bad resource does not stop the other cursors from loading.
                Logger.Warn("Failed to load custom cursor, " + e.Message);
                return null;
            }
        }
    }
}
