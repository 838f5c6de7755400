/*
 * Provides WinForms extension helpers for several jobs: typed data binding, cross-thread delegate
 * calls, hit-testing and resize cursors for borderless resizing, painting a bitmap onto a layered
 * window, shrinking a font until text fits, freezing and resuming painting, and cue banners and
 * balloon tips on edit boxes. ScreenPointToHitTest turns a screen point into a hit-test code, and
 * SetCursorFromHitTest maps that same code to a sizing cursor. FreezePainting keeps a per-control
 * nesting count in a shared static dictionary, so freeze and unfreeze calls must be paired. The
 * ButtonBase helpers reach non-public ButtonBase members through reflection lookups that are done
 * once, when the class is first used.
 */
#region Using Directives

using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Api;
using Zenvitor.CustomTypes;
using System.Collections.Concurrent;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Utility;

#endregion

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Extension
{
	public static class ControlExt
	{
		/// <summary>
		/// Turns two property lambdas into names and passes them to DataBindings.Add as the control
		/// property and the data member. Renaming a property then updates the binding along with
		/// it.
		/// </summary>
		public static Binding AddDataBinding<TTarget, TTargetProperty, TSource, TSourceProperty>(
			this TTarget control,
			Expression<Func<TTarget, TTargetProperty>> controlProperty,
			TSource @object,
			Expression<Func<TSource, TSourceProperty>> objectProperty)
			where TTarget : Control
		{
			return control.DataBindings.Add(controlProperty.ExtractPropertyName(),
										   @object,
										   objectProperty.ExtractPropertyName());
		}

		public static Binding AddDataBinding<TTarget, TTargetProperty, TSource, TSourceProperty>(
			this TTarget control,
			Expression<Func<TTarget, TTargetProperty>> controlProperty,
			TSource @object,
			Expression<Func<TSource, TSourceProperty>> objectProperty,
			bool formattingEnabled,
			DataSourceUpdateMode updateMode)
			where TTarget : Control
		{
			return control.DataBindings.Add(controlProperty.ExtractPropertyName(),
										   @object,
										   objectProperty.ExtractPropertyName(),
										   formattingEnabled,
										   updateMode);
		}

		public static Binding AddDataBinding<TTarget, TTargetProperty, TSource, TSourceProperty>(
			this TTarget control,
			Expression<Func<TTarget, TTargetProperty>> controlProperty,
			TSource @object,
			Expression<Func<TSource, TSourceProperty>> objectProperty,
			bool formattingEnabled,
			DataSourceUpdateMode updateMode,
			object nullValue,
			string formatString,
			IFormatProvider formatInfo)
			where TTarget : Control
		{
			return control.DataBindings.Add(controlProperty.ExtractPropertyName(),
			                               @object,
			                               objectProperty.ExtractPropertyName(),
			                               formattingEnabled,
			                               updateMode,
			                               nullValue,
			                               formatString,
			                               formatInfo);
		}

		/// <summary>
		/// Runs the delegate on the control's thread when possible, or otherwise on the calling
		/// thread, and returns its result or null if the delegate is null. Passes needHandle as
		/// true.
		/// </summary>
		public static object InvokeAllways(this Control control, Delegate method, params object[] args)
		{
			return control.InvokeAllways(true, method, args);
		}

		/// <summary>
		/// Like InvokeAllways, but skips the delegate and returns null when the control is
		/// unusable. Passes needHandle as true.
		/// </summary>
		public static object InvokeIfRequired(this Control control, Delegate method, params object[] args)
		{
			return control.InvokeIfRequired(true, method, args);
		}

		public static void BeginInvokeIfRequired(this Control control, Delegate method, params object[] args)
		{
			control.BeginInvokeIfRequired(true, method, args);
		}

		public static object InvokeAllways(this Control control, bool needHandle, Delegate method, params object[] args)
		{
			// When marshalling is needed, the method hands itself to Control.Invoke. On the UI
			// thread InvokeRequired is then false, so the nested call runs the delegate directly.
			// A null, handle-less (when needHandle is set) or disposed control still runs the
			// delegate on the caller's thread.
			return method == null
					? null
					: control == null ||
					 (needHandle && !control.IsHandleCreated) ||
					 control.Disposing || control.IsDisposed ||
					 !control.InvokeRequired
						  ? method.DynamicInvoke(args)
						  : control.Invoke(new Func<Control, bool, Delegate, object[], object>(InvokeAllways),
										  new object[] {control, needHandle, method, args});
		}

		public static object InvokeIfRequired(this Control control, bool needHandle, Delegate method, params object[] args)
		{
			// Unlike InvokeAllways, a null, disposed or (with needHandle) handle-less control
			// yields null and the delegate is never run. Otherwise it recurses through
			// Control.Invoke, just as InvokeAllways does.
			return method == null
					? null
					: control == null ||
					 (needHandle && !control.IsHandleCreated) ||
					 control.Disposing || control.IsDisposed
						  ? null
						  : !control.InvokeRequired
							   ? method.DynamicInvoke(args)
							   : control.Invoke(new Func<Control, bool, Delegate, object[], object>(InvokeIfRequired),
											   new object[] {control, needHandle, method, args});
		}

		public static void BeginInvokeIfRequired(this Control control, bool needHandle, Delegate method, params object[] args)
		{
			// Queues the delegate asynchronously, with no result. The same guards as
			// InvokeIfRequired silently drop the call when the control cannot accept it.
			if (control != null &&
			   (!needHandle || control.IsHandleCreated) &&
			   !control.Disposing && !control.IsDisposed)
			{
				control.BeginInvoke(method, args);
			}
		}

		[CLSCompliant(false)]
		public static void SetCursorFromHitTest(this Control control, NativeMethods.HitTests hitTest)
		{
			// Opposite edges share one sizing cursor, and diagonal corners pair up: top-left with
			// bottom-right, top-right with bottom-left. Any other code, HTCLIENT included,
			// restores the control's default cursor.
			switch (hitTest)
			{
				case NativeMethods.HitTests.HTLEFT:
				case NativeMethods.HitTests.HTRIGHT:
					control.Cursor = Cursors.SizeWE;
					return;
				case NativeMethods.HitTests.HTTOP:
				case NativeMethods.HitTests.HTBOTTOM:
					control.Cursor = Cursors.SizeNS;
					return;
				case NativeMethods.HitTests.HTTOPLEFT:
				case NativeMethods.HitTests.HTBOTTOMRIGHT:
					control.Cursor = Cursors.SizeNWSE;
					return;
				case NativeMethods.HitTests.HTTOPRIGHT:
				case NativeMethods.HitTests.HTBOTTOMLEFT:
					control.Cursor = Cursors.SizeNESW;
					return;
				default:
					control.ResetCursor();
					return;
			}
		}

		[CLSCompliant(false)]
		public static NativeMethods.HitTests ScreenPointToHitTest(this Control control, Point screenPoint, Padding edgeThickness)
		{
			Point clientPoint = control.PointToClient(screenPoint);
			// Corners win over edges because X is checked first. For example, with a 200x100
			// client area and 5 pixels of padding on every side, client point (2,98) has X below 5
			// and Y at or above 95, so it returns HTBOTTOMLEFT. Point (100,50) falls through to
			// HTCLIENT.
			if (clientPoint.X < edgeThickness.Left)
			{
				if (clientPoint.Y < edgeThickness.Top) return NativeMethods.HitTests.HTTOPLEFT;
				if (clientPoint.Y >= (control.ClientSize.Height - edgeThickness.Bottom)) return NativeMethods.HitTests.HTBOTTOMLEFT;
				return NativeMethods.HitTests.HTLEFT;
			}
			if (clientPoint.X >= (control.ClientSize.Width - edgeThickness.Right))
			{
				if (clientPoint.Y < edgeThickness.Top) return NativeMethods.HitTests.HTTOPRIGHT;
				if (clientPoint.Y >= (control.ClientSize.Height - edgeThickness.Bottom)) return NativeMethods.HitTests.HTBOTTOMRIGHT;
				return NativeMethods.HitTests.HTRIGHT;
			}
			if (clientPoint.Y < edgeThickness.Top) return NativeMethods.HitTests.HTTOP;
			if (clientPoint.Y >= (control.ClientSize.Height - edgeThickness.Bottom)) return NativeMethods.HitTests.HTBOTTOM;
			return NativeMethods.HitTests.HTCLIENT;
		}

		public static void DrawImageLayered(this IntPtr hWnd, Bitmap image, byte alpha = 255)
		{
			// Creates a memory DC compatible with the screen DC. The window's current screen
			// position and size are then handed to UpdateLayeredWindow.
			if (hWnd == IntPtr.Zero || image == null) return;
			IntPtr oldBits = IntPtr.Zero;
			IntPtr bits = IntPtr.Zero;
			IntPtr hScreen = NativeMethods.GetDC(IntPtr.Zero);
			IntPtr hMemDc = NativeMethods.CreateCompatibleDC(hScreen);
			try
			{
				NativeMethods.RECT rect = default(NativeMethods.RECT);
				if (NativeMethods.GetWindowRect(hWnd, ref rect))
				{
					NativeMethods.POINT zero = NativeMethods.POINT.Empty;
					NativeMethods.POINT location = rect.DrawingLocation;
					NativeMethods.SIZE size = rect.DrawingSize;
					// AC_SRC_ALPHA makes the bitmap's own per-pixel alpha count, and
					// SourceConstantAlpha fades the whole image on top of that; 255 leaves it
					// opaque.
					NativeMethods.BlendFunction blendFunc = new NativeMethods.BlendFunction
					{
						BlendOp = NativeMethods.BlendFunction.AC_SRC_OVER,
						BlendFlags = 0,
						SourceConstantAlpha = alpha,
						AlphaFormat = NativeMethods.BlendFunction.AC_SRC_ALPHA
					};
					// The GDI bitmap is selected into the memory DC, which UpdateLayeredWindow
					// uses as its source from origin (0,0).
					bits = image.GetHbitmap(Color.FromArgb(0));
					oldBits = NativeMethods.SelectObject(hMemDc, bits);
					NativeMethods.UpdateLayeredWindow(hWnd,
													hScreen,
													ref location,
													ref size,
													hMemDc,
													ref zero,
													0u,
													ref blendFunc,
													NativeMethods.UpdateLayeredWindowFlags.ULW_ALPHA);
				}
			}
			finally
			{
				// The previous object is selected back before the bitmap is deleted, because a
				// bitmap still selected into a DC should not be deleted. The DCs are released even
				// when GetWindowRect fails.
				if (bits != IntPtr.Zero)
				{
					NativeMethods.SelectObject(hMemDc, oldBits);
					NativeMethods.DeleteObject(bits);
				}
				NativeMethods.ReleaseDC(IntPtr.Zero, hScreen);
				NativeMethods.DeleteDC(hMemDc);
			}
		}

		/// <summary>
		/// Replaces the control's font with a copy at the size chosen by AdjustFontSize, keeping
		/// family, style, unit and charset. A null control or any exception leaves the font
		/// unchanged.
		/// </summary>
		public static void AdjustFont(this Control control, float initEmSize, float reservedWidth = 32)
        {
            try
            {
                if (control != null)
                {
                    var oldFont = control.Font;
                    control.Font = new Font(oldFont.FontFamily,
                        control.AdjustFontSize(initEmSize, reservedWidth),
                        oldFont.Style,
                        oldFont.Unit,
                        oldFont.GdiCharSet,
                        oldFont.GdiVerticalFont);
                }
            }
            catch (Exception exception)
            {
            }
        }

        public static float AdjustFontSize(this Control control, float initEmSize, float reservedWidth = 32)
        {
            try
            {
                if (control != null)
                {
                    var text = control.Text;
                    if (!string.IsNullOrEmpty(text))
                    {
                        var oldFont = control.Font;
                        // The room for text is the client width minus reservedWidth. For example,
                        // a 132-pixel-wide control with the default 32 leaves 100 pixels.
                        var width = control.ClientRectangle.Width - reservedWidth;

                        using (var graphics = control.CreateGraphics())
                        {
                            // Tries sizes downward in steps of 0.5 from initEmSize and returns the
                            // first one whose measured width is strictly less than the room. With
                            // initEmSize 12 it tries 12, 11.5, 11 and so on. The em > 0 bound
                            // keeps the Font constructor from getting a non-positive size.
                            for (var em = initEmSize; em > 0; em -= .5f)
                            {
                                using (var newFont = new Font(oldFont.FontFamily, em, oldFont.Style, oldFont.Unit, oldFont.GdiCharSet, oldFont.GdiVerticalFont))
                                {
                                    if (graphics.MeasureString(text, newFont).Width < width)
                                    {
                                        return newFont.Size;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exception)
            {
            }

            // Reached for a null control, empty text, an exception, or when no size down to 0.5
            // fits. In each case the starting size comes back unchanged.
            return initEmSize;
        }

        #region FreezePainting

        /// <summary>
        /// Holds each control's nesting depth of frozen painting. The entry is removed when the
        /// control is disposed, so the dictionary does not keep disposed controls.
        /// </summary>
        private static readonly ConcurrentDictionary<Control, int> PaintFrozenDict = new ConcurrentDictionary<Control, int>();

        public static void FreezePainting(this Control control, bool isToFreeze)
        {
            if (control == null)
            {
                throw new ArgumentNullException("control");
            }

            if (!PaintFrozenDict.ContainsKey(control))
            {
                // TryAdd succeeds only for the call that creates the entry, so the Disposed
                // handler is attached once per control.
                if (PaintFrozenDict.TryAdd(control, 0))
                {
                    control.Disposed += (sender, e) => { int count; PaintFrozenDict.TryRemove((Control)sender, out count); };
                }
            }

            // Only the first freeze sends WM_SETREDRAW with FALSE. Because of short-circuiting,
            // the count is not raised when the control has no handle or is hidden, and the
            // matching unfreeze then finds zero and does nothing.
            if (isToFreeze && control.IsHandleCreated && control.Visible && PaintFrozenDict[control]++ == 0)
            {
                NativeMethods.SendMessage(new HandleRef(control, control.Handle), NativeMethods.WindowMessages.WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero);
            }

            if (!isToFreeze)
            {
                // An unfreeze with no freeze outstanding is ignored, so the count never goes below
                // zero.
                if (PaintFrozenDict[control] == 0)
                {
                    return;
                }

                // Only the outermost unfreeze turns redraw back on. Freeze, freeze, unfreeze,
                // unfreeze gives counts 1, 2, 1, 0, and only the last step repaints. RedrawWindow
                // then invalidates and erases the frame and all children, because changes made
                // while frozen were not painted.
                if (--PaintFrozenDict[control] == 0)
                {
                    NativeMethods.SendMessage(new HandleRef(control, control.Handle), NativeMethods.WindowMessages.WM_SETREDRAW, new IntPtr(1), IntPtr.Zero);
                    NativeMethods.RedrawWindow(new HandleRef(control, control.Handle), IntPtr.Zero, NativeMethods.NullHandleRef,
                        NativeMethods.RedrawWindows.Invalidate | NativeMethods.RedrawWindows.Erase | NativeMethods.RedrawWindows.AllChildren | NativeMethods.RedrawWindows.Frame);
                }
            }
        }

        #endregion FreezePainting

        #region #region EM_SETCUEBANNER && EM_SHOWBALLOONTIP

        private static void SetCueBanner(this HandleRef hWnd, string cue = null, bool showFocused = false)
        {
            // With showFocused true, the cue text stays visible while the edit has focus. A null
            // cue sends an empty string.
            NativeMethods.SendMessage(hWnd, NativeMethods.WindowMessages.EM_SETCUEBANNER, showFocused, cue ?? string.Empty);
        }

        public static void SetCueBanner(this ComboBox control, string cue = null, bool showFocused = false)
        {
            // A combo box shows its text in a child edit window, so the message goes to the edit
            // handle from its combo box info rather than to the combo itself.
            var info = NativeMethods.GetComboBoxInfo(control.Handle);
            new HandleRef(info, info.hwndEdit).SetCueBanner(cue, showFocused);
        }

        public static void SetCueBanner(this TextBox control, string cue = null, bool showFocused = false)
        {
            new HandleRef(control, control.Handle).SetCueBanner(cue, showFocused);
        }

        private static void ShowBalloonTip(this HandleRef hWnd, string text = null, string title = null, ToolTipIcon icon = ToolTipIcon.None)
        {
            // cbStruct must carry the structure's marshalled size for the edit control to accept
            // EM_SHOWBALLOONTIP.
            var editBalloonTip = new NativeMethods.EditBalloonTip
            {
                cbStruct = Marshal.SizeOf(typeof(NativeMethods.EditBalloonTip)),
                pszText = text,
                pszTitle = title,
                ttiIcon = icon
            };
            NativeMethods.SendMessage(hWnd, NativeMethods.WindowMessages.EM_SHOWBALLOONTIP, 0, ref editBalloonTip);
        }

        public static void ShowBalloonTip(this ComboBox control, string text = null, string title = null, ToolTipIcon icon = ToolTipIcon.None)
        {
            // As with the cue banner, the tip targets the combo box's inner edit window.
            var info = NativeMethods.GetComboBoxInfo(control.Handle);
            new HandleRef(info, info.hwndEdit).ShowBalloonTip(text, title, icon);
        }

        public static void ShowBalloonTip(this TextBox control, string text = null, string title = null, ToolTipIcon icon = ToolTipIcon.None)
        {
            new HandleRef(control, control.Handle).ShowBalloonTip(text, title, icon);
        }
        #endregion

        #region #region Extend ButtonBase.

        private static readonly PropertyInfo InfoShowToolTip = typeof(ButtonBase).GetProperty("ShowToolTip", BindingFlags.NonPublic | BindingFlags.Instance);
        private static readonly MethodInfo InfoCreateStringFormat = typeof(ButtonBase).GetMethod("CreateStringFormat", BindingFlags.NonPublic | BindingFlags.Instance);
        private static readonly MethodInfo InfoCreateTextFormatFlags = typeof(ButtonBase).GetMethod("CreateTextFormatFlags", BindingFlags.NonPublic | BindingFlags.Instance);

        public static StringFormat CreateStringFormat(this ButtonBase button)
        {
            // A null or non-StringFormat result falls back to StringFormat.GenericDefault.
            return InfoCreateStringFormat.Invoke(button) as StringFormat ?? StringFormat.GenericDefault;
        }

        public static TextFormatFlags CreateTextFormatFlags(this ButtonBase button)
        {
            // A null or non-TextFormatFlags result becomes the default value, zero
            // (TextFormatFlags.Default).
            return (InfoCreateTextFormatFlags.Invoke(button) as TextFormatFlags?).GetValueOrDefault();
        }

        #endregion
    }
}
