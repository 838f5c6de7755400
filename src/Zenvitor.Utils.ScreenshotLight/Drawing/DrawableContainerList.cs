using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    /// <summary>
    /// The elements of a surface (or its selection), in drawing order: the last one is on top.
    /// </summary>
    [Serializable]
    internal class DrawableContainerList : List<IDrawableContainer>
    {
        [NonSerialized]
        private Surface parent;

        public DrawableContainerList()
        {
        }

        public DrawableContainerList(Surface parent)
        {
            this.parent = parent;
        }

        public EditStatus Status
        {
            set
            {
                foreach (IDrawableContainer dc in this)
                {
                    dc.Status = value;
                }
            }
        }

        /// <summary>Draws the elements that reach into clipRectangle.</summary>
        public void Draw(Graphics graphics, Bitmap bmp, RenderMode renderMode, Rectangle clipRectangle)
        {
            foreach (IDrawableContainer dc in ToArray())
            {
                if (dc.DrawingBounds.IntersectsWith(clipRectangle))
                {
                    dc.DrawContent(graphics, bmp, renderMode, clipRectangle);
                }
            }
        }

        /// <summary>The topmost element clickable at the point, or null.</summary>
        public IDrawableContainer ClickableElementAt(int x, int y)
        {
            for (int i = Count - 1; i >= 0; i--)
            {
                if (this[i].ClickableAt(x, y))
                {
                    return this[i];
                }
            }
            return null;
        }

        public bool HasIntersectingFilters(Rectangle clipRectangle)
        {
            return Exists(dc => dc.HasFilters && dc.DrawingBounds.IntersectsWith(clipRectangle));
        }

        public void MoveBy(int dx, int dy)
        {
            foreach (IDrawableContainer dc in this)
            {
                dc.MoveBy(dx, dy);
            }
        }

        /// <summary>True when an element moved one of its special points instead.</summary>
        public bool MoveOnSpecialPoint(Point pt)
        {
            bool moved = false;
            foreach (IDrawableContainer dc in this)
            {
                moved |= dc.MoveOnSpecialPoint(pt);
            }
            return moved;
        }

        /// <summary>Records the bounds of all elements as one undo step.</summary>
        public void MakeBoundsChangeUndoable(bool allowMerge)
        {
            if (parent != null && Count > 0)
            {
                parent.MakeUndoable(new DrawableContainerBoundsChangeMemento(this), allowMerge);
            }
        }

        public void OnMouseDown(MouseEventArgs e)
        {
            foreach (IDrawableContainer dc in ToArray())
            {
                dc.OnMouseDown(e);
            }
        }

        public void OnMouseUp(MouseEventArgs e)
        {
            foreach (IDrawableContainer dc in ToArray())
            {
                dc.OnMouseUp(e);
            }
        }
    }
}
