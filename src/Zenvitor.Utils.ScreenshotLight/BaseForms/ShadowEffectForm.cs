/*
 * Draws a shadow for a ShadowedForm in a separate owned window that is larger than the owner by
 * shadowSize on each side. The constructor hooks the owner's move, resize and visibility events so
 * the shadow keeps its offset and state, and OnLoad sets the first bounds. Handles of open shadow
 * windows sit in a static list behind a lock: each is added in the constructor and removed in
 * OnClosed, and IsSelfShadowForm checks membership. DrawOnBitmapBuffer paints the buffer from a
 * shadow image chosen by ShadowStyle, and changing the style calls UpdateWindowShow.
 */
using Zenvitor.Utils.ScreenshotLight.ResourceMgr;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight.BaseForms {
    /// <summary>
    /// 添加于窗口后面的背景形状窗体，用于实现不规则模态阴影窗口。
    /// </summary>
    internal class ShadowEffectForm : DirectDrawForm {
        /// <summary>
        /// 阴影形状左右上下偏移量
        /// </summary>
        private Padding shadowSize = new Padding(8, 8, 8, 8);

        private ShadowedForm ownerForm;
        private FormShadowStyle shadowStyle;
        private IContainer components = null;

        /// <summary>
        /// 记录阴影窗口句柄，方便在其他地方对于阴影窗口作相关判断
        /// </summary>
        private static List<IntPtr> formHandles = new List<IntPtr>();
        /// <summary>
        /// Single lock shared by add, remove and lookup, so the static handle list is never changed
        /// while another thread searches it.
        /// </summary>
        private static object formHandleMutexObj = new object();

        /// <summary>
        /// 是否是自阴影窗口的句柄
        /// </summary>
        /// <param name="handle"></param>
        /// <returns></returns>
        public static bool IsSelfShadowForm(IntPtr handle) {
            lock (formHandleMutexObj) {
                return formHandles.Contains(handle);
            }
        }

        private static void AddHandle(IntPtr handle) {
            lock (formHandleMutexObj) {
                formHandles.Add(handle);
            }
        }

        private static void RemoveHandle(IntPtr handle) {
            lock (formHandleMutexObj) {
                formHandles.Remove(handle);
            }
        }

        /// <summary>
        /// 阴影显示的风格
        /// </summary>
        public FormShadowStyle ShadowStyle {
            get { return shadowStyle; }
            set {
                // Only a real change calls UpdateWindowShow, so setting the same style again costs
                // nothing.
                if (shadowStyle != value) {
                    shadowStyle = value;
                    UpdateWindowShow();
                }
            }
        }

        /// <summary>
        /// 默认构造
        /// </summary>
        /// <param name="mainFrm"></param>
        public ShadowEffectForm(ShadowedForm mainFrm) {
            InitializeComponent();

            ShowInTaskbar = false;
            ownerForm = mainFrm;
            Owner = ownerForm;
            // Manual placement keeps the Location computed from the owner from being replaced by
            // default window positioning.
            StartPosition = FormStartPosition.Manual;

            if (ownerForm != null) {
                BindMainFormEvents();
                UpdateWindowShow();
            }
            // Reading Handle creates the native window if needed, so the handle is registered even
            // before the form is shown.
            AddHandle(this.Handle);
        }

        protected override void OnLoad(EventArgs e) {
            base.OnLoad(e);

            if (Owner != null) {
                // Example: an owner at (100,50) sized 400x300 with 8-pixel padding gives shadow
                // bounds (92,42) sized 416x316.
                Bounds = new Rectangle(ownerForm.Left - shadowSize.Left, ownerForm.Top - shadowSize.Top, ownerForm.Width + shadowSize.Horizontal, ownerForm.Height + shadowSize.Vertical);
            }
        }
        protected override void OnClosed(EventArgs e) {
            base.OnClosed(e);
            RemoveHandle(this.Handle);
        }

        /// <summary>
        /// 把主窗口相关事件绑定到阴影窗口
        /// </summary>
        private void BindMainFormEvents() {
            if (ownerForm == null)
                return;
            // At first display the owner's visibility and position are read again, in case they
            // changed after construction.
            this.Shown += (sender, e) => {
                this.Visible = ownerForm.Visible;
                Location = new Point(ownerForm.Left - shadowSize.Left, ownerForm.Top - shadowSize.Top);
            };

            ownerForm.LocationChanged += (sender, e) => {
                Location = new Point(ownerForm.Left - shadowSize.Left, ownerForm.Top - shadowSize.Top);
            };
            // Horizontal and Vertical are the sums of both sides, so the shadow stays 16 pixels
            // wider and taller than the owner.
            ownerForm.Resize += (sender, e) => {
                this.Size = new Size(ownerForm.Width + shadowSize.Horizontal, ownerForm.Height + shadowSize.Vertical);
            };
            ownerForm.VisibleChanged += (sender, e) => {
                this.Visible = ownerForm.Visible;
            };
            this.Visible = ownerForm.Visible;
            // TopMost is copied once here; later changes on the owner are not followed.
            this.TopMost = ownerForm.TopMost;
        }

        protected override void DrawOnBitmapBuffer(Bitmap bitmap) {
            using (Graphics g = Graphics.FromImage(bitmap)) {
                // Clearing first means the None style leaves a fully transparent buffer.
                g.Clear(Color.Transparent);

                if (ShadowStyle == FormShadowStyle.None) {
                    return;
                }

                Bitmap shadowImage = GetShadowImage();
                if (shadowImage != null) {
                    // The shadow widths go in the X, Y, Width and Height slots as Left, Top, Right
                    // and Bottom, together with the owner's corner radius and the style's radius.
                    ImageRectHelper.DrawRect(g, shadowImage
                        , new Rectangle(0, 0, bitmap.Width, bitmap.Height)
                        , new Rectangle(shadowSize.Left, shadowSize.Top, shadowSize.Right, shadowSize.Bottom)
                        , ownerForm.CornerRadius
                        , GetShadowRadius());
                }
            }
        }

        /// <summary>
        /// 获取阴影贴图
        /// </summary>
        /// <returns></returns>
        private Bitmap GetShadowImage() {
            switch (ShadowStyle) {
                case FormShadowStyle.RoundGray:
                    return ResourceComm.shadow_round_gray;
                case FormShadowStyle.RectGray:
                    return ResourceComm.shadow_rect_gray;
                case FormShadowStyle.RectBlue:
                    return ResourceComm.shadow_rect_blue;
            }

            // None, or any style not listed, yields no image, so nothing is drawn.
            return null;
        }

        /// <summary>
        /// 圆角半径
        /// </summary>
        /// <returns></returns>
        private int GetShadowRadius() {
            switch (ShadowStyle) {
                case FormShadowStyle.RoundGray:
                    // RoundGray is the only style with a nonzero radius; every other style uses 0.
                    return 6;
            }

            return 0;
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Text = "";
        }
    }
}
