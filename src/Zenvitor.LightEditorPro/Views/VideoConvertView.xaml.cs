/*
 * Code-behind for the convert view. On Loaded it takes its VideoConvertViewModel from DataContext
 * and wires drag and drop on the add area and the player. Only the first dropped path with a
 * listed video extension is imported; if there is none, a format failure is reported. Export
 * pauses playback and then decides whether cloud export is available. It does this from the source
 * item type or the chosen output extension, before going through the same LimitExport and
 * App.ShowLuka steps as the other tool views.
 */
using Zenvitor.LightEditorPro.ViewModels;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using System.Linq;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Controls;
using Microsoft.WindowsAPICodePack.Dialogs;
using System.Windows.Interactivity;
using Microsoft.Win32;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// VideoConvertView.xaml 的交互逻辑
    /// </summary>
    public partial class VideoConvertView : UserControl
    {
        private VideoConvertViewModel vm;
        public VideoConvertView()
        {
            InitializeComponent();
            this.Loaded += VideoConvertView_Loaded;
        }

        private void VideoConvertView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as VideoConvertViewModel;
            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
            partPlayer.DragEnter += Flie_DragEnter;
            partPlayer.Drop += Flie_Drop;
        }

        /// <summary>
        /// 文件拖到区域
        /// </summary>
        private void Flie_DragEnter(object sender, DragEventArgs e)
        {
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

        /// <summary>
        /// 文件拖进区域
        /// </summary>
        private void Flie_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
            var files = (string[])e.Data.GetData(DataFormats.FileDrop);
            // Extensions are lowercased before the lookup in OperateHelper.VideoFormats.
            var validPaths = (files ?? new string[0]).ToList().Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }

        private void OnFileDrop(List<string> validPaths)
        {
            // Only the first valid path is imported. An empty list goes to ImportFileFormatFail.
            if (validPaths.Count > 0 && vm != null)
            {
                vm.ImportFile(validPaths.First());
            }
            else
            {
                vm.ImportFileFormatFail();
            }
        }

        private async void btnExport_Click(object sender, RoutedEventArgs e)
        {
            //WPS
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "export");

            if ((vm.PlayerVM?.PlayerServer?.Playing) == true) vm.PlayerVM?.Pause();
            // extension is null when vm or CurrentFormatResolution is null. Otherwise it is
            // lowercased, so "FLAC" is compared as "flac".
            var extension = vm?.CurrentFormatResolution?.Extension.ToLower();
            var elements = new List<string>() { "aac", "mp3","flac","m4a" };
            // Cloud export is enabled for a VideoItem source, or when the output extension is one
            // of the four audio entries; for example, an "M4A" resolution lowercases to "m4a" and
            // matches. This is recomputed on every export click.
            btnExportCloud.IsEnabled = vm.SourceItem is Media.Editing.Model.VideoItem ||
                                       elements.Contains(extension);
            if (vm.LimitExport())
            {
                if (App.ShowLuka)
                {
                    vm.IsChoosingExportFile = true;
                }
                else
                { vm.ExportCommand?.Execute(null); }
            }
        }
    }
}
