namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    internal partial class FormEditor
    {
        /// <summary>
        /// Lays out the effect sliders and the watermark page, including their value ranges and
        /// defaults.
        /// </summary>
        private void InitializeComponentPart4()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(FormEditor));
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack3 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack4 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack5 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack6 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack7 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack8 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack9 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack10 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack11 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack12 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack13 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack14 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack15 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient3 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient4 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            colorLinearGradient1.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(41)))), ((int)(((byte)(46)))));
            colorLinearGradient1.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(41)))), ((int)(((byte)(46)))));
            this.trackEffectSaturation.SliderColorHigh = colorLinearGradient1;
            colorLinearGradient2.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(109)))), ((int)(((byte)(126)))), ((int)(((byte)(151)))));
            colorLinearGradient2.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(109)))), ((int)(((byte)(126)))), ((int)(((byte)(151)))));
            this.trackEffectSaturation.SliderColorLow = colorLinearGradient2;
            this.trackEffectSaturation.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackEffectSaturation.SliderHighlightPt")));
            this.trackEffectSaturation.SliderIndentAdjust = -4;
            this.trackEffectSaturation.SliderSize = new System.Drawing.Size(20, 20);
            this.trackEffectSaturation.SliderWidthHigh = 1F;
            this.trackEffectSaturation.SliderWidthLow = 1F;
            this.trackEffectSaturation.TabIndex = 13;
            this.trackEffectSaturation.ThumbImage = null;
            this.trackEffectSaturation.TickThickness = 1F;
            this.trackEffectSaturation.TrackImageHigh = null;
            this.trackEffectSaturation.TrackImageLow = null;
            this.trackEffectSaturation.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackEffectSaturation.UpDownShow = false;
            this.trackEffectSaturation.ValueAdjusted = 0F;
            this.trackEffectSaturation.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackEffectSaturation.ValueDivisor = Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackEffectSaturation.ValueStrFormat = null;
            // 
            // lblEffectSaturation
            // 
            this.lblEffectSaturation.AutoSize = true;
            this.lblEffectSaturation.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblEffectSaturation.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx10.SetColumnSpan(this.lblEffectSaturation, 2);
            this.lblEffectSaturation.CursorDefault = null;
            this.lblEffectSaturation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblEffectSaturation.ExStyleTransparent = false;
            this.lblEffectSaturation.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblEffectSaturation.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblEffectSaturation.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblEffectSaturation.Location = new System.Drawing.Point(2, 438);
            this.lblEffectSaturation.Margin = new System.Windows.Forms.Padding(2, 8, 2, 2);
            this.lblEffectSaturation.Name = "lblEffectSaturation";
            this.lblEffectSaturation.Padding = new System.Windows.Forms.Padding(0, 0, 16, 0);
            this.lblEffectSaturation.Size = new System.Drawing.Size(584, 37);
            this.lblEffectSaturation.TabIndex = 12;
            this.lblEffectSaturation.Text = "Saturation:";
            this.lblEffectSaturation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // trackEffectBrightness
            // 
            this.trackEffectBrightness.BackColor = System.Drawing.Color.Transparent;
            this.trackEffectBrightness.ClipRangeHigh = ((long)(0));
            this.trackEffectBrightness.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackEffectBrightness.ClipRangeImageHigh")));
            this.trackEffectBrightness.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackEffectBrightness.ClipRangeImageLow")));
            this.trackEffectBrightness.ClipRangeLow = ((long)(0));
            colorPack1.Border = System.Drawing.Color.Transparent;
            colorPack1.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack1.Highlight = System.Drawing.Color.White;
            this.trackEffectBrightness.ColorDown = colorPack1;
            colorPack2.Border = System.Drawing.Color.Transparent;
            colorPack2.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack2.Highlight = System.Drawing.Color.White;
            this.trackEffectBrightness.ColorHover = colorPack2;
            colorPack3.Border = System.Drawing.Color.Transparent;
            colorPack3.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack3.Highlight = System.Drawing.Color.White;
            this.trackEffectBrightness.ColorUp = colorPack3;
            this.trackEffectBrightness.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackEffectBrightness.EnableClipRanges = false;
            this.trackEffectBrightness.FloatValue = false;
            this.trackEffectBrightness.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackEffectBrightness.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackEffectBrightness.IsKeepSections = true;
            this.trackEffectBrightness.JumpToMouse = true;
            this.trackEffectBrightness.Label = null;
            this.trackEffectBrightness.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackEffectBrightness.Location = new System.Drawing.Point(1, 369);
            this.trackEffectBrightness.Margin = new System.Windows.Forms.Padding(1);
            this.trackEffectBrightness.MinValue = -100;
            this.trackEffectBrightness.Name = "trackEffectBrightness";
            this.trackEffectBrightness.ShowFocus = false;
            this.trackEffectBrightness.Size = new System.Drawing.Size(450, 60);
            this.trackEffectBrightness.SliderColorHigh = colorLinearGradient1;
            this.trackEffectBrightness.SliderColorLow = colorLinearGradient2;
            this.trackEffectBrightness.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackEffectBrightness.SliderHighlightPt")));
            this.trackEffectBrightness.SliderIndentAdjust = -4;
            this.trackEffectBrightness.SliderSize = new System.Drawing.Size(20, 20);
            this.trackEffectBrightness.SliderWidthHigh = 1F;
            this.trackEffectBrightness.SliderWidthLow = 1F;
            this.trackEffectBrightness.TabIndex = 10;
            this.trackEffectBrightness.ThumbImage = null;
            this.trackEffectBrightness.TickThickness = 1F;
            this.trackEffectBrightness.TrackImageHigh = null;
            this.trackEffectBrightness.TrackImageLow = null;
            this.trackEffectBrightness.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackEffectBrightness.UpDownShow = false;
            this.trackEffectBrightness.ValueAdjusted = 0F;
            this.trackEffectBrightness.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackEffectBrightness.ValueDivisor = Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackEffectBrightness.ValueStrFormat = null;
            // 
            // lblEffectBrightness
            // 
            this.lblEffectBrightness.AutoSize = true;
            this.lblEffectBrightness.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblEffectBrightness.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx10.SetColumnSpan(this.lblEffectBrightness, 2);
            this.lblEffectBrightness.CursorDefault = null;
            this.lblEffectBrightness.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblEffectBrightness.ExStyleTransparent = false;
            this.lblEffectBrightness.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblEffectBrightness.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblEffectBrightness.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblEffectBrightness.Location = new System.Drawing.Point(2, 329);
            this.lblEffectBrightness.Margin = new System.Windows.Forms.Padding(2, 8, 2, 2);
            this.lblEffectBrightness.Name = "lblEffectBrightness";
            this.lblEffectBrightness.Padding = new System.Windows.Forms.Padding(0, 0, 16, 0);
            this.lblEffectBrightness.Size = new System.Drawing.Size(584, 37);
            this.lblEffectBrightness.TabIndex = 9;
            this.lblEffectBrightness.Text = "Brightness:";
            this.lblEffectBrightness.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // trackEffectContrast
            // 
            this.trackEffectContrast.BackColor = System.Drawing.Color.Transparent;
            this.trackEffectContrast.ClipRangeHigh = ((long)(0));
            this.trackEffectContrast.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackEffectContrast.ClipRangeImageHigh")));
            this.trackEffectContrast.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackEffectContrast.ClipRangeImageLow")));
            this.trackEffectContrast.ClipRangeLow = ((long)(0));
            colorPack4.Border = System.Drawing.Color.Transparent;
            colorPack4.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack4.Highlight = System.Drawing.Color.White;
            this.trackEffectContrast.ColorDown = colorPack4;
            colorPack5.Border = System.Drawing.Color.Transparent;
            colorPack5.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack5.Highlight = System.Drawing.Color.White;
            this.trackEffectContrast.ColorHover = colorPack5;
            colorPack6.Border = System.Drawing.Color.Transparent;
            colorPack6.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack6.Highlight = System.Drawing.Color.White;
            this.trackEffectContrast.ColorUp = colorPack6;
            this.trackEffectContrast.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackEffectContrast.EnableClipRanges = false;
            this.trackEffectContrast.FloatValue = false;
            this.trackEffectContrast.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackEffectContrast.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackEffectContrast.IsKeepSections = true;
            this.trackEffectContrast.JumpToMouse = true;
            this.trackEffectContrast.Label = null;
            this.trackEffectContrast.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackEffectContrast.Location = new System.Drawing.Point(1, 260);
            this.trackEffectContrast.Margin = new System.Windows.Forms.Padding(1);
            this.trackEffectContrast.MinValue = -100;
            this.trackEffectContrast.Name = "trackEffectContrast";
            this.trackEffectContrast.ShowFocus = false;
            this.trackEffectContrast.Size = new System.Drawing.Size(450, 60);
            this.trackEffectContrast.SliderColorHigh = colorLinearGradient1;
            this.trackEffectContrast.SliderColorLow = colorLinearGradient2;
            this.trackEffectContrast.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackEffectContrast.SliderHighlightPt")));
            this.trackEffectContrast.SliderIndentAdjust = -4;
            this.trackEffectContrast.SliderSize = new System.Drawing.Size(20, 20);
            this.trackEffectContrast.SliderWidthHigh = 1F;
            this.trackEffectContrast.SliderWidthLow = 1F;
            this.trackEffectContrast.TabIndex = 7;
            this.trackEffectContrast.ThumbImage = null;
            this.trackEffectContrast.TickThickness = 1F;
            this.trackEffectContrast.TrackImageHigh = null;
            this.trackEffectContrast.TrackImageLow = null;
            this.trackEffectContrast.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackEffectContrast.UpDownShow = false;
            this.trackEffectContrast.ValueAdjusted = 0F;
            this.trackEffectContrast.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackEffectContrast.ValueDivisor = Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackEffectContrast.ValueStrFormat = null;
            // 
            // lblEffectContrast
            // 
            this.lblEffectContrast.AutoSize = true;
            this.lblEffectContrast.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblEffectContrast.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx10.SetColumnSpan(this.lblEffectContrast, 2);
            this.lblEffectContrast.CursorDefault = null;
            this.lblEffectContrast.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblEffectContrast.ExStyleTransparent = false;
            this.lblEffectContrast.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblEffectContrast.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblEffectContrast.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblEffectContrast.Location = new System.Drawing.Point(2, 220);
            this.lblEffectContrast.Margin = new System.Windows.Forms.Padding(2, 8, 2, 2);
            this.lblEffectContrast.Name = "lblEffectContrast";
            this.lblEffectContrast.Padding = new System.Windows.Forms.Padding(0, 0, 16, 0);
            this.lblEffectContrast.Size = new System.Drawing.Size(584, 37);
            this.lblEffectContrast.TabIndex = 6;
            this.lblEffectContrast.Text = "Contrast:";
            this.lblEffectContrast.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // trackEffectVolume
            // 
            this.trackEffectVolume.BackColor = System.Drawing.Color.Transparent;
            this.trackEffectVolume.ClipRangeHigh = ((long)(0));
            this.trackEffectVolume.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackEffectVolume.ClipRangeImageHigh")));
            this.trackEffectVolume.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackEffectVolume.ClipRangeImageLow")));
            this.trackEffectVolume.ClipRangeLow = ((long)(0));
            colorPack7.Border = System.Drawing.Color.Transparent;
            colorPack7.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack7.Highlight = System.Drawing.Color.White;
            this.trackEffectVolume.ColorDown = colorPack7;
            colorPack8.Border = System.Drawing.Color.Transparent;
            colorPack8.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack8.Highlight = System.Drawing.Color.White;
            this.trackEffectVolume.ColorHover = colorPack8;
            colorPack9.Border = System.Drawing.Color.Transparent;
            colorPack9.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack9.Highlight = System.Drawing.Color.White;
            this.trackEffectVolume.ColorUp = colorPack9;
            this.trackEffectVolume.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackEffectVolume.EnableClipRanges = false;
            this.trackEffectVolume.FloatValue = false;
            this.trackEffectVolume.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackEffectVolume.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackEffectVolume.IsKeepSections = true;
            this.trackEffectVolume.JumpToMouse = true;
            this.trackEffectVolume.Label = null;
            this.trackEffectVolume.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackEffectVolume.Location = new System.Drawing.Point(1, 151);
            this.trackEffectVolume.Margin = new System.Windows.Forms.Padding(1);
            this.trackEffectVolume.MaxValue = 200;
            this.trackEffectVolume.Name = "trackEffectVolume";
            this.trackEffectVolume.ShowFocus = false;
            this.trackEffectVolume.Size = new System.Drawing.Size(450, 60);
            this.trackEffectVolume.SliderColorHigh = colorLinearGradient1;
            this.trackEffectVolume.SliderColorLow = colorLinearGradient2;
            this.trackEffectVolume.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackEffectVolume.SliderHighlightPt")));
            this.trackEffectVolume.SliderIndentAdjust = -4;
            this.trackEffectVolume.SliderSize = new System.Drawing.Size(20, 20);
            this.trackEffectVolume.SliderWidthHigh = 1F;
            this.trackEffectVolume.SliderWidthLow = 1F;
            this.trackEffectVolume.TabIndex = 4;
            this.trackEffectVolume.ThumbImage = null;
            this.trackEffectVolume.TickThickness = 1F;
            this.trackEffectVolume.TrackImageHigh = null;
            this.trackEffectVolume.TrackImageLow = null;
            this.trackEffectVolume.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackEffectVolume.UpDownShow = false;
            this.trackEffectVolume.Value = 100;
            this.trackEffectVolume.ValueAdjusted = 100F;
            this.trackEffectVolume.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackEffectVolume.ValueDivisor = Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackEffectVolume.ValueStrFormat = null;
            // 
            // lblEffectVolume
            // 
            this.lblEffectVolume.AutoSize = true;
            this.lblEffectVolume.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblEffectVolume.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx10.SetColumnSpan(this.lblEffectVolume, 2);
            this.lblEffectVolume.CursorDefault = null;
            this.lblEffectVolume.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblEffectVolume.ExStyleTransparent = false;
            this.lblEffectVolume.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblEffectVolume.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblEffectVolume.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblEffectVolume.Location = new System.Drawing.Point(2, 111);
            this.lblEffectVolume.Margin = new System.Windows.Forms.Padding(2, 8, 2, 2);
            this.lblEffectVolume.Name = "lblEffectVolume";
            this.lblEffectVolume.Padding = new System.Windows.Forms.Padding(0, 0, 16, 0);
            this.lblEffectVolume.Size = new System.Drawing.Size(584, 37);
            this.lblEffectVolume.TabIndex = 3;
            this.lblEffectVolume.Text = "Volume:";
            this.lblEffectVolume.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // trackEffectSpeed
            // 
            this.trackEffectSpeed.BackColor = System.Drawing.Color.Transparent;
            this.trackEffectSpeed.ChangeLarge = 200;
            this.trackEffectSpeed.ChangeLargeLarge = 500;
            this.trackEffectSpeed.ChangeSmall = 50;
            this.trackEffectSpeed.ClipRangeHigh = ((long)(0));
            this.trackEffectSpeed.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackEffectSpeed.ClipRangeImageHigh")));
            this.trackEffectSpeed.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackEffectSpeed.ClipRangeImageLow")));
            this.trackEffectSpeed.ClipRangeLow = ((long)(0));
            colorPack10.Border = System.Drawing.Color.Transparent;
            colorPack10.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack10.Highlight = System.Drawing.Color.White;
            this.trackEffectSpeed.ColorDown = colorPack10;
            colorPack11.Border = System.Drawing.Color.Transparent;
            colorPack11.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack11.Highlight = System.Drawing.Color.White;
            this.trackEffectSpeed.ColorHover = colorPack11;
            colorPack12.Border = System.Drawing.Color.Transparent;
            colorPack12.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack12.Highlight = System.Drawing.Color.White;
            this.trackEffectSpeed.ColorUp = colorPack12;
            this.trackEffectSpeed.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackEffectSpeed.EnableClipRanges = false;
            this.trackEffectSpeed.FloatValue = false;
            this.trackEffectSpeed.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackEffectSpeed.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackEffectSpeed.IsKeepSections = true;
            this.trackEffectSpeed.JumpToMouse = true;
            this.trackEffectSpeed.Label = null;
            this.trackEffectSpeed.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackEffectSpeed.Location = new System.Drawing.Point(1, 42);
            this.trackEffectSpeed.Margin = new System.Windows.Forms.Padding(1);
            this.trackEffectSpeed.MaxValue = 2000;
            this.trackEffectSpeed.MinValue = -2000;
            this.trackEffectSpeed.Name = "trackEffectSpeed";
            this.trackEffectSpeed.ShowFocus = false;
            this.trackEffectSpeed.Size = new System.Drawing.Size(450, 60);
            this.trackEffectSpeed.SliderColorHigh = colorLinearGradient1;
            this.trackEffectSpeed.SliderColorLow = colorLinearGradient2;
            this.trackEffectSpeed.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackEffectSpeed.SliderHighlightPt")));
            this.trackEffectSpeed.SliderIndentAdjust = -4;
            this.trackEffectSpeed.SliderSize = new System.Drawing.Size(20, 20);
            this.trackEffectSpeed.SliderWidthHigh = 1F;
            this.trackEffectSpeed.SliderWidthLow = 1F;
            this.trackEffectSpeed.TabIndex = 1;
            this.trackEffectSpeed.ThumbImage = null;
            this.trackEffectSpeed.TickThickness = 1F;
            this.trackEffectSpeed.TrackImageHigh = null;
            this.trackEffectSpeed.TrackImageLow = null;
            this.trackEffectSpeed.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackEffectSpeed.UpDownShow = false;
            this.trackEffectSpeed.ValueAdjusted = 0F;
            this.trackEffectSpeed.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackEffectSpeed.ValueDivisor = Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackEffectSpeed.ValueStrFormat = null;
            // 
            // lblEffectSpeed
            // 
            this.lblEffectSpeed.AutoSize = true;
            this.lblEffectSpeed.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblEffectSpeed.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx10.SetColumnSpan(this.lblEffectSpeed, 2);
            this.lblEffectSpeed.CursorDefault = null;
            this.lblEffectSpeed.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblEffectSpeed.ExStyleTransparent = false;
            this.lblEffectSpeed.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblEffectSpeed.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblEffectSpeed.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblEffectSpeed.Location = new System.Drawing.Point(2, 2);
            this.lblEffectSpeed.Margin = new System.Windows.Forms.Padding(2);
            this.lblEffectSpeed.Name = "lblEffectSpeed";
            this.lblEffectSpeed.Padding = new System.Windows.Forms.Padding(0, 0, 16, 0);
            this.lblEffectSpeed.Size = new System.Drawing.Size(584, 37);
            this.lblEffectSpeed.TabIndex = 0;
            this.lblEffectSpeed.Text = "Speed:";
            this.lblEffectSpeed.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // btnEffectReset
            // 
            this.btnEffectReset.AutoEllipsis = false;
            this.btnEffectReset.AutoSize = true;
            this.btnEffectReset.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.btnEffectReset.BorderColor = System.Drawing.Color.Empty;
            this.tableLayoutPanelEx10.SetColumnSpan(this.btnEffectReset, 2);
            this.btnEffectReset.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.btnEffectReset.DisableBackgroundImage = null;
            this.btnEffectReset.DisableImage = null;
            this.btnEffectReset.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnEffectReset.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.btnEffectReset.DownBackgroundImage = null;
            this.btnEffectReset.DownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(209)))), ((int)(((byte)(231)))), ((int)(((byte)(242)))));
            this.btnEffectReset.DownImage = null;
            this.btnEffectReset.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnEffectReset.FlatAppearance.BorderSize = 0;
            this.btnEffectReset.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnEffectReset.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnEffectReset.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            ((System.Windows.Forms.ButtonBase)(this.btnEffectReset)).FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnEffectReset.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnEffectReset.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnEffectReset.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.btnEffectReset.HoverBackgroundImage = null;
            this.btnEffectReset.HoverForeColor = System.Drawing.Color.White;
            this.btnEffectReset.HoverImage = null;
            this.btnEffectReset.Location = new System.Drawing.Point(485, 867);
            this.btnEffectReset.Margin = new System.Windows.Forms.Padding(0);
            this.btnEffectReset.MinimumSize = new System.Drawing.Size(0, 52);
            this.btnEffectReset.Name = "btnEffectReset";
            this.btnEffectReset.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.btnEffectReset.NormalBackgroundImage = null;
            this.btnEffectReset.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnEffectReset.NormalImage = null;
            this.btnEffectReset.Padding = new System.Windows.Forms.Padding(8, 0, 8, 0);
            this.btnEffectReset.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnEffectReset.Size = new System.Drawing.Size(103, 56);
            this.btnEffectReset.TabIndex = 15;
            this.btnEffectReset.Text = "Reset";
            this.btnEffectReset.TooltipText = null;
            this.btnEffectReset.UseVisualStyleBackColor = false;
            this.btnEffectReset.Click += new System.EventHandler(this.btnEffectReset_Click);
            // 
            // uddoubleEffectSpeed
            // 
            this.uddoubleEffectSpeed.AutoSize = true;
            this.uddoubleEffectSpeed.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.uddoubleEffectSpeed.BackColor = System.Drawing.Color.Transparent;
            this.uddoubleEffectSpeed.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.uddoubleEffectSpeed.DecimalPlaces = 2;
            this.uddoubleEffectSpeed.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.uddoubleEffectSpeed.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uddoubleEffectSpeed.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.uddoubleEffectSpeed.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.uddoubleEffectSpeed.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.uddoubleEffectSpeed.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.uddoubleEffectSpeed.ImageArrowDown = null;
            this.uddoubleEffectSpeed.ImageArrowUp = null;
            this.uddoubleEffectSpeed.Increment = 0.05D;
            this.uddoubleEffectSpeed.Location = new System.Drawing.Point(460, 47);
            this.uddoubleEffectSpeed.Margin = new System.Windows.Forms.Padding(8, 6, 2, 6);
            this.uddoubleEffectSpeed.MaxValue = 2D;
            this.uddoubleEffectSpeed.MinimumSize = new System.Drawing.Size(96, 48);
            this.uddoubleEffectSpeed.MinValue = 0.5D;
            this.uddoubleEffectSpeed.Name = "uddoubleEffectSpeed";
            this.uddoubleEffectSpeed.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.uddoubleEffectSpeed.Size = new System.Drawing.Size(126, 50);
            this.uddoubleEffectSpeed.TabIndex = 2;
            this.uddoubleEffectSpeed.Value = 1D;
            this.uddoubleEffectSpeed.ValueChanged += new System.EventHandler<Zenvitor.Utils.VideoConverter.Infrastructure.Helper.DataChangedEventArgs<double>>(this.uddoubleEffectSpeed_ValueChanged);
            // 
            // tpWatermark
            // 
            this.tpWatermark.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(48)))), ((int)(((byte)(56)))), ((int)(((byte)(66)))));
            this.tpWatermark.Controls.Add(this.tableLayoutPanelEx11);
            this.tpWatermark.Location = new System.Drawing.Point(8, 45);
            this.tpWatermark.Margin = new System.Windows.Forms.Padding(0);
            this.tpWatermark.Name = "tpWatermark";
            this.tpWatermark.Padding = new System.Windows.Forms.Padding(48, 56, 48, 48);
            this.tpWatermark.Size = new System.Drawing.Size(684, 1027);
            this.tpWatermark.TabIndex = 3;
            this.tpWatermark.Text = "Watermark";
            // 
            // tableLayoutPanelEx11
            // 
            this.tableLayoutPanelEx11.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx11.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx11.CellBorderPen = null;
            this.tableLayoutPanelEx11.ColumnCount = 3;
            this.tableLayoutPanelEx11.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx11.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx11.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx11.Controls.Add(this.trackWatermarkTransparency, 1, 4);
            this.tableLayoutPanelEx11.Controls.Add(this.labelEx7, 2, 4);
            this.tableLayoutPanelEx11.Controls.Add(this.labelEx8, 0, 4);
            this.tableLayoutPanelEx11.Controls.Add(this.lblWatermarkTransparency, 0, 3);
            this.tableLayoutPanelEx11.Controls.Add(this.tableLayoutPanelEx16, 0, 2);
            this.tableLayoutPanelEx11.Controls.Add(this.btnWatermarkReset, 0, 6);
            this.tableLayoutPanelEx11.Controls.Add(this.tableLayoutPanelEx17, 0, 0);
            this.tableLayoutPanelEx11.Controls.Add(this.panelListWatermark, 0, 1);
            this.tableLayoutPanelEx11.CursorDefault = null;
            this.tableLayoutPanelEx11.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx11.ExStyleTransparent = false;
            this.tableLayoutPanelEx11.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx11.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx11.Location = new System.Drawing.Point(48, 56);
            this.tableLayoutPanelEx11.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx11.Name = "tableLayoutPanelEx11";
            this.tableLayoutPanelEx11.RowCount = 7;
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx11.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelEx11.Size = new System.Drawing.Size(588, 923);
            this.tableLayoutPanelEx11.TabIndex = 0;
            // 
            // trackWatermarkTransparency
            // 
            this.trackWatermarkTransparency.BackColor = System.Drawing.Color.Transparent;
            this.trackWatermarkTransparency.ClipRangeHigh = ((long)(0));
            this.trackWatermarkTransparency.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackWatermarkTransparency.ClipRangeImageHigh")));
            this.trackWatermarkTransparency.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackWatermarkTransparency.ClipRangeImageLow")));
            this.trackWatermarkTransparency.ClipRangeLow = ((long)(0));
            colorPack13.Border = System.Drawing.Color.Transparent;
            colorPack13.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack13.Highlight = System.Drawing.Color.White;
            this.trackWatermarkTransparency.ColorDown = colorPack13;
            colorPack14.Border = System.Drawing.Color.Transparent;
            colorPack14.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack14.Highlight = System.Drawing.Color.White;
            this.trackWatermarkTransparency.ColorHover = colorPack14;
            colorPack15.Border = System.Drawing.Color.Transparent;
            colorPack15.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack15.Highlight = System.Drawing.Color.White;
            this.trackWatermarkTransparency.ColorUp = colorPack15;
            this.trackWatermarkTransparency.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackWatermarkTransparency.EnableClipRanges = false;
            this.trackWatermarkTransparency.FloatValue = false;
            this.trackWatermarkTransparency.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackWatermarkTransparency.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackWatermarkTransparency.IsKeepSections = true;
            this.trackWatermarkTransparency.JumpToMouse = true;
            this.trackWatermarkTransparency.Label = null;
            this.trackWatermarkTransparency.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackWatermarkTransparency.Location = new System.Drawing.Point(32, 662);
            this.trackWatermarkTransparency.Margin = new System.Windows.Forms.Padding(1);
            this.trackWatermarkTransparency.Name = "trackWatermarkTransparency";
            this.trackWatermarkTransparency.ShowFocus = false;
            this.trackWatermarkTransparency.Size = new System.Drawing.Size(495, 48);
            colorLinearGradient3.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(41)))), ((int)(((byte)(46)))));
            colorLinearGradient3.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(39)))), ((int)(((byte)(41)))), ((int)(((byte)(46)))));
            this.trackWatermarkTransparency.SliderColorHigh = colorLinearGradient3;
            colorLinearGradient4.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(109)))), ((int)(((byte)(126)))), ((int)(((byte)(151)))));
            colorLinearGradient4.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(109)))), ((int)(((byte)(126)))), ((int)(((byte)(151)))));
            this.trackWatermarkTransparency.SliderColorLow = colorLinearGradient4;
            this.trackWatermarkTransparency.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackWatermarkTransparency.SliderHighlightPt")));
            this.trackWatermarkTransparency.SliderIndentAdjust = -4;
            this.trackWatermarkTransparency.SliderSize = new System.Drawing.Size(20, 20);
            this.trackWatermarkTransparency.SliderWidthHigh = 1F;
            this.trackWatermarkTransparency.SliderWidthLow = 1F;
            this.trackWatermarkTransparency.TabIndex = 5;
            this.trackWatermarkTransparency.ThumbImage = null;
            this.trackWatermarkTransparency.TickThickness = 1F;
            this.trackWatermarkTransparency.TrackImageHigh = null;
            this.trackWatermarkTransparency.TrackImageLow = null;
            this.trackWatermarkTransparency.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackWatermarkTransparency.UpDownShow = false;
            this.trackWatermarkTransparency.Value = 50;
            this.trackWatermarkTransparency.ValueAdjusted = 50F;
            this.trackWatermarkTransparency.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackWatermarkTransparency.ValueDivisor = Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.gTrackBar.eValueDivisor.e1;
            this.trackWatermarkTransparency.ValueStrFormat = null;
            this.trackWatermarkTransparency.ValueChanged += new System.EventHandler(this.trackWatermarkTransparency_ValueChanged);
            // 
            // labelEx7
            // 
            this.labelEx7.AutoSize = true;
            this.labelEx7.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.labelEx7.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.labelEx7.CursorDefault = null;
            this.labelEx7.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelEx7.ExStyleTransparent = false;
            this.labelEx7.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.labelEx7.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.labelEx7.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.labelEx7.Location = new System.Drawing.Point(530, 663);
            this.labelEx7.Margin = new System.Windows.Forms.Padding(2);
            this.labelEx7.Name = "labelEx7";
            this.labelEx7.Padding = new System.Windows.Forms.Padding(4, 0, 0, 0);
            this.labelEx7.Size = new System.Drawing.Size(56, 46);
            this.labelEx7.TabIndex = 6;
            this.labelEx7.Text = "100";
            this.labelEx7.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // labelEx8
            // 
            this.labelEx8.AutoSize = true;
            this.labelEx8.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.labelEx8.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.labelEx8.CursorDefault = null;
            this.labelEx8.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelEx8.ExStyleTransparent = false;
            this.labelEx8.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.labelEx8.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.labelEx8.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.labelEx8.Location = new System.Drawing.Point(2, 663);
            this.labelEx8.Margin = new System.Windows.Forms.Padding(2);
            this.labelEx8.Name = "labelEx8";
            this.labelEx8.Padding = new System.Windows.Forms.Padding(0, 0, 4, 0);
            this.labelEx8.Size = new System.Drawing.Size(27, 46);
            this.labelEx8.TabIndex = 4;
            this.labelEx8.Text = "0";
            this.labelEx8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblWatermarkTransparency
            // 
            this.lblWatermarkTransparency.AutoSize = true;
            this.lblWatermarkTransparency.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblWatermarkTransparency.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx11.SetColumnSpan(this.lblWatermarkTransparency, 3);
            this.lblWatermarkTransparency.CursorDefault = null;
            this.lblWatermarkTransparency.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblWatermarkTransparency.ExStyleTransparent = false;
            this.lblWatermarkTransparency.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblWatermarkTransparency.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblWatermarkTransparency.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblWatermarkTransparency.Location = new System.Drawing.Point(2, 622);
            this.lblWatermarkTransparency.Margin = new System.Windows.Forms.Padding(2, 32, 2, 2);
            this.lblWatermarkTransparency.Name = "lblWatermarkTransparency";
            this.lblWatermarkTransparency.Padding = new System.Windows.Forms.Padding(0, 0, 16, 0);
            this.lblWatermarkTransparency.Size = new System.Drawing.Size(584, 37);
            this.lblWatermarkTransparency.TabIndex = 3;
            this.lblWatermarkTransparency.Text = "Transparency:";
            this.lblWatermarkTransparency.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // tableLayoutPanelEx16
            // 
            this.tableLayoutPanelEx16.AutoSize = true;
            this.tableLayoutPanelEx16.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelEx16.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx16.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx16.CellBorderPen = null;
            this.tableLayoutPanelEx16.ColumnCount = 4;
            this.tableLayoutPanelEx11.SetColumnSpan(this.tableLayoutPanelEx16, 3);
            this.tableLayoutPanelEx16.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx16.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx16.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx16.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx16.Controls.Add(this.udWatermarkY, 3, 0);
            this.tableLayoutPanelEx16.Controls.Add(this.udWatermarkH, 3, 1);
            this.tableLayoutPanelEx16.Controls.Add(this.labelEx1, 2, 0);
            this.tableLayoutPanelEx16.Controls.Add(this.lblWatermarkSize, 0, 1);
            this.tableLayoutPanelEx16.Controls.Add(this.udWatermarkW, 1, 1);
            this.tableLayoutPanelEx16.Controls.Add(this.udWatermarkX, 1, 0);
            this.tableLayoutPanelEx16.Controls.Add(this.lblWatermarkLocation, 0, 0);
            this.tableLayoutPanelEx16.Controls.Add(this.labelEx6, 2, 1);
            this.tableLayoutPanelEx16.CursorDefault = null;
            this.tableLayoutPanelEx16.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx16.ExStyleTransparent = false;
            this.tableLayoutPanelEx16.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx16.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx16.Location = new System.Drawing.Point(0, 462);
            this.tableLayoutPanelEx16.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx16.Name = "tableLayoutPanelEx16";
            this.tableLayoutPanelEx16.RowCount = 2;
            this.tableLayoutPanelEx16.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx16.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx16.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelEx16.Size = new System.Drawing.Size(588, 128);
            this.tableLayoutPanelEx16.TabIndex = 2;
            // 
            // udWatermarkY
            // 
            this.udWatermarkY.AutoSize = true;
            this.udWatermarkY.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udWatermarkY.BackColor = System.Drawing.Color.Transparent;
            this.udWatermarkY.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udWatermarkY.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkY.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udWatermarkY.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udWatermarkY.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udWatermarkY.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udWatermarkY.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udWatermarkY.ImageArrowDown = null;
            this.udWatermarkY.ImageArrowUp = null;
            this.udWatermarkY.Increment = ((long)(1));
            this.udWatermarkY.Location = new System.Drawing.Point(374, 8);
            this.udWatermarkY.Margin = new System.Windows.Forms.Padding(4, 8, 2, 6);
            this.udWatermarkY.MaxValue = ((long)(100));
            this.udWatermarkY.MinimumSize = new System.Drawing.Size(96, 48);
            this.udWatermarkY.MinValue = ((long)(0));
            this.udWatermarkY.Name = "udWatermarkY";
            this.udWatermarkY.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkY.Size = new System.Drawing.Size(212, 50);
            this.udWatermarkY.TabIndex = 3;
            this.udWatermarkY.Value = ((long)(0));
            this.udWatermarkY.ValueChanged += new System.EventHandler<Zenvitor.Utils.VideoConverter.Infrastructure.Helper.DataChangedEventArgs<long>>(this.udWatermarkRectangle_ValueChanged);
            // 
            // udWatermarkH
            // 
            this.udWatermarkH.AutoSize = true;
            this.udWatermarkH.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udWatermarkH.BackColor = System.Drawing.Color.Transparent;
            this.udWatermarkH.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udWatermarkH.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkH.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udWatermarkH.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udWatermarkH.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udWatermarkH.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udWatermarkH.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udWatermarkH.ImageArrowDown = null;
            this.udWatermarkH.ImageArrowUp = null;
            this.udWatermarkH.Increment = ((long)(1));
            this.udWatermarkH.Location = new System.Drawing.Point(374, 70);
            this.udWatermarkH.Margin = new System.Windows.Forms.Padding(4, 6, 2, 8);
            this.udWatermarkH.MaxValue = ((long)(100));
            this.udWatermarkH.MinimumSize = new System.Drawing.Size(96, 48);
            this.udWatermarkH.MinValue = ((long)(2));
            this.udWatermarkH.Name = "udWatermarkH";
            this.udWatermarkH.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkH.Size = new System.Drawing.Size(212, 50);
            this.udWatermarkH.TabIndex = 7;
            this.udWatermarkH.Value = ((long)(2));
            this.udWatermarkH.ValueChanged += new System.EventHandler<Zenvitor.Utils.VideoConverter.Infrastructure.Helper.DataChangedEventArgs<long>>(this.udWatermarkRectangle_ValueChanged);
            // 
            // labelEx1
            // 
            this.labelEx1.AutoSize = true;
            this.labelEx1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.labelEx1.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.labelEx1.CursorDefault = null;
            this.labelEx1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelEx1.ExStyleTransparent = false;
            this.labelEx1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.labelEx1.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.labelEx1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.labelEx1.Location = new System.Drawing.Point(347, 2);
            this.labelEx1.Margin = new System.Windows.Forms.Padding(2);
            this.labelEx1.Name = "labelEx1";
            this.labelEx1.Size = new System.Drawing.Size(21, 60);
            this.labelEx1.TabIndex = 2;
            this.labelEx1.Text = ":";
            this.labelEx1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblWatermarkSize
            // 
            this.lblWatermarkSize.AutoSize = true;
            this.lblWatermarkSize.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblWatermarkSize.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblWatermarkSize.CursorDefault = null;
            this.lblWatermarkSize.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblWatermarkSize.ExStyleTransparent = false;
            this.lblWatermarkSize.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblWatermarkSize.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblWatermarkSize.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblWatermarkSize.Location = new System.Drawing.Point(2, 66);
            this.lblWatermarkSize.Margin = new System.Windows.Forms.Padding(2);
            this.lblWatermarkSize.Name = "lblWatermarkSize";
            this.lblWatermarkSize.Padding = new System.Windows.Forms.Padding(0, 0, 8, 0);
            this.lblWatermarkSize.Size = new System.Drawing.Size(124, 60);
            this.lblWatermarkSize.TabIndex = 4;
            this.lblWatermarkSize.Text = "Size:";
            this.lblWatermarkSize.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // udWatermarkW
            // 
            this.udWatermarkW.AutoSize = true;
            this.udWatermarkW.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udWatermarkW.BackColor = System.Drawing.Color.Transparent;
            this.udWatermarkW.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udWatermarkW.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkW.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udWatermarkW.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udWatermarkW.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udWatermarkW.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udWatermarkW.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udWatermarkW.ImageArrowDown = null;
            this.udWatermarkW.ImageArrowUp = null;
            this.udWatermarkW.Increment = ((long)(1));
            this.udWatermarkW.Location = new System.Drawing.Point(130, 72);
            this.udWatermarkW.Margin = new System.Windows.Forms.Padding(2, 8, 4, 6);
            this.udWatermarkW.MaxValue = ((long)(100));
            this.udWatermarkW.MinimumSize = new System.Drawing.Size(96, 48);
            this.udWatermarkW.MinValue = ((long)(2));
            this.udWatermarkW.Name = "udWatermarkW";
            this.udWatermarkW.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkW.Size = new System.Drawing.Size(211, 50);
            this.udWatermarkW.TabIndex = 5;
            this.udWatermarkW.Value = ((long)(2));
            this.udWatermarkW.ValueChanged += new System.EventHandler<Zenvitor.Utils.VideoConverter.Infrastructure.Helper.DataChangedEventArgs<long>>(this.udWatermarkRectangle_ValueChanged);
            // 
            // udWatermarkX
            // 
            this.udWatermarkX.AutoSize = true;
            this.udWatermarkX.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udWatermarkX.BackColor = System.Drawing.Color.Transparent;
            this.udWatermarkX.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udWatermarkX.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkX.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udWatermarkX.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udWatermarkX.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udWatermarkX.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udWatermarkX.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udWatermarkX.ImageArrowDown = null;
            this.udWatermarkX.ImageArrowUp = null;
            this.udWatermarkX.Increment = ((long)(1));
            this.udWatermarkX.Location = new System.Drawing.Point(130, 6);
            this.udWatermarkX.Margin = new System.Windows.Forms.Padding(2, 6, 4, 8);
            this.udWatermarkX.MaxValue = ((long)(100));
            this.udWatermarkX.MinimumSize = new System.Drawing.Size(96, 48);
            this.udWatermarkX.MinValue = ((long)(0));
            this.udWatermarkX.Name = "udWatermarkX";
            this.udWatermarkX.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udWatermarkX.Size = new System.Drawing.Size(211, 50);
            this.udWatermarkX.TabIndex = 1;
            this.udWatermarkX.Value = ((long)(0));
            this.udWatermarkX.ValueChanged += new System.EventHandler<Zenvitor.Utils.VideoConverter.Infrastructure.Helper.DataChangedEventArgs<long>>(this.udWatermarkRectangle_ValueChanged);
            // 
            // lblWatermarkLocation
            // 
            this.lblWatermarkLocation.AutoSize = true;
            this.lblWatermarkLocation.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblWatermarkLocation.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblWatermarkLocation.CursorDefault = null;
            this.lblWatermarkLocation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblWatermarkLocation.ExStyleTransparent = false;
            this.lblWatermarkLocation.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblWatermarkLocation.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblWatermarkLocation.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblWatermarkLocation.Location = new System.Drawing.Point(2, 2);
            this.lblWatermarkLocation.Margin = new System.Windows.Forms.Padding(2);
            this.lblWatermarkLocation.Name = "lblWatermarkLocation";
            this.lblWatermarkLocation.Padding = new System.Windows.Forms.Padding(0, 0, 8, 0);
            this.lblWatermarkLocation.Size = new System.Drawing.Size(124, 60);
            this.lblWatermarkLocation.TabIndex = 0;
            this.lblWatermarkLocation.Text = "Location:";
            this.lblWatermarkLocation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labelEx6
            // 
            this.labelEx6.AutoSize = true;
            this.labelEx6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.labelEx6.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.labelEx6.CursorDefault = null;
            this.labelEx6.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelEx6.ExStyleTransparent = false;
            this.labelEx6.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.labelEx6.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.labelEx6.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.labelEx6.Location = new System.Drawing.Point(347, 66);
            this.labelEx6.Margin = new System.Windows.Forms.Padding(2);
            this.labelEx6.Name = "labelEx6";
            this.labelEx6.Size = new System.Drawing.Size(21, 60);
            this.labelEx6.TabIndex = 6;
            this.labelEx6.Text = "x";
            this.labelEx6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btnWatermarkReset
            // 
            this.btnWatermarkReset.AutoEllipsis = false;
            this.btnWatermarkReset.AutoSize = true;
            this.btnWatermarkReset.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.btnWatermarkReset.BorderColor = System.Drawing.Color.Empty;
            this.tableLayoutPanelEx11.SetColumnSpan(this.btnWatermarkReset, 3);
            this.btnWatermarkReset.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.btnWatermarkReset.DisableBackgroundImage = null;
            this.btnWatermarkReset.DisableImage = null;
            this.btnWatermarkReset.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnWatermarkReset.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.btnWatermarkReset.DownBackgroundImage = null;
            this.btnWatermarkReset.DownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(209)))), ((int)(((byte)(231)))), ((int)(((byte)(242)))));
            this.btnWatermarkReset.DownImage = null;
            this.btnWatermarkReset.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnWatermarkReset.FlatAppearance.BorderSize = 0;
            this.btnWatermarkReset.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnWatermarkReset.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnWatermarkReset.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            ((System.Windows.Forms.ButtonBase)(this.btnWatermarkReset)).FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnWatermarkReset.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnWatermarkReset.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnWatermarkReset.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.btnWatermarkReset.HoverBackgroundImage = null;
            this.btnWatermarkReset.HoverForeColor = System.Drawing.Color.White;
            this.btnWatermarkReset.HoverImage = null;
            this.btnWatermarkReset.Location = new System.Drawing.Point(485, 867);
            this.btnWatermarkReset.Margin = new System.Windows.Forms.Padding(0);
            this.btnWatermarkReset.MinimumSize = new System.Drawing.Size(0, 52);
            this.btnWatermarkReset.Name = "btnWatermarkReset";
            this.btnWatermarkReset.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.btnWatermarkReset.NormalBackgroundImage = null;
            this.btnWatermarkReset.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnWatermarkReset.NormalImage = null;
            this.btnWatermarkReset.Padding = new System.Windows.Forms.Padding(8, 0, 8, 0);
            this.btnWatermarkReset.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnWatermarkReset.Size = new System.Drawing.Size(103, 56);
            this.btnWatermarkReset.TabIndex = 7;
            this.btnWatermarkReset.Text = "Reset";
            this.btnWatermarkReset.TooltipText = null;
            this.btnWatermarkReset.UseVisualStyleBackColor = false;
            this.btnWatermarkReset.Click += new System.EventHandler(this.btnWatermarkReset_Click);
            // 
            // tableLayoutPanelEx17
            // 
            this.tableLayoutPanelEx17.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx17.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx17.CellBorderPen = null;
            this.tableLayoutPanelEx17.ColumnCount = 6;
            this.tableLayoutPanelEx11.SetColumnSpan(this.tableLayoutPanelEx17, 3);
            this.tableLayoutPanelEx17.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx17.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx17.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
        }
    }
}
