/*
 * Makes a TextBlock label editable in place. The label's Tag holds the TextBox editor, and a left
 * press on the label collapses it, shows the editor, focuses it and selects its text. Once the
 * label has loaded, the editor's LostFocus and KeyDown are also hooked here. TextboxInputBehavior
 * on the editor switches back to the label, and it expects the editor's Tag to point back to this
 * TextBlock.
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
    public class TextBlockNameBehavior : Behavior<TextBlock>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.Loaded += new RoutedEventHandler(AssociatedObject_Loaded);
        }


        private void AssociatedObject_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is TextBlock)
            {
                TextBlock textblock = (sender as TextBlock);
                textblock.PreviewMouseLeftButtonDown += new MouseButtonEventHandler(TextBlock_PreviewMouseLeftButtonDown);

                // A label without a TextBox in its Tag gets only the press handler, and that
                // handler then does nothing.
                TextBox textbox = textblock.Tag as TextBox;
                if (textbox != null)
                {
                    textbox.LostFocus += new RoutedEventHandler(TextBox_LostFocus);
                    textbox.KeyDown += new KeyEventHandler(TextBox_KeyDown);
                }
            }
        }

        private void TextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
            }
        }

        private void TextBox_LostFocus(object sender, RoutedEventArgs e)
        {
        }

        private void TextBlock_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (sender is TextBlock)
            {
                TextBlock textblock = sender as TextBlock;

                TextBox textbox = textblock.Tag as TextBox;

                if (textbox!=null)
                {
                    textblock.Visibility = System.Windows.Visibility.Collapsed;
                    textbox.Visibility = System.Windows.Visibility.Visible;

                    textbox.Focus();
                    textbox.CaretIndex = textbox.Text.Length;
                    textbox.SelectAll();

                    // Handling the preview press keeps it from reaching the label's other
                    // mouse-down handlers as unhandled.
                    e.Handled = true;
                }
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            // Removal succeeds because a new delegate for the same target and method compares
            // equal to the one added.
            AssociatedObject.Loaded -= new RoutedEventHandler(AssociatedObject_Loaded);
        }
    }
}
