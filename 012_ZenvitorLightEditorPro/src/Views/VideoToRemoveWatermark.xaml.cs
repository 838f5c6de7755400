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
            Loaded += (s, e) =>
            {
                vm = DataContext as VideoToRemoveWatermarkViewModel;
                if (vm != null) vm.HostControl = this;
                partAddBorder.Drop += PartAddBorder_Drop;
            };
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
            if (vm != null && vm.LimitExport())
                vm.ExportCommand?.Execute(null);
        }
    }
}
