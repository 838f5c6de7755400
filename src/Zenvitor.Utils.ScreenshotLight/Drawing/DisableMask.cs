/*
 * Holds shared drawing resources for showing items as disabled. One is an image-attributes object
 * that halves image opacity. The other is a translucent white brush for painting over an area.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    static class DisableMask
    {
        public static readonly ImageAttributes DisabledImgAttr;
        public static readonly Brush DisabledMaskBrush;

        static DisableMask()
        {
            DisabledImgAttr = new ImageAttributes();
            DisabledMaskBrush = new SolidBrush(Color.FromArgb(128, 255, 255, 255));
            // This is an identity colour matrix except that alpha is scaled by 0.5. A pixel with
            // alpha 200 is drawn with alpha 100, while its RGB values are unchanged.
            float[][] matrixItems =
            {
                new float[] {1, 0, 0, 0, 0},
                new float[] {0, 1, 0, 0, 0},
                new float[] {0, 0, 1, 0, 0},
                new float[] {0, 0, 0, 0.5f, 0},
                new float[] {0, 0, 0, 0, 1}
            };


            DisabledImgAttr.SetColorMatrix(new ColorMatrix(matrixItems));
        }
    }
}
