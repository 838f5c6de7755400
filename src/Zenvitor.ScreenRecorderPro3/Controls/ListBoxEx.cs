using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary>The list of the schedule and file dialogs; it leaves SelectedItems writable from code.</summary>
    public class ListBoxEx : ListBox
    {
        /// <summary>The Delete key was pressed on the list.</summary>
        public event Action<ListBoxEx> DelectAction;

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.Key == Key.Delete)
                DelectAction?.Invoke(this);
            base.OnKeyDown(e);
        }
    }

    /// <summary>A text box that takes digits only (sizes, minutes, bitrates).</summary>
    public class NumberTextBox : TextBox
    {
        public NumberTextBox()
        {
            DataObject.AddPastingHandler(this, (s, e) =>
            {
                if (!(e.DataObject.GetData(typeof(string)) is string text) || !text.All(char.IsDigit))
                    e.CancelCommand();
            });
        }

        protected override void OnPreviewTextInput(TextCompositionEventArgs e)
        {
            e.Handled = !e.Text.All(char.IsDigit);
            base.OnPreviewTextInput(e);
        }
    }

    /// <summary>A time of the video (Value) edited as "hh:mm:ss".</summary>
    public class DateTimePicker : TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(TimeSpan), typeof(DateTimePicker),
            new FrameworkPropertyMetadata(TimeSpan.Zero, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DateTimePicker)d).Text = ((TimeSpan)e.NewValue).ToString(@"hh\:mm\:ss")));

        public DateTimePicker()
        {
            Text = "00:00:00";
        }

        public TimeSpan Value { get { return (TimeSpan)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }

        protected override void OnLostFocus(RoutedEventArgs e)
        {
            base.OnLostFocus(e);
            if (TimeSpan.TryParseExact(Text, @"hh\:mm\:ss", CultureInfo.InvariantCulture, out TimeSpan value))
                Value = value;
            else
                Text = Value.ToString(@"hh\:mm\:ss");
        }
    }

    /// <summary>Lets a popup be dragged by its content.</summary>
    public class PopupDragMoveBehavior
    {
        private Popup popup;
        private Point start;

        public void Attach(Popup target)
        {
            popup = target;
            popup.MouseLeftButtonDown += (s, e) =>
            {
                start = e.GetPosition(null);
                popup.Child?.CaptureMouse();
            };
            popup.MouseMove += (s, e) =>
            {
                if (e.LeftButton != MouseButtonState.Pressed || !(popup.Child is UIElement child) || !child.IsMouseCaptured)
                    return;
                Point now = e.GetPosition(null);
                popup.HorizontalOffset += now.X - start.X;
                popup.VerticalOffset += now.Y - start.Y;
            };
            popup.MouseLeftButtonUp += (s, e) => popup.Child?.ReleaseMouseCapture();
        }
    }
}
