/*
 * Draws a window shadow as a separate click-through layered window that follows another form.
 * ShadowEffectForm listens to its owner's move, resize and visibility events. On each resize it
 * renders a bitmap 8 pixels larger than the owner on every side. ImageRectHelper.DrawRect fills
 * only the border band of that bitmap with slices of a shadow image and leaves the centre
 * transparent. LayeredForm.UpdateLayeredWindow then pushes the bitmap to the screen with per-pixel
 * alpha, so the owner shows through the empty middle.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

using System.ComponentModel;
using Zenvitor.Utils.ScreenRecorder.Imaging;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.Utils.ScreenRecorder.BaseForms
{
    /// <summary>
    /// 图片形式的影子效果
    /// </summary>
    internal static class ImageRectHelper
    {
        /// <summary>
        /// Each value is a bitwise OR of ContentAlignment flags, so a test like (align &amp;
        /// anyRight) != 0 matches any of the three alignments in that column or row.
        /// </summary>
        public static ContentAlignment anyRight = (ContentAlignment)1092;  //TopRight | MiddleRight | BottomRight
        public static ContentAlignment anyTop = (ContentAlignment)7;// TopRight | TopCenter | TopLeft
        public static ContentAlignment anyBottom = (ContentAlignment)1792;// BottomRight | BottomCenter | BottomLeft
        public static ContentAlignment anyCenter = (ContentAlignment)546;// TopCenter | MiddleCenter | BottomCenter
        public static ContentAlignment anyMiddle = (ContentAlignment)112;// MiddleRight | MiddleCenter | MiddleLeft

        /// <summary>
        /// 画一个有边角的矩形
        /// </summary>
        /// <param name="g"></param>
        /// <param name="img"></param>
        /// <param name="r">矩形范围</param>
        /// <param name="lr">圆角大小</param>
        public static void DrawRect(Graphics g, Image img, Rectangle r, Rectangle lr)
        {
            if (img == null)
                return;

            // DrawRect copies the eight edge and corner slices of img onto r and leaves the centre
            // undrawn. lr is read as four margins rather than a rectangle: Left is the left band
            // width, Top the top band height, Width the right band width and Height the bottom
            // band height. Corners are copied at their own size and edges are stretched. For
            // example, with margins of 8 and r = 416x316, the top edge source is img.Width-16 wide
            // and is stretched to 400 pixels.
            Rectangle rs; //原图找剪切矩形
            Rectangle rt;  //目标绘制矩形。

            int rsLeft = 0;
            int rsTop = 0;

            int rtLeft = r.Left;
            int rtTop = r.Top;

            //绘制四个边角
            //左上角
            rs = new Rectangle(rsLeft, rsTop, lr.Left, lr.Top);
            rt = new Rectangle(rtLeft, rtTop, lr.Left, lr.Top);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);
            //左下角
            rs = new Rectangle(rsLeft, rsTop + img.Height - lr.Height, lr.Left, lr.Height);
            rt = new Rectangle(rtLeft, rtTop + r.Height - lr.Height, lr.Left, lr.Height);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);

            //左侧
            rs = new Rectangle(rsLeft, rsTop + lr.Top, lr.Left, img.Height - lr.Top - lr.Height);
            rt = new Rectangle(rtLeft, rtTop + lr.Top, lr.Left, r.Height - lr.Top - lr.Height);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);

            //上边
            rs = new Rectangle(rsLeft + lr.Left, rsTop, img.Width - lr.Left - lr.Width, lr.Top);
            rt = new Rectangle(rtLeft + lr.Left, rtTop, r.Width - lr.Left - lr.Width, lr.Top);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);


            //右上角
            rs = new Rectangle(rsLeft + img.Width - lr.Width, rsTop, lr.Width, lr.Top);
            rt = new Rectangle(rtLeft + r.Width - lr.Width, rtTop, lr.Width, lr.Top);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);


            //右侧
            rs = new Rectangle(rsLeft + img.Width - lr.Width, rsTop + lr.Top, lr.Width, img.Height - lr.Top - lr.Height);
            rt = new Rectangle(rtLeft + r.Width - lr.Width, rtTop + lr.Top, lr.Width, r.Height - lr.Top - lr.Height);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);

            //右下角
            rs = new Rectangle(rsLeft + img.Width - lr.Width, rsTop + img.Height - lr.Height, lr.Width, lr.Height);
            rt = new Rectangle(rtLeft + r.Width - lr.Width, rtTop + r.Height - lr.Height, lr.Width, lr.Height);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);

            //下侧
            rs = new Rectangle(rsLeft + lr.Left, rsTop + img.Height - lr.Height, img.Width - lr.Left - lr.Width, lr.Height);
            rt = new Rectangle(rtLeft + lr.Left, rtTop + r.Height - lr.Height, r.Width - lr.Left - lr.Width, lr.Height);
            g.DrawImage(img, rt, rs, GraphicsUnit.Pixel);

        }
    }

    /// <summary>
    /// 分层效果的Form，实现透明效果。
    /// </summary>
    public class LayeredForm : BaseForm
    {
        /// <summary>
        /// Disposed in Dispose, but never assigned in this class.
        /// </summary>
        private System.ComponentModel.IContainer components;
        public LayeredForm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// WS_EX_LAYERED lets UpdateLayeredWindow supply the window's pixels with per-pixel alpha.
        /// Together with WS_EX_TRANSPARENT, mouse input passes through to windows underneath. The
        /// styles are skipped in design mode, where the designer must paint the form normally.
        /// </summary>
        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams baseCreateParams = base.CreateParams;

                if (!this.DesignMode)
                {
                    baseCreateParams.ExStyle |= 0x00080000 | 0x00000020; // WS_EX_LAYERED | WS_EX_TRANSPARENT
                }
                return baseCreateParams;
            }
        }

        /// <summary>
        /// 更新带透明效果的绘图
        /// 这个代码一定时间内可以重用，故新建了这个类，不弄成抽象类.
        /// 这段来自网络，具体可参考：http://www.codeproject.com/Articles/15758/Vista-Aero-Opacity-for-Winforms
        /// http://www.codeproject.com/Articles/390621/UpdateLayeredWindow-How-are-you-
        /// </summary>
        public void UpdateLayeredWindow(Bitmap bitmap)//_位图透明更新层窗口
        {
            // UpdateLayeredWindow converts the managed bitmap into a GDI bitmap and selects it
            // into a memory DC compatible with the screen. It then hands that DC to the Win32
            // call, which places the window at Left/Top with size Width x Height. The bitmap
            // should therefore already match the form's current size. The caller keeps ownership
            // of bitmap. The temporary GDI handle is freed here.
            if (bitmap == null)
                return;

            IntPtr oldBitmap = IntPtr.Zero;
            IntPtr screenDc = Win32.GetDC(IntPtr.Zero);
            IntPtr hBitmap = IntPtr.Zero;
            IntPtr memDc = Win32.CreateCompatibleDC(screenDc);

            try
            {
                Win32.Point topLoc = new Win32.Point(this.Left, this.Top);
                Win32.Size bitMapSize = new Win32.Size(this.Width, this.Height);
                Win32.BLENDFUNCTION blendFunc = new Win32.BLENDFUNCTION();
                Win32.Point srcLoc = new Win32.Point(0, 0);

                hBitmap = bitmap.GetHbitmap(Color.FromArgb(0));  //替代bitmap.GetHbitmap();
                oldBitmap = Win32.SelectObject(memDc, hBitmap);

                // AC_SRC_ALPHA with ULW_ALPHA makes the bitmap's own alpha channel decide
                // visibility. A constant alpha of 255 leaves that per-pixel alpha unscaled.
                blendFunc.BlendOp = Win32.AC_SRC_OVER;
                blendFunc.SourceConstantAlpha = byte.Parse("255");  // 透明
                blendFunc.AlphaFormat = Win32.AC_SRC_ALPHA;
                blendFunc.BlendFlags = 0;

                Win32.UpdateLayeredWindow(this.Handle, screenDc, ref topLoc, ref bitMapSize, memDc, ref srcLoc, 0, ref blendFunc, Win32.ULW_ALPHA);
            }
            finally
            {
                // The previous bitmap is selected back before DeleteObject, because a GDI bitmap
                // still selected into a DC is not released. The screen DC and memory DC are freed
                // even if the update throws.
                if (hBitmap != IntPtr.Zero)
                {
                    Win32.SelectObject(memDc, oldBitmap);
                    Win32.DeleteObject(hBitmap);
                }
                Win32.ReleaseDC(IntPtr.Zero, screenDc);
                Win32.DeleteDC(memDc);
            }
        }

        /// <summary>
        /// 更新带透明效果的绘图
        /// </summary>
        public void UpdateLayeredWindowFromHbitmap(IntPtr hBitmap)
        {
            // Same update as UpdateLayeredWindow, but for a caller-supplied GDI bitmap. Ownership
            // of hBitmap passes to this method: it is deleted in the finally block, so the caller
            // must not use or delete it afterwards.
            if (hBitmap == IntPtr.Zero)
                return;

            IntPtr oldBitmap = IntPtr.Zero;
            IntPtr screenDc = Win32.GetDC(IntPtr.Zero);
            IntPtr memDc = Win32.CreateCompatibleDC(screenDc);

            try
            {
                // Negative coordinates are allowed, so a shadow window can extend past the
                // screen's left or top edge.
                Win32.Point topLoc = new Win32.Point(this.Left, this.Top);  //这里window侧角会使用左上来定位，为了可以超出左上角，用负值可用
                Win32.Size bitMapSize = new Win32.Size(this.Width, this.Height);
                Win32.BLENDFUNCTION blendFunc = new Win32.BLENDFUNCTION();
                Win32.Point srcLoc = new Win32.Point(0, 0);
                oldBitmap = Win32.SelectObject(memDc, hBitmap);

                blendFunc.BlendOp = Win32.AC_SRC_OVER;
                blendFunc.SourceConstantAlpha = byte.Parse("255");// 透明
                blendFunc.AlphaFormat = Win32.AC_SRC_ALPHA;
                blendFunc.BlendFlags = 0;

                Win32.UpdateLayeredWindow(this.Handle, screenDc, ref topLoc, ref bitMapSize, memDc, ref srcLoc, 0, ref blendFunc, Win32.ULW_ALPHA);
            }
            finally
            {
                if (hBitmap != IntPtr.Zero)
                {
                    Win32.SelectObject(memDc, oldBitmap);
                    Win32.DeleteObject(hBitmap);
                }
                Win32.ReleaseDC(IntPtr.Zero, screenDc);
                Win32.DeleteDC(memDc);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(284, 262);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "LayeredForm";
            this.Text = "";
            this.ResumeLayout(false);
        }
    }

    /// <summary>
    ///  这个类实现了 阴影效果
    /// </summary>
    public class ShadowEffectForm : LayeredForm
    {
        System.ComponentModel.IContainer components;
        /// <summary>
        /// The form whose outline this shadow follows. When it is null, the constructor binds
        /// nothing and UpdateWindow does nothing.
        /// </summary>
        private ShadowedForm ownerForm;
        /// <summary>
        /// Width of the shadow band on each side. The window is Horizontal (16) and Vertical (16)
        /// pixels larger than the owner and offset by Left/Top (8) up and left.
        /// </summary>
        private Padding shadowSize = new Padding(8, 8, 8, 8);

        /// <summary>
        /// mainFrm只是实现阴影效果，所以使用ShadowedForm简单就好了，这里没有检测循环引用的问题.
        /// </summary>
        /// <param name="mainFrm"></param>
        public ShadowEffectForm(ShadowedForm mainFrm)
            : base()
        {
            // Setting Owner ties the shadow's window to the owner's. UpdateWindow runs only after
            // BindMainFormEvents has sized this form, because the layered update uses this form's
            // Width and Height.
            InitializeComponent();
            this.ShowInTaskbar = false;
            this.ownerForm = mainFrm;
            this.Owner = this.ownerForm;
            if (this.ownerForm != null)
            {
                BindMainFormEvents();
                this.UpdateWindow();
            }
        }

        private void BindMainFormEvents()
        {
            if (this.ownerForm == null)
                return;

            // None of these handlers are removed, so they live as long as the owner.
            this.Shown += (a, b) =>
            {
                // On first show, the position is snapped again to owner.Left-8, owner.Top-8 so the
                // band surrounds the owner exactly.
                this.Location = new Point(this.ownerForm.Left - shadowSize.Left, this.ownerForm.Top - shadowSize.Top);
            };
            this.ownerForm.LocationChanged += (a, b) =>
            {
                this.Location = new Point(this.ownerForm.Left - shadowSize.Left, this.ownerForm.Top - shadowSize.Top);
            };
            // The size must be set before UpdateWindow. The new bitmap is built from the owner's
            // size, while the layered update uses this form's size, and the two must agree.
            this.ownerForm.Resize += (a, b) =>
            {
                this.Width = this.ownerForm.Width + shadowSize.Horizontal;
                this.Height = this.ownerForm.Height + shadowSize.Vertical;
                this.UpdateWindow();
            };
            this.ownerForm.VisibleChanged += (a, b) =>
            {
                this.Visible = this.ownerForm.Visible;
            };
            // Initial sync, so the shadow matches an owner that is already visible or positioned.
            this.Visible = this.ownerForm.Visible;
            this.Width = this.ownerForm.Width + shadowSize.Horizontal;
            this.Height = this.ownerForm.Height + shadowSize.Vertical;
            this.Location = new Point(this.ownerForm.Left - shadowSize.Left, this.ownerForm.Top - shadowSize.Top);
            this.TopMost = this.ownerForm.TopMost;
        }

        /// <summary>
        /// 设置以图片的方式来实现阴影
        /// </summary>
        public void UpdateWindow()
        {
            // The bitmap starts fully transparent, and only the border band is painted.
            // Pixel-format checks guard that alpha is present before pushing it. For an owner of
            // 400x300, the bitmap is 416x316, the margins are 8,8,8,8, and a 400x300 hole stays
            // transparent over the owner.
            if (this.ownerForm == null)
                return;

            using (Bitmap bitmap = new Bitmap(ownerForm.Width + shadowSize.Horizontal, ownerForm.Height + shadowSize.Vertical))
            {
                if (!Image.IsCanonicalPixelFormat(bitmap.PixelFormat) || !Image.IsAlphaPixelFormat(bitmap.PixelFormat)) //验证PixelFormat的值是否表示32 位带符号的 Alpha 索引格式
                    return;

                using (Graphics g = Graphics.FromImage(bitmap))
                {
                    g.SmoothingMode = SmoothingMode.HighQuality;
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                    // The padding is passed as the margins rectangle DrawRect expects: Left, Top,
                    // then Right in the Width slot and Bottom in the Height slot.
                    ImageRectHelper.DrawRect(g, ResMgr.Table.FormShadow, new Rectangle(0, 0, bitmap.Width, bitmap.Height), new Rectangle(shadowSize.Left, shadowSize.Top, shadowSize.Right, shadowSize.Bottom));
                    this.UpdateLayeredWindow(bitmap);
                }
            }
        }

        /// <summary>
        /// Releases the container created in InitializeComponent before the base form is disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Text = "";
        }
    }
}
