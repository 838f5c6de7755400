using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight.Controls
{
    /// <summary>
    /// Base of the library's drawn buttons: normal, hover and pressed images and a tooltip.
    /// </summary>
    internal class ImageButton : Control
    {
        private static readonly ToolTip toolTip = new ToolTip();
        private bool hover, down;
        private Size imageSize = Size.Empty;

        public ImageButton()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
            BackColor = Color.Transparent;
            Cursor = Cursors.Hand;
        }

        public Image ImageNormal { get; set; }
        public Image ImageHover { get; set; }
        public Image ImageDown { get; set; }

        public void SetImages(Image normal, Image hover, Image down)
        {
            ImageNormal = normal;
            ImageHover = hover;
            ImageDown = down;
            Invalidate();
        }

        public void SetImageSize(Size size)
        {
            imageSize = size;
            Invalidate();
        }

        public void SetToolTip(string text)
        {
            toolTip.SetToolTip(this, text);
        }

        /// <summary>Shown as the pressed image.</summary>
        protected virtual bool ShowDown
        {
            get { return down; }
        }

        protected override void OnMouseEnter(EventArgs e) { base.OnMouseEnter(e); hover = true; Invalidate(); }
        protected override void OnMouseLeave(EventArgs e) { base.OnMouseLeave(e); hover = false; down = false; Invalidate(); }
        protected override void OnMouseDown(MouseEventArgs e) { base.OnMouseDown(e); down = e.Button == MouseButtons.Left; Invalidate(); }
        protected override void OnMouseUp(MouseEventArgs e) { base.OnMouseUp(e); down = false; Invalidate(); }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Image image = ShowDown ? ImageDown : hover ? ImageHover : ImageNormal;
            image = image ?? ImageNormal;
            if (image != null)
            {
                Size size = imageSize.IsEmpty ? image.Size : imageSize;
                e.Graphics.DrawImage(image, new Rectangle((Width - size.Width) / 2, (Height - size.Height) / 2, size.Width, size.Height));
            }
        }
    }

    /// <summary>
    /// A toolbar tool. A checkable one toggles on click (or only turns on, with
    /// DisableAutoUncheck) before the Click handlers run.
    /// </summary>
    internal class QuickEditToolbarButton : ImageButton
    {
        private bool isChecked;

        public event EventHandler CheckedChanged = delegate { };

        public bool Checkable { get; set; }
        public bool DisableAutoUncheck { get; set; }
        public bool ShowSubArrow { get; set; }

        public string ToolTipText
        {
            get { return toolTipText; }
            set { toolTipText = value; SetToolTip(value); }
        }
        private string toolTipText = "";

        public bool Checked
        {
            get { return isChecked; }
            set
            {
                if (isChecked != value)
                {
                    isChecked = value;
                    Invalidate();
                    CheckedChanged(this, EventArgs.Empty);
                }
            }
        }

        protected override bool ShowDown
        {
            get { return base.ShowDown || isChecked; }
        }

        protected override void OnClick(EventArgs e)
        {
            if (Checkable)
            {
                Checked = !Checked || DisableAutoUncheck;
            }
            base.OnClick(e);
        }

        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (ShowSubArrow)
            {
                Point[] arrow = { new Point(Width - 8, Height - 4), new Point(Width - 3, Height - 4), new Point(Width - 3, Height - 9) };
                e.Graphics.FillPolygon(Brushes.White, arrow);
            }
        }
    }

    internal class QuickEditToolbarSeperator : Control
    {
        private static readonly Pen pen = new Pen(Color.FromArgb(100, 100, 100));

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.DrawLine(pen, Width / 2, Height / 4, Width / 2, Height * 3 / 4);
        }
    }

    /// <summary>
    /// A slider of whole values from MinValue to MaxValue; clicking or dragging sets the value.
    /// </summary>
    internal class QuickEditScrollbar : Control
    {
        private int value;

        public event EventHandler ValueChanged = delegate { };

        public QuickEditScrollbar()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
            MinValue = 0;
            MaxValue = 10;
        }

        public int MinValue { get; set; }
        public int MaxValue { get; set; }

        public int Value
        {
            get { return value; }
            set
            {
                int v = Math.Max(MinValue, Math.Min(MaxValue, value));
                if (this.value != v)
                {
                    this.value = v;
                    Invalidate();
                    ValueChanged(this, EventArgs.Empty);
                }
            }
        }

        private void SetFromX(int x)
        {
            if (Width > 0 && MaxValue > MinValue)
            {
                Value = MinValue + (int)Math.Round((double)x * (MaxValue - MinValue) / Width);
            }
        }

        protected override void OnMouseDown(MouseEventArgs e) { base.OnMouseDown(e); SetFromX(e.X); }
        protected override void OnMouseMove(MouseEventArgs e) { base.OnMouseMove(e); if (e.Button == MouseButtons.Left) SetFromX(e.X); }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            int y = Height / 2;
            e.Graphics.DrawLine(Pens.Gray, 0, y, Width, y);
            int x = MaxValue > MinValue ? (value - MinValue) * (Width - 6) / (MaxValue - MinValue) : 0;
            e.Graphics.FillRectangle(Brushes.White, x, 0, 6, Height);
        }
    }

    /// <summary>
    /// The colour swatches of the toolbar; a click on one selects it.
    /// </summary>
    internal class QuickEditColorBox : Control
    {
        private static readonly Color[] colors = {
            Color.Red, Color.FromArgb(255, 128, 0), Color.Yellow, Color.FromArgb(0, 200, 0), Color.FromArgb(0, 160, 255),
            Color.Blue, Color.FromArgb(160, 0, 255), Color.White, Color.Gray, Color.Black };
        private Color selectedColor = Color.Red;

        public event EventHandler SelectedColorChanged = delegate { };

        public QuickEditColorBox()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint, true);
        }

        public Color SelectedColor
        {
            get { return selectedColor; }
            set
            {
                if (selectedColor != value)
                {
                    selectedColor = value;
                    Invalidate();
                    SelectedColorChanged(this, EventArgs.Empty);
                }
            }
        }

        private Rectangle GetSwatch(int index)
        {
            int side = Math.Max(1, Math.Min(Height - 4, Width / colors.Length - 2));
            return new Rectangle(2 + index * (side + 2), (Height - side) / 2, side, side);
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            for (int i = 0; i < colors.Length; i++)
            {
                if (GetSwatch(i).Contains(e.Location))
                {
                    SelectedColor = colors[i];
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            for (int i = 0; i < colors.Length; i++)
            {
                Rectangle r = GetSwatch(i);
                using (Brush brush = new SolidBrush(colors[i]))
                {
                    e.Graphics.FillRectangle(brush, r);
                }
                e.Graphics.DrawRectangle(colors[i].ToArgb() == selectedColor.ToArgb() ? Pens.White : Pens.DimGray, r);
            }
        }
    }

    /// <summary>A combo box whose items are drawn flat, text only.</summary>
    internal class FlatComboBox : ComboBox
    {
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            e.DrawBackground();
            if (e.Index >= 0)
            {
                TextRenderer.DrawText(e.Graphics, Items[e.Index].ToString(), Font, e.Bounds, e.ForeColor, TextFormatFlags.VerticalCenter);
            }
            base.OnDrawItem(e);
        }
    }

    /// <summary>
    /// A rounded push button with its text in TextStr; as a form's accept or cancel button it sets
    /// the form's DialogResult.
    /// </summary>
    internal class RoundButton : ImageButton, IButtonControl
    {
        public enum ButtonColorStyle { SolidGray, SolidBlue }

        public ButtonColorStyle ColorStyle { get; set; }
        public bool AutoWidth { get; set; }
        public int HPadding { get; set; }
        public DialogResult DialogResult { get; set; }

        public Image NormalImage { get { return ImageNormal; } set { ImageNormal = value; } }
        public Image HoverImage { get { return ImageHover; } set { ImageHover = value; } }
        public Image DownImage { get { return ImageDown; } set { ImageDown = value; } }
        public Size ImageSize { set { SetImageSize(value); } }

        public string TextStr
        {
            get { return Text; }
            set
            {
                Text = value;
                if (AutoWidth)
                {
                    Width = Math.Max(Width, TextRenderer.MeasureText(value ?? "", Font).Width + HPadding * 2);
                }
                Invalidate();
            }
        }

        public void NotifyDefault(bool value)
        {
        }

        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        protected override void OnClick(EventArgs e)
        {
            Form form = FindForm();
            if (form != null && DialogResult != DialogResult.None)
            {
                form.DialogResult = DialogResult;
            }
            base.OnClick(e);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Color back = ColorStyle == ButtonColorStyle.SolidBlue ? Color.FromArgb(0x39, 0x9b, 0xd4) : Color.FromArgb(0x55, 0x55, 0x55);
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            using (Brush brush = new SolidBrush(back))
            {
                e.Graphics.FillRectangle(brush, ClientRectangle);
            }
            base.OnPaint(e);
            TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }
    }

    internal class CustomCheckBox : CheckBox
    {
        public string TextStr
        {
            get { return Text; }
            set { Text = value; }
        }
    }

    internal class FlatButton : Button
    {
        public FlatButton()
        {
            FlatStyle = FlatStyle.Flat;
        }

        public string TextStr
        {
            get { return Text; }
            set { Text = value; }
        }
    }

    /// <summary>An on/off switch; the text shows the state.</summary>
    internal class SwitchCtrl : CheckBox
    {
        public event EventHandler IsOnChanged = delegate { };

        public SwitchCtrl()
        {
            Appearance = Appearance.Button;
            CheckedChanged += (o, e) => { UpdateText(); IsOnChanged(this, EventArgs.Empty); };
            UpdateText();
        }

        public bool IsOn
        {
            get { return Checked; }
            set { Checked = value; }
        }

        public void UpdateText()
        {
            Text = IsOn ? "ON" : "OFF";
        }
    }

    internal class ToolStripMenuItemEx : ToolStripMenuItem
    {
    }
}
