/*
 * Turns a button into an edit trigger. Once the button has loaded, a left press takes the TextBox
 * stored in the button's Tag and, through that TextBox's Tag, an optional TextBlock label. It
 * hides the label, then shows and focuses the TextBox with its text selected. Buttons whose Tag is
 * not a TextBox are left alone.
 */
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using RecCloud.WebServer.Model;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interactivity;

namespace Zenvitor.LightEditorPro.Globals
{
    public class ButtonInputBehavior : Behavior<Button>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.Loaded += new RoutedEventHandler(AssociatedObject_Loaded);
        }


        private void AssociatedObject_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is Button)
            {
                Button Button = (sender as Button);
                Button.PreviewMouseLeftButtonDown += new MouseButtonEventHandler(Button_PreviewMouseLeftButtonDown);

            }
        }
        private void Button_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (sender is Button)
            {
                Button Button = sender as Button;

                TextBox textbox = Button.Tag as TextBox;

                if (textbox != null)
                {
                    TextBlock textblock = textbox.Tag as TextBlock;
                    if (textblock != null)
                    {
                        textblock.Visibility = System.Windows.Visibility.Collapsed;
                    }

                    textbox.Visibility = System.Windows.Visibility.Visible;

                    textbox.Focus();
                    textbox.CaretIndex = textbox.Text.Length;
                    textbox.SelectAll();

                    // Handling the preview press keeps it from reaching the button as an unhandled
                    // mouse-down.
                    e.Handled = true;
                }
            }
        }


        private void TextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
            }
        }


        protected override void OnDetaching()
        {
            base.OnDetaching();
            // Removing a new delegate instance works because delegates compare equal by target and
            // method. The mouse handler added at load stays attached.
            AssociatedObject.Loaded -= new RoutedEventHandler(AssociatedObject_Loaded);
        }
    }
}
