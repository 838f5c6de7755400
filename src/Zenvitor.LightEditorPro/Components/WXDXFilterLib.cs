/*
 * Declares P/Invoke entry points into the native WXDXFilter.dll together with the structs they
 * take, and wraps a WriteableBitmap that the native side renders frames into. The structs are
 * passed by value, so they must keep the field order and types the native functions expect.
 * WriteableBitmapSource keeps one bitmap and reallocates it only when the requested size changes.
 * For each update it locks the bitmap, lets RenderFrameToBitmap write into its back buffer, marks
 * the whole area dirty and unlocks it.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Media.Imaging;

namespace Zenvitor.LightEditorPro.Components
{
    public class WXDXFilterLib
     {
        public struct tagRECT
        {
            public int left;
            public int top;
            public int right;
            public int bottom;
        };
        public struct ChromaKeyContext
        {
            public int color;
            public int darkColor;
            public float _Threshhold;
            public float _BlurSize;
        };

        public struct HWND__
        {
            public int unused;
        }
        public struct ColorAdjustContext
        {
            public float hue;
            public float sat;
            public float bright;
            public float cont;
            public float highlights;
            public float shadows;
        };

        public struct LutContext
        {
            /// <summary>
            /// Marshaled as an inline character buffer of fixed length 260 inside the struct rather
            /// than as a pointer, so the struct has a fixed size when passed by value.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string lutFilePath;
        }

        public struct ImageEnhanceContext
        {
            public int enable;
            public int threshold;
            public float degree;
        }

        /// <summary>
        /// Groups the enhance, color and LUT settings into one value so SetPreviewParameter can
        /// take all of them in a single call.
        /// </summary>
        public struct PreviewContext
        {
            public ImageEnhanceContext imageenhance;
            public ColorAdjustContext coloradjust;
            public LutContext lut;
        }

        public class NativeMethods
        {
            [DllImport("WXDXFilter.dll")]
            public static extern int UploadRGBATexture(
            [In]
            IntPtr buf, [In]
            IntPtr texturename, [In]int pitch, [In]int width, [In]int height);

            /// <summary>
            /// Takes separate pointers for a main plane and two further planes, with pitch for the
            /// first and pitchuv shared by the other two, plus a position.
            /// </summary>
            [DllImport("WXDXFilter.dll")]
            public static extern int UploadTexture(
            [In]
            IntPtr buf, [In]
            IntPtr bufu, [In]
            IntPtr bufv, [In]
            IntPtr texturename,
            [In]
            int pitch,
            [In]
            int pitchuv,
            [In]
            int width,
            [In]
            int height,
            [In]
            float posx,
            [In]
            float posy);
            /// <summary>
            /// Binds the same native export as UploadRGBATexture but takes a managed byte array,
            /// which the marshaler passes as a pointer to its data and, being In/Out, reflects
            /// native changes back into the array.
            /// </summary>
            [DllImport("WXDXFilter.dll", EntryPoint = "UploadRGBATexture")]
            public static extern int UploadRGBATexture2([In,Out]
            byte[] buf, [In]
            IntPtr texturename, [In]int pitch, [In]int width, [In]int height);
            [DllImport("WXDXFilter.dll")]
            public static extern int UploadFile2Texture([In]
            IntPtr filename, [In]
            IntPtr texturename);
            [DllImport("WXDXFilter.dll")]
            public static extern int RenderTexture([In]
            int width, [In]int height);
            [DllImport("WXDXFilter.dll")]
            public static extern int SetPreviewSize([In]
            int width, [In]int height);
            [DllImport("WXDXFilter.dll")]
            public static extern int ForceRefresh();
            [DllImport("WXDXFilter.dll")]
            public static extern IntPtr GetFrontSurface();
            [DllImport("WXDXFilter.dll")]
            public static extern int ResetFilterParamenter();

            [DllImport("WXDXFilter.dll")]
            public static extern int SetChromaParamenter(ChromaKeyContext context);

            [DllImport("WXDXFilter.dll")]
            public static extern int SetColorAdjustParamenter(ColorAdjustContext context);

            [DllImport("WXDXFilter.dll")]
            public static extern int SetImageEnhanceParamenter(ImageEnhanceContext context);

            [DllImport("WXDXFilter.dll")]
            public static extern int SetParameter(float Saturation, float Hue, float Brightness,
                                                        float Contrast, float Hightlights, float Shadows);
            [DllImport("WXDXFilter.dll")]
            public static extern int SetPreviewParameter(PreviewContext context);

            [DllImport("WXDXFilter.dll")]
            public static extern int SetPreviewAss(IntPtr context);

            [DllImport("WXDXFilter.dll")]
            public static extern int SetCacheAss(IntPtr context);

            /// <summary>
            /// These return a tagRECT by value; its four ints are read as left, top, right and
            /// bottom in that order.
            /// </summary>
            [DllImport("WXDXFilter.dll")]
            public static extern tagRECT GetAssPreviewSize(int width, int height, float ts, IntPtr name, IntPtr content);
            [DllImport("WXDXFilter.dll")]
            public static extern tagRECT GetAssEventSize(int framewidth, int frameheight, float ts, IntPtr name);

            [DllImport("WXDXFilter.dll")]
            public static extern tagRECT GetAssCursorRect(int width, int height, float ts, int index, int cursorindex);

            /// <summary>
            /// 初始化
            /// </summary>
            [DllImport("WXDXFilter.dll")]
            public static extern int InitFilter(IntPtr _Device);
            /// <summary>
            /// The native side writes the created device pointer into the ref argument; that IntPtr
            /// is the kind of value InitFilter takes.
            /// </summary>
            [DllImport("WXDXFilter.dll")]
            public static extern int InitDevice(System.IntPtr hwnd, ref IntPtr _Device);

            [DllImport("WXDXFilter.dll")]
            public static extern int RenderFrameToBitmap(IntPtr frame, int framewidth, int frameheight, IntPtr bitmap, int bitmapwidth, int bitmapheight, int pixelformat);
        }
    }

    class WriteableBitmapSource
    {
        /// <summary>
        /// Null until the first update or a constructor call with a bitmap; Dispose sets it back to
        /// null.
        /// </summary>
        private WriteableBitmap writableBitmap;
        public WriteableBitmapSource()
        {

        }
        public WriteableBitmapSource(WriteableBitmap writeableBitmap)
        {
            writableBitmap = writeableBitmap;
        }

        public WriteableBitmap GetWriteableBitmapSource()
        {
            return writableBitmap;
        }

        public void UpdateWriteableBitmap(IntPtr frame, int width, int height, int bitmapWidth, int bitmapHeight)
        {
            // A zero dimension returns early and keeps whatever bitmap was already held.
            if(bitmapWidth==0 || bitmapHeight==0)
            {
                return;
            }
            try
            {
                // Width and Height are in device-independent units, which equal pixels at the 96
                // DPI used below, so the comparison matches pixel sizes. Example: repeated updates
                // at 640x360 reuse one bitmap, and a call asking for 800x450 replaces it with a
                // new one.
                if (writableBitmap == null || writableBitmap.Width != bitmapWidth || writableBitmap.Height != bitmapHeight)
                {
                    writableBitmap = new WriteableBitmap(bitmapWidth, bitmapHeight, 96, 96, System.Windows.Media.PixelFormats.Bgra32, null);
                }
                // The back buffer may only be written between Lock and Unlock; the finally block
                // pairs the Unlock even if the native call throws.
                writableBitmap.Lock();
                //调用natvie函数将数据拷贝到指定内存中
                WXDXFilterLib.NativeMethods.RenderFrameToBitmap(frame, width, height, writableBitmap.BackBuffer, bitmapWidth, bitmapHeight, 0);
                // Marking the full rectangle dirty makes WPF present the whole new frame once the
                // bitmap is unlocked.
                writableBitmap.AddDirtyRect(new System.Windows.Int32Rect(0, 0, bitmapWidth, bitmapHeight));
            }
            finally
            {
                if (writableBitmap != null)
                    writableBitmap.Unlock();
            }
        }

        public void Dispose()
        {
            // Only drops the reference; no native or bitmap resource is released here.
            writableBitmap = null;
        }
    }
}
