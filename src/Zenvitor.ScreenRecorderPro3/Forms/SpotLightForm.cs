/*
 * A single overlay form that darkens everything but a circle around the mouse pointer, with an
 * optional hotkey tip. ShowInstance creates the one instance on demand, marks the matching tip
 * setting as shown, and toggles visibility. While the form is visible, a 50 ms timer runs on the
 * form's thread: it keeps the form topmost and calls UpdateLightShow, which redraws only when the
 * pointer or the form bounds change. The bounds come from CurRecordRegion, which gives the
 * recording region while recording and otherwise a cached screen bound of the main window. After
 * 82 ticks, about 4.1 seconds, the tip is dropped.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.ScreenRecorderPro3.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Forms
{
    public class SpotLightForm : DirectDrawForm
    {
        /// <summary>
        /// Cleared in OnClosed so the next ShowInstance(true) builds a fresh form;
        /// ShowInstance(false) before any form exists does nothing.
        /// </summary>
        static SpotLightForm instance = null;
        /// <summary>
        /// Radius of the lit circle in pixels; SetSpotRadius ignores values of 10 or less.
        /// </summary>
        private static int spotRadius = 20;
        /// <summary>
        /// Filled from the main window only while it is Rectangle.Empty, so later reads reuse the
        /// first value.
        /// </summary>
        public static Rectangle MainWindowBound;
        public static Rectangle FormBounds { get; set; }

        public static void ShowInstance(bool show)
        {
            if (show)
            {
                instance = instance ?? new SpotLightForm();
                if (UIRecOptions.Instance.IsRecording)
                {
                    // Clearing the setting here means a form built later starts with that tip
                    // turned off, since the tip flags are copied when the form is constructed.
                    AppSettings.ShowSpotLightTip = false;
                }
                else
                {
                    AppSettings.ShowSpotLightTip2 = false;
                }
            }
            if (instance != null)
            {
                instance.Visible = show;
            }
        }

        public static void SetSpotRadius(int radius)
        {
            if (radius > 10)
                spotRadius = radius;
        }

        public static Rectangle CurRecordRegion
        {
            get
            {
                if (UIRecOptions.Instance.IsRecording)
                    return RecordManager.CurRecordRegion;
                if (MainWindowBound == Rectangle.Empty)
                    MainWindowBound = MainWindow.Instance.CurrentScreenBound();
                return MainWindowBound;
            }
        }

        public static void SetShowSpotLightTipParameter()
        {
            // Resets the tick count so a tip that is still on shows for another 82 ticks.
            if(instance != null)
                instance.tickCount = 0;
        }

        Point mousePos = Point.Empty;
        System.Timers.Timer timer = new System.Timers.Timer();
        /// <summary>
        /// Copied once per instance; after that only the timer clears them.
        /// </summary>
        bool showSpotLightTip = AppSettings.ShowSpotLightTip;
        bool showSpotLightTip2 = AppSettings.ShowSpotLightTip2;

        /// <summary>
        /// The mask fill has alpha 179 of 255 and the circle's rim has 153, so the rim is a little
        /// lighter than the dark area.
        /// </summary>
        private static readonly Pen maskBoardPen = new Pen(Color.FromArgb(153, 0, 0, 0));
        private static readonly Brush maskBrush = new SolidBrush(Color.FromArgb(179, 0, 0, 0));

        /// <summary>
        /// Guards UpdateLightShow against running again while an earlier call is still going.
        /// </summary>
        bool updatingShow = false;
        int tickCount = 0;
        private System.ComponentModel.IContainer components;

        SpotLightForm()
        {
            InitializeComponent();
            TopMost = true;
            timer.Interval = 50;
            // With the form as the synchronizing object, Elapsed runs on the form's UI thread, so
            // the handler can touch the form directly.
            timer.SynchronizingObject = this;
            timer.Elapsed += (a, e) =>
            {
                if (!TopMost)
                {
                    // The TopMost change is marshalled through the WPF dispatcher.
                    System.Windows.Application.Current.Dispatcher.Invoke(() =>
                    {
                        TopMost = true;
                    });
                }
                ++tickCount;
                // At 50 ms per tick, 82 ticks is about 4.1 seconds. Only the tip for the current
                // mode, recording or not, is cleared, and that tick redraws once and skips the
                // pointer update.
                if(tickCount >= 82)
                {
                    if(showSpotLightTip && UIRecOptions.Instance.IsRecording)
                    {
                        showSpotLightTip = false;
                        UpdateWindowShow();
                        return;
                    }
                    else if(showSpotLightTip2 && !UIRecOptions.Instance.IsRecording)
                    {
                        showSpotLightTip2 = false;
                        UpdateWindowShow();
                        return;
                    }
                }
                UpdateLightShow();
            };
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            TopMost = !App.IsDebugMode;
            // Starts out covering every screen; UpdateLightShow later narrows it to a non-empty
            // FormBounds.
            Bounds = Helpers.ScreenHelper.GetAllScreenBounds();
            VisibleChanged += (a, b) =>
            {
                UpdateLightShow();
                // The timer runs only while the form is visible, so a hidden spotlight does no
                // polling.
                timer.Enabled = Visible;
            };
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            instance = null;
        }

        protected override void DrawOnBitmapBuffer(Bitmap bitmap)
        {
            // Point.Empty means no pointer position yet; a pointer exactly at the form's top-left
            // corner also maps to it, and that frame draws nothing.
            if (mousePos == Point.Empty)
                return;
            using (Graphics g = Graphics.FromImage(bitmap))
            {
                g.Clear(Color.Transparent);
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                // The circle's box is centered on the pointer; a pointer at 300,200 with radius 20
                // gives 280,180 with size 40 by 40.
                Rectangle rectangle = new Rectangle(mousePos.X - spotRadius, mousePos.Y - spotRadius, spotRadius * 2, spotRadius * 2);
                using (GraphicsPath graphicsPath = new GraphicsPath())
                {
                    graphicsPath.AddEllipse(rectangle);
                    using (Region maskRegion = new Region(this.ClientRectangle))
                    {
                        // Everything but the circle is filled dark, leaving the circle as the lit
                        // spot.
                        maskRegion.Exclude(graphicsPath);
                        g.FillRegion(maskBrush, maskRegion);
                    }
                    g.DrawEllipse(maskBoardPen, rectangle);
                }
                string tipText = string.Empty;
                if(UIRecOptions.Instance.IsRecording)
                {
                    tipText = showSpotLightTip ? GetZoomTipText() : "";
                    if (string.IsNullOrEmpty(tipText) == false)
                    {
                        int titleHeight = DpiHelper.GetScaledValue(38, ScaleXY.Y);
                        // While recording, the tip sits in a band 38 pixels high, scaled for DPI,
                        // just above the circle and as wide as it.
                        Rectangle stringRect = new System.Drawing.Rectangle(rectangle.Left, rectangle.Top - titleHeight, rectangle.Width, titleHeight);
                        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
                        g.DrawString(tipText, DrawingFonts.Font20, Brushes.White, stringRect, StrFormat.HCentered);
                    }
                }
                else
                {
                    tipText = showSpotLightTip2 ? GetZoomTipText() : "";
                    if(string.IsNullOrEmpty(tipText) == false)
                    {
                        SizeF measureSize = g.MeasureString(tipText, DrawingFonts.Font20);
                        float height = measureSize.Height + 10;
                        float width = measureSize.Width + 20;
                        // Outside recording, the tip sits in a dark box padded 20 pixels wide and
                        // 10 high, centered on the circle.
                        Rectangle stringRect = new Rectangle(rectangle.Left + (int)((double)(rectangle.Width - width) / 2), rectangle.Top + Convert.ToInt32((double)(rectangle.Height - height) / 2), (int)width, (int)height);

                        Region regionOut = new Region(stringRect);
                        g.FillRegion(maskBrush, regionOut);

                        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
                        g.DrawString(tipText, DrawingFonts.Font20, Brushes.White, stringRect, StrFormat.BothCentered);
                    }
                }
            }

        }

        private void UpdateLightShow()
        {
            if (!updatingShow)
            {
                updatingShow = true;
                try
                {
                    FormBounds = CurRecordRegion;
                    var pt = Control.MousePosition;
                    // Turns the screen pointer into form-relative coordinates by subtracting the
                    // origin of the bounds.
                    Point formMousePos = new Point(pt.X - FormBounds.Left, pt.Y - FormBounds.Top);
                    // Redraws only when the pointer moved or a non-empty FormBounds differs from
                    // the form's current bounds, so an idle pointer costs no redraw.
                    if (mousePos != formMousePos || (!FormBounds.IsEmpty && (FormBounds.Left != Bounds.Left || FormBounds.Top != Bounds.Top || FormBounds.Width != Bounds.Width || FormBounds.Height != Bounds.Height)))
                    {
                        mousePos = formMousePos;
                        if (!FormBounds.IsEmpty)
                        {
                            this.Bounds = FormBounds;
                        }
                        UpdateWindowShow();
                    }
                }
                finally
                {
                    updatingShow = false;
                }
            }
        }

        private bool HotkeyValid(string hotkey)
        {
            // The text "None" counts as no hotkey, the same as null or empty.
            return !string.IsNullOrEmpty(hotkey) && hotkey != "None";
        }

        /// <summary>
        /// Gives an empty string when no spotlight hotkey is set, and the drawing code then shows
        /// no tip at all.
        /// </summary>
        private string GetZoomTipText()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            if (HotkeyValid(AppSettings.HotkeySpotLight))
            {
                sb.Append(Localization.Localization.Get("TurnOnOff"));
                sb.Append(" ");
                sb.Append(AppSettings.HotkeySpotLight);
            }
            return sb.ToString();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The form is placed by code and kept out of the taskbar; its real size is set later from
        /// the screen bounds.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // SpotLightForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(284, 261);
            this.Name = "SpotLightForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "SpotLight";
            this.ResumeLayout(false);
        }
    }
}
