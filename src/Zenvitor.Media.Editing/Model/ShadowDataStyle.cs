/*
 * Holds the drop-shadow settings of an item (visibility, colour, opacity, angle, distance and
 * blur) and copies them from another instance in one call. Its properties are plain
 * auto-properties and do not go through the base class's Set helper.
 */
namespace Zenvitor.Media.Editing.Model
{
    using System.Windows.Media;

    public class ShadowDataStyle : NotifyModelBase
    {
        /// <summary>
        ///   显示阴影
        /// </summary>
        public bool ShowShadow { get; set; } = false;

        /// <summary>
        ///   阴影颜色
        /// </summary>
        public SolidColorBrush ShadowColor { get; set; } = Brushes.Black;

        /// <summary>
        ///   阴影不透明度
        /// </summary>
        public double ShadowOpacity { get; set; } = 1.0;

        /// <summary>
        ///   阴影角度
        /// </summary>
        public double ShadowAngle { get; set; } = 45;

        /// <summary>
        ///   阴影间距
        /// </summary>
        public double ShadowDistance { get; set; } = 0;

        /// <summary>
        ///   阴影模糊
        /// </summary>
        public double ShadowFuzzy { get; set; } = 0;

        /// <summary>
        /// Copies every shadow setting from shadowStyle. The brush is assigned by reference, so
        /// both instances then hold the same SolidColorBrush object.
        /// </summary>
        public void SetPropertyValue(ShadowDataStyle shadowStyle)
        {
            // A null source only switches the shadow off; colour, opacity, angle, distance and
            // blur keep their previous values.
            if (shadowStyle == null)
            {
                this.ShowShadow = false;
                return;
            }

            this.ShowShadow = shadowStyle.ShowShadow;
            this.ShadowDistance = shadowStyle.ShadowDistance;
            this.ShadowColor = shadowStyle.ShadowColor;
            this.ShadowOpacity = shadowStyle.ShadowOpacity;
            this.ShadowFuzzy = shadowStyle.ShadowFuzzy;
            this.ShadowAngle = shadowStyle.ShadowAngle;
        }
    }
}
