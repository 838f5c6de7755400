/*
 * Holds one outline setting (on/off, brush, thickness and opacity) and can copy all four from
 * another instance. Each property is written through the base class's Set helper under its own
 * name.
 */
namespace Zenvitor.Media.Editing.Model
{
    using System.Windows.Media;

    public class StrokeDataStyle : NotifyModelBase
    {
        /// <summary>
        /// 显示描边
        /// </summary>
        private bool showStroke = false;
        /// <summary>
        /// 是否显示描边
        /// </summary>
        public bool ShowStroke { get => this.showStroke; set => this.Set("ShowStroke", ref this.showStroke, value); }

        /// <summary>
        /// 描边颜色
        /// </summary>
        private SolidColorBrush stroke = Brushes.Black;
        public SolidColorBrush Stroke { get => this.stroke; set => this.Set("Stroke", ref this.stroke, value); }

        /// <summary>
        /// The defaults are a black brush, a thickness of 2 and an opacity of 1.
        /// </summary>
        private double strokeThickness = 2;
        public double StrokeThickness { get => this.strokeThickness; set => this.Set("StrokeThickness", ref this.strokeThickness, value); }

        private double strokeOpacity = 1;
        public double StrokeOpacity { get => this.strokeOpacity; set => this.Set("StrokeOpacity", ref this.strokeOpacity, value); }

        /// <summary>
        /// Copies the four settings from strokeStyle. The Stroke brush is shared by reference, not
        /// cloned.
        /// </summary>
        public void SetPropertyValue(StrokeDataStyle strokeStyle)
        {
            // With a null source only ShowStroke becomes false, so the thickness, brush and
            // opacity stay as they were.
            if (strokeStyle == null)
            {
                this.ShowStroke = false;
                return;
            }

            this.ShowStroke = strokeStyle.ShowStroke;
            this.StrokeThickness = strokeStyle.StrokeThickness;
            this.Stroke = strokeStyle.Stroke;
            this.StrokeOpacity = strokeStyle.StrokeOpacity;
        }
    }
}
