/*
 * Code-behind for the voice-to-text view. On load it takes the view model from DataContext and
 * attaches drag-and-drop handlers to the add border. Dropped files are filtered by extension
 * against OperateHelper.VideoFormats. The first match is imported into the view model; otherwise
 * an info message is shown. Hovering over the text border shows the copy button, and leaving it
 * hides the button.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Shapes;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// AiVoiceToTextView.xaml 的交互逻辑
    /// </summary>
    public partial class AiVoiceToTextView : UserControl
    {
        private AiVoiceToTextViewModel vm;
        public AiVoiceToTextView()
        {
            InitializeComponent();
            this.Loaded += AiVoiceToTextView_Loaded;
        }

        private void AiVoiceToTextView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as AiVoiceToTextViewModel;
            // The handlers are attached here rather than in the constructor, alongside reading the
            // view model.
            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
        }

        private void partTextBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            btnCopy.Visibility = Visibility.Visible;
        }

        private void partTextBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            btnCopy.Visibility = Visibility.Collapsed;
        }

        private void Flie_DragEnter(object sender, DragEventArgs e)
        {
            // Only a file list gets the Copy effect, which tells the drag source the drop is
            // accepted.
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                e.Effects = DragDropEffects.Copy;
            }
            else
            {
                e.Effects = DragDropEffects.None;
            }
            e.Handled = true;
        }

        private void Flie_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
            // GetData gives null when no file list is present. The ?? turns that into an empty
            // list, which then leads to the format message.
            var draggedFiles = ((string[])e.Data.GetData(DataFormats.FileDrop) ?? new string[0]).ToList();
            // Extensions are lowercased before the lookup, so "Clip.MP4" is matched as ".mp4".
            List<string> validPaths = draggedFiles.ToList().Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }

        private void OnFileDrop(List<string> validPaths)
        {
            // Only the first valid path is imported: dropping a.mp4 and b.mp4 imports a.mp4. A
            // null view model also leads to the format message.
            if (validPaths.Count > 0 && vm != null)
            {
                vm.ImportFile(validPaths[0]);
            }
            else
            {
                MessageDialogHelper.ShowInfo(Localization.Localization.Get("FileFormatNon"));
            }
        }


    }
}
