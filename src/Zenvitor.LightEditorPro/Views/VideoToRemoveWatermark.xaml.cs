using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// The watermark-removal tool: the video in HostPlayer with the mosaic rectangles drawn over
    /// it (WaterMarkControl), and the export (behind the VIP export limit).
    /// </summary>
    public partial class VideoToRemoveWatermark : UserControl
    {
        private VideoToRemoveWatermarkViewModel vm;

        public VideoToRemoveWatermark()
        {
            InitializeComponent();
            // Joined as soon as the tool is its context, since its import may come before Loaded.
            DataContextChanged += (s, e) =>
            {
                vm = e.NewValue as VideoToRemoveWatermarkViewModel;
                if (vm == null) return;
                vm.HostControl = this;
                vm.SetDefault = SetDefault;
                vm.SetMosaicPara = SetMosaicPara;
            };
            SizeChanged += (s, e) => vm?.SetZoomRatio();
            partAddBorder.Drop += PartAddBorder_Drop;
        }

        /// <summary>Back to one rectangle, at the view model's starting place.</summary>
        private void SetDefault()
        {
            markCanvas.Children.Clear();
            AddMark();
        }

        /// <summary>The rectangles drawn (source pixels) go to the clip, whose export and preview mosaic them.</summary>
        private void SetMosaicPara()
        {
            vm.SourceItem.MosaicRects = markCanvas.Children.OfType<WaterMarkControl>().Select(mark => mark.CropRect).ToList();
        }

        private void AddMark()
        {
            var mark = new WaterMarkControl();
            mark.SetBinding(WaterMarkControl.ContainerSizeProperty, "SourceSize");
            mark.SetBinding(WaterMarkControl.ScalingRatioProperty, "ScalingRatio");
            mark.CloseWaterMark += (s, e) => markCanvas.Children.Remove(mark);
            markCanvas.Children.Add(mark);
            mark.SetBound(vm.InitCropRect);
        }

        private void btnAddMark_Click(object sender, RoutedEventArgs e)
        {
            AddMark();
        }

        private void PartAddBorder_Drop(object sender, DragEventArgs e)
        {
            if (vm == null || !e.Data.GetDataPresent(DataFormats.FileDrop)) return;
            var path = ((string[])e.Data.GetData(DataFormats.FileDrop)).FirstOrDefault(p => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(p).ToLower()));
            if (path == null) vm.ImportFileFormatFail();
            else vm.ImportFile(path);
        }

        private void btnExport_Click(object sender, RoutedEventArgs e)
        {
            vm?.PlayerVM?.Pause();
            if (vm == null || !vm.LimitExport()) return;
            // As in the other tools: with App.ShowLuka the user first picks the local or the cloud export.
            if (App.ShowLuka) vm.IsChoosingExportFile = true;
            else vm.ExportCommand?.Execute(null);
        }
    }
}
