/*
 * Code-behind for the clip view. On Loaded it takes its VideoClipViewModel from DataContext, gives
 * it a reference to this control, and keeps the view model's zoom ratio matched to the control's
 * size. Crop sizes flow both ways. Typed values go to SetCropValue on Enter or focus loss, and the
 * view model's property changes write back into the boxes and cap them at the source's size.
 * Dropped video files are filtered by extension before import. Export pauses playback, then, if
 * LimitExport allows it, opens export-file selection or runs ExportCommand.
 */
using Zenvitor.LightEditorPro.ViewModels;
using RecCloud.CustomControl;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Controls;
using System.IO;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// VideoClipView.xaml 的交互逻辑
    /// </summary>
    public partial class VideoClipView : UserControl
    {
        /// <summary>
        /// Set only in the Loaded handler from DataContext. It stays null before loading or when
        /// DataContext is another type, and the handlers that check it then do nothing.
        /// </summary>
        private VideoClipViewModel vm;

        public VideoClipView()
        {
            this.InitializeComponent();
            this.Loaded += VideoClipView_Loaded;
            this.SizeChanged += VideoClipView_SizeChanged;
        }
        /// <summary>
        /// Resizes before Loaded are ignored. After that, each size change asks the view model to
        /// recompute its zoom ratio.
        /// </summary>
        private void VideoClipView_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (vm != null)
            {
                vm.SetZoomRatio();
            }
        }
        private void VideoClipView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as VideoClipViewModel;
            if (vm != null)
            {
                vm.HostControl = this;
                vm.SetZoomRatio();
                this.vm.PropertyChanged += Vm_PropertyChanged;
            }
            // The empty add area and the player share the same drag and drop handlers.
            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
            partPlayer.DragEnter += Flie_DragEnter;
            partPlayer.Drop += Flie_Drop;
        }


        /// <summary>
        /// Copies view model values into the crop boxes and ignores other property names. A
        /// 1920×1080 source sets the width box's MaxValue to 1920 and the height box's to 1080. A
        /// null SourceItem keeps the previous limits.
        /// </summary>
        void Vm_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "CropWidth":
                    this.txtCropWidth.Text = vm.CropWidth.ToString();
                    break;
                case "CropHeight":
                    this.txtCropHeight.Text = vm.CropHeight.ToString();
                    break;

                case "SourceItem":
                    if (vm.SourceItem != null)
                    {
                        txtCropWidth.MaxValue = vm.SourceItem.DescriptionBase.Width;
                        txtCropHeight.MaxValue = vm.SourceItem.DescriptionBase.Height;
                    }
                    break;
                default:
                    break;
            }
        }

        private void CropInputLostFocus(object sender, RoutedEventArgs e)
        {
            TextBox txtBox = sender as TextBox;
            if (txtBox != null)
            {
                double val;
                // Text that does not parse never reaches the view model. Values below 1 are raised
                // to 1, so 0.5 or -3 is sent as 1.
                if (!double.TryParse(txtBox.Text, out val)) return;
                if (val < 1) val = 1;
                // Any box not named txtCropWidth is treated as the height input.
                string vType = txtBox.Name == "txtCropWidth" ? "width" : "height";
                if (vm != null)
                { vm.SetCropValue(vType, val); }
            }
        }
        /// <summary>
        /// Repeats the focus-loss steps only when Return is released, so Enter commits a value
        /// without leaving the box.
        /// </summary>
        private void CropInputKeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                TextBox txtBox = sender as TextBox;
                if (txtBox != null)
                {
                    double val;
                    if (!double.TryParse(txtBox.Text, out val)) return;
                    if (val < 1) val = 1;
                    string vType = txtBox.Name == "txtCropWidth" ? "width" : "height";
                    if (vm != null)
                    { vm.SetCropValue(vType, val); }
                }
            }
        }

        private void btn_Click(object sender, RoutedEventArgs e)
        {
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
            // The extension is lowercased before the OperateHelper.VideoFormats lookup, so
            // "clip.MP4" matches the same way as "clip.mp4". A drop with no file list yields an
            // empty list.
            var validPaths = (files ?? new string[0]).ToList().Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }



        /// <summary>
        /// Only the first valid path is imported, so dropping three videos loads one. An empty list
        /// leads to ImportFileFormatFail.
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
            WpsBehaviorHelper.VideotoolsPageButton("click","main","export");

            // Playback is paused before export starts. A missing player or server counts as not
            // playing.
            if ((vm.PlayerVM?.PlayerServer?.Playing) == true) vm.PlayerVM?.Pause();
            // When LimitExport returns false, nothing follows the pause. Otherwise, with
            // App.ShowLuka set, IsChoosingExportFile is raised instead of running ExportCommand at
            // once.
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
