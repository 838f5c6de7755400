/*
 * A freehand stroke that cannot be moved, copied or rotated, and that the parent flattens into the
 * image once the mouse is released.
 */
namespace  Zenvitor.Utils.ScreenshotLight.Drawing {
	internal class FlattenBrushContainer : FreehandContainer {
		public FlattenBrushContainer(Surface parent) : base(parent) {
			AutoFlatten = true;
			CanCopy = false;
			CanRotate = false;
			CanMove = false;
		}
		
		public override void HandleMouseUp(int mouseX, int mouseY)
		{
			base.HandleMouseUp(mouseX, mouseY);
			parent.FlattenElement(this);
		}

		public override bool ClickableAt(int x, int y)
		{
			// The stroke is never offered for selection.
			return false;
		}
	}
}
