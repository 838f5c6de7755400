/*
 * Extension methods for WinForms controls. Data bindings take property names from lambda
 * expressions. Cross-thread helpers move a delegate onto a control's UI thread. A screen point is
 * mapped to a border hit-test code that can drive the resize cursor. A bitmap is pushed into a
 * layered window through GDI. A font is shrunk until the control's text fits. Redraw is suspended
 * per control with a counter that needs matched freeze and unfreeze calls. Cue banners and balloon
 * tips are set through edit-control messages. Non-public ButtonBase text-format helpers are
 * reached through cached reflection handles.
 */
using System;
using System.Drawing;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using ButtonBase = System.Windows.Forms.ButtonBase;
using System.Collections.Concurrent;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    // Helper methods for WinForms controls.
    /// <summary>
    /// winform控件通用方法扩展类
    /// </summary>
    public static class ControlExt
    {
        // DataBinding extensions
        public static Binding AddDataBinding<TTarget, TTargetProperty, TSource, TSourceProperty>(this TTarget control,
                                                                                                 Expression<Func<TTarget,
                                                                                                     TTargetProperty>> controlProperty,
                                                                                                 TSource @object,
                                                                                                 Expression<Func<TSource,
                                                                                                     TSourceProperty>>
                                                                                                     objectProperty)
            where TTarget : Control
        {
            // Both property names are read from the lambda expressions, e.g. c => c.Text, instead
            // of being passed as strings.
            // Formatting is on so that a value pushed before the caller attaches its Format
            // handler (Mono pushes at once) cannot throw.
            return control.DataBindings.Add(controlProperty.ExtractPropertyName(), @object,
                                     objectProperty.ExtractPropertyName(), true);
        }

        /// <summary>
        /// This overload lets the caller choose formatting and the update mode. A call with only
        /// the four required arguments still resolves to the first overload (formatting on), not to
        /// this one with its default false. C# prefers the candidate that needs no omitted optional
        /// parameters.
        /// </summary>
        public static Binding AddDataBinding<TTarget, TTargetProperty, TSource, TSourceProperty>(this TTarget control,
                                                                                                 Expression<Func<TTarget,
                                                                                                     TTargetProperty>> controlProperty,
                                                                                                 TSource @object,
                                                                                                 Expression<Func<TSource,
                                                                                                     TSourceProperty>>
                                                                                                     objectProperty,
                                                                                                 bool formattingEnabled = false,
                                                                                                 DataSourceUpdateMode
                                                                                                     dataSourceUpdateMode = DataSourceUpdateMode.OnValidation)
            where TTarget : Control
        {
            // With the default OnValidation, the source property is written when the control
            // validates, not on every change.
            return control.DataBindings.Add(controlProperty.ExtractPropertyName(), @object,
                                     objectProperty.ExtractPropertyName(), formattingEnabled, dataSourceUpdateMode);
        }

        /// <summary>
        /// Full overload: nullValue, formatString and formatInfo go straight to the Binding, which
        /// uses them when formatting is enabled.
        /// </summary>
        public static Binding AddDataBinding<TTarget, TTargetProperty, TSource, TSourceProperty>(this TTarget control,
                                                                                                 Expression<Func<TTarget,
                                                                                                     TTargetProperty>> controlProperty,
                                                                                                 TSource @object,
                                                                                                 Expression<Func<TSource,
                                                                                                     TSourceProperty>>
                                                                                                     objectProperty,
                                                                                                 bool formattingEnabled,
                                                                                                 DataSourceUpdateMode
                                                                                                     updateMode,
                                                                                                 object nullValue,
                                                                                                 string formatString,
                                                                                                 IFormatProvider formatInfo)
            where TTarget : Control
        {
            return control.DataBindings.Add(controlProperty.ExtractPropertyName(), @object,
                                     objectProperty.ExtractPropertyName(), formattingEnabled, updateMode,
                                     nullValue,
                                     formatString, formatInfo);
        }

        #region Cross-Thread File

        #region ControlExtensions

        /// <summary>
        /// Uses the handle-requiring variant. If the handle isn't created yet, the delegate runs on
        /// the calling thread.
        /// </summary>
        public static object InvokeAllways(this Control control, Delegate method, params object[] args)
        {
            return control.InvokeAllways(true, method, args); // always require a handle for this default overload
        }

        /// <summary>
        /// Uses the handle-requiring variant, so the delegate is skipped and null returned while
        /// the control has no handle.
        /// </summary>
        public static object InvokeIfRequired(this Control control, Delegate method, params object[] args)
        {
            return control.InvokeIfRequired(true, method, args); // require a handle for this default overload
        }

        /// <summary>
        /// Uses the handle-requiring variant. Nothing is queued while the control has no handle.
        /// </summary>
        public static void BeginInvokeIfRequired(this Control control, Delegate method, params object[] args)
        {
            control.BeginInvokeIfRequired(true, method, args); // require a handle for this default overload
        }

        /// <summary>
        /// Always runs the delegate unless it is null, and returns its result. When the control
        /// exists, has a handle if one is required, is not disposing or disposed, and the caller is
        /// off its UI thread, the method calls itself again through Control.Invoke. On the UI
        /// thread InvokeRequired is false, so the second pass takes the direct DynamicInvoke
        /// branch. In every other case, including a null or disposed control, the delegate runs on
        /// the calling thread.
        /// </summary>
        public static object InvokeAllways(this Control control, bool needHandle, Delegate method, params object[] args)
        {
            object ret;
            if(method != null)
            {
                // args is passed as one element of the outer array, so the re-entered call
                // receives the caller's own argument array unchanged.
                if(control != null && (!needHandle || control.IsHandleCreated) &&
                   !control.Disposing && !control.IsDisposed && control.InvokeRequired)
                    ret = control.Invoke(new Func<Control, bool, Delegate, object[], object>(InvokeAllways),
                                         new object[] { control, needHandle, method, args });
                else
                    ret = method.DynamicInvoke(args); 
            }
            else
                ret = null;
            return ret;
        }

        /// <summary>
        /// Unlike InvokeAllways, the delegate is skipped and null returned when it is null or the
        /// control is unusable. The control is unusable when it is null, lacks a required handle,
        /// or is disposing or disposed. Otherwise the call is marshalled to the UI thread only when
        /// needed.
        /// </summary>
        public static object InvokeIfRequired(this Control control, bool needHandle, Delegate method,
                                              params object[] args)
        {
            object ret;
            if(method != null && control != null && (!needHandle || control.IsHandleCreated) &&
               !control.Disposing && !control.IsDisposed)
                if(control.InvokeRequired)
                    ret = control.Invoke(new Func<Control, bool, Delegate, object[], object>(InvokeIfRequired),
                                         new object[] { control, needHandle, method, args });
                else
                    ret = method.DynamicInvoke(args);
            else
                ret = null;
            return ret;
        }

        /// <summary>
        /// Queues the delegate on the control's thread without waiting and returns no result. When
        /// the control is unusable the call is silently dropped.
        /// </summary>
        public static void BeginInvokeIfRequired(this Control control, bool needHandle, Delegate method,
                                                 params object[] args)
        {
            if(control != null && (!needHandle || control.IsHandleCreated) && !control.Disposing &&
               !control.IsDisposed)
                control.BeginInvoke(method, args);
        }

        /// <summary>
        /// SetCurtorFromHitTest
        /// </summary>
        /// <param name="hitTest"></param>
        [CLSCompliant(false)]
        public static void SetCursorFromHitTest(this Control control, NativeMethods.HitTests hitTest)
        {
            // Opposite edges share one cursor, and each diagonal pair of corners shares a diagonal
            // cursor. HTCLIENT and any other code reset the control to its inherited cursor.
            switch(hitTest)
            {
                case NativeMethods.HitTests.HTLEFT:
                case NativeMethods.HitTests.HTRIGHT:
                    control.Cursor = Cursors.SizeWE;
                    break;

                case NativeMethods.HitTests.HTBOTTOM:
                case NativeMethods.HitTests.HTTOP:
                    control.Cursor = Cursors.SizeNS;
                    break;

                case NativeMethods.HitTests.HTBOTTOMLEFT:
                case NativeMethods.HitTests.HTTOPRIGHT:
                    control.Cursor = Cursors.SizeNESW;
                    break;

                case NativeMethods.HitTests.HTBOTTOMRIGHT:
                case NativeMethods.HitTests.HTTOPLEFT:
                    control.Cursor = Cursors.SizeNWSE;
                    break;

                default:
                    control.ResetCursor();
                    break;
            }
        }

        /// <summary>
        /// ScreenPointToHitTest
        /// </summary>
        /// <param name="control"></param>
        /// <param name="screenPoint"></param>
        /// <param name="edgeThickness"></param>
        /// <returns></returns>
        [CLSCompliant(false)]
        public static NativeMethods.HitTests ScreenPointToHitTest(this Control control, Point screenPoint,
                                                                  Padding edgeThickness)
        {
            // Starts as HTCLIENT, which is kept for points inside the inner rectangle. Example: a
            // 200x100 client area with Padding(5). Client point (2,50) gives HTLEFT, (100,98)
            // gives HTBOTTOM, (198,2) gives HTTOPRIGHT, and (100,50) stays HTCLIENT. Points left
            // of or above the client area have negative coordinates and so fall into the left or
            // top bands.
            var hitTest = NativeMethods.HitTests.HTCLIENT;

            // convert to client Coordinates
            var pt = control.PointToClient(screenPoint);

            // get the hit-test result.
            if(pt.X < edgeThickness.Left)
            {
                // HitTest left, top, bottom related location
                if(pt.Y < edgeThickness.Top)
                    hitTest = NativeMethods.HitTests.HTTOPLEFT;
                else
                    if(pt.Y < control.ClientSize.Height - edgeThickness.Bottom)
                    hitTest = NativeMethods.HitTests.HTLEFT;
                else
                    hitTest = NativeMethods.HitTests.HTBOTTOMLEFT;
            }
            else if(pt.X < control.ClientSize.Width - edgeThickness.Right)
            {
                // HitTest top, bottom related location
                if(pt.Y < edgeThickness.Top)
                    hitTest = NativeMethods.HitTests.HTTOP;
                else
                    if(pt.Y >= control.ClientSize.Height - edgeThickness.Bottom)
                    hitTest = NativeMethods.HitTests.HTBOTTOM;
            }
            else
            {
                // HitTest right, top, bottom related location
                if(pt.Y < edgeThickness.Top)
                    hitTest = NativeMethods.HitTests.HTTOPRIGHT;
                else
                    if(pt.Y >= control.ClientSize.Height - edgeThickness.Bottom)
                    hitTest = NativeMethods.HitTests.HTBOTTOMRIGHT;
                else
                    hitTest = NativeMethods.HitTests.HTRIGHT;
            }
            // The result is in the form SetCursorFromHitTest takes.
            return hitTest;
        }

        #region Layered Window

        /// <summary>
        /// Updates a layered window with the calculated bitmap contect.
        /// </summary>
        /// <param name="hWnd"></param>
        /// <param name="image"></param>
        /// <param name="alpha"></param>
        public static void DrawImageLayered(this IntPtr hWnd, Bitmap image, byte alpha = 255)
        {
            // Does nothing for a zero handle or a null image. UpdateLayeredWindow only has an
            // effect on a window with the layered extended style.
            if(hWnd == IntPtr.Zero || image == null)
                return;

            var hOldSelectObject = IntPtr.Zero;
            var hNewBitmap = IntPtr.Zero;
            // Both DCs are taken before the try, so the finally block releases them whether or not
            // the window rectangle can be read.
            var screenDc = NativeMethods.GetDC(IntPtr.Zero);
            var memoryDc = NativeMethods.CreateCompatibleDC(screenDc);
            try
            {
                var winRect = new NativeMethods.RECT();
                // If the rectangle can't be read, no bitmap is created and the cleanup path skips
                // the select and delete steps.
                if(NativeMethods.GetWindowRect(hWnd, ref winRect))
                {
                    var zeroPoint = NativeMethods.POINT.Empty;
                    // The layered content is placed at the window's current screen position and
                    // drawn at its current size.
                    var windowPoint = (NativeMethods.POINT) winRect.DrawingLocation;
                    var windowSize = (NativeMethods.SIZE) winRect.DrawingSize;

                    // With ULW_ALPHA and AC_SRC_ALPHA, each pixel's own alpha is used and then
                    // scaled by SourceConstantAlpha. An alpha of 255 keeps the image's alpha as it
                    // is, and lower values fade the whole window.
                    var blend = new NativeMethods.BlendFunction
                    {
                        BlendOp = NativeMethods.AC_SRC_OVER
                        , BlendFlags = 0x0
                        , SourceConstantAlpha = alpha
                        , AlphaFormat = NativeMethods.AC_SRC_ALPHA
                    };

                    // The background colour given here has an alpha of 0, so areas with no image
                    // stay transparent in the produced HBITMAP.
                    hNewBitmap = image.GetHbitmap(Color.FromArgb(0));
                    // The previously selected object is kept so it can be put back before the
                    // bitmap is deleted. GDI will not delete a bitmap that is still selected into
                    // a DC.
                    hOldSelectObject = NativeMethods.SelectObject(memoryDc, hNewBitmap);

                    NativeMethods.UpdateLayeredWindow(hWnd, screenDc, ref windowPoint, ref windowSize, memoryDc, ref zeroPoint,
                                                      0x0, ref blend, NativeMethods.UpdateLayeredWindowFlags.ULW_ALPHA);
                }
            }
            finally
            {
                // hNewBitmap is non-zero only after the bitmap was created and selected, so the
                // restore and delete steps run only on that path.
                if(hNewBitmap != IntPtr.Zero)
                {
                    NativeMethods.SelectObject(memoryDc, hOldSelectObject);
                    NativeMethods.DeleteObject(hNewBitmap);
                }

                NativeMethods.ReleaseDC(IntPtr.Zero, screenDc);
                // no need to dispose the screenDC value as it's a Desktop DC that is already disposed.

                NativeMethods.DeleteDC(memoryDc);
            }
        }

        #endregion

        #region ResizeFont

        /// <summary>
        /// AdjustFont
        /// </summary>
        /// <param name="control"></param>
        /// <param name="initEmSize"></param>
        /// <param name="reservedWidth"></param>
        public static void AdjustFont(this Control control, float initEmSize, float reservedWidth = 32)
        {
            // Rebuilds the control's font at the size AdjustFontSize finds, keeping family, style,
            // unit, charset and vertical flag. Any exception is swallowed and the font is left as
            // it was.
            try
            {
                if(control != null)
                {
                    var oldFont = control.Font;
                    var newFont = new Font(oldFont.FontFamily, control.AdjustFontSize(initEmSize, reservedWidth), oldFont.Style,
                                            oldFont.Unit, oldFont.GdiCharSet, oldFont.GdiVerticalFont);
                    // An equal font changes nothing; Mono raises FontChanged for it all the same,
                    // which would bring this back through SizeChanged.
                    if (!newFont.Equals(oldFont)) control.Font = newFont;
                }
            }
            catch(Exception)
            {
            }
        }

        /// <summary>
        /// AdjustFontSize
        /// </summary>
        /// <param name="control"></param>
        /// <param name="initEmSize"></param>
        /// <param name="reservedWidth"></param>
        /// <returns></returns>
        public static float AdjustFontSize(this Control control, float initEmSize, float reservedWidth = 32)
        {
            // Steps the size down by 0.5 from initEmSize and returns the first size at which the
            // text measures narrower than the client width minus reservedWidth. Example: width 200
            // and reserved 32 give a limit of 168. If the text measures 180 at 12, 170 at 11.5 and
            // 160 at 11, the result is 11.
            try
            {
                if(control != null)
                {
                    var text = control.Text;
                    if(!String.IsNullOrEmpty(text))
                    {
                        var oldFont = control.Font;
                        var controlWidth = control.ClientRectangle.Width - reservedWidth;
                        using(var graphics = control.CreateGraphics())
                        {
                            // The loop stops before zero, and Font rejects sizes that are not
                            // positive.
                            for(var emSize = initEmSize; emSize > 0.0f; emSize -= 0.5f)
                            {
                                using(
                                    var font = new Font(oldFont.FontFamily, emSize, oldFont.Style, oldFont.Unit,
                                                        oldFont.GdiCharSet, oldFont.GdiVerticalFont))
                                {
                                    if(graphics.MeasureString(text, font).Width < controlWidth)
                                        return font.Size;
                                }
                            }
                        }
                    }
                }
            }
            catch(Exception)
            {
            }
            // Reached when the control is null, its text is empty, no size down to 0.5 fits, or an
            // exception occurred; the starting size is then returned unchanged.
            return initEmSize;
        }

        #endregion ResizeFont

        #region Freeze Painting

        // save the dictionary of the painting we want to FreezePainting.
        // NOTE: the TKey is a reference, so a Control is removed when it is disposed (whether the Value is 0 or not).
        private static readonly ConcurrentDictionary<Control, int> PaintFrozenDict = new ConcurrentDictionary<Control, int>();

        /// <summary>
        /// Keeps a nesting counter per control. The first freeze turns redraw off and later freezes
        /// only add to the counter. Each unfreeze subtracts one, and the one that brings it to 0
        /// turns redraw back on and repaints. Example: freeze, freeze, unfreeze leaves the count at
        /// 1 and the control still frozen; one more unfreeze brings it to 0 and repaints.
        /// </summary>
        public static void FreezePainting(this Control control, bool isToFreeze)
        {
            var target = control ?? throw new ArgumentNullException(nameof(control));
            // Each control gets its entry and Disposed handler once. ContainsKey stops a second
            // handler from being attached, and a false TryAdd means another thread added the entry
            // first.
            if(!PaintFrozenDict.ContainsKey(target) && PaintFrozenDict.TryAdd(target, 0))
                target.Disposed += (sender, e) => PaintFrozenDict.TryRemove((Control) sender, out _);

            // Freeze calls on a control with no handle or that is not visible are not counted, so
            // a later unfreeze finds nothing to release.
            if(isToFreeze && control.IsHandleCreated && control.Visible)
            {
                // someone may say, it will never unrecord for it always be added when someone want to freeze its painting.
                // But the FALSE param in the next section has the possibility to reset the counter to 0 for it close the gate of painting.
                // This method was used for speeding up the drawing when massively order or free the controls.
                // Virtually wo should use the Begin-End-Update pattern.
                if(PaintFrozenDict[target]++ == 0)
                {
                    NativeMethods.SendMessage(new HandleRef(control, control.Handle), NativeMethods.WindowMessages.WM_SETREDRAW, IntPtr.Zero,
                                       IntPtr.Zero);
                }
            }
            if(!isToFreeze)
            {
                // An unfreeze with nothing frozen returns here, so the counter never goes below
                // zero.
                if(PaintFrozenDict[target] == 0)
                    return;

                if(--PaintFrozenDict[target] == 0)
                {
                    NativeMethods.SendMessage(new HandleRef(control, control.Handle), NativeMethods.WindowMessages.WM_SETREDRAW, (IntPtr) 1,
                                       IntPtr.Zero);
                    // Turning WM_SETREDRAW back on does not repaint by itself. The window, its
                    // frame and all children are invalidated and erased so changes made while
                    // frozen appear.
                    NativeMethods.RedrawWindow(new HandleRef(control, control.Handle), IntPtr.Zero, NativeMethods.NullHandleRef,
                                        NativeMethods.RedrawWindows.Invalidate | NativeMethods.RedrawWindows.Erase | NativeMethods.RedrawWindows.AllChildren |
                                        NativeMethods.RedrawWindows.Frame);
                }
            }
        }

        #endregion Freeze Painting

        #region Cue Banner & Balloon Tip Window

        #region Cue Banner

        /// <summary>
        /// showFocused goes in as wParam and decides whether the cue text stays visible while the
        /// edit has focus. A null cue is sent as an empty string.
        /// </summary>
        private static void SetCueBanner(this HandleRef hWnd, string cue = null, bool showFocused = false)
        {
            NativeMethods.SendMessage(hWnd, NativeMethods.WindowMessages.EM_SETCUEBANNER, showFocused, cue ?? string.Empty);
        }

        public static void SetCueBanner(this ComboBox control, string cue = null, bool showFocused = false)
        {
            // A combo box shows the cue in its child edit window, found through GetComboBoxInfo.
            // Reading control.Handle creates the handle if it doesn't exist yet.
            var info = NativeMethods.GetComboBoxInfo(control.Handle);
            new HandleRef(info, info.hwndEdit).SetCueBanner(cue, showFocused);
        }

        public static void SetCueBanner(this TextBox control, string cue = null, bool showFocused = false)
        {
            new HandleRef(control, control.Handle).SetCueBanner(cue, showFocused);
        }

        #endregion Cue Banner

        #region BalloonTipWindow

        private static void ShowBalloonTip(this HandleRef hWnd, string text = null, string title = null,
                                          ToolTipIcon icon = ToolTipIcon.None)
        {
            // cbStruct must hold the marshalled size of the structure for EM_SHOWBALLOONTIP to
            // accept it.
            var ebt = new NativeMethods.EditBalloonTip
            {
                cbStruct = Marshal.SizeOf(typeof(NativeMethods.EditBalloonTip)),
                pszText = text,
                pszTitle = title,
                ttiIcon = icon
            };
            NativeMethods.SendMessage(hWnd, NativeMethods.WindowMessages.EM_SHOWBALLOONTIP, 0, ref ebt);
        }

        public static void ShowBalloonTip(this ComboBox control, string text = null, string title = null,
                                         ToolTipIcon icon = ToolTipIcon.None)
        {
            // As with the cue banner, the tip goes to the combo box's inner edit window rather
            // than the combo itself.
            var info = NativeMethods.GetComboBoxInfo(control.Handle);
            new HandleRef(info, info.hwndEdit).ShowBalloonTip(text, title, icon);
        }

        public static void ShowBalloonTip(this TextBox control, string text = null, string title = null,
                                          ToolTipIcon icon = ToolTipIcon.None)
        {
            new HandleRef(control, control.Handle).ShowBalloonTip(text, title, icon);
        }

        #endregion BalloonTipWindow

        #endregion Cue Banner & Balloon Tip Window

        #region  Draw Text

        /// <summary>
        /// The reflection handles are looked up once, when the class is first initialised, and then
        /// shared by every call.
        /// </summary>
        private static readonly PropertyInfo InfoShowToolTip = typeof(ButtonBase).GetProperty("ShowToolTip",
                                                                                              BindingFlags.Instance | BindingFlags.NonPublic);

        private static readonly MethodInfo InfoCreateStringFormat = typeof(ButtonBase).GetMethod("CreateStringFormat",
                                                                                                 BindingFlags.Instance | BindingFlags.NonPublic);

        private static readonly MethodInfo InfoCreateTextFormatFlags = typeof(ButtonBase).GetMethod("CreateTextFormatFlags",
                                                                                                    BindingFlags.Instance | BindingFlags.NonPublic);

        public static StringFormat CreateStringFormat(this ButtonBase button)
        {
            // Calls ButtonBase's non-public CreateStringFormat on this button. If the result is
            // not a StringFormat, for example null, StringFormat.GenericDefault is used.
            return RuntimeExt.Invoke(InfoCreateStringFormat, button) as StringFormat ?? StringFormat.GenericDefault;
        }

        public static TextFormatFlags CreateTextFormatFlags(this ButtonBase button)
        {
            // The boxed enum result is unboxed through a nullable cast, and anything else yields
            // TextFormatFlags.Default.
            return RuntimeExt.Invoke(InfoCreateTextFormatFlags, button) as Nullable<TextFormatFlags> ??
                   TextFormatFlags.Default;
        }

        #endregion Draw Text
    }

    #endregion ControlExtensions

    #endregion Cross-Thread File
}
