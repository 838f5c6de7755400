/*
 * Hands each subtitle TextBox to its bound model. When the TextBox loads and its DataContext is a
 * SubtitleInfo, the model's InputTextBox is set to that TextBox, so the model can reach the
 * control that edits it.
 */
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using RecCloud.WebServer.Model;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;

namespace Zenvitor.LightEditorPro.Globals
{
    public class TextBoxSubtitleBahavior : Behavior<TextBox>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.Loaded += new RoutedEventHandler(AssociatedObject_Loaded);
        }

        private void AssociatedObject_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is TextBox)
            {
                TextBox textBox = (sender as TextBox);
                // This is checked only at load; a DataContext assigned or replaced later is not
                // linked until the TextBox loads again.
                Zenvitor.Media.Editing.Model.SubtitleInfo subtitleInfo = textBox.DataContext as Zenvitor.Media.Editing.Model.SubtitleInfo;
                if (subtitleInfo != null)
                {
                    subtitleInfo.InputTextBox = textBox;
                }
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.Loaded -= new RoutedEventHandler(AssociatedObject_Loaded);
        }
    }
}
