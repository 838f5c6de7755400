using System;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight.Controls
{
    /// <summary>
    /// Base of the quick edit toolbars: the surface they drive, the tool changes and undo they
    /// send it, and the events they raise to the window hosting them.
    /// </summary>
    internal class QuickEditTool : UserControl
    {
        public enum EventType { AnyControlMouseUp, AdvencedEdit, Finished }

        private QuickEditableSurface surf;
        private bool inverse;

        public event EventHandler AnyControlMouseUp = delegate { };
        public event EventHandler AdvancedEdit = delegate { };
        public event EventHandler Finished = delegate { };

        public QuickEditableSurface Surf
        {
            get { return surf; }
            set
            {
                if (surf != value)
                {
                    QuickEditableSurface old = surf;
                    surf = value;
                    OnSurfaceChanged(old, surf);
                }
            }
        }

        /// <summary>True when the toolbar sits above the canvas, so its settings row opens upwards.</summary>
        public bool Inverse
        {
            get { return inverse; }
            set
            {
                if (inverse != value)
                {
                    inverse = value;
                    OnInverseChanged();
                }
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            BindAndControlMouseUpEvent();
        }

        protected virtual void OnSurfaceChanged(Surface oldSurf, Surface curSurf)
        {
        }

        protected virtual void OnInverseChanged()
        {
        }

        protected virtual void BindAndControlMouseUpEvent()
        {
        }

        protected void ChangeSurfaceDrawingMode(DrawingModes mode)
        {
            if (Surf != null)
            {
                Surf.DrawingMode = mode;
                Surf.Focus();
            }
        }

        protected void UnDoSurface()
        {
            Surf?.Undo();
        }

        protected void RaiseEvent(EventType type)
        {
            switch (type)
            {
                case EventType.AnyControlMouseUp:
                    AnyControlMouseUp(this, EventArgs.Empty);
                    break;
                case EventType.AdvencedEdit:
                    AdvancedEdit(this, EventArgs.Empty);
                    break;
                case EventType.Finished:
                    Finished(this, EventArgs.Empty);
                    break;
            }
        }
    }
}
