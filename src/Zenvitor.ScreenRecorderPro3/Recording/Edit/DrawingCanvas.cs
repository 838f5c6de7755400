/*
 * Hosts DrawingVisual objects directly in a WPF panel, keeping its own list that WPF reads through
 * VisualChildrenCount and GetVisualChild. AddVisual and DeleteVisual keep that list and the visual
 * and logical trees in step, and GetVisual maps a point back to the DrawingVisual drawn there.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    class DrawingCanvas : Panel
    {
        protected override Visual GetVisualChild(int index)
        {
            // The index is the position in visuals, so an index outside 0..Count-1 throws rather
            // than returning null.
            return this.visuals[index];
        }

        protected override int VisualChildrenCount
        {
            get
            {
                return this.visuals.Count;
            }
        }

        /// <summary>
        /// The list order is the child order WPF renders in, so a visual added later is drawn over
        /// earlier ones.
        /// </summary>
        List<Visual> visuals = new List<Visual>();

        #region Canvas Functions
        public void AddVisual(Visual visual)
        {
            // Both the list and the tree registrations are needed: without AddVisualChild the
            // visual is neither rendered nor hit-tested.
            this.visuals.Add(visual);
            this.AddVisualChild(visual);
            this.AddLogicalChild(visual);
        }

        public void DeleteVisual(Visual visual)
        {
            this.visuals.Remove(visual);
            this.RemoveVisualChild(visual);
            this.RemoveLogicalChild(visual);
        }

        public DrawingVisual GetVisual(Point point)
        {
            // HitTest reports the topmost visual under the point, or null when nothing is hit.
            HitTestResult hitResult = VisualTreeHelper.HitTest(this, point);
            if (hitResult == null)
            {
                return null;
            }
            // Returns null when the topmost hit is some other kind of Visual rather than a
            // DrawingVisual.
            return hitResult.VisualHit as DrawingVisual;
        }

        protected override void OnRender(DrawingContext dc)
        {
            base.OnRender(dc);
        }
        #endregion
    }
}
