/*
 * Pairs a GDI+ font with a WPF color for watermark text, with no logic of its own.
 */
using System.Drawing;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro
{
    class WaterMarkFonts
    {
        public Font ChosenFont { get; set; }
        public System.Windows.Media.Color TextColor { get; set; }
    }
}
