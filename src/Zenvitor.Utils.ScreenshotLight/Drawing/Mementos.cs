using System;
using System.Collections.Generic;
using System.Drawing;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>Undoes the adding of an element; its reverse adds it again.</summary>
    internal class AddElementMemento : IMemento
    {
        private Surface surface;
        private IDrawableContainer element;

        public AddElementMemento(Surface surface, IDrawableContainer element)
        {
            this.surface = surface;
            this.element = element;
        }

        public IMemento Restore()
        {
            surface.RemoveElement(element, false);
            return new DeleteElementMemento(surface, element);
        }

        public bool Merge(IMemento other)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>Undoes the removal of an element.</summary>
    internal class DeleteElementMemento : IMemento
    {
        private Surface surface;
        private IDrawableContainer element;

        public DeleteElementMemento(Surface surface, IDrawableContainer element)
        {
            this.surface = surface;
            this.element = element;
        }

        public IMemento Restore()
        {
            surface.AddElement(element, false);
            return new AddElementMemento(surface, element);
        }

        public bool Merge(IMemento other)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>Puts moved elements back where they were.</summary>
    internal class DrawableContainerBoundsChangeMemento : IMemento
    {
        private readonly List<DrawableContainer> elements = new List<DrawableContainer>();
        private readonly List<Rectangle> bounds = new List<Rectangle>();

        public DrawableContainerBoundsChangeMemento(IEnumerable<IDrawableContainer> list)
        {
            foreach (IDrawableContainer dc in list)
            {
                DrawableContainer element = dc as DrawableContainer;
                if (element != null)
                {
                    elements.Add(element);
                    bounds.Add(new Rectangle(element.Left, element.Top, element.Width, element.Height));
                }
            }
        }

        public IMemento Restore()
        {
            var reverse = new DrawableContainerBoundsChangeMemento(elements.ToArray());
            for (int i = 0; i < elements.Count; i++)
            {
                elements[i].MoveBy(bounds[i].X - elements[i].Left, bounds[i].Y - elements[i].Top);
            }
            return reverse;
        }

        public bool Merge(IMemento other)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>The capture surface's whole screenshot before a flatten or clean.</summary>
    internal class SurfaceWholeImageChangeMemento : IMemento
    {
        private CaptureSurface surface;
        private Image image;

        public SurfaceWholeImageChangeMemento(CaptureSurface surface)
        {
            this.surface = surface;
            image = surface.WholeImage;
        }

        public IMemento Restore()
        {
            var reverse = new SurfaceWholeImageChangeMemento(surface);
            surface.WholeImage = image;
            surface.Invalidate();
            return reverse;
        }

        public bool Merge(IMemento other)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>The pin surface's paint buffer before a flatten.</summary>
    internal class SurfaceWholeBufferImageChangeMemento : IMemento
    {
        private PinSurface surface;
        private Image image;

        public SurfaceWholeBufferImageChangeMemento(PinSurface surface)
        {
            this.surface = surface;
            image = surface.WholeBufferImage;
        }

        public IMemento Restore()
        {
            var reverse = new SurfaceWholeBufferImageChangeMemento(surface);
            surface.WholeBufferImage = image;
            surface.Invalidate();
            return reverse;
        }

        public bool Merge(IMemento other)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>The displayed image and its rectangle before a crop; offset is how far the
    /// elements must be moved back.</summary>
    internal class SurfaceImageChangeMemento : IMemento
    {
        private Surface surface;
        private Image image;
        private Point offset;
        private Rectangle imageRect;

        public SurfaceImageChangeMemento(Surface surface, Point offset)
        {
            this.surface = surface;
            this.offset = offset;
            image = surface.Image;
            imageRect = surface.ImageRectangle;
        }

        public IMemento Restore()
        {
            var reverse = new SurfaceImageChangeMemento(surface, new Point(-offset.X, -offset.Y));
            surface.UndoImageChange(image, offset, imageRect);
            return reverse;
        }

        public bool Merge(IMemento other)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }
}
