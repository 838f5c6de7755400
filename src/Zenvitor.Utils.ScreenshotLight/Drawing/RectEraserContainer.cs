/*
 * Restores a rectangle of the parent's OriginalImage by filling the container's bounds with a
 * texture brush made from it. The container cannot be moved, copied, rotated or clicked, and it
 * clears its own selection on mouse-up so its grippers disappear once the area is drawn.
 */
using System.Drawing;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
	internal class RectEraserContainer : DrawableContainer
	{
	    public RectEraserContainer(Surface parent) : base(parent)
		{
            this.HideSelectionBorder = true;
            this.CanMove = false;
            this.CanDrawOutsideCanvas = false;
            this.CanCopy = false;
            this.CanRotate = false;
		}
		
		public override void Draw(Graphics graphics, Bitmap bmp, Zenvitor.Utils.Imaging.RenderMode rm)
		{
            var rect = Zenvitor.Utils.Imaging.GuiRectangle.GetGuiRectangle(Left, Top, Width, Height);
            using (Brush brush = new TextureBrush(parent.OriginalImage))
            {
                graphics.FillRectangle(brush, rect);
            }
        }
		
		public override bool ClickableAt(int x, int y)
		{
			return false;
		}

        public override void HandleMouseUp(int mouseX, int mouseY)
        {
            base.HandleMouseUp(mouseX, mouseY);
            this.Selected = false;
        }
	}
}
