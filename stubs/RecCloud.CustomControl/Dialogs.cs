// Stand-in for the RecCloud custom-control library (not served): its message, progress, loading
// and guide dialogs and its image buttons, only the members the light editor (012) calls. The
// windows are plain WPF windows built in code; each shows on the UI thread whatever thread asks.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using RecCloud.CustomControl.BaseDialogs;

namespace RecCloud.CustomControl.BaseDialogs
{
    /// <summary>The button a dialog was closed with: the accepting button gives YES (also named OK and Yes), the other NO (Cancel), closing it NONE.</summary>
    public enum DialogResult
    {
        NONE,
        YES,
        NO,
        OK = YES,
        Yes = YES,
        Cancel = NO
    }

    public static class Dialog
    {
        /// <summary>
        /// Runs the action on the UI thread and waits for it (callers read what a dialog set as soon
        /// as this returns). The second argument, the library's id of the dialog, is not used.
        /// </summary>
        public static void Invoke(Action action, int dialogId = 0)
        {
            OnUi(() => { action(); return true; });
        }

        /// <summary>Runs func on the UI thread and waits for it.</summary>
        internal static T OnUi<T>(Func<T> func)
        {
            var dispatcher = Application.Current?.Dispatcher;
            return dispatcher == null || dispatcher.CheckAccess() ? func() : dispatcher.Invoke(func);
        }

        internal static Window NewWindow(string title, UIElement content)
        {
            var window = new Window
            {
                Title = title ?? "",
                Content = content,
                SizeToContent = SizeToContent.WidthAndHeight,
                ResizeMode = ResizeMode.NoResize,
                WindowStartupLocation = WindowStartupLocation.CenterOwner,
                MinWidth = 320
            };
            var owner = Application.Current?.MainWindow;
            if (owner != null && owner.IsLoaded && owner != window)
                window.Owner = owner;
            return window;
        }

        /// <summary>A modal message with up to two buttons; an empty button text hides that button.</summary>
        internal static DialogResult ShowMessage(string title, string message, string cancelText, string okText, bool showClose)
        {
            return OnUi(() =>
            {
                var result = DialogResult.NONE;
                var panel = new StackPanel { Margin = new Thickness(20) };
                panel.Children.Add(new TextBlock { Text = message ?? "", TextWrapping = TextWrapping.Wrap, MaxWidth = 400, Margin = new Thickness(0, 0, 0, 16) });
                var buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
                panel.Children.Add(buttons);
                var window = NewWindow(title, panel);
                if (!showClose)
                    window.WindowStyle = WindowStyle.ToolWindow;
                AddButton(buttons, cancelText, () => { result = DialogResult.NO; window.Close(); });
                AddButton(buttons, okText, () => { result = DialogResult.YES; window.Close(); });
                window.ShowDialog();
                return result;
            });
        }

        private static void AddButton(Panel panel, string text, Action click)
        {
            if (string.IsNullOrEmpty(text)) return;
            var button = new Button { Content = text, MinWidth = 80, Margin = new Thickness(8, 0, 0, 0) };
            button.Click += (s, e) => click();
            panel.Children.Add(button);
        }
    }
}

namespace RecCloud.CustomControl.Dialogs
{
    public static class ConvertFailDialog
    {
        public static DialogResult ShowDialog(string message, string cancelText, string okText, bool showClose = true)
        {
            return Dialog.ShowMessage("", message, cancelText, okText, showClose);
        }
    }

    public static class SuccessfulDialog
    {
        public static DialogResult ShowDialog(string title, string message, string cancelText, string okText)
        {
            return Dialog.ShowMessage(title, message, cancelText, okText, true);
        }
    }

