/*
 * A semi-transparent, topmost, borderless form around an auto-sizing text box, used to type
 * annotation text. The form's size follows the text box plus a DPI-scaled padding on every side,
 * and a dash-dot border is painted around the box in the current text color. Whenever the form
 * moves or ParentEditRegion changes, the box's maximum size is reset, so the box cannot grow past
 * that region's right and bottom edges. The padding ring outside the box is the area
 * PointInMovingArea reports for dragging.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenRecorder;
using Zenvitor.Utils.ScreenRecorder.BaseForms;
using Zenvitor.Utils.ScreenRecorder.Controls;

namespace Zenvitor.Utils.ScreenRecorder
{
	public partial class RecTextInputForm : BaseForm
	{
		public RecTextInputForm()
		{
			InitializeComponent();
            this.TopMost = true;
		    this.txtBoxBorderPen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDot;

            this.DisableUserClose = true;

            // Each move of the form recomputes the text box's size limit from its new position.
            LocationChanged += OnLocationChanged;
		}

        /// <summary>
        /// Its color is reset on every paint to match the text color.
        /// </summary>
        private Pen txtBoxBorderPen = new Pen(Color.Red);


	    #region Public members
 	    public int TextPadding
	    {
	        get { return txtPadding; }
	    }

        public string InputedText
	    {
            get { return this.txtBox.Text; }
	    }

        public StringFormat StrFormat { get { return txtBox.StrFormat; } }

        public Color EditTextColor
	    {
            get { return this.txtBox.ForeColor; }
	        set
	        {
                if (this.txtBox.ForeColor != value)
                {
                    this.txtBox.ForeColor = value;
                    // Repaints so the border, drawn in this color, updates too.
                    this.Invalidate();
                }
	        }
	    }

        public Font EditTextFont
	    {
            get { return this.txtBox.Font; }
	        set
	        {
                this.txtBox.Font = value;
	        }
	    }

        /// <summary>
        /// 6 pixels at the base DPI, scaled on the X axis and used on all four sides.
        /// </summary>
        private readonly int txtPadding = DpiProcessor.GetScaledValue(6, ScaleXY.X);

	    /// <summary>
	    /// Starts as the combined bounds of all screens until a caller sets a region.
	    /// </summary>
	    private Rectangle parentEditRegion = ScreenProcessor.GetAllScreenBounds();
        public Rectangle ParentEditRegion
	    {
	        get { return parentEditRegion; }
	        set
	        {
	            if (parentEditRegion != value)
	            {
	                parentEditRegion = value;

                    OnParentEditRegionChanged();
	            }
	        }
	    }

        /// <summary>
        /// True only for the padding ring: the point must lie on the form but outside the text box,
        /// whose rectangle is in form coordinates. For example, with the form at (200,100) and the
        /// box at (6,6) sized 112×28, (203,103) maps to (3,3) and gives true, while (210,110) maps
        /// to (10,10) and gives false.
        /// </summary>
        public bool PointInMovingArea(Point ptInScreen)
        {
            var ctrlRect = new Rectangle(this.Location, this.Size);
            var txtboxRect = new Rectangle(this.txtBox.Location, this.txtBox.Size);
            return ctrlRect.Contains(ptInScreen) && !txtboxRect.Contains(ptInScreen.X - ctrlRect.X, ptInScreen.Y - ctrlRect.Y);
        }
#endregion Public members

        #region Event handlers
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            this.txtBox.SizeChanged += this.OnTxtboxSizeChanged; //Call textbox.Size = this.minSize only. Avoid double calling.
            this.txtBox.Size = this.txtBox.MinSize; //可触发OnTxtboxSizeChanged事件
            this.UpdateSizeWithTextbox(); //为了解决高分辨率下，textbox初始化之后的宽度计算问题
        }

        

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            //绘制TextBox的边框，随颜色改变
            Rectangle rectInFrm = new Rectangle(this.txtBox.Left - 1, this.txtBox.Top - 1, this.txtBox.Width + 1, this.txtBox.Height + 1);
            this.txtBoxBorderPen.Color = this.txtBox.ForeColor;
            e.Graphics.DrawRectangle(this.txtBoxBorderPen, rectInFrm);
        }

        private void OnTxtboxSizeChanged(object sender, EventArgs e)
        {
            //根据文本框尺寸，更新当前窗体尺寸
            this.UpdateSizeWithTextbox();
        }

        #endregion Event handlers
        
        #region Change controls size
         void UpdateSizeWithTextbox()
        {
            this.SuspendLayout();
            // For example, a 112×28 box with padding 6 gives a 124×40 form.
            this.Width = this.txtBox.Width + this.txtPadding * 2;
            this.Height = this.txtBox.Height + this.txtPadding * 2;
            Rectangle invalidRect = new Rectangle(this.txtBox.Location, this.txtBox.Size);
            // Inflating the area by 3 also repaints the border drawn one pixel outside the box.
            invalidRect.Inflate(3, 3);
            this.Invalidate(invalidRect); //先invalidate区域较大的
            this.ResumeLayout();
        }

         void UpdateTextboxMaxSize()
        {
            // For example, with the region's right edge at 1920, the form's left at 1500 and
            // padding 6, the maximum width is 1920 − 12 − 1500 = 408.
            txtBox.MaxSize = new Size(this.ParentEditRegion.Right - txtPadding * 2 - this.Left
                , this.ParentEditRegion.Bottom - txtPadding * 2 - this.Top);
        }
        #endregion 改变控件大小
		#region Location changed event handlers
	    private void OnLocationChanged(object sender, EventArgs e)
	    {
            UpdateTextboxMaxSize();
	    }

	    private void OnParentEditRegionChanged()
	    {
            UpdateTextboxMaxSize();
	    }
		#endregion Location changed event handlers
	}
}
