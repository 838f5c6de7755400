/*
 * Sizes each item of a WrapPanel so that a whole number of equal columns fills the available
 * width, with each item's height a fixed fraction of its width. The panel re-measures whenever the
 * ItemsControl that hosts it changes size.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Controls.ToolBox
{
    public class AdapterWrapPanel:WrapPanel
    {
        public AdapterWrapPanel()
        {
        
        }
        public override void EndInit()
        {
            base.EndInit();
            // Subscribing to the owning ItemsControl rather than to the panel makes a resize of
            // the list trigger a new measure pass.
            ItemsControl.GetItemsOwner(this).SizeChanged += Parent_SizeChanged;
        }

        public static readonly DependencyProperty ColumWidthProperty = DependencyProperty.Register("ColumWidth", typeof(double), typeof(AdapterWrapPanel),
      new PropertyMetadata(306.0));

        public static readonly DependencyProperty WidthHeightRateProperty = DependencyProperty.Register("WidthHeightRate", typeof(double), typeof(AdapterWrapPanel),
    new PropertyMetadata(0.796875));

        public double ColumWidth
        {
            get { return (double)GetValue(ColumWidthProperty); }
            set { SetValue(ColumWidthProperty, value); }
        }

        public double WidthHeightRate
        {
            get { return (double)GetValue(WidthHeightRateProperty); }
            set { SetValue(WidthHeightRateProperty, value); }
        }
        private void Parent_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            this.InvalidateMeasure();
        }

        protected override Size MeasureOverride(Size constraint)
        {
            for (int k = 0; k < InternalChildren.Count; k++)
            {
                var item = InternalChildren[k] as ListViewItem;
                // The column count is the width divided by ColumWidth, rounded to the nearest
                // integer and at least 1. Example: width 1000 with 306 gives 3.27, so 3 columns,
                // each 333.33 wide and 333.33 * 0.796875 = 265.63 high.
                var columnCount = Math.Max(1, Convert.ToInt32(constraint.Width / ColumWidth));
                item.Width = constraint.Width / columnCount;
                item.Height = item.Width * WidthHeightRate;
            }
            return base.MeasureOverride(constraint);
        }
    }
}
