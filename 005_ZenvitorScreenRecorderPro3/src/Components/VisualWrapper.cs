using System.Windows;
using System.Windows.Markup;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Components
{
    /// <summary>An element that lays out one Visual (a HostVisual of another thread's tree).</summary>
    [ContentProperty("Child")]
    public class VisualWrapper : FrameworkElement
    {
        private Visual child;

        public Visual Child
        {
            get { return child; }
            set
            {
                if (child != null)
                    RemoveVisualChild(child);
                child = value;
                if (child != null)
                    AddVisualChild(child);
            }
        }

        protected override Visual GetVisualChild(int index)
        {
            return index == 0 && child != null ? child : base.GetVisualChild(index);
        }

        protected override int VisualChildrenCount
        {
            get { return child == null ? 0 : 1; }
        }
    }
}
