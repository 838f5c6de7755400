using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.Controls;

namespace Zenvitor.Utils.ScreenshotLight
{
    internal class SelectRgionSettingForm : FrameForm, ISelectRegionSettingWindow
    {
        private static readonly int CUSTOM_ITEM_INDEX = 0;
        private static readonly int FULL_SCREEN_INDEX = 1;

        public static string[] PresetSize
        {
            get { return Screenshot.PresetSize; }
        }

        private static System.Collections.Generic.Dictionary<string, System.Drawing.Size>
            presetSizes =
                new System.Collections.Generic.Dictionary<string, System.Drawing.Size>();


        bool ISelectRegionSettingWindow.Visible
        {
            get { return this.Visible; }
            set { this.Visible = value; }
        }

        void ISelectRegionSettingWindow.Close()
        {
            this.Close();
        }

        void ISelectRegionSettingWindow.Show()
        {
            base.Show();
        }

        public event Action SelectedRegionChanged = () => { };
        public event Action IsLockedRatioChanged = () => { };
        public event Action CloseButtonClicked = () => { };
        public event Action OkButtonClicked = () => { };
        public event Action CustomSelected = () => { };

        private Rectangle selectedRegion = Rectangle.Empty;

        public Rectangle SelectedRegion
        {
            get { return this.selectedRegion; }

            set
            {
                if (this.selectedRegion != value)
                {
                    this.selectedRegion = value;
                    OnSelectedRegionChanged();
                }
            }
        }

        private bool evenValueOnly = false;

        public bool EvenValueOnly
        {
            get { return this.evenValueOnly; }

            set
            {
                if (this.evenValueOnly != value)
                {
                    this.evenValueOnly = value;
                    OnEvenValueOnlyChanged();
                }
            }
        }

        public SelectRgionSettingForm()
        {
            InitializeComponent();
            this.Font = Fonts.Font12;
            btnOK.Font = Fonts.Font12;
            this.RoundStyle = BaseForms.RoundStyle.None;
            AddPresetSizes();

            this.VisibleChanged += delegate
            {
                if (this.Visible)
                {
                    UpdateSizeValue();
                    UpdateSelectedPresetSize();
                }
            };
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            OnLanguageChanged();
        }

        protected override void OnCloseButtonClicked()
        {
            CloseButtonClicked();
        }

        private void OnSelectedRegionChanged()
        {
            if (this.Visible)
            {
                UpdateSizeValue();
                UpdateSelectedPresetSize();
            }

            this.SelectedRegionChanged();
        }

        private void OnEvenValueOnlyChanged()
        {
            numWidth.Increment = this.EvenValueOnly ? 2 : 1;
            numHeight.Increment = this.EvenValueOnly ? 2 : 1;
        }

        public Form OwnerForm
        {
            get
            {
                return this.Owner;
            }
            set
            {
                this.Owner = value;
            }
        }

        public int WindowWidth
        {
            get
            {
                return this.Width;
            }
        }

        public int WindowHeight
        {
            get
            {
                return this.Height;
            }
        }

        public Point WindowLocation
        {
            get
            {
                return this.Location;
            }
            set
            {
                this.Location = value;
            }
        }

        public bool IsLockedRatio
        {
            get
            {
                return false;
            }
        }

        private void AddPresetSizes()
        {
            cboPresetSize.Items.Clear();
            cboPresetSize.Items.Add(Zenvitor.CommUtilities.Native.Lang.Get("CommCustom"));
            Rectangle allScreenSize = ScreenProcessor.GetAllScreenBounds();
            string allScreenName = string.Format("{0}({1}x{2})", Zenvitor.CommUtilities.Native.Lang.Get("CommRegionFullScreen"),
                allScreenSize.Width, allScreenSize.Height);
            cboPresetSize.Items.Add(allScreenName);
            if (PresetSize != null)
            {
                for (int i = 0; i < PresetSize.Length; i++)
                {
                    if (i == 0 || i == 3)
                    {
                        cboPresetSize.Items.Add("");
                    }
                    string item = PresetSize[i];
                    Size s = GetPresetRegionSize(item);
                    var validSize = s.Width > 0 && s.Height > 0 && s.Width <= allScreenSize.Width &&
                                    s.Height <= allScreenSize.Height;
                    if (validSize)
                    {
                        cboPresetSize.Items.Add(item);
                        if (!presetSizes.ContainsKey(item))
                        {
                            presetSizes.Add(item, s);
                        }
                    }
                }
            }

            if (cboPresetSize.Items.Count > 0)
            {
                cboPresetSize.SelectedIndex = 0;
            }
        }

