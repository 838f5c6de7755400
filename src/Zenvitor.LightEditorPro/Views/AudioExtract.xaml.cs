/*
 * Code-behind for the audio extraction view. On load it takes its AudioExtractViewModel from the
 * DataContext and wires drag-and-drop on partAddBorder. Dropped files and export clicks are then
 * handed to the view model. Dropped paths are filtered by extension before import, and export
 * first pauses any playback and checks the view model's export limit.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using GalaSoft.MvvmLight.Messaging;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Shapes;
using WPS = Zenvitor.WPS;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// AudioExtract.xaml 的交互逻辑
    /// </summary>
    public partial class AudioExtract : UserControl
    {
        private AudioExtractViewModel vm;
        public AudioExtract()
        {
            InitializeComponent();
            Loaded += AudioExtract_Loaded;
        }

        private void AudioExtract_Loaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as AudioExtractViewModel;
            // The drop handlers are attached in Loaded, after vm is set, so a drop can reach the
            // view model.
            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
        }

        private async void btnExport_Click(object sender, RoutedEventArgs e)
        {
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "export");

            // Playback is paused before exporting. If LimitExport then allows it, ShowLuka decides
            // between flagging the view model to choose an export file and running ExportCommand
            // directly.
            if (vm.PlayerVM?.PlayerServer?.Playing == true)
                vm.PlayerVM?.Pause();
            if (vm.LimitExport())
            {
                if (App.ShowLuka)
                {
                    vm.IsChoosingExportFile = true;
                }
                else
                vm.ExportCommand?.Execute(null);
            }
        }

        #region 文件拖拽

        /// <summary>
        /// 文件拖入窗口
        /// </summary>
        private void Flie_DragEnter(object sender, DragEventArgs e)
        {
            // Shows the copy cursor only when files are being dragged; any other data gets None.
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
                e.Effects = DragDropEffects.Copy;
            else
                e.Effects = DragDropEffects.None;
            e.Handled = true;
        }

        /// <summary>
        /// 文件拖拽到窗口中
        /// </summary>
        private void Flie_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;

            var paths = (string[])e.Data.GetData(DataFormats.FileDrop);
            // A null drop gives an empty list. Otherwise a path is kept when its lowercased
            // extension is in OperateHelper.VideoFormats, so clip.MP4 is tested as .mp4.
            var validPaths = (paths ?? new string[0]).ToList().Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();

            OnFileDrop(validPaths);
        }

        private void OnFileDrop(List<string> validPaths)
        {
            // Only the first valid path is imported; an empty list goes to ImportFileFormatFail
            // instead.
            if (validPaths.Count > 0 && vm != null)
            {
                vm.ImportFile(validPaths[0]);
            }
            else
            {
                vm.ImportFileFormatFail();
            }
        }
        #endregion
    }
}
