/*
 * Makes a button that keeps raising Click while the mouse is held down. It fires once at once,
 * again after Delay milliseconds, and then every Interval milliseconds, each time with a counter
 * in DataEventArgs. The constructor turns MouseDown and MouseUp into observables. OnMouseDown
 * builds one subscription, held in _subscriber, that calls OnClick through ControlSchedulerEx.
 * OnMouseUp and Dispose dispose of it. In design mode the button draws a rounded outline and
 * crosses itself out when disabled.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reactive;
using System.Reactive.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class ImageRepeatButton : ImageButton
    {
        public ImageRepeatButton()
        {
            // Set here to match the DefaultValue attributes below, so the designer treats these as
            // defaults.
            Delay = 600;
            Interval = 300;
            InitializeComponent();

            _obMouseDown = Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(
                h => MouseDown += h, h => MouseDown -= h).Select(l => Unit.Default);
            _obMouseUp = Observable.FromEventPattern<MouseEventHandler, MouseEventArgs>(
                h => MouseUp += h, h => MouseUp -= h).Select(l => Unit.Default);
        }

        [DefaultValue(600)]
        public int Delay { get; set; }

        [DefaultValue(300)]
        public int Interval { get; set; }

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
                // The subscription is built before base.OnMouseDown raises MouseDown, so the press
                // that triggers it is itself observed. With Delay 600 and Interval 300, Return
                // emits 0 at once, and the timer's 0, 1 (plus one) follow as 1 at 600 ms and 2 at
                // 900 ms. Catch ends the stream quietly if the checked add overflows.
                _subscriber = _obMouseDown.SelectMany(
                    unit =>
                        Observable.Merge(Observable.Return(0L),
                            Observable.Timer(TimeSpan.FromMilliseconds(Delay), TimeSpan.FromMilliseconds(Interval))
                                .Select(l => checked(l + 1))))
                   .TakeUntil(_obMouseUp)
                   .Catch(Observable.Empty<long>())
                   .ObserveOn(new ControlSchedulerEx(this))
                   .Subscribe(i => OnClick(DataEventArgs.Create(i)));
            }
            base.OnMouseDown(mevent);
        }

        protected override void OnMouseUp(MouseEventArgs mevent)
        {
            // Disposing stops the repeating clicks on release. The null check keeps a second
            // release harmless.
            if (_subscriber != null)
            {
                _subscriber.Dispose();
                _subscriber = null;
            }
            if (!Disabled)
            {
                // Resets the pressed look only for a left-button release on a user-painted button.
                if (mevent.Button == MouseButtons.Left && IsPressed && GetStyle(ControlStyles.UserPaint))
                {
                    ResetFlagsandPaint();
                }

                // Skips Refresh when there is no handle or the control is being torn down.
                if (IsHandleCreated && !Disposing && !IsDisposed)
                    Refresh();
            }
        }

        protected override bool CanDrawBackgroundDesignMode()
        {
            // Only the exact type draws this background, so a derived class does not get it.
            return GetType() == typeof(ImageRepeatButton);
        }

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
            Color drawpenColor = Color.DodgerBlue;

            // Falls back to DodgerBlue when BorderColor is empty and to width 1 when
            // BorderThickness is not positive.
            using (
                var drawpen = new Pen(!BorderColor.IsEmpty ? BorderColor : drawpenColor,
                    BorderThickness > 0 ? BorderThickness : 1f))
            {
                using (var backgroundBrush = new SolidBrush(BackColor))
                {
                    g.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = rect,
                        CornerRadius = CornerRadius,
                        DrawBackground = !backgroundBrush.Color.IsEmpty,
                        BackgroundBrush = backgroundBrush,
                        DrawBorder = !drawpen.Color.IsEmpty,
                        BorderPen = drawpen,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY
                    });
                }
            }

            // Two diagonals mark a disabled button, with the line width scaled for DPI.
            if (Disabled || !Enabled)
            {
                using (var pen = new Pen(drawpenColor, DpiEx.GetScaledValue(1f, DpiEx.ScaleXY.X)))
                {
                    g.DrawLine(pen,
                        new PointF(rect.Left, rect.Top),
                        new PointF(rect.Right - 1f, rect.Bottom - 1f));
                    g.DrawLine(pen,
                        new PointF(rect.Left, rect.Bottom - 1f),
                        new PointF(rect.Right - 1f, rect.Top));
                }
            }
        }

        private readonly IObservable<Unit> _obMouseDown;

        private readonly IObservable<Unit> _obMouseUp;

        /// <summary>
        /// This is null whenever no repeat is running. Volatile because the field is read and
        /// cleared from the mouse handlers and from Dispose.
        /// </summary>
        private volatile IDisposable _subscriber;
    }
}
