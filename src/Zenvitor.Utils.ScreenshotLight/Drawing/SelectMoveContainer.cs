/*
 * Holds a selected part of the canvas image so it can be moved, resized and run through effects.
 * When the box settles on mouse-up, OriginalRect is set, which copies the pixels under that
 * rectangle into orignialSelImg; when ShowScale is not 100 they are taken at the displayed size.
 * Draw clears originalRect to the background color whenever the box has moved or copy drawing is
 * off, then stretches the stored image into the current box. Zoom changes rescale the bounds,
 * originalRect and the stored image together, and losing selection asks the parent to flatten the
 * element.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight.Drawing
{
    internal class SelectMoveContainer : DrawableContainer
    {
        /// <summary>
        /// 在当前图上应用指定效果器
        /// </summary>
        /// <param name="effect"></param>
        public bool ApplyEffect(IEffect effect, bool canUndo) {
            // The effect runs on a clone, so the stored image is kept if the effect returns null.
            // On success the undo memento is created before the image and bounds change, and the
            // box moves by the returned offset and takes the result's size. For example, offset
            // (-5, -5) with a 110 x 60 result moves the box 5 pixels up and left and makes it 110
            // x 60.
            if (this.orignialSelImg != null) {
                Point offset;
                Image target = ImageOperator.Clone(this.orignialSelImg);
                Image result = ImageOperator.ApplyEffect(target, effect, out offset);
                if (result != null) {
                    if (canUndo) {
                        this.parent.MakeUndoable(new SelPartImageChangeMemento(this), false);
                    }
                    this.orignialSelImg = result;
                    this.Left += offset.X;
                    this.Top += offset.Y;
                    this.Width = result.Width;
                    this.Height = result.Height;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Canvas rectangle the stored image was captured from. It stays put while the box moves,
        /// so Draw knows which area to clear.
        /// </summary>
        private Rectangle originalRect = new Rectangle();
        /// <summary>
        /// 当前选中要移动的图片的位置和大小
        /// </summary>
        public Rectangle CurrentRect
        {
            get
            {
                return GuiRectangle.GetGuiRectangle(this.Left, this.Top, this.Width, this.Height);
            }
        }

        public Rectangle OriginalRect
        {
            get
            {
                return this.originalRect;
            }
            set
            {
                // Only a real change re-captures the image, so setting the same rectangle again
                // keeps any effects already applied to orignialSelImg.
                if (!this.originalRect.Equals(value))
                {
                    this.originalRect = value;
                    this.UpdateOriginalImage();
                }
            }
        }

        private Image orignialSelImg = null;
        /// <summary>
        /// 当前选中要移动的图的快照
        /// 快照是以原始图的原始大小来截取的。
        /// 在此图上执行的效果器，其效果也会保存下来。
        /// </summary>
        public Image OriginalSelImg
        {
            get
            {
                return this.orignialSelImg;
            }
            set {
                // A different image reference triggers a repaint; assigning the same one does
                // nothing.
                if (this.orignialSelImg != value) {
                    this.orignialSelImg = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// 选中范围是否可能
        /// 注意，这个属性不能保证被移动的图片是可用的，只能保证当前选中图片是可用的
        /// </summary>
        public bool Valid
        {
            get
            {
                // Only a zero width or height is rejected here.
                return this.Selected && this.Width != 0 && this.Height != 0;
            }
        }

        /// <summary>
        /// When false, Draw clears originalRect and draws nothing into the box.
        /// </summary>
        public bool DrawOriginalSelImage { set; get; }

        public SelectMoveContainer(Surface parent) : base(parent){

            CanCopy = false;
            DrawOriginalSelImage = true;
            CanDrawOutsideCanvas = false;    // 这个非常重要。确保任何部分不会被超出有效范围。
            SetGrippersStyle(Gripper.Style.Hollow);
            // Deselection is caught through PropertyChanged and handled in OnPropertyChanged.
            this.PropertyChanged += this.OnPropertyChanged;
		}

        public override void HandleMouseUp(int x, int y) {
            base.HandleMouseUp(x, y);
            // Setting OriginalRect to the settled box re-captures the image if the rectangle
            // changed. The surface is then told the selected part changed.
            this.OriginalRect = GuiRectangle.GetGuiRectangle(this.Left, this.Top, this.Width, this.Height);
            if (this.Parent != null) {
                this.Parent.SendMessageEvent(this.Parent, SurfaceMessageType.SelectedPartChanged, "SelectedPartChanged");
            }
        }

		/// <summary>
		/// 由于是3D场景，在画面画布上移动位置时，要干衙的事情比较多。
		/// 如果当前图处于被拖动的状态，鼠标拖动操作应该由鼠标的当前坐标位置来判断。
        /// （移动画面时，画布同样会移动，移动画面也被此类代替处理）
		/// </summary>
		/// <param name="dx"></param>
		/// <param name="dy"></param>
        public override void MoveBy(int dx, int dy)
        {
            //将3D处理的锁定坐标，引导到2D的锁定处理流程中。
            base.MoveBy(dx, dy);
        }

        public override void OnParentCanvasUpdateLocate(int xoffset, int yoffset)
        {
            // Keeps originalRect in step when the canvas shifts by the given offset; Left and Top
            // are not changed by this method.
            this.originalRect.Offset(xoffset, yoffset);
        }
		
		public override void Draw(Graphics graphics, Bitmap bmp, RenderMode rm)
		{
            // Nothing is drawn without a target bitmap, and a box under 1 pixel in either
            // direction draws nothing either.
            if (bmp == null) {
                return;
            }

            Rectangle currentRect = this.CurrentRect;
            if (currentRect.Width < 1 || currentRect.Height < 1)
            {
                return;
            }

            //draw the 'original' selection image
            if (this.orignialSelImg != null && this.orignialSelImg.Width > 0 && this.orignialSelImg.Height > 0)
            {
                // Clearing the source area before drawing leaves a background-colored hole behind
                // the moved copy. When the box is still at its original place and copying is on,
                // the clear is skipped because the image is drawn back over that area.
                if (!this.originalRect.Equals(currentRect) || !this.DrawOriginalSelImage) {
                    GraphicsState state = graphics.Save();
                    graphics.SetClip(originalRect, CombineMode.Replace);
                    graphics.Clear(this.parent.CanvasBackgroundColor);
                    graphics.Restore(state);
                }
                // 如果image的大小与boundingbox的大小不一致时，graphics的插值模式的设置将影不影响后续的clear操作，因为clear操作是画全黑色。
                // clear操作也倒是保险一些，这样超出clip范围的区域也会被处理？？
                if (DrawOriginalSelImage) {
                    InterpolationMode oldMode = graphics.InterpolationMode;
                    graphics.InterpolationMode = InterpolationMode.HighQualityBilinear;
                    // The whole stored image is stretched into the current box, so a resized
                    // selection scales its pixels. The previous interpolation mode is put back
                    // afterwards.
                    graphics.DrawImage(this.orignialSelImg, currentRect, new Rectangle(0, 0, orignialSelImg.Width, orignialSelImg.Height), GraphicsUnit.Pixel);
                    graphics.InterpolationMode = oldMode;
                }
            }

            // The selection border is never drawn in export mode, and only while selected.
            if (Selected && (rm != RenderMode.EXPORT)) {
                DrawSelectionBorder(graphics, currentRect);
            }
		}

        public override bool ClickableAt(int x, int y) {
            // Only a selected container can be hit, and only inside its current box.
            if (Selected) {
                return this.CurrentRect.Contains(x, y);
            }
            return false;
        }
		
		public override void Invalidate()
		{
			base.Invalidate();
            
            // The source rectangle is invalidated too, grown by 1 pixel on each side, because Draw
            // clears it even after the box has moved away.
            Rectangle rectangle = this.OriginalRect;
			rectangle.Inflate(1, 1);
			parent.Invalidate(rectangle);
		}

        public override void ChangedShowScale(float newScale, Point oldCanvasLocation, Point newCanvasLocation)
        {
            // Positions are rescaled relative to the canvas location. For example, going from 100
            // to 200 gives a ratio of 2, so Left 150 with old canvas X 50 and new X 20 becomes
            // (150 - 50) * 2 + 20 = 220; the casts truncate fractions.
            float tmpScale = newScale / ShowScale;
            Left = (int)((Left - oldCanvasLocation.X) * tmpScale) + newCanvasLocation.X;
            Top = (int)((Top - oldCanvasLocation.Y) * tmpScale) + newCanvasLocation.Y;
            Width = (int)(Width * tmpScale);
            Height = (int)(Height * tmpScale);
            originalRect.X = (int)((originalRect.X - oldCanvasLocation.X) * tmpScale) + newCanvasLocation.X;
            originalRect.Y = (int)((originalRect.Y - oldCanvasLocation.Y) * tmpScale) + newCanvasLocation.Y;
            originalRect.Width = (int)(originalRect.Width * tmpScale);
            originalRect.Height = (int)(originalRect.Height * tmpScale);
            // The stored image is resized by the same ratio so it keeps matching originalRect at
            // the new zoom.
            ScaleOriginalSelImg(tmpScale);

            // ShowScale is updated last because the ratio above is computed from its old value.
            ShowScale = newScale;
        }
        protected override void OnResizingBounds(Gripper gr, RectangleF boundsBeforeResize, ref RectangleF boundsAfterResize)
        {
            // A drag that makes the width zero or negative collapses the box to 1 pixel against
            // the edge that did not move. For example, dragging the left gripper past the right
            // edge of a box spanning 10 to 50 leaves X 49 and width 1.
            if (boundsAfterResize.Left >= boundsAfterResize.Right)
            {
                if (gr.IsLeft)
                {
                    boundsAfterResize.X = boundsBeforeResize.Right - 1;
                    boundsAfterResize.Width = 1;
                }
                else if (gr.IsRight)
                {
                    boundsAfterResize.X = boundsBeforeResize.Left;
                    boundsAfterResize.Width = 1;
                }
            }
            // Same rule vertically: the height becomes 1 against the unmoved top or bottom edge.
            if (boundsAfterResize.Top >= boundsAfterResize.Bottom)
            {
                if (gr.IsTop)
                {
                    boundsAfterResize.Y = boundsBeforeResize.Bottom - 1;
                    boundsAfterResize.Height = 1;
                }
                else if (gr.IsBottom)
                {
                    boundsAfterResize.Y = boundsBeforeResize.Top;
                    boundsAfterResize.Height = 1;
                }
            }
        }
        private void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName.Equals(nameof(Selected)))
            {
                // Losing selection flattens the part into the image through the parent; any change
                // of Selected repaints the whole surface.
                if (!this.Selected)
                {
                    this.parent.FlattenElement(this);
                }
                parent.Invalidate();
            }
        }

        private void UpdateOriginalImage() {
            if (this.parent != null && this.parent.Image != null)
            {// 创建截取的原始图，记得截图区域高度超出了图片高度时，有的地方（如最下方）会出现黑色图像（注意也未必是黑色）。
                Image image = this.parent.Image;
                Image imageOrig;
                // At 100 percent the area is cut straight from the image, with canvas coordinates
                // turned into image coordinates by subtracting ImageRectangle's top-left. For
                // example, originalRect at (120, 80) and ImageRectangle at (20, 30) cut from (100,
                // 50).
                if (this.parent.ShowScale == 100)
                {
                    imageOrig = ImageOperator.CloneArea(image, new Rectangle(this.originalRect.Left - this.parent.ImageRectangle.Left, this.originalRect.Top - this.parent.ImageRectangle.Top, this.originalRect.Width, this.originalRect.Height));
                    // A null cut keeps the previous stored image.
                    if (imageOrig != null) {
                        this.orignialSelImg = imageOrig;
                    }
                }
                else
                {
                    // At other zoom levels the image is first redrawn at its displayed size with
                    // nearest-neighbour sampling, so the cut matches what is on screen. The
                    // temporary bitmap is disposed after the cut.
                    int currentWidth = this.parent.ImageRectangle.Width;
                    int currentHeight = this.parent.ImageRectangle.Height;

                    using (Image displaySized = ImageOperator.CreateEmptyBitmap(currentWidth, currentHeight, image.PixelFormat, Color.Empty, image.HorizontalResolution, image.VerticalResolution))
                    {
                        using (Graphics g = Graphics.FromImage(displaySized))
                        {
                            g.InterpolationMode = InterpolationMode.NearestNeighbor;
                            g.DrawImage(image, new Rectangle(0, 0, displaySized.Width, displaySized.Height));
                        }

                        imageOrig = ImageOperator.CloneArea(displaySized, new Rectangle(this.originalRect.Left - this.parent.ImageRectangle.Left, this.originalRect.Top - this.parent.ImageRectangle.Top, this.originalRect.Width, this.originalRect.Height));
                        if (imageOrig != null)
                        {
                            this.orignialSelImg = imageOrig;
                        }
                    }
                }
            }
        }
        private void ScaleOriginalSelImg(float scale) {
            // A ratio of 1 or no image leaves it unchanged. Otherwise a bitmap of the truncated
            // scaled size is drawn with nearest-neighbour sampling and used only if it was
            // created; for example, 101 x 50 at 0.5 becomes 50 x 25.
            if (scale != 1.0f && this.OriginalSelImg != null) {
                int newWidth = (int)(this.OriginalSelImg.Width * scale);
                int newHeight = (int)(this.OriginalSelImg.Height * scale);
                Image newImg = ImageOperator.CreateEmptyBitmap(newWidth, newHeight, this.orignialSelImg.PixelFormat, Color.Empty, this.orignialSelImg.HorizontalResolution, this.orignialSelImg.VerticalResolution);
                if (newImg != null)
                {
                    using (Graphics graphics = Graphics.FromImage(newImg))
                    {
                        graphics.InterpolationMode = InterpolationMode.NearestNeighbor;
                        graphics.DrawImage(this.orignialSelImg, new Rectangle(0, 0, newWidth, newHeight));
                    }

                    this.orignialSelImg = newImg;
                }
            }
        }
    }
}
