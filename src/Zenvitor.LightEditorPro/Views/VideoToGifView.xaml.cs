using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// The video-to-GIF tool: a dropped or chosen video, the range and size of the GIF, and its
    /// export (behind the VIP export limit).
    /// </summary>
    public partial class VideoToGifView : UserControl
    {
        private VideoToGifViewModel vm;

        public VideoToGifView()
        {
            InitializeComponent();
            Loaded += (s, e) =>
            {
                vm = DataContext as VideoToGifViewModel;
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