    /// <summary>
    /// A progress bar with a text. When the user cancels it (its button or the window's close
    /// box) the cancel callback, if any, decides whether it closes; closing so raises Closed and
    /// sets DialogResult to Cancel. CloseDialog closes it as done (OK), Close from code.
    /// </summary>
    public class ProgressDialog : Window
    {
        public static readonly DependencyProperty ProgressProperty =
            DependencyProperty.Register("Progress", typeof(double), typeof(ProgressDialog), new PropertyMetadata(0d));

        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(ProgressDialog), new PropertyMetadata(""));

        private Func<bool> cancelFunc;
        private bool closingByCode;
        private readonly Button cancelButton = new Button { Content = "Cancel", HorizontalAlignment = HorizontalAlignment.Right, MinWidth = 80, Margin = new Thickness(0, 12, 0, 0) };

        public ProgressDialog()
        {
            // A close asked for before the dialog is on screen happens once it is.
            Loaded += (s, e) => { if (closingByCode) base.Close(); };
            var panel = new StackPanel { Margin = new Thickness(20), Width = 360 };
            var text = new TextBlock { Margin = new Thickness(0, 0, 0, 10), TextWrapping = TextWrapping.Wrap };
            text.SetBinding(TextBlock.TextProperty, new System.Windows.Data.Binding("Text") { Source = this });
            var bar = new ProgressBar { Height = 8, Maximum = 100 };
            bar.SetBinding(RangeBase.ValueProperty, new System.Windows.Data.Binding("Progress") { Source = this });
            cancelButton.Click += (s, e) => base.Close();
            panel.Children.Add(text);
            panel.Children.Add(bar);
            panel.Children.Add(cancelButton);
            Content = panel;
            SizeToContent = SizeToContent.WidthAndHeight;
            ResizeMode = ResizeMode.NoResize;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            var owner = Application.Current?.MainWindow;
            if (owner != null && owner.IsLoaded)
                Owner = owner;
        }

        public double Progress
        {
            get { return (double)GetValue(ProgressProperty); }
            set { SetValue(ProgressProperty, value); }
        }

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public new DialogResult DialogResult { get; private set; } = DialogResult.NONE;

        /// <summary>Raised when the user cancels the dialog.</summary>
        public new event Action Closed;

        /// <summary>Shows the dialog modally; cancelFunc, asked when the user cancels, returns whether to close.</summary>
        public void ShowDialog(Func<bool> cancelFunc, bool showCancel = true)
        {
            this.cancelFunc = cancelFunc;
            cancelButton.Visibility = showCancel ? Visibility.Visible : Visibility.Collapsed;
            base.ShowDialog();
        }

        /// <summary>Closes the dialog as finished.</summary>
        public void CloseDialog()
        {
            DialogResult = DialogResult.OK;
            closingByCode = true;
            Dispatcher.Invoke(() => { if (IsLoaded) base.Close(); });
        }

        /// <summary>Closes the dialog from code, from any thread.</summary>
        public new void Close()
        {
            if (!Dispatcher.CheckAccess())
            {
                Dispatcher.Invoke(Close);
                return;
            }
            closingByCode = true;
            if (IsLoaded) base.Close();
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            base.OnClosing(e);
            if (!closingByCode)
            {
                if (cancelFunc != null && !cancelFunc())
                {
                    e.Cancel = true;
                    return;
                }
                DialogResult = DialogResult.Cancel;
                Closed?.Invoke();
            }
        }
    }

    /// <summary>A "loading" box with a text and no buttons.</summary>
    public class FileLoadDialog : Window
    {
        private readonly TextBlock text = new TextBlock { Margin = new Thickness(30, 20, 30, 20) };

        public FileLoadDialog()
        {
            Content = text;
            SizeToContent = SizeToContent.WidthAndHeight;
            ResizeMode = ResizeMode.NoResize;
            WindowStyle = WindowStyle.None;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            var owner = Application.Current?.MainWindow;
            if (owner != null && owner.IsLoaded)
                Owner = owner;
        }

        private bool shown;

        /// <summary>Shows the text; modal blocks until the box is closed.</summary>
        public void ShowLoadingDialog(string message, bool modal)
        {
            text.Text = message ?? "";
            shown = true;
            if (modal) ShowDialog(); else Show();
        }

        /// <summary>Closes the box if it is shown (from any thread); a box never shown stays usable.</summary>
        public new void Close()
        {
            if (!Dispatcher.CheckAccess())
                Dispatcher.Invoke(Close);
            else if (shown)
            {
                shown = false;
                base.Close();
            }
        }

        public void CloseDialog()
        {
            Close();
        }
    }
}

