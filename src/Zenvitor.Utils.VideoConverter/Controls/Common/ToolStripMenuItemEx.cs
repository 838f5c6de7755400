/*
 * Menu item that swaps its image, text color and background between fixed normal and hover values
 * as the mouse enters and leaves. Mouse events set MouseIsOn. A change there, or in Enabled,
 * Checked or either AsChecked flag, recomputes the shown values through the Update methods. A
 * checked item can show the hover image and text color but never the hover background. A disabled
 * item always shows the normal set.
 */
#region using directives

using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

#endregion

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class ToolStripMenuItemEx : ToolStripMenuItem
    {
        /// <summary>
        /// Changed only through MouseIsOn, so the look is recomputed whenever it changes.
        /// </summary>
        private bool mouseIsOn;
        private Image normalImage;
        private Image hoverlImage;
        private Image downImage;
        /// <summary>
        /// Hides the base field. It is created in InitializeComponent and disposed with the item.
        /// </summary>
        private new IContainer components;

        /// <summary>
        /// These colors are readonly and their public properties ignore assignment, so the item
        /// always uses these values.
        /// </summary>
        private readonly Color hoverBackColor = Color.FromArgb(243, 247, 250);
        private readonly Color hoverForeColor = Color.FromArgb(99, 168, 235);
        private readonly Color normalBackColor = Color.White;
        private readonly Color normalForeColor = Color.FromArgb(102, 102, 102);

        private bool hoverForeColorAsChecked = true;
        public ToolStripMenuItemEx()
        {
            InitializeComponent();
            Font = Fonts.Font12;
            // Written through base because this class's ForeColor property discards assignments.
            base.ForeColor = NormalForeColor;
            base.BackColor = NormalBackColor;
            // Vertical padding of 4 above and below, scaled by DpiEx.
            base.Padding = DpiEx.GetScaledPadding(0, 4, 0, 4);
        }

        /// <summary>
        /// Returns the current text color. Assignments are dropped, because UpdateForeColor sets
        /// the color from the item's state.
        /// </summary>
        public new Color ForeColor
        {
            get { return base.ForeColor; }
            set { }
        }

        [DefaultValue(typeof(Padding), "0,4,0,4")]
        public override Padding Padding
        {
            get { return base.Padding; }
            set { base.Padding = value; }
        }

        private bool hoverImageAsChecked = true;

        [DefaultValue(true)]
        public bool HoverImageAsChecked
        {
            get { return hoverImageAsChecked; }
            set
            {
                // Only an actual change refreshes the image.
                if (hoverImageAsChecked != value)
                {
                    hoverImageAsChecked = value;
                    UpdateImage();
                }
            }
        }

        [DefaultValue(true)]
        public bool HoverForeColorAsChecked
        {
            get { return hoverForeColorAsChecked; }
            set
            {
                if (hoverForeColorAsChecked != value)
                {
                    hoverForeColorAsChecked = value;
                    UpdateForeColor();
                }
            }
        }

        public Color NormalForeColor
        {
            get { return normalForeColor; }
            set { }
        }

        public Color HoverForeColor
        {
            get { return hoverForeColor; }
            set { }
        }

        public Color NormalBackColor
        {
            get { return normalBackColor; }
            set {  }
        }

        public Color HoverBackColor
        {
            get { return hoverBackColor; }
            set { }
        }

        public Image NormalImage
        {
            get { return normalImage; }
            set
            {
                normalImage = value;
                UpdateImage();
            }
        }

        public Image HoverImage
        {
            get { return hoverlImage; }
            set
            {
                hoverlImage = value;
                UpdateImage();
            }
        }

        public Image DownImage
        {
            get { return downImage; }
            set { downImage = value; }
        }

        private bool MouseIsOn
        {
            get { return mouseIsOn; }
            set
            {
                // Acting only on change means repeated enter or leave events recompute nothing.
                if (mouseIsOn != value)
                {
                    mouseIsOn = value;
                    UpdateImage();
                    UpdateForeColor();
                    UpdateBackColor();
                }
            }
        }

        /// <summary>
        /// Each setter refreshes the shown image.
        /// </summary>
        public void SetImages(Image normalImg, Image hoverImg)
        {
            NormalImage = normalImg;
            HoverImage = hoverImg;
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            MouseIsOn = true;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            MouseIsOn = false;
        }


        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);
            UpdateImage();
            UpdateForeColor();
            UpdateBackColor();
        }

        /// <summary>
        /// The background does not depend on Checked, so only the image and text color are
        /// refreshed.
        /// </summary>
        protected override void OnCheckedChanged(EventArgs e)
        {
            base.OnCheckedChanged(e);
            UpdateImage();
            UpdateForeColor();
        }

        private void UpdateImage()
        {
            // Example: an enabled, unhovered, checked item with HoverImageAsChecked true gets
            // HoverImage. The same item disabled gets NormalImage. Null images are assigned as
            // they are.
            Image = Enabled && (MouseIsOn || (Checked && HoverImageAsChecked)) ? HoverImage : NormalImage;
        }

        private void UpdateForeColor()
        {
            base.ForeColor = Enabled && (MouseIsOn || (Checked && HoverForeColorAsChecked)) ? HoverForeColor : NormalForeColor;
        }

        private void UpdateBackColor()
        {
            // The background depends only on hover and Enabled.
            base.BackColor = Enabled && MouseIsOn ? HoverBackColor : NormalBackColor;
        }


        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new Container();
        }
    }
}
