/*
 * Code-behind for the compress view. On Loaded it takes its VideoCompressViewModel from
 * DataContext and lets the add area and the player accept dropped files. The first dropped file
 * with a listed video extension is imported; if there is none, the view model reports a format
 * failure. Export pauses playback, then either starts export-file selection or runs ExportCommand
 * when LimitExport allows it. Quality radio buttons send their Tag, converted to an integer, to
 * QualitySelectCommand.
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
using Newtonsoft.Json;
using Microsoft.WindowsAPICodePack.Dialogs;
using System.Windows.Interactivity;
using Microsoft.Win32;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// VideoCompressView.xaml 的交互逻辑
    /// </summary>
    public partial class VideoCompressView : UserControl
    {
        private VideoCompressViewModel vm;
        public VideoCompressView()
        {
            this.InitializeComponent();
            this.Loaded += VideoCompressView_Loaded;
        }

        private void VideoCompressView_Loaded(object sender, RoutedEventArgs e)
        {
            // vm stays null until this runs, or if DataContext holds another type.
            vm = this.DataContext as VideoCompressViewModel;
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
            // Lowercasing lets "A.MOV" match as "a.mov" would. Paths whose extension is not in
            // OperateHelper.VideoFormats are dropped.
            var validPaths = (files ?? new string[0]).ToList().Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }



        /// <summary>
        /// Only the first valid path is imported. With none valid, ImportFileFormatFail is called.
        /// </summary>
        private void OnFileDrop(List<string> validPaths)
        {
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
            // A null player or server counts as not playing, so Pause is called only during
            // playback.
            if ((vm.PlayerVM?.PlayerServer?.Playing) == true) vm.PlayerVM?.Pause();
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

        /// <summary>
        /// Reads the view model from the clicked button's own DataContext rather than from vm.
        /// Convert.ToInt32 turns a Tag such as the string "2" into 2.
        /// </summary>
        private void RadioButtonEx_Click(object sender, RoutedEventArgs e)
        {
            ((sender as RadioButton).DataContext as VideoCompressViewModel).QualitySelectCommand?.Execute(Convert.ToInt32((sender as RadioButton).Tag));
        }
    }
}
