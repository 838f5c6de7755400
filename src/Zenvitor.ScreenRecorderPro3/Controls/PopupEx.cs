/*
 * Extends a popup so that a Button host can toggle it and so that it can be moved while open. When
 * HostControl is set to a Button, the popup subscribes to that button's pointer and click events
 * and unhooks them from any previous button. Pointer enter and leave flip StaysOpen, and a click
 * flips IsOpen. Close and enter times are stamped in milliseconds so that a click arriving just
 * after the popup closed does not reopen it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class PopupEx : Popup
    {
        public static readonly DependencyProperty DoublePostionProperty = DependencyProperty.Register("DoublePostion", typeof(double), typeof(PopupEx), new PropertyMetadata(0.0));
        public double DoublePostion
        {
            get { return (double)base.GetValue(DoublePostionProperty); }
            set { base.SetValue(DoublePostionProperty, value); }
        }
        public static readonly DependencyProperty HostControlProperty =DependencyProperty.Register("HostControl", typeof(Control), typeof(PopupEx),new PropertyMetadata(null));
        public Control HostControl
        {
            get { return (Control)base.GetValue(HostControlProperty); }
            set { base.SetValue(HostControlProperty, value); }
        }

         /// <summary>
         /// Popup's non-public UpdatePosition method, looked up once by reflection; the call site
         /// tolerates a null result.
         /// </summary>
         static readonly System.Reflection.MethodInfo miUpdatePosition = typeof(Popup).GetMethod("UpdatePosition", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
        private long closeTimeStamp;
        protected override void OnClosed(EventArgs e)
        {
            DateTime center_date_time = System.TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
            // Uses the same base as the enter stamp, so only the difference between the two stamps
            // matters.
            closeTimeStamp = (long)(DateTime.Now - center_date_time).TotalMilliseconds;

            base.OnClosed(e);
        }
        
        private long hostEnterTimeStamp = 0;
        

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            // A change to DoublePostion while the popup is open recomputes its placement at once;
            // while closed, nothing is done.
            if (e.Property.Name == "DoublePostion" && IsOpen)
            {
                miUpdatePosition?.Invoke(this, null);
                return;
            }
            if (e.Property.Name == "HostControl")
            {
                if (e.OldValue != null && e.OldValue is Button)
                {
                    
                    (e.OldValue as Button).MouseLeave -= PopupEx_MouseLeave;
                    (e.OldValue as Button).MouseEnter -= PopupEx_MouseEnter;
                    (e.OldValue as Button).Click -= PopupEx_Click; 
                }

                if (e.NewValue != null && e.NewValue is Button)
                {
                    (e.NewValue as Button).MouseLeave += PopupEx_MouseLeave;
                    (e.NewValue as Button).MouseEnter += PopupEx_MouseEnter; 
                    (e.NewValue as Button).Click += PopupEx_Click; 
                }
            }
        }

        private void PopupEx_MouseEnter(object sender, MouseEventArgs e)
        {
            DateTime center_date_time = System.TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
            hostEnterTimeStamp = (long)(DateTime.Now - center_date_time).TotalMilliseconds;

            // While the pointer is over the host, the popup doesn't close on an outside click, so
            // pressing the host leaves opening and closing to the Click handler.
            StaysOpen = true;
        }
        private void PopupEx_Click(object sender, RoutedEventArgs e)
        {

            if (sender != null && sender is Button)
            {
                // Ignores a click when the popup closed less than 90 ms after the pointer entered
                // the host, e.g. entered at 1000 and closed at 1050. The enter stamp is then
                // cleared so the next click toggles normally.
                if (hostEnterTimeStamp < closeTimeStamp && closeTimeStamp - hostEnterTimeStamp < 90)
                {
                    hostEnterTimeStamp = 0;
                    return;
                }
                IsOpen = !IsOpen; 
            }
        }
        private void PopupEx_MouseLeave(object sender, MouseEventArgs e)
        {
            StaysOpen = false;
        }
    }
}