namespace RecCloud.CustomControl.Controls
{
    /// <summary>A button showing an image.</summary>
    public class ImageButton : Button
    {
        public static readonly DependencyProperty ImageProperty =
            DependencyProperty.Register("Image", typeof(ImageSource), typeof(ImageButton),
                new PropertyMetadata(null, (d, e) => { var b = (ImageButton)d; if (b.Content == null || b.Content is Image) b.Content = new Image { Source = (ImageSource)e.NewValue }; }));

        public ImageSource Image
        {
            get { return (ImageSource)GetValue(ImageProperty); }
            set { SetValue(ImageProperty, value); }
        }
    }

    /// <summary>A toggle button showing an image.</summary>
    public class ImageToggleButton : ToggleButton
    {
        public static readonly DependencyProperty ImageProperty =
            DependencyProperty.Register("Image", typeof(ImageSource), typeof(ImageToggleButton),
                new PropertyMetadata(null, (d, e) => { var b = (ImageToggleButton)d; if (b.Content == null || b.Content is Image) b.Content = new Image { Source = (ImageSource)e.NewValue }; }));

        public ImageSource Image
        {
            get { return (ImageSource)GetValue(ImageProperty); }
            set { SetValue(ImageProperty, value); }
        }
    }
}

namespace RecCloud.CustomControl.GuideDialog
{
    public class StepTip
    {
        public enum Direction
        {
            Left,
            Top,
            Right,
            Bottom
        }
    }

    public class GuideModel
    {
        public int Step { get; set; }
        public int TotalStep { get; set; }
        public string Title { get; set; }
        public string TipText { get; set; }
        public string ButtonContent { get; set; }
        /// <summary>The control the tip points at.</summary>
        public FrameworkElement UserControl { get; set; }
        public StepTip.Direction ArrowDirection { get; set; }
    }

    public static class GuideDialog
    {
        /// <summary>Shows the steps one after the other beside their controls, then runs finished.</summary>
        public static void ShowDialog(List<GuideModel> items, Action finished)
        {
            Dialog.Invoke(() =>
            {
                foreach (var item in items)
                {
                    var panel = new StackPanel { Margin = new Thickness(16), MaxWidth = 320 };
                    if (!string.IsNullOrEmpty(item.Title))
                        panel.Children.Add(new TextBlock { Text = item.Title, FontWeight = FontWeights.Bold });
                    panel.Children.Add(new TextBlock { Text = item.TipText ?? "", TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 6, 0, 10) });
                    var button = new Button { Content = item.ButtonContent ?? "OK", HorizontalAlignment = HorizontalAlignment.Right, MinWidth = 80 };
                    panel.Children.Add(button);
                    var window = Dialog.NewWindow(item.TotalStep > 1 ? item.Step + "/" + item.TotalStep : "", panel);
                    window.WindowStyle = WindowStyle.ToolWindow;
                    button.Click += (s, e) => window.Close();
                    if (item.UserControl != null && item.UserControl.IsLoaded)
                    {
                        var at = item.UserControl.PointToScreen(new Point(item.ArrowDirection == StepTip.Direction.Left ? item.UserControl.ActualWidth : 0, item.ArrowDirection == StepTip.Direction.Top ? item.UserControl.ActualHeight : 0));
                        window.WindowStartupLocation = WindowStartupLocation.Manual;
                        window.Left = at.X;
                        window.Top = at.Y;
                    }
                    window.ShowDialog();
                }
                finished?.Invoke();
            });
        }
    }
}
