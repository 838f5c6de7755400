/*
 * Makes a ToolStripButton that swaps its image by state. The Image getter picks DownImage while
 * pressed, HoverImage when selected or when checked with HoverImageAsChecked set, and NormalImage
 * otherwise. If the picked image is null, it falls back to NormalImage and then to the base image.
 */
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenRecorder.Controls
{
    public class ToolStripButtonEx : ToolStripButton
    {
        private Image normalImage;
        private Image hoverImage;
        private Image downImage;

        private System.ComponentModel.IContainer components;

        public ToolStripButtonEx()
            : base()
        {
            InitializeComponent();
        }

        /// <summary>
        /// When true, a checked button keeps its hover image while the mouse is away.
        /// </summary>
        [DefaultValue(false)]
        public bool HoverImageAsChecked { get; set; }

        public Image NormalImage
        {
            get { return normalImage; }
            set { normalImage = value; }
        }

        public Image HoverImage
        {
            get { return hoverImage; }
            set { hoverImage = value; }
        }

        public Image DownImage
        {
            get { return downImage; }
            set { downImage = value; }
        }

        public void SetImages(Image imgNormal, Image imgHover, Image imgDown)
        {
            // Also sets the base image, which is the last fallback of the getter.
            this.Image = imgNormal;
            this.NormalImage = imgNormal;
            this.HoverImage = imgHover;
            this.DownImage = imgDown;
        }

        public override Image Image
        {
            get
            {
                // Pressed outranks hover. For example, a pressed, checked and selected button
                // shows DownImage.
                Image img = Pressed ? DownImage : ((Selected || (HoverImageAsChecked && Checked)) ? HoverImage : NormalImage);
                return img == null ? (NormalImage == null ? base.Image : NormalImage) : img;
            }
            set
            {
                // Only the base image changes, so while NormalImage is set the getter never
                // returns this value.
                base.Image = value;
            }
        }

        #region 设计器代码

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }

        #endregion
    }
}
