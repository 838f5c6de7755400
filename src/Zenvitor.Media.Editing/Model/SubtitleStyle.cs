/*
 * Describes one subtitle preset: font, size, fill colour, preview data, a name with a sort Order,
 * and optional background, shadow and two stroke layers. It holds data only and has no logic of
 * its own.
 */
namespace Zenvitor.Media.Editing.Model
{
    using System.Windows.Media;

    public class SubtitleStyle : NotifyModelBase
    {
        /// <summary>
        /// The defaults are Arial at size 48 with a transparent fill colour.
        /// </summary>
        public string FontFamily { get; set; } = "Arial";

        public double FontSize { get; set; } = 48;

        public Color SolidColor { get; set; } = Colors.Transparent;


        public string Thumbnail { get; set; } = "";

        public string Name { get; set; } = "";
        public int Order { get; set; }

        /// <summary>
        /// 图片源
        /// </summary>
        public ImageSource PicSource { get; set; } = null;


        public BackgroundDataStyle BackgroundStyle { get; set; } = null;

        /// <summary>
        /// 阴影样式
        /// </summary>
        public ShadowDataStyle ShadowStyle { get; set; } = null;

        /// <summary>
        /// 描边样式
        /// </summary>
        public StrokeDataStyle StrokeStyle { get; set; } = null;

        /// <summary>
        /// 还显示内边
        /// </summary>
        public StrokeDataStyle SecondStrokeStyle { get; set; } = null;
    }
}