        private void UpdateSizeValue()
        {
            this.numWidth.Value = this.SelectedRegion.Width;
            this.numHeight.Value = this.SelectedRegion.Height;
        }

        private void UpdateSelectedPresetSize()
        {
            if (cboPresetSize.Items.Count == 0)
            {
                return;
            }
            
            if (cboPresetSize.SelectedItem != null)
            {
                string text = cboPresetSize.SelectedItem.ToString();
                if (presetSizes.ContainsKey(text) && presetSizes[text] == this.SelectedRegion.Size)
                {
                    //cboPresetSize选中的项已经能表示SelectedRegion, 则无需额外设置选中项.
                    return;
                }
            }

            if (this.SelectedRegion == Screen.FromHandle(this.Handle).Bounds)
            {
                cboPresetSize.SelectedIndex = cboPresetSize.Items.Count > 0 ? FULL_SCREEN_INDEX : 0;
                return;
            }

            if (PresetSize != null)
            {
                for (int i = 0; i < PresetSize.Length; i++)
                {
                    string text = PresetSize[i];
                    if (presetSizes.ContainsKey(text) && presetSizes[text] == this.SelectedRegion.Size)
                    {
                        int index = cboPresetSize.Items.IndexOf(text);
                        if (index >= 0 && index < cboPresetSize.Items.Count)
                        {
                            cboPresetSize.SelectedIndex = index;
                        }
                        return;
                    }
                }
            }

            cboPresetSize.SelectedIndex = CUSTOM_ITEM_INDEX;
        }

        public Size GetPresetRegionSize(string sizeText)
        {
            if (string.IsNullOrEmpty(sizeText))
            {
                return Size.Empty;
            }
            System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex(@"\d+x\d+", System.Text.RegularExpressions.RegexOptions.Compiled);
            System.Text.RegularExpressions.MatchCollection matchs = regex.Matches(sizeText);
            if (matchs.Count > 0)
            {
                var text = matchs[0].Value;
                var sizeValue = text.Split(new char[] { 'x' });
                if (sizeValue.Length > 1)
                {
                    int width;
                    int height;
                    if (int.TryParse(sizeValue[0], out width) && int.TryParse(sizeValue[1], out height))
                    {
                        return new Size(width, height);
                    }
                }
            }

            return Size.Empty;
        }

        private void btnSetOk_Click(object sender, EventArgs e)
        {
            OkButtonClicked();
        }

        private void cboPresetSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            int index = cboPresetSize.SelectedIndex;
            if (index < 0 || index >= cboPresetSize.Items.Count)
            {
                return;
            }
            Rectangle rect = Screen.FromHandle(this.Handle).Bounds;
            if (index == FULL_SCREEN_INDEX)
            {
                this.SelectedRegion = rect;
            }
            else if (index != CUSTOM_ITEM_INDEX)
            {
                Size newSize = GetPresetRegionSize(cboPresetSize.SelectedItem.ToString());
                if (newSize != Size.Empty)
                {
                    int disX = (this.SelectedRegion.Width - newSize.Width) / 2;
                    int x = this.SelectedRegion.Left + disX;
                    //分辨率主屏不是全屏,左右两侧都可能不在屏幕内.
                    if (x < rect.Left || x + newSize.Width > rect.Right)
                    {
                        x = rect.Left;
                    }
                    int disY = (this.SelectedRegion.Height - newSize.Height) / 2;
                    int y = this.SelectedRegion.Top + disY;
                    if (y < rect.Top || y + newSize.Height > rect.Bottom)
                    {
                        y = rect.Top;
                    }
                    var newRegion = new Rectangle(x, y, newSize.Width, newSize.Height);
                    this.SelectedRegion = newRegion;
                }
            }
        }

