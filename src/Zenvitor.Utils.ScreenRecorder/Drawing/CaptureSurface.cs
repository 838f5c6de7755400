/*
 * Shows a captured image as a darkened grayscale backdrop with a bright canvas rectangle that can
 * be moved, resized and annotated. wholeImage is the working copy: finished annotations are
 * flattened into it with a whole-image undo step, while Image holds the canvasRect crop of it, and
 * OnPaint re-crops whenever the canvas has moved away from imageRect outside a manual crop. The
 * mouse handlers share mouseStartPos, isMouseDown, drawingElement, mouseDownElement and
 * canvasMoving: a press picks one of sizing dots, a text element, drawing a new element or moving
 * the canvas, moves update that choice, and release ends it. The zoomer and size indicator are
 * overlays painted last in OnPaint.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using log4net;
using Zenvitor.Utils.ScreenRecorder.Imaging;

namespace Zenvitor.Utils.ScreenRecorder.Drawing
{
	public class CaptureSurface : Surface
	{
		private ILog log = LogManager.GetLogger(typeof(CaptureSurface));

		/// <summary>
		/// Unchanged source image; CleanImage restores from it and the zoomer reads it. Dispose
		/// does not release it.
		/// </summary>
		[NonSerialized]
		private Image originalImage;
		/// <summary>
		/// Full-size working image; flattening and CleanImage replace it, and the canvas area of
		/// the screen is painted from it.
		/// </summary>
		[NonSerialized]
		private System.Drawing.Image wholeImage;
		/// <summary>
		/// Grayscale darkened copy painted behind everything in OnPaintBackground, so only the
		/// canvas area shows bright pixels.
		/// </summary>
		[NonSerialized]
		private System.Drawing.Image backgroundImage;

		[NonSerialized] private bool useDrawingMask;
		/// <summary>
		/// Held in client coordinates; OnPaint shifts it to be relative to the cursor before
		/// drawing the zoomer.
		/// </summary>
		[NonSerialized] private Rectangle zoomerRect = Rectangle.Empty;
		[NonSerialized] private bool showZoomer;
		[NonSerialized] private Point currentMousePos = Point.Empty;
		/// <summary>
		/// Canvas location at the start of a drag; UpdateCanvasLocation adds the total mouse offset
		/// to it rather than accumulating per-move steps.
		/// </summary>
		[NonSerialized] private Point canvasStartPos = Point.Empty;
		[NonSerialized] private bool canvasMoving;

		[NonSerialized] private Zoomer zoomer = new Zoomer();
		[NonSerialized] private SizeIndicator sizeIndicator = new SizeIndicator();

		#region Properties
		public Image OriginalImage
		{
			get {return originalImage;}
		}

		public Image WholeImage
		{
			get { return this.wholeImage; }
			// Setting the whole image re-crops Image to the current imageRect through SetImage.
			set
			{
				this.wholeImage = value;
				SetImage(this.imageRect);
			}
		}

		public Image CustomBackgroundImage
		{
			get{return this.backgroundImage;}
		}

		public bool UseDrawingMask
		{
			get { return useDrawingMask; }
			set { useDrawingMask = value; }
		}

		public Brush DrawingMaskBrush
		{
			get;
			set;
		}

		public bool ShowCanvasBorder
		{
			get;
			set;
		}

		public bool ShowSizingDots
		{
			get;
			set;
		}

		public bool ShowCanvasSize
		{
			get;
			set;
		}
		#endregion

		public CaptureSurface(Image newImage)
		{
			originalImage = newImage;
			// Three images are built from the capture: the kept original, the working copy and the
			// dark backdrop.
			wholeImage = ImageOperator.Clone(originalImage as Bitmap);
			backgroundImage = ImageOperator.CreateGrayscaleDark(originalImage as Bitmap);
			Image = newImage;
			// Image, canvas and control all start at the full image size with the canvas at the
			// origin.
			SetImageRect(new Rectangle(Point.Empty, newImage.Size));
			SetCanvasRect(imageRect);
			this.Width = this.imageRect.Width;
			this.Height = this.imageRect.Height;
			zoomer.ShowSize = true;
			zoomer.SourceImage = originalImage;

			this.ShowCanvasBorder = true;
			this.ShowSizingDots = true;
			this.ShowCanvasSize = true;
			this.EnableCanvasMoving = true;
		}

		public void SetImage(Rectangle imageRectangle)
		{
			// If CloneArea returns null nothing changes, so Image, imageRect and canvasRect stay
			// in step.
			Image img = ImageOperator.CloneArea(wholeImage, imageRectangle);
			if (img != null)
			{
				Image = img;
				SetImageRect(imageRectangle);
				SetCanvasRect(imageRect);
				modified = true;
			}
		}

		public void CleanImage()
		{
			// Discards every flattened annotation; the memento is taken before WholeImage is
			// replaced so undo gets the old image back.
			Image img = ImageOperator.Clone(OriginalImage);
			if (img != null)
			{
				MakeUndoable(new SurfaceWholeImageChangeMemento(this), false);
				WholeImage = img;
				modified = true;
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				wholeImage.Dispose();
				backgroundImage.Dispose();
			}
			base.Dispose(disposing);
		}

		private void SetImageRect(Rectangle rect)
		{
			// Events are raised only on a real change, so repeated calls with the same rectangle
			// are silent.
			if (!imageRect.Equals(rect))
			{
				imageRect = rect;
				SendMessageEvent(this, SurfaceMessageType.ImageSizeChanged, "");
			}
		}

		public void SetCanvasRect(Rectangle rect)
		{
			if (!canvasRect.Equals(rect))
			{
				canvasRect = rect;
				SendMessageEvent(this, SurfaceMessageType.CanvasRectHasSet, "");
			}
		}

		public override void ApplyBitmapEffect(IEffect effect)
		{
			if (effect == null)
			{
				return;
			}
			try
			{
				Point pt = Point.Empty;
				// The effect works on Image, the canvas crop, not on wholeImage; pt receives the
				// offset the effect reports.
				Image img = ImageOperator.ApplyEffect(Image, effect, ref pt);
				if (img != null)
				{
					// Effects that change the size are logged and dropped; otherwise elements
					// shift by pt and the memento is recorded before Image is replaced.
					if (Image.Size == img.Size)
					{
						this.elements.MoveBy(pt.X, pt.Y);
						MakeUndoable(new SurfaceImageChangeMemento(this, pt), false);
						Image = img;
						Invalidate();
					}
					else
					{
						log.Error("Not support effects that changes the image size.");
					}
				}
			}
			catch (Exception ex)
			{
				log.Error("Failed to apply effect, " + ex.Message);
			}
		}

		public override void UndoImageChange(Image previous, Point offset, Rectangle preImageRect)
		{
			// The shift is taken before imageRect is overwritten. Example: current imageRect.X 100
			// and previous 40 moves elements by 60 on X.
			Point pt = new Point(imageRect.X - preImageRect.X, imageRect.Y - preImageRect.Y);
			Image = previous;
			this.SetCanvasRect(preImageRect);
			this.SetImageRect(preImageRect);
			this.elements.MoveBy(pt.X, pt.Y);
			Invalidate();
		}

		public override void FlattenElement(IDrawableContainer element)
		{
			// Only elements that are on this surface and are DrawableContainers are flattened;
			// others are ignored.
			if (!this.Elements.Contains(element))
			{
				return;
			}

			DrawableContainer container = element as DrawableContainer;
			if (container == null)
			{
				return;
			}
			try
			{
				// The element is drawn in EXPORT mode onto a clone of wholeImage covering the full
				// image, then that clone becomes the new working image.
				Bitmap image = ImageOperator.Clone(wholeImage) as Bitmap;
				if (image == null)
				{
					return;
				}
				using (Graphics graphic = Graphics.FromImage(image))
				{
					container.DrawContent(graphic, image, RenderMode.EXPORT, new Rectangle(0, 0, image.Width, image.Height));
				}
				MakeUndoable(new SurfaceWholeImageChangeMemento(this), false);
				WholeImage = image;
				// Removal passes false, so it records no separate undo step; the whole-image
				// memento above is the one undo entry.
				RemoveElement(container, false);
			}
			catch (Exception ex)
			{
				log.ErrorFormat("Failed to flatten element, {0}, {1}.", element.GetType().ToString(), ex.Message);
			}
		}

		public override void FlattenElements(DrawableContainerList elements)
		{
			// Unlike FlattenElement there is no membership check; the whole list is drawn and
			// removed together.
			if (elements == null)
			{
				return;
			}

			try
			{
				Bitmap image = ImageOperator.Clone(wholeImage) as Bitmap;
				if (image == null)
				{
					return;
				}
				using (Graphics graphic = Graphics.FromImage(image))
				{
					elements.Draw(graphic, image, RenderMode.EXPORT, new Rectangle(0, 0, image.Width, image.Height));
				}
				MakeUndoable(new SurfaceWholeImageChangeMemento(this), false);
				WholeImage = image;
				RemoveElements(elements, false);
			}
			catch (Exception ex)
			{
				log.ErrorFormat("Failed to flatten element, {0}.", ex.Message);
			}
		}


		#region Event handlers
		protected override void SurfaceMouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			// The start position is recorded even for the right button, which then does nothing
			// more here.
			mouseStartPos = e.Location;
			if (e.Button == MouseButtons.Right)
			{
				return;
			}

			isMouseDown = true;
			// Handle the resizers
			if (CheckMouseInDots(mouseStartPos))
			{
				Focus();

				showZoomer = true;
				VerifyZoomLocation(currentMousePos, true);
				Invalidate();
				return;
			}

			isSurfaceMoveMadeUndoable = false;
			// Only TextContainer elements are picked for moving; a press on any other element
			// falls through to drawing or moving the canvas.
			mouseDownElement = elements.ClickableElementAt(mouseStartPos.X, mouseStartPos.Y) as TextContainer;
			if (mouseDownElement != null)
			{
				SelectElement(mouseDownElement);
				mouseDownElement.Status = EditStatus.MOVING;
				mouseDownElement.Invalidate();
				elements.OnMouseDown(e);
				return;
			}

			// New drawing starts only inside the canvas; if no new element may be drawn the press
			// only clears the selection.
			if (DrawingMode != DrawingModes.None && canvasRect.Contains(mouseStartPos))
			{
				if (CanDrawNewElement)
				{
					BeginDrawNewElement();
				}
				else
				{
					DeselectAllElements();
				}
				return;
			}

			// Modify canvas rectangle
			if (EnableCanvasMoving)
			{
				canvasStartPos = canvasRect.Location;
				canvasMoving = true;
				SendMessageEvent(this, SurfaceMessageType.CanvasMoveBegin, "");
			}
		}

		protected override void SurfaceMouseUp(object sender, MouseEventArgs e)
		{
			currentMousePos = e.Location;
			elements.Status = EditStatus.UNDRAWN;

			if (mouseDownElement != null)
			{
				mouseDownElement.Status = EditStatus.UNDRAWN;
				mouseDownElement.Invalidate();
				mouseDownElement = null;
				selectedElements.OnMouseUp(e);
			}
			
			showZoomer = false;
			isMouseDown = false;
			// Ending a canvas move returns early, so a manual crop or a drawing is not finished on
			// the same release.
			if (canvasMoving)
			{
				canvasMoving = false;
				SendMessageEvent(this, SurfaceMessageType.CanvasMoveEnd, "");
				return;
			}
			if (ManualCorping)
			{
				// The memento uses a zero offset, since the crop changes the canvas and not
				// element positions.
				MakeUndoable(new SurfaceImageChangeMemento(this, Point.Empty), false);
				ManualCorping = false;
				manualCorpDirection = CorpDirection.None;
				Invalidate();
			}
			else
			{
				if (drawingElement != null)
				{
					EndDrawNewElement();
					drawingElement = null;
				}
			}
		}

		protected override void SurfaceMouseMove(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			currentMousePos = e.Location;
			if (showZoomer)
			{
				// Make sure the zoomer is visible
				VerifyZoomLocation(currentMousePos, true);
			}

			// Mouse is up
			if (!isMouseDown)
			{
				// Hover handling only forwards to AutosizeTextContainer elements inside the
				// canvas, so the cursor becomes an I-beam over them; elsewhere the cursor follows
				// the position.
				TextContainer text = elements.ClickableElementAt(e.X, e.Y) as AutosizeTextContainer;
				if (text != null && this.CanvasRectangle.Contains(currentMousePos))
				{
					// Handle mouse move event, to make the cursor icon be I-beam when mouseover a text element.
					text.OnMouseMove(e);
				}
				else
				{
					SetCursorStyle(currentMousePos);
				}
				return;
			}

			// Mouse is down
			if (ManualCorping)
			{
				// To correct the canvas for manual crop
				if (UpdateCanvasSize(currentMousePos, manualCorpDirection))
				{
					Invalidate();
				}
			}
			else if (mouseDownElement != null)
			{
				MouseMoveOnElementWhileDown(currentMousePos);
				this.Modified = true;
			}
			else 
			{
				// To draw a new element
				if (drawingElement != null && !drawingElement.DrawOnClick)
				{
					// Draw with mouse button down
					drawingElement.HandleMouseMove(currentMousePos.X, currentMousePos.Y);
					modified = true;
				}
				if (canvasMoving)
				{
					// To move the canvas
					if (UpdateCanvasLocation(currentMousePos))
					{
						SendMessageEvent(this, SurfaceMessageType.CanvasRectHasSet, "");
						Invalidate();
					}
				}
			}
		}

		private void MouseMoveOnElementWhileDown(Point currentMousePos)
		{
			// With MoveLock the selection snaps through MoveOnSpecialPoint instead of following
			// deltas.
			if (MoveLock)
			{
				selectedElements.MoveOnSpecialPoint(currentMousePos);
			}
			else
			{
				// Deltas are per move event because mouseStartPos is reset each time. Example:
				// start (10,10), move to (13,12) gives MoveBy(3,2) and the new start (13,12).
				int xDelta = currentMousePos.X - mouseStartPos.X;
				int yDelta = currentMousePos.Y - mouseStartPos.Y;
				if (mouseDownElement.Selected)
				{
					// isSurfaceMoveMadeUndoable is cleared on mouse down, so a whole drag makes
					// one undo step, taken before the first non-zero move.
					if (!isSurfaceMoveMadeUndoable && (xDelta != 0 || yDelta != 0))
					{
						isSurfaceMoveMadeUndoable = true;
						// Only allow the moving of the element to be made undoable ONCE
						selectedElements.MakeBoundsChangeUndoable(false);
					}
					selectedElements.MoveBy(xDelta, yDelta);
				}
				mouseStartPos = currentMousePos;
			}
		}

		protected override void SurfaceClick(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Right)
			{
				// A right click inside the canvas sends its position as "x,y" and takes focus;
				// outside it sends RightMouseUp with no data.
				if (this.canvasRect.Contains(e.Location))
				{
					SendMessageEvent(this, SurfaceMessageType.RightMouseDown, e.Location.X.ToString() + "," + e.Location.Y.ToString());
					this.Focus(); //To make the focus be this surface for keyboard operation.
				}
				else
				{
					SendMessageEvent(this, SurfaceMessageType.RightMouseUp, "");
				}
			}
		}

		protected override void SurfaceDoubleClick(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Left && this.canvasRect.Contains(e.Location))
			{
				SendMessageEvent(this, SurfaceMessageType.DoubleMouseClick, e.Location.X.ToString() + "," + e.Location.Y.ToString());
			}
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);

			Graphics graphics = e.Graphics;
			Rectangle rect = e.ClipRectangle;

			// After a manual crop ends, the next paint copies the new canvas area from wholeImage
			// into Image and aligns imageRect.
			if (!ManualCorping && canvasRect != imageRect)
			{
				Image = ImageOperator.CloneArea(wholeImage, canvasRect, wholeImage.PixelFormat);
				SetImageRect(canvasRect);
			}

			// When a filter overlaps the clip area, elements are drawn onto a clone of wholeImage
			// so filters work on real pixels, then the result is copied to the screen.
			if (elements.HasIntersectingFilters(rect))
			{
				using (Bitmap filteredImage = ImageOperator.Clone(wholeImage, wholeImage.PixelFormat))
				{
					rect.Intersect(imageRect);
					using (Graphics imageGraphic = Graphics.FromImage(filteredImage))
					{
						if (ManualCorping)
						{
							// During manual crop the clip area, cut to imageRect, is redrawn;
							// otherwise the whole canvas is.
							elements.Draw(imageGraphic, filteredImage, RenderMode.EDIT, rect);
							graphics.DrawImage(filteredImage, rect, rect, GraphicsUnit.Pixel);
						}
						else
						{
							elements.Draw(imageGraphic, filteredImage, RenderMode.EDIT, canvasRect);
							graphics.DrawImage(filteredImage, canvasRect, canvasRect, GraphicsUnit.Pixel);
						}
					}
				}
			}
			else
			{
				// No filters, so standard drawing logic
				Rectangle drawableRect = new Rectangle(rect.Location, rect.Size);
				drawableRect.Intersect(canvasRect);
				graphics.DrawImage(wholeImage, drawableRect, drawableRect, GraphicsUnit.Pixel);
				graphics.SetClip(drawableRect);
				elements.Draw(graphics, null, RenderMode.EDIT, drawableRect);
				graphics.SetClip(rect);
			}

			// The mask covers only the canvas and is painted over the elements.
			if (UseDrawingMask && DrawingMaskBrush != null)
			{
				graphics.FillRectangle(DrawingMaskBrush, CanvasRectangle);
			}

			if (ShowCanvasBorder)
			{
				using (Pen pen = new Pen(Color.FromArgb(255, 0x54, 0xaa, 0xd4)))
				{
					if (ManualCorping)
					{
						// A dash-dot border marks a manual crop in progress.
						pen.DashStyle = DashStyle.DashDot;
					}
					graphics.DrawRectangle(pen, canvasRect.X, canvasRect.Y, canvasRect.Width, canvasRect.Height);
				}
			}
			if(ShowSizingDots)
			{
				this.DrawDotRects(graphics);
			}
			if(ShowCanvasSize)
			{
				this.DrawCanvasSize(graphics);
			}
			if (showZoomer)
			{
				Rectangle zRect = zoomerRect;
				// The zoomer is given its rectangle relative to the cursor position.
				zRect.Offset(-currentMousePos.X, -currentMousePos.Y);
				zoomer.Draw(graphics, this.currentMousePos, zRect, this.canvasRect.Size);
			}
		}

		private void DrawDotRects(Graphics graphic)
		{
			// Indexes 0-2 are the top row, 3 and 4 the middle of the sides, 5-7 the bottom row;
			// left and top dots start DOT_SIDE_LEN+1 pixels outside the edge, right and bottom
			// ones one pixel outside.
			int offset = DOT_SIDE_LEN + 1;
			int left = canvasRect.Left - offset;
			rectDots[0].X = rectDots[3].X = rectDots[5].X = left;
			int right = canvasRect.Right + 1;
			rectDots[2].X = rectDots[4].X = rectDots[7].X = right;
			int top = canvasRect.Top - offset;
			rectDots[0].Y = rectDots[1].Y = rectDots[2].Y = top;
			int bottom = canvasRect.Bottom + 1;
			rectDots[5].Y = rectDots[6].Y = rectDots[7].Y = bottom;
			// Middle dots sit at the edge midpoint minus 2 pixels.
			rectDots[1].X = rectDots[6].X = canvasRect.Left + canvasRect.Width / 2 - 2;
			rectDots[3].Y = rectDots[4].Y = canvasRect.Top + canvasRect.Height / 2 - 2;

			using (Pen dotpen = new Pen(Color.FromArgb(255, 0x54, 0xaa, 0xd4)))
			{
				using (Brush brush = new SolidBrush(Color.White))
				{
					foreach (Rectangle rect in rectDots)
					{
						graphic.FillRectangle(brush, rect);
						graphic.DrawRectangle(dotpen, rect);
					}
				}
			}
		}
		
		private void DrawCanvasSize(Graphics graphics)
		{
			if(this.sizeIndicator == null)
				return;
			// The label sits just above the canvas's top-left corner; if that would go above the
			// control it moves inside the canvas. Example: canvas Y 3 with HEIGHT 20 gives -18, so
			// Y becomes 4.
			Point sizePt = new Point(this.canvasRect.X + 1, this.canvasRect.Y - 1 - sizeIndicator.HEIGHT);
			if (sizePt.Y < 0)
			{
				sizePt.Y = this.canvasRect.Y + 1;
			}
			// The label is also pushed left so it does not run past the control's right edge.
			if (sizePt.X + sizeIndicator.WIDTH > this.ClientRectangle.Right)
			{
				sizePt.X = this.ClientRectangle.Right - sizeIndicator.WIDTH;
			}
			// The text reads "x,y wxh" for the canvas position and size.
			sizeIndicator.Draw(graphics, sizePt, string.Format("{0},{1} {2}x{3}", this.canvasRect.X, this.canvasRect.Y, this.canvasRect.Width, this.canvasRect.Height));
		}
		
		protected override void OnPaintBackground(PaintEventArgs e)
		{
			// The base background is not painted, so the dark backdrop is the only thing drawn
			// behind the canvas.
			if (backgroundImage != null)
			{
				e.Graphics.DrawImage(backgroundImage, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel);
			}
		}
		#endregion

		#region Element operations
		private void BeginDrawNewElement()
		{
			// A drawing already in progress is not restarted by a second press.
			if (drawingElement != null)
			{
				return;
			}

			DeselectAllElements();
			if (undrawnElement == null)
			{
				// The prepared undrawn element is used if one exists; it is cleared after being
				// taken, so the next drawing gets a new one.
				CreateUndrawnElement();
			}
			drawingElement = undrawnElement;
			undrawnElement = null;
			if (drawingElement == null)
			{
				return;
			}
			// Grippers are off while drawing and the element starts at the press position; it is
			// added without an undo step and selected.
			drawingElement.DisableAllGrippers();
			drawingElement.Status = EditStatus.DRAWING;
			drawingElement.PropertyChanged += new PropertyChangedEventHandler(ElementPropertyChanged);
			drawingElement.HandleMouseDown(mouseStartPos.X, mouseStartPos.Y);
			this.AddElement(drawingElement, false);
			this.SelectElement(drawingElement);
		}

		private void EndDrawNewElement()
		{
			// A release within one pixel of the press discards and disposes a drag-drawn element;
			// click-drawn ones are kept.
			if ((Math.Abs(currentMousePos.X - mouseStartPos.X) <= 1) &&
				(Math.Abs(currentMousePos.Y - mouseStartPos.Y) <= 1) &&
				!drawingElement.DrawOnClick)
			{
				elements.Remove(drawingElement);
				drawingElement.Invalidate();
				drawingElement.Dispose();
				return;
			}

			// If InitContent fails the element is removed and repainted away, but not disposed.
			if (!drawingElement.InitContent())
			{
				elements.Remove(drawingElement);
				drawingElement.Invalidate();
				return;
			}

			// A very small element gets a 25x25 default size. Example: a drag of 3 pixels each way
			// becomes 25x25.
			if (Math.Abs(drawingElement.Width) < 5 && Math.Abs(drawingElement.Height) < 5)
			{
				drawingElement.Width = 25;
				drawingElement.Height = 25;
			}

			drawingElement.HandleMouseUp(currentMousePos.X, currentMousePos.Y);
			drawingElement.Invalidate();
			// Drag-drawn elements are flattened into wholeImage at once; click-drawn ones stay as
			// live elements.
			if (!drawingElement.DrawOnClick)
			{
				this.FlattenElement(drawingElement);
			}
		}

		/// <summary>
		/// 更新canvasRect
		/// </summary>
		/// <param name="endPoint">鼠标终点</param>
		/// <param name="direction">待裁剪位置</param>
		/// <returns>返回false：没有发生裁剪</returns>
		private bool UpdateCanvasSize(Point endPoint, CorpDirection direction)
		{
			int left = canvasRect.X;
			int right = canvasRect.Right;
			int top = canvasRect.Y;
			int bottom = canvasRect.Bottom;

			// Each moved edge follows the mouse but stays at least one pixel from the opposite
			// edge. Example: right 200, dragging left to X 250 puts left at 199.
			switch (direction)
			{
				case CorpDirection.LeftUp:
					left = endPoint.X >= right ? right - 1 : endPoint.X;
					top = endPoint.Y >= bottom ? bottom - 1 : endPoint.Y;
					break;
				case CorpDirection.Up:
					top = endPoint.Y >= bottom ? bottom - 1 : endPoint.Y;
					break;
				case CorpDirection.RightUp:
					right = endPoint.X <= left ? left + 1 : endPoint.X;
					top = endPoint.Y >= bottom ? bottom - 1 : endPoint.Y;
					break;
				case CorpDirection.Left:
					left = endPoint.X >= right ? right - 1 : endPoint.X;
					break;
				case CorpDirection.Right:
					right = endPoint.X <= left ? left + 1 : endPoint.X;
					break;
				case CorpDirection.LeftDown:
					left = endPoint.X >= right ? right - 1 : endPoint.X;
					bottom = endPoint.Y <= top ? top + 1 : endPoint.Y;
					break;
				case CorpDirection.Down:
					bottom = endPoint.Y <= top ? top + 1 : endPoint.Y;
					break;
				case CorpDirection.RightDown:
					right = endPoint.X <= left ? left + 1 : endPoint.X;
					bottom = endPoint.Y <= top ? top + 1 : endPoint.Y;
					break;
				default:
					break;
			}

			bool canvasRectChanged = false;
			// X and Y are set before Right and Bottom are compared, because moving X shifts Right.
			// Example: X 100, Width 100, drag left to 80: Right becomes 180, so Width grows by 20
			// to 120 and the right edge stays at 200.
			if (left != canvasRect.X)
			{
				canvasRect.X = left;
				canvasRectChanged = true;
			}
			if (right != canvasRect.Right)
			{
				canvasRect.Width += right - canvasRect.Right;
				canvasRectChanged = true;
			}
			if (top != canvasRect.Y)
			{
				canvasRect.Y = top;
				canvasRectChanged = true;
			}
			if (bottom != canvasRect.Bottom)
			{
				canvasRect.Height += bottom - canvasRect.Bottom;
				canvasRectChanged = true;
			}
			if (canvasRectChanged)
			{
				SendMessageEvent(this, SurfaceMessageType.CanvasRectHasSet, "");
			}

			return canvasRectChanged;
		}

		/// <summary>
		/// 更新canvasRect
		/// </summary>
		/// <param name="curPoint">鼠标当前位置</param>
		/// <returns>返回false：没有发生移动</returns>
		private bool UpdateCanvasLocation(Point curPoint)
		{
			// The new location is canvasStartPos plus the total mouse offset, then kept from going
			// past zero or past the control's Right and Bottom.
			if (curPoint == mouseStartPos)
			{
				return false;
			}

			Point oldPoint = canvasRect.Location;
			int x = canvasStartPos.X + (curPoint.X - mouseStartPos.X);
			int y = canvasStartPos.Y + (curPoint.Y - mouseStartPos.Y);
			if(x < 0)
			{
				x = 0;
			}
			if (x + canvasRect.Width > this.Right)
			{
				x = this.Right - canvasRect.Width;
			}
			if (y < 0)
			{
				y = 0;
			}
			if (y + canvasRect.Height > this.Bottom)
			{
				y = this.Bottom - canvasRect.Height;
			}
			if (x != oldPoint.X || y != oldPoint.Y)
			{
				canvasRect.X = x;
				canvasRect.Y = y;
				return true;
			}
			return false;
		}

		private void VerifyZoomLocation(Point pos, bool allowZoomOverCanvas)
		{
			// Does nothing unless the zoomer is shown; all callers here allow overlap with the
			// canvas.
			if(!this.showZoomer)
				return;
			Size size = zoomer.Size;
			Point offset = new Point(0, 0);
			
			// The zoomer first sits below-right of the cursor; if it leaves the client area, or
			// overlaps the canvas when that is not allowed, the four corners are tried in order:
			// bottom-right, bottom-left, top-right, top-left.
			zoomerRect = new Rectangle(pos, size);
			zoomerRect.Offset(offset);

			if (!this.ClientRectangle.Contains(zoomerRect) || (!allowZoomOverCanvas && this.canvasRect.IntersectsWith(zoomerRect)))
			{
				Point newPos = Point.Empty;
				Rectangle topLeft = new Rectangle(pos.X - (offset.X + size.Width), pos.Y - (offset.Y + size.Height), size.Width, size.Height);
				Rectangle topRight = new Rectangle(pos.X + offset.X, pos.Y - (offset.Y + size.Height), size.Width, size.Height);
				Rectangle bottomLeft = new Rectangle(pos.X - (offset.X + size.Width), pos.Y + offset.Y, size.Width, size.Height);
				Rectangle bottomRight = new Rectangle(pos.X + offset.X, pos.Y + offset.Y, size.Width, size.Height);

				if (this.ClientRectangle.Contains(bottomRight) && (allowZoomOverCanvas || !this.canvasRect.IntersectsWith(bottomRight)))
				{
					newPos = new Point(offset.X, offset.Y);
				}
				else if (this.ClientRectangle.Contains(bottomLeft) && (allowZoomOverCanvas || !this.canvasRect.IntersectsWith(bottomLeft)))
				{
					newPos = new Point(-offset.X - size.Width, offset.Y);
				}
				else if (this.ClientRectangle.Contains(topRight) && (allowZoomOverCanvas || !this.canvasRect.IntersectsWith(topRight)))
				{
					newPos = new Point(offset.X, -offset.Y - size.Width);
				}
				else if (this.ClientRectangle.Contains(topLeft) && (allowZoomOverCanvas || !this.canvasRect.IntersectsWith(topLeft)))
				{
					newPos = new Point(-offset.X - size.Width, -offset.Y - size.Width);
				}
				//当左上角和右下角都超出了图片的范围
				if (newPos == Point.Empty && !allowZoomOverCanvas)
				{
					this.VerifyZoomLocation(pos, true);
					return;
				}
				newPos.Offset(pos);
				zoomerRect = new Rectangle(newPos, size);
			}
		}
		#endregion
	}
}
