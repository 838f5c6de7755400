using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Components
{
    /// <summary>
    /// Shows a visual tree built on another thread inside a HostVisual of the UI thread, so the
    /// camera frames and audio meters draw without waiting for the UI thread.
    /// </summary>
    public class VisualTargetPresentationSource : PresentationSource
    {
        private readonly VisualTarget visualTarget;
        private bool isDisposed;

        public VisualTargetPresentationSource(HostVisual hostVisual)
        {
            visualTarget = new VisualTarget(hostVisual);
            AddSource();
        }

        public override Visual RootVisual
        {
            get { return visualTarget.RootVisual; }
            set
            {
                Visual oldRoot = visualTarget.RootVisual;
                visualTarget.RootVisual = value;
                RootChanged(oldRoot, value);
                if (value is UIElement rootElement)
                {
                    rootElement.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
                    rootElement.Arrange(new Rect(rootElement.DesiredSize));
                }
            }
        }

        public override bool IsDisposed
        {
            get { return isDisposed; }
        }

        protected override CompositionTarget GetCompositionTargetCore()
        {
            return visualTarget;
        }

        public void Dispose()
        {
            if (isDisposed)
                return;
            RemoveSource();
            visualTarget.Dispose();
            isDisposed = true;
        }
    }
}
