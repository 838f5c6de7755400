/*
 * A Grid with a transparent background that looks up and stores its nearest ListBox ancestor once
 * it has loaded.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Zenvitor.LightEditorPro.Infrastructure.Extension;

namespace Zenvitor.LightEditorPro.Adorners
{
    internal class TrackMoveThumb : Grid
    {
        #region 构造函数
        public TrackMoveThumb()
        {
            // A transparent brush, unlike a null one, makes WPF hit-test the whole grid area for
            // mouse input.
            Background = Brushes.Transparent;
            Loaded += TrackMoveThumb_Loaded;
        }
        #endregion
        #region 字幕容器
        private ListBox List { get; set; }
        #endregion
        private void TrackMoveThumb_Loaded(object sender, RoutedEventArgs e)
        {
            // Done on Loaded because visual ancestors are only reachable once the element is in
            // the tree.
            List = this.FindVisualAncestorByType<ListBox>();
        }
    }
}
