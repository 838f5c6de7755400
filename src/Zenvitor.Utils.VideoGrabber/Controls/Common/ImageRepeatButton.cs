/*
 * Makes an ImageButton fire Click repeatedly while the mouse is held down. On mouse down it
 * subscribes an Rx pipeline that emits a tick at once, another after Delay milliseconds and then
 * one every Interval milliseconds until MouseUp. Each tick raises OnClick with the tick number in
 * DataEventArgs. Mouse up and Dispose tear the subscription down, so the next press starts a fresh
 * sequence.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reactive;
using System.Reactive.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    public class ImageRepeatButton : ImageButton
    {
        /// <summary>
        /// Event streams for MouseDown and MouseUp, mapped to Unit because only the fact that the
        /// event happened matters.
        /// </summary>
        private readonly IObservable<Unit> _obMouseDown;
        private readonly IObservable<Unit> _obMouseUp;

        /// <summary>
        /// The active repeat subscription, or null when no press is in progress; null is also what
        /// allows OnMouseDown to subscribe.
        /// </summary>
        private volatile IDisposable _subscriber;

        public ImageRepeatButton()
        {
            // Default timings in milliseconds, matching the DefaultValue attributes below.
            Delay = 600;
            Interval = 300;
            InitializeComponent();

            _obMouseDown = Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(
                handler => MouseDown += handler, handler => MouseDown -= handler).Select(pattern => Unit.Default);
            _obMouseUp = Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(
                handler => MouseUp += handler, handler => MouseUp -= handler).Select(pattern => Unit.Default);
        }

        [DefaultValue(600)]
        public int Delay { get; set; }

        [DefaultValue(300)]
        public int Interval { get; set; }

        #region Override

        protected override void Dispose(bool disposing)
        {
            if (disposing && _subscriber != null)
            {
                _subscriber.Dispose();
                _subscriber = null;
            }
            base.Dispose(disposing);
        }

        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            if (_subscriber == null)
            {
                // The subscription is made before base.OnMouseDown raises MouseDown, so this same
                // press feeds _obMouseDown. The ticks are 0 at once, then the timer's 0, 1, 2
                // shifted to 1, 2, 3. With Delay 600 and Interval 300, clicks land at 0, 600, 900
                // and 1200 ms and so on. Catch ends the sequence quietly on errors, and ticks are
                // delivered through ControlSchedulerEx for this control.
                _subscriber = _obMouseDown
                    .SelectMany(unit => Observable.Merge(Observable.Return(0L),
                        Observable.Timer(TimeSpan.FromMilliseconds(Delay), TimeSpan.FromMilliseconds(Interval))
                                  .Select(l => l + 1)))
                    .TakeUntil(_obMouseUp)
                    .Catch(Observable.Empty<long>())
                    .ObserveOn(new ControlSchedulerEx(this))
                    .Subscribe(i => OnClick(DataEventArgs.Create(i)));
            }
            base.OnMouseDown(mevent);
        }

        protected override void OnMouseUp(MouseEventArgs mevent)
        {
            // Disposing here stops further ticks at release, independent of the MouseUp stream.
            if (_subscriber != null)
            {
                _subscriber.Dispose();
                _subscriber = null;
            }
            // The pressed look is reset only for a left-button release on a user-painted button.
            // Refresh repaints only while the handle exists and the control is not being disposed.
            if (!Disabled)
            {
                if (mevent.Button == MouseButtons.Left && IsPressed && GetStyle(ControlStyles.UserPaint))
                {
                    ResetFlagsandPaint();
                }
                if (IsHandleCreated && !Disposing && !IsDisposed)
                {
                    Refresh();
                }
            }
        }

        protected override bool CanDrawBackgroundDesignMode()
        {
            // Only exact ImageRepeatButton instances use this design-mode background.
            return GetType() == typeof (ImageRepeatButton);
        }

        #endregion

        #region Designer

        private void InitializeComponent()
        {
            SuspendLayout();
            FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            FlatAppearance.BorderSize = 0;
            FlatAppearance.CheckedBackColor = Color.Transparent;
            FlatAppearance.MouseDownBackColor = Color.Transparent;
            FlatAppearance.MouseOverBackColor = Color.Transparent;
            ResumeLayout(false);
        }

        protected override void DrawBackgroundDesignMode(Graphics g, RectangleF rect)
        {
            // DodgerBlue is the outline color when BorderColor is unset and the color of the cross
            // over disabled buttons. The border width falls back to 1 when BorderThickness is zero
            // or less.
            var defColor = Color.DodgerBlue;
            using (
                var borderPen = new Pen(!BorderColor.IsEmpty ? BorderColor : defColor,
                    BorderThickness > 0 ? BorderThickness : 1f))
            using (var backgroundBrush = new SolidBrush(BackColor))
            {
                g.DrawRoundRectangle(new RoundRectangleArgs
                {
                    Rectangle = rect,
                    CornerRadius = CornerRadius,
                    DrawBackground = !backgroundBrush.Color.IsEmpty,
                    BackgroundBrush = backgroundBrush,
                    DrawBorder = !borderPen.Color.IsEmpty,
                    BorderPen = borderPen,
                    ScaleX = DpiEx.ScaleX,
                    ScaleY = DpiEx.ScaleY
                });
            }
            if (Disabled || !Enabled)
            {
                using (var pen = new Pen(defColor, DpiEx.GetScaledValue(1f, DpiEx.ScaleXY.X)))
                {
                    g.DrawLine(pen, new PointF(rect.Left, rect.Top), new PointF(rect.Right - 1, rect.Bottom - 1));
                    g.DrawLine(pen, new PointF(rect.Left, rect.Bottom - 1), new PointF(rect.Right - 1, rect.Top));
                }
            }
        }

        #endregion
    }
}
