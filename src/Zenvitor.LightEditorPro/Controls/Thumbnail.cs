/*
 * Describes one timeline thumbnail: an image at a time tick, placed at tick times zoom rate, 40
 * wide by default.
 */
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls
{
    class Thumbnail
    {
        public long TimeTick { get; set; }

        public ImageSource ImageSource { get; set; }

        public double TimeZoomRate { get; set; }

        public long Left => (int)(TimeTick * TimeZoomRate);

        public long Width { get; set; } = 40;
    }
}