        private void numWidth_ValueChanged(object sender, EventArgs e)
        {
            int width = (int)numWidth.Value;
            if (EvenValueOnly && width % 2 == 1)
            {
                numWidth.Value = (width + 1 > numWidth.Maximum) ? width - 1 : width + 1;
                return;
            }
            this.SelectedRegion = new Rectangle(this.SelectedRegion.Left, this.SelectedRegion.Top, width, this.SelectedRegion.Height);
        }

        private void numHeight_ValueChanged(object sender, EventArgs e)
        {
            int height = (int)numHeight.Value;
            if (EvenValueOnly && height % 2 == 1)
            {
                numHeight.Value = (height + 1 > numHeight.Maximum) ? height - 1 : height + 1;
                return;
            }
            this.SelectedRegion = new Rectangle(this.SelectedRegion.Left, this.SelectedRegion.Top, this.SelectedRegion.Width, height);
        }

        private void UpdateLayout()
        {
            this.SuspendLayout();
            int distance = DpiProcessor.GetScaledValue(8);
            int contentHeight = HEADER_HEIGHT + (Height - HEADER_HEIGHT) / 2;
            this.lblWidth.Top = contentHeight - this.lblWidth.Height / 2;
            this.numWidth.Location = new Point(this.lblWidth.Right + distance, contentHeight - this.numWidth.Height / 2);
            this.lblHeight.Location = new Point(this.numWidth.Right + distance * 2, contentHeight -  this.lblHeight.Height / 2);
            this.numHeight.Location = new Point(this.lblHeight.Right + distance, contentHeight - this.numHeight.Height / 2);
            this.cboPresetSize.Location = new Point(this.numHeight.Right + distance * 2, contentHeight -  this.cboPresetSize.Height / 2);
            btnOK.Location = new Point(Width - distance * 2 - btnOK.Width, contentHeight - btnOK.Height / 2);
            this.ResumeLayout();
        }

        private void OnLanguageChanged()
        {
            this.Text = Zenvitor.CommUtilities.Native.Lang.Get("CommSelectRegion");
            //
            // lblWidth
            //
            this.lblWidth.Text = Zenvitor.CommUtilities.Native.Lang.Get("CommWidth");
            //
            // lblHeight
            //
            this.lblHeight.Text = Zenvitor.CommUtilities.Native.Lang.Get("CommHeight");
            btnOK.TextStr = Zenvitor.CommUtilities.Native.Lang.Get("ButtonOK");
            UpdateLayout();
        }

