/*
 * Ends in-place editing when a TextBox loses focus. If its Tag holds the display TextBlock, the
 * editor is collapsed and the label shown, then the edit is committed or reverted depending on the
 * bound record. Blank text restores the record's current name. Any other text is stored on the
 * record and persisted, by SubtileHelper for a SubtitleRecord and by VideoTranslateHelper for a
 * TranslateRecord. This is the counterpart of TextBlockNameBehavior and ButtonInputBehavior, which
 * open the editor.
 */
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using RecCloud.WebServer.Model;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;

namespace Zenvitor.LightEditorPro.Globals
{
    public class TextboxInputBehavior : Behavior<TextBox>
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
                TextBox textbox = (sender as TextBox);

                textbox.LostFocus += new RoutedEventHandler(TextBox_LostFocus);
            }
        }

        private void TextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox textbox = sender as TextBox;

            if (textbox != null)
            {

                TextBlock textblock = textbox.Tag as TextBlock;
                if (textblock != null)
                {
                    textbox.Visibility = System.Windows.Visibility.Collapsed;

                    textblock.Visibility = System.Windows.Visibility.Visible;

                    if (textbox.DataContext is SubtitleRecord)
                    {
                        SubtitleRecord record = textbox.DataContext as SubtitleRecord;
                        // Whitespace-only text counts as blank. Non-blank text is stored
                        // untrimmed, so " a " is saved with its spaces.
                        if (textbox.Text.Trim() == "")
                        {
                            textbox.Text = record.DisplayName;
                        }
                        else
                        {
                            record.DisplayName = textbox.Text;
                            SubtileHelper.FreshSaveRecordJson(record);
                        }
                    }
                    else if(textbox.DataContext is TranslateRecord)
                    {
                        TranslateRecord record = textbox.DataContext as TranslateRecord;

                        if (textbox.Text.Trim() == "")
                        {
                            textbox.Text = record.Title;
                        }
                        else
                        {
                            record.Title = textbox.Text;
                            VideoTranslateHelper.UpdateTranslateNameToServer(record);
                        }
                    }
                    // Blocks the UI thread for 100 ms on every such focus loss, including when
                    // nothing was saved.
                    System.Threading.Thread.Sleep(100);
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