        private System.ComponentModel.IContainer components = null;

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SelectRgionSettingForm));
            this.cboPresetSize = new System.Windows.Forms.ComboBox();
            this.btnOK = new Zenvitor.Utils.ScreenshotLight.Controls.RoundButton();
            this.numHeight = new System.Windows.Forms.NumericUpDown();
            this.numWidth = new System.Windows.Forms.NumericUpDown();
            this.lblHeight = new System.Windows.Forms.Label();
            this.lblWidth = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.numHeight)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numWidth)).BeginInit();
            this.SuspendLayout();
            //
            // cboPresetSize
            //
            this.cboPresetSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboPresetSize.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cboPresetSize.FormattingEnabled = true;
            this.cboPresetSize.Location = new System.Drawing.Point(243, 45);
            this.cboPresetSize.Name = "cboPresetSize";
            this.cboPresetSize.Size = new System.Drawing.Size(224, 23);
            this.cboPresetSize.TabIndex = 10;
            this.cboPresetSize.SelectedIndexChanged += new System.EventHandler(this.cboPresetSize_SelectedIndexChanged);
            //
            // btnOK
            //
            this.btnOK.AutoWidth = false;
            this.btnOK.BackColor = System.Drawing.Color.Transparent;
            this.btnOK.ColorStyle = Zenvitor.Utils.ScreenshotLight.Controls.RoundButton.ButtonColorStyle.SolidGray;
            this.btnOK.DownImage = null;
            this.btnOK.Font = new System.Drawing.Font("Arial", 9F);
            this.btnOK.ForeColor = System.Drawing.Color.White;
            this.btnOK.HoverImage = null;
            this.btnOK.HPadding = 32;
            this.btnOK.ImageSize = new System.Drawing.Size(0, 0);
            this.btnOK.Location = new System.Drawing.Point(446, 54);
            this.btnOK.Name = "btnOK";
            this.btnOK.NormalImage = null;
            this.btnOK.Size = new System.Drawing.Size(92, 26);
            this.btnOK.TabIndex = 5;
            this.btnOK.TextStr = "OK";
            this.btnOK.Click += new System.EventHandler(this.btnSetOk_Click);
            //
            // numHeight
            //
            this.numHeight.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.numHeight.Location = new System.Drawing.Point(186, 46);
            this.numHeight.Maximum = new decimal(new int[] { 9999, 0, 0, 0 });
            this.numHeight.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            this.numHeight.Name = "numHeight";
            this.numHeight.Size = new System.Drawing.Size(50, 17);
            this.numHeight.TabIndex = 9;
            this.numHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.numHeight.Value = new decimal(new int[] { 1, 0, 0, 0 });
            this.numHeight.ValueChanged += new System.EventHandler(this.numHeight_ValueChanged);
            //
            // numWidth
            //
            this.numWidth.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.numWidth.Location = new System.Drawing.Point(74, 46);
            this.numWidth.Maximum = new decimal(new int[] { 9999, 0, 0, 0 });
            this.numWidth.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            this.numWidth.Name = "numWidth";
            this.numWidth.Size = new System.Drawing.Size(50, 17);
            this.numWidth.TabIndex = 8;
            this.numWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.numWidth.Value = new decimal(new int[] { 1, 0, 0, 0 });
            this.numWidth.ValueChanged += new System.EventHandler(this.numWidth_ValueChanged);
            //
            // lblHeight
            //
            this.lblHeight.AutoSize = true;
            this.lblHeight.ForeColor = System.Drawing.Color.FromArgb(221, 221, 221);
            this.lblHeight.Location = new System.Drawing.Point(130, 44);
            this.lblHeight.Name = "lblHeight";
            this.lblHeight.Size = new System.Drawing.Size(43, 15);
            this.lblHeight.TabIndex = 7;
            this.lblHeight.Text = "Height";
            this.lblHeight.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // lblWidth
            //
            this.lblWidth.AutoSize = true;
            this.lblWidth.ForeColor = System.Drawing.Color.FromArgb(221, 221, 221);
            this.lblWidth.Location = new System.Drawing.Point(18, 44);
            this.lblWidth.Name = "lblWidth";
            this.lblWidth.Size = new System.Drawing.Size(38, 15);
            this.lblWidth.TabIndex = 6;
            this.lblWidth.Text = "Width";
            this.lblWidth.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // SelectRgionSettingForm
            //
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(564, 92);
            this.Controls.Add(this.cboPresetSize);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.numHeight);
            this.Controls.Add(this.numWidth);
            this.Controls.Add(this.lblHeight);
            this.Controls.Add(this.lblWidth);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Location = new System.Drawing.Point(0, 0);
            this.Name = "SelectRgionSettingForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "SelectRgionSettingForm";
            ((System.ComponentModel.ISupportInitialize)(this.numHeight)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numWidth)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.ComboBox cboPresetSize;
        private Zenvitor.Utils.ScreenshotLight.Controls.RoundButton btnOK;
        private System.Windows.Forms.NumericUpDown numHeight;
        private System.Windows.Forms.NumericUpDown numWidth;
        private System.Windows.Forms.Label lblHeight;
        private System.Windows.Forms.Label lblWidth;
    }
}
