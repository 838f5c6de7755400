using log4net;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Reactive;
using System.Reactive.Concurrency;
using System.Reactive.Disposables;
using System.Reactive.Linq;
using System.Timers;
using System.Windows.Forms;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CustomTypes;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar;
using Zenvitor.VideoConverter.Resources;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    partial class FormEditor : FormBase
    {
        /// <summary>
        /// Lays out the adjust and effect tabs. Crop width and height start at their minimum of 2,
        /// with location from 0. Sync steps by 100 within ±10000. Volume starts at 100 within
        /// 0–200; the other effects start at 0 within ±100.
        /// </summary>
        private void InitializeComponentPart3()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormEditor));
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack4 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack5 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack6 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            //
            // btnAdjustReset
            //
            this.btnAdjustReset.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustReset.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustReset.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustReset.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnAdjustReset.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnAdjustReset.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnAdjustReset.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.btnAdjustReset.HoverBackgroundImage = null;
            this.btnAdjustReset.HoverForeColor = System.Drawing.Color.White;
            this.btnAdjustReset.HoverImage = null;
            this.btnAdjustReset.Location = new System.Drawing.Point(485, 867);
            this.btnAdjustReset.Margin = new System.Windows.Forms.Padding(0);
            this.btnAdjustReset.MinimumSize = new System.Drawing.Size(0, 52);
            this.btnAdjustReset.Name = "btnAdjustReset";
            this.btnAdjustReset.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.btnAdjustReset.NormalBackgroundImage = null;
            this.btnAdjustReset.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnAdjustReset.NormalImage = null;
            this.btnAdjustReset.Padding = new System.Windows.Forms.Padding(8, 0, 8, 0);
            this.btnAdjustReset.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnAdjustReset.Size = new System.Drawing.Size(103, 56);
            this.btnAdjustReset.TabIndex = 8;
            this.btnAdjustReset.Text = "Reset";
            this.btnAdjustReset.TooltipText = null;
            this.btnAdjustReset.UseVisualStyleBackColor = false;
            this.btnAdjustReset.Click += new System.EventHandler(this.btnAdjustReset_Click);
            //
            // tableLayoutPanelEx9
            //
            this.tableLayoutPanelEx9.AutoSize = true;
            this.tableLayoutPanelEx9.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelEx9.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx9.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx9.CellBorderPen = null;
            this.tableLayoutPanelEx9.ColumnCount = 2;
            this.tableLayoutPanelEx3.SetColumnSpan(this.tableLayoutPanelEx9, 4);
            this.tableLayoutPanelEx9.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx9.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx9.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelEx9.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelEx9.Controls.Add(this.udlongAdjustSynchronize, 1, 0);
            this.tableLayoutPanelEx9.Controls.Add(this.lblAdjustSynchronize, 0, 0);
            this.tableLayoutPanelEx9.CursorDefault = null;
            this.tableLayoutPanelEx9.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx9.ExStyleTransparent = false;
            this.tableLayoutPanelEx9.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx9.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx9.Location = new System.Drawing.Point(0, 602);
            this.tableLayoutPanelEx9.Margin = new System.Windows.Forms.Padding(0, 60, 0, 0);
            this.tableLayoutPanelEx9.Name = "tableLayoutPanelEx9";
            this.tableLayoutPanelEx9.RowCount = 1;
            this.tableLayoutPanelEx9.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx9.Size = new System.Drawing.Size(588, 60);
            this.tableLayoutPanelEx9.TabIndex = 7;
            //
            // udlongAdjustSynchronize
            //
            this.udlongAdjustSynchronize.AutoSize = true;
            this.udlongAdjustSynchronize.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udlongAdjustSynchronize.BackColor = System.Drawing.Color.Transparent;
            this.udlongAdjustSynchronize.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udlongAdjustSynchronize.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongAdjustSynchronize.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udlongAdjustSynchronize.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udlongAdjustSynchronize.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udlongAdjustSynchronize.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udlongAdjustSynchronize.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udlongAdjustSynchronize.ImageArrowDown = null;
            this.udlongAdjustSynchronize.ImageArrowUp = null;
            this.udlongAdjustSynchronize.Increment = ((long)(100));
            this.udlongAdjustSynchronize.Location = new System.Drawing.Point(174, 6);
            this.udlongAdjustSynchronize.Margin = new System.Windows.Forms.Padding(4, 6, 2, 6);
            this.udlongAdjustSynchronize.MaxValue = ((long)(10000));
            this.udlongAdjustSynchronize.MinimumSize = new System.Drawing.Size(96, 48);
            this.udlongAdjustSynchronize.MinValue = ((long)(-10000));
            this.udlongAdjustSynchronize.Name = "udlongAdjustSynchronize";
            this.udlongAdjustSynchronize.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongAdjustSynchronize.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.udlongAdjustSynchronize.Size = new System.Drawing.Size(412, 48);
            this.udlongAdjustSynchronize.TabIndex = 1;
            this.udlongAdjustSynchronize.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.udlongAdjustSynchronize.Value = ((long)(0));
            this.udlongAdjustSynchronize.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udlongAdjustSynchronize_ValueChanged);
            //
            // lblAdjustSynchronize
            //
            this.lblAdjustSynchronize.AutoSize = true;
            this.lblAdjustSynchronize.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblAdjustSynchronize.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblAdjustSynchronize.CursorDefault = null;
            this.lblAdjustSynchronize.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAdjustSynchronize.ExStyleTransparent = false;
            this.lblAdjustSynchronize.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblAdjustSynchronize.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblAdjustSynchronize.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblAdjustSynchronize.Location = new System.Drawing.Point(2, 2);
            this.lblAdjustSynchronize.Margin = new System.Windows.Forms.Padding(2);
            this.lblAdjustSynchronize.Name = "lblAdjustSynchronize";
            this.lblAdjustSynchronize.Padding = new System.Windows.Forms.Padding(0, 0, 8, 0);
            this.lblAdjustSynchronize.Size = new System.Drawing.Size(166, 56);
            this.lblAdjustSynchronize.TabIndex = 0;
            this.lblAdjustSynchronize.Text = "Synchronize:";
            this.lblAdjustSynchronize.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // tableLayoutPanelEx8
            //
            this.tableLayoutPanelEx8.AutoSize = true;
            this.tableLayoutPanelEx8.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelEx8.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx8.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx8.CellBorderPen = null;
            this.tableLayoutPanelEx8.ColumnCount = 2;
            this.tableLayoutPanelEx3.SetColumnSpan(this.tableLayoutPanelEx8, 4);
            this.tableLayoutPanelEx8.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx8.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx8.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelEx8.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelEx8.Controls.Add(this.cmbAdjustAspectRatio, 1, 0);
            this.tableLayoutPanelEx8.Controls.Add(this.lblAdjustAspectRatio, 0, 0);
            this.tableLayoutPanelEx8.CursorDefault = null;
            this.tableLayoutPanelEx8.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx8.ExStyleTransparent = false;
            this.tableLayoutPanelEx8.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx8.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx8.Location = new System.Drawing.Point(0, 478);
            this.tableLayoutPanelEx8.Margin = new System.Windows.Forms.Padding(0, 60, 0, 0);
            this.tableLayoutPanelEx8.Name = "tableLayoutPanelEx8";
            this.tableLayoutPanelEx8.RowCount = 1;
            this.tableLayoutPanelEx8.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx8.Size = new System.Drawing.Size(588, 64);
            this.tableLayoutPanelEx8.TabIndex = 6;
            //
            // cmbAdjustAspectRatio
            //
            this.cmbAdjustAspectRatio.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.cmbAdjustAspectRatio.BorderColor = System.Drawing.Color.Empty;
            this.cmbAdjustAspectRatio.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.cmbAdjustAspectRatio.DisableBackgroundImage = null;
            this.cmbAdjustAspectRatio.DisableBackgroundImageChecked = null;
            this.cmbAdjustAspectRatio.DisableDropDownButtonImage = null;
            this.cmbAdjustAspectRatio.DisableDropDownButtonImageChecked = null;
            this.cmbAdjustAspectRatio.DisableImage = null;
            this.cmbAdjustAspectRatio.DisableImageChecked = null;
            this.cmbAdjustAspectRatio.Dock = System.Windows.Forms.DockStyle.Fill;
            this.cmbAdjustAspectRatio.DownBackgroundImage = null;
            this.cmbAdjustAspectRatio.DownBackgroundImageChecked = null;
            this.cmbAdjustAspectRatio.DownDropDownButtonImage = null;
            this.cmbAdjustAspectRatio.DownImage = null;
            this.cmbAdjustAspectRatio.DownImageChecked = null;
            this.cmbAdjustAspectRatio.DropDownButtonWidth = 32F;
            this.cmbAdjustAspectRatio.DropDownForm = null;
            this.cmbAdjustAspectRatio.DropDownMenu = null;
            this.cmbAdjustAspectRatio.DropDownPosition = new System.Drawing.Point(0, 0);
            this.cmbAdjustAspectRatio.DropDownSource = null;
            this.cmbAdjustAspectRatio.DropDownTriangleHeight = 6F;
            this.cmbAdjustAspectRatio.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.cmbAdjustAspectRatio.FlatAppearance.BorderSize = 0;
            this.cmbAdjustAspectRatio.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.cmbAdjustAspectRatio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.cmbAdjustAspectRatio.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.cmbAdjustAspectRatio.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmbAdjustAspectRatio.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.cmbAdjustAspectRatio.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.cmbAdjustAspectRatio.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.cmbAdjustAspectRatio.HoverBackgroundImage = null;
            this.cmbAdjustAspectRatio.HoverBackgroundImageChecked = null;
            this.cmbAdjustAspectRatio.HoverDropDownButtonImage = null;
            this.cmbAdjustAspectRatio.HoverForeColor = System.Drawing.Color.White;
            this.cmbAdjustAspectRatio.HoverImage = null;
            this.cmbAdjustAspectRatio.HoverImageChecked = null;
            this.cmbAdjustAspectRatio.Items = ((System.Collections.ObjectModel.ReadOnlyCollection<object>)(resources.GetObject("cmbAdjustAspectRatio.Items")));
            this.cmbAdjustAspectRatio.Location = new System.Drawing.Point(169, 0);
            this.cmbAdjustAspectRatio.Margin = new System.Windows.Forms.Padding(0);
            this.cmbAdjustAspectRatio.Name = "cmbAdjustAspectRatio";
            this.cmbAdjustAspectRatio.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.cmbAdjustAspectRatio.NormalBackgroundImage = null;
            this.cmbAdjustAspectRatio.NormalBackgroundImageChecked = null;
            this.cmbAdjustAspectRatio.NormalDropDownButtonImage = null;
            this.cmbAdjustAspectRatio.NormalDropDownButtonImageChecked = null;
            this.cmbAdjustAspectRatio.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.cmbAdjustAspectRatio.NormalImage = null;
            this.cmbAdjustAspectRatio.NormalImageChecked = null;
            this.cmbAdjustAspectRatio.Padding = new System.Windows.Forms.Padding(12, 0, 0, 0);
            this.cmbAdjustAspectRatio.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.cmbAdjustAspectRatio.SelectedIndex = -1;
            this.cmbAdjustAspectRatio.SelectedItem = null;
            this.cmbAdjustAspectRatio.SeparatorLineColor = System.Drawing.SystemColors.ControlDarkDark;
            this.cmbAdjustAspectRatio.Size = new System.Drawing.Size(419, 64);
            this.cmbAdjustAspectRatio.TabIndex = 2;
            this.cmbAdjustAspectRatio.Text = "imageComboBox2";
            this.cmbAdjustAspectRatio.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.cmbAdjustAspectRatio.TextChecked = null;
            this.cmbAdjustAspectRatio.TooltipText = null;
            this.cmbAdjustAspectRatio.TooltipTextChecked = null;
            this.cmbAdjustAspectRatio.UseVisualStyleBackColor = false;
            this.cmbAdjustAspectRatio.SelectedItemChanged += new System.EventHandler<DataChangedEventArgs<object>>(this.cmbAdjustAspectRatio_SelectedItemChanged);
            //
            // lblAdjustAspectRatio
            //
            this.lblAdjustAspectRatio.AutoSize = true;
            this.lblAdjustAspectRatio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblAdjustAspectRatio.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblAdjustAspectRatio.CursorDefault = null;
            this.lblAdjustAspectRatio.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAdjustAspectRatio.ExStyleTransparent = false;
            this.lblAdjustAspectRatio.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblAdjustAspectRatio.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblAdjustAspectRatio.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblAdjustAspectRatio.Location = new System.Drawing.Point(2, 2);
            this.lblAdjustAspectRatio.Margin = new System.Windows.Forms.Padding(2);
            this.lblAdjustAspectRatio.Name = "lblAdjustAspectRatio";
            this.lblAdjustAspectRatio.Padding = new System.Windows.Forms.Padding(0, 0, 8, 0);
            this.lblAdjustAspectRatio.Size = new System.Drawing.Size(165, 60);
            this.lblAdjustAspectRatio.TabIndex = 0;
            this.lblAdjustAspectRatio.Text = "Aspect ratio:";
            this.lblAdjustAspectRatio.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // chkAdjustCrop
            //
            this.chkAdjustCrop.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.chkAdjustCrop.BorderColor = System.Drawing.Color.Empty;
            this.tableLayoutPanelEx3.SetColumnSpan(this.chkAdjustCrop, 4);
            this.chkAdjustCrop.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.chkAdjustCrop.DisableBackgroundImage = null;
            this.chkAdjustCrop.DisableBackgroundImageChecked = null;
            this.chkAdjustCrop.DisableImage = null;
            this.chkAdjustCrop.DisableImageChecked = null;
            this.chkAdjustCrop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkAdjustCrop.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.chkAdjustCrop.DownBackgroundImage = null;
            this.chkAdjustCrop.DownBackgroundImageChecked = null;
            this.chkAdjustCrop.DownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(209)))), ((int)(((byte)(231)))), ((int)(((byte)(242)))));
            this.chkAdjustCrop.DownImage = null;
            this.chkAdjustCrop.DownImageChecked = null;
            this.chkAdjustCrop.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.chkAdjustCrop.FlatAppearance.BorderSize = 0;
            this.chkAdjustCrop.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkAdjustCrop.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkAdjustCrop.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkAdjustCrop.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkAdjustCrop.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkAdjustCrop.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.chkAdjustCrop.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.chkAdjustCrop.HoverBackgroundImage = null;
            this.chkAdjustCrop.HoverBackgroundImageChecked = null;
            this.chkAdjustCrop.HoverForeColor = System.Drawing.Color.White;
            this.chkAdjustCrop.HoverImage = null;
            this.chkAdjustCrop.HoverImageChecked = null;
            this.chkAdjustCrop.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.chkAdjustCrop.Location = new System.Drawing.Point(0, 132);
            this.chkAdjustCrop.Margin = new System.Windows.Forms.Padding(0, 60, 0, 0);
            this.chkAdjustCrop.Name = "chkAdjustCrop";
            this.chkAdjustCrop.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.chkAdjustCrop.NormalBackgroundImage = null;
            this.chkAdjustCrop.NormalBackgroundImageChecked = null;
            this.chkAdjustCrop.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.chkAdjustCrop.NormalImage = null;
            this.chkAdjustCrop.NormalImageChecked = null;
            this.chkAdjustCrop.PaddingExtra = new System.Windows.Forms.Padding(2, 2, 2, 0);
            this.chkAdjustCrop.Size = new System.Drawing.Size(588, 70);
            this.chkAdjustCrop.TabIndex = 4;
            this.chkAdjustCrop.Text = "Crop";
            this.chkAdjustCrop.TextChecked = null;
            this.chkAdjustCrop.TooltipText = null;
            this.chkAdjustCrop.TooltipTextChecked = null;
            this.chkAdjustCrop.UseVisualStyleBackColor = false;
            this.chkAdjustCrop.CheckedChanged += new System.EventHandler(this.chkAdjustCrop_CheckedChanged);
            //
            // rpbtnAdjustRotateL
            //
            this.rpbtnAdjustRotateL.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.rpbtnAdjustRotateL.BorderColor = System.Drawing.Color.Empty;
            this.rpbtnAdjustRotateL.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F, 0F, 6F, 0F);
            this.rpbtnAdjustRotateL.DisableBackgroundImage = null;
            this.rpbtnAdjustRotateL.DisableImage = null;
            this.rpbtnAdjustRotateL.Dock = System.Windows.Forms.DockStyle.Fill;
            this.rpbtnAdjustRotateL.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(57)))), ((int)(((byte)(66)))), ((int)(((byte)(78)))));
            this.rpbtnAdjustRotateL.DownBackgroundImage = null;
            this.rpbtnAdjustRotateL.DownImage = null;
            this.rpbtnAdjustRotateL.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.rpbtnAdjustRotateL.FlatAppearance.BorderSize = 0;
            this.rpbtnAdjustRotateL.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.rpbtnAdjustRotateL.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.rpbtnAdjustRotateL.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.rpbtnAdjustRotateL.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rpbtnAdjustRotateL.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.rpbtnAdjustRotateL.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.rpbtnAdjustRotateL.HoverBackgroundImage = null;
            this.rpbtnAdjustRotateL.HoverImage = null;
            this.rpbtnAdjustRotateL.Location = new System.Drawing.Point(0, 0);
            this.rpbtnAdjustRotateL.Margin = new System.Windows.Forms.Padding(0);
            this.rpbtnAdjustRotateL.Name = "rpbtnAdjustRotateL";
            this.rpbtnAdjustRotateL.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.rpbtnAdjustRotateL.NormalBackgroundImage = null;
            this.rpbtnAdjustRotateL.NormalImage = null;
            this.rpbtnAdjustRotateL.PaddingExtra = new System.Windows.Forms.Padding(2, 2, 1, 2);
            this.rpbtnAdjustRotateL.Size = new System.Drawing.Size(147, 72);
            this.rpbtnAdjustRotateL.TabIndex = 0;
            this.rpbtnAdjustRotateL.TooltipText = null;
            this.rpbtnAdjustRotateL.UseVisualStyleBackColor = false;
            this.rpbtnAdjustRotateL.Click += new System.EventHandler(this.rpbtnAdjustRotateL_Click);
            //
            // pnlHostAdjustCrop
            //
            this.pnlHostAdjustCrop.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(34)))), ((int)(((byte)(39)))), ((int)(((byte)(46)))));
            this.pnlHostAdjustCrop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlHostAdjustCrop.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlHostAdjustCrop.CellBorderPen = null;
            this.pnlHostAdjustCrop.ColumnCount = 2;
            this.tableLayoutPanelEx3.SetColumnSpan(this.pnlHostAdjustCrop, 4);
            this.pnlHostAdjustCrop.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlHostAdjustCrop.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlHostAdjustCrop.Controls.Add(this.btnAdjustCropOK, 1, 1);
            this.pnlHostAdjustCrop.Controls.Add(this.tableLayoutPanelEx15, 0, 0);
            this.pnlHostAdjustCrop.Controls.Add(this.btnAdjustCropReset, 0, 1);
            this.pnlHostAdjustCrop.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(0F, 0F, 12F, 12F);
            this.pnlHostAdjustCrop.CursorDefault = null;
            this.pnlHostAdjustCrop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlHostAdjustCrop.ExStyleTransparent = false;
            this.pnlHostAdjustCrop.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlHostAdjustCrop.ForeColor = System.Drawing.Color.Transparent;
            this.pnlHostAdjustCrop.Location = new System.Drawing.Point(16, 202);
            this.pnlHostAdjustCrop.Margin = new System.Windows.Forms.Padding(16, 0, 16, 0);
            this.pnlHostAdjustCrop.Name = "pnlHostAdjustCrop";
            this.pnlHostAdjustCrop.Padding = new System.Windows.Forms.Padding(12);
            this.pnlHostAdjustCrop.RowCount = 2;
            this.pnlHostAdjustCrop.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlHostAdjustCrop.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlHostAdjustCrop.Size = new System.Drawing.Size(556, 216);
            this.pnlHostAdjustCrop.TabIndex = 5;
            //
            // btnAdjustCropOK
            //
            this.btnAdjustCropOK.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(89)))), ((int)(((byte)(94)))), ((int)(((byte)(100)))));
            this.btnAdjustCropOK.BorderColor = System.Drawing.Color.Empty;
            this.btnAdjustCropOK.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.btnAdjustCropOK.DisableBackgroundImage = null;
            this.btnAdjustCropOK.DisableImage = null;
            this.btnAdjustCropOK.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnAdjustCropOK.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.btnAdjustCropOK.DownBackgroundImage = null;
            this.btnAdjustCropOK.DownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(209)))), ((int)(((byte)(231)))), ((int)(((byte)(242)))));
            this.btnAdjustCropOK.DownImage = null;
            this.btnAdjustCropOK.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnAdjustCropOK.FlatAppearance.BorderSize = 0;
            this.btnAdjustCropOK.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustCropOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustCropOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustCropOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnAdjustCropOK.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnAdjustCropOK.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnAdjustCropOK.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.btnAdjustCropOK.HoverBackgroundImage = null;
            this.btnAdjustCropOK.HoverForeColor = System.Drawing.Color.White;
            this.btnAdjustCropOK.HoverImage = null;
            this.btnAdjustCropOK.Location = new System.Drawing.Point(302, 148);
            this.btnAdjustCropOK.Margin = new System.Windows.Forms.Padding(24, 12, 48, 0);
            this.btnAdjustCropOK.Name = "btnAdjustCropOK";
            this.btnAdjustCropOK.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(89)))), ((int)(((byte)(94)))), ((int)(((byte)(100)))));
            this.btnAdjustCropOK.NormalBackgroundImage = null;
            this.btnAdjustCropOK.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnAdjustCropOK.NormalImage = null;
            this.btnAdjustCropOK.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnAdjustCropOK.Size = new System.Drawing.Size(194, 56);
            this.btnAdjustCropOK.TabIndex = 2;
            this.btnAdjustCropOK.Text = "OK";
            this.btnAdjustCropOK.TooltipText = null;
            this.btnAdjustCropOK.UseVisualStyleBackColor = false;
            this.btnAdjustCropOK.Click += new System.EventHandler(this.btnAdjustCropOK_Click);
            //
            // tableLayoutPanelEx15
            //
            this.tableLayoutPanelEx15.AutoSize = true;
            this.tableLayoutPanelEx15.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanelEx15.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx15.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx15.CellBorderPen = null;
            this.tableLayoutPanelEx15.ColumnCount = 4;
            this.pnlHostAdjustCrop.SetColumnSpan(this.tableLayoutPanelEx15, 3);
            this.tableLayoutPanelEx15.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx15.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx15.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx15.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx15.Controls.Add(this.udAdjustTargetY, 3, 0);
            this.tableLayoutPanelEx15.Controls.Add(this.udAdjustTargetH, 3, 1);
            this.tableLayoutPanelEx15.Controls.Add(this.labelEx3, 2, 0);
            this.tableLayoutPanelEx15.Controls.Add(this.lblAdjustCropSize, 0, 1);
            this.tableLayoutPanelEx15.Controls.Add(this.udAdjustTargetW, 1, 1);
            this.tableLayoutPanelEx15.Controls.Add(this.udAdjustTargetX, 1, 0);
            this.tableLayoutPanelEx15.Controls.Add(this.lblAdjustCropLocation, 0, 0);
            this.tableLayoutPanelEx15.Controls.Add(this.labelEx2, 2, 1);
            this.tableLayoutPanelEx15.CursorDefault = null;
            this.tableLayoutPanelEx15.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx15.ExStyleTransparent = false;
            this.tableLayoutPanelEx15.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx15.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx15.Location = new System.Drawing.Point(12, 12);
            this.tableLayoutPanelEx15.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx15.Name = "tableLayoutPanelEx15";
            this.tableLayoutPanelEx15.RowCount = 2;
            this.tableLayoutPanelEx15.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx15.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanelEx15.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanelEx15.Size = new System.Drawing.Size(532, 124);
            this.tableLayoutPanelEx15.TabIndex = 0;
            //
            // udAdjustTargetY
            //
            this.udAdjustTargetY.AutoSize = true;
            this.udAdjustTargetY.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udAdjustTargetY.BackColor = System.Drawing.Color.Transparent;
            this.udAdjustTargetY.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udAdjustTargetY.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetY.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udAdjustTargetY.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udAdjustTargetY.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udAdjustTargetY.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udAdjustTargetY.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udAdjustTargetY.ImageArrowDown = null;
            this.udAdjustTargetY.ImageArrowUp = null;
            this.udAdjustTargetY.Increment = ((long)(1));
            this.udAdjustTargetY.Location = new System.Drawing.Point(346, 8);
            this.udAdjustTargetY.Margin = new System.Windows.Forms.Padding(4, 8, 4, 6);
            this.udAdjustTargetY.MaxValue = ((long)(100));
            this.udAdjustTargetY.MinimumSize = new System.Drawing.Size(96, 48);
            this.udAdjustTargetY.MinValue = ((long)(0));
            this.udAdjustTargetY.Name = "udAdjustTargetY";
            this.udAdjustTargetY.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetY.Size = new System.Drawing.Size(182, 48);
            this.udAdjustTargetY.TabIndex = 3;
            this.udAdjustTargetY.Value = ((long)(0));
            this.udAdjustTargetY.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udAdjustTargetRect_ValueChanged);
            //
            // udAdjustTargetH
            //
            this.udAdjustTargetH.AutoSize = true;
            this.udAdjustTargetH.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udAdjustTargetH.BackColor = System.Drawing.Color.Transparent;
            this.udAdjustTargetH.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udAdjustTargetH.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetH.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udAdjustTargetH.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udAdjustTargetH.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udAdjustTargetH.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udAdjustTargetH.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udAdjustTargetH.ImageArrowDown = null;
            this.udAdjustTargetH.ImageArrowUp = null;
            this.udAdjustTargetH.Increment = ((long)(1));
            this.udAdjustTargetH.Location = new System.Drawing.Point(346, 68);
            this.udAdjustTargetH.Margin = new System.Windows.Forms.Padding(4, 6, 4, 8);
            this.udAdjustTargetH.MaxValue = ((long)(100));
            this.udAdjustTargetH.MinimumSize = new System.Drawing.Size(96, 48);
            this.udAdjustTargetH.MinValue = ((long)(2));
            this.udAdjustTargetH.Name = "udAdjustTargetH";
            this.udAdjustTargetH.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetH.Size = new System.Drawing.Size(182, 48);
            this.udAdjustTargetH.TabIndex = 7;
            this.udAdjustTargetH.Value = ((long)(2));
            this.udAdjustTargetH.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udAdjustTargetRect_ValueChanged);
            //
            // labelEx3
            //
            this.labelEx3.AutoSize = true;
            this.labelEx3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.labelEx3.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.labelEx3.CursorDefault = null;
            this.labelEx3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelEx3.ExStyleTransparent = false;
            this.labelEx3.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.labelEx3.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.labelEx3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.labelEx3.Location = new System.Drawing.Point(319, 2);
            this.labelEx3.Margin = new System.Windows.Forms.Padding(2);
            this.labelEx3.Name = "labelEx3";
            this.labelEx3.Size = new System.Drawing.Size(21, 58);
            this.labelEx3.TabIndex = 2;
            this.labelEx3.Text = ":";
            this.labelEx3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            //
            // lblAdjustCropSize
            //
            this.lblAdjustCropSize.AutoSize = true;
            this.lblAdjustCropSize.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblAdjustCropSize.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblAdjustCropSize.CursorDefault = null;
            this.lblAdjustCropSize.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAdjustCropSize.ExStyleTransparent = false;
            this.lblAdjustCropSize.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblAdjustCropSize.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblAdjustCropSize.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblAdjustCropSize.Location = new System.Drawing.Point(2, 64);
            this.lblAdjustCropSize.Margin = new System.Windows.Forms.Padding(2);
            this.lblAdjustCropSize.Name = "lblAdjustCropSize";
            this.lblAdjustCropSize.Padding = new System.Windows.Forms.Padding(0, 0, 8, 0);
            this.lblAdjustCropSize.Size = new System.Drawing.Size(124, 58);
            this.lblAdjustCropSize.TabIndex = 4;
            this.lblAdjustCropSize.Text = "Size:";
            this.lblAdjustCropSize.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // udAdjustTargetW
            //
            this.udAdjustTargetW.AutoSize = true;
            this.udAdjustTargetW.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udAdjustTargetW.BackColor = System.Drawing.Color.Transparent;
            this.udAdjustTargetW.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udAdjustTargetW.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetW.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udAdjustTargetW.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udAdjustTargetW.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udAdjustTargetW.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udAdjustTargetW.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udAdjustTargetW.ImageArrowDown = null;
            this.udAdjustTargetW.ImageArrowUp = null;
            this.udAdjustTargetW.Increment = ((long)(1));
            this.udAdjustTargetW.Location = new System.Drawing.Point(132, 70);
            this.udAdjustTargetW.Margin = new System.Windows.Forms.Padding(4, 8, 4, 6);
            this.udAdjustTargetW.MaxValue = ((long)(100));
            this.udAdjustTargetW.MinimumSize = new System.Drawing.Size(96, 48);
            this.udAdjustTargetW.MinValue = ((long)(2));
            this.udAdjustTargetW.Name = "udAdjustTargetW";
            this.udAdjustTargetW.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetW.Size = new System.Drawing.Size(181, 48);
            this.udAdjustTargetW.TabIndex = 5;
            this.udAdjustTargetW.Value = ((long)(2));
            this.udAdjustTargetW.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udAdjustTargetRect_ValueChanged);
            //
            // udAdjustTargetX
            //
            this.udAdjustTargetX.AutoSize = true;
            this.udAdjustTargetX.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udAdjustTargetX.BackColor = System.Drawing.Color.Transparent;
            this.udAdjustTargetX.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udAdjustTargetX.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetX.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udAdjustTargetX.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udAdjustTargetX.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udAdjustTargetX.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udAdjustTargetX.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udAdjustTargetX.ImageArrowDown = null;
            this.udAdjustTargetX.ImageArrowUp = null;
            this.udAdjustTargetX.Increment = ((long)(1));
            this.udAdjustTargetX.Location = new System.Drawing.Point(132, 6);
            this.udAdjustTargetX.Margin = new System.Windows.Forms.Padding(4, 6, 4, 8);
            this.udAdjustTargetX.MaxValue = ((long)(100));
            this.udAdjustTargetX.MinimumSize = new System.Drawing.Size(96, 48);
            this.udAdjustTargetX.MinValue = ((long)(0));
            this.udAdjustTargetX.Name = "udAdjustTargetX";
            this.udAdjustTargetX.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udAdjustTargetX.Size = new System.Drawing.Size(181, 48);
            this.udAdjustTargetX.TabIndex = 1;
            this.udAdjustTargetX.Value = ((long)(0));
            this.udAdjustTargetX.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udAdjustTargetRect_ValueChanged);
            //
            // lblAdjustCropLocation
            //
            this.lblAdjustCropLocation.AutoSize = true;
            this.lblAdjustCropLocation.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblAdjustCropLocation.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblAdjustCropLocation.CursorDefault = null;
            this.lblAdjustCropLocation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblAdjustCropLocation.ExStyleTransparent = false;
            this.lblAdjustCropLocation.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblAdjustCropLocation.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblAdjustCropLocation.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.lblAdjustCropLocation.Location = new System.Drawing.Point(2, 2);
            this.lblAdjustCropLocation.Margin = new System.Windows.Forms.Padding(2);
            this.lblAdjustCropLocation.Name = "lblAdjustCropLocation";
            this.lblAdjustCropLocation.Padding = new System.Windows.Forms.Padding(0, 0, 8, 0);
            this.lblAdjustCropLocation.Size = new System.Drawing.Size(124, 58);
            this.lblAdjustCropLocation.TabIndex = 0;
            this.lblAdjustCropLocation.Text = "Location:";
            this.lblAdjustCropLocation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            //
            // labelEx2
            //
            this.labelEx2.AutoSize = true;
            this.labelEx2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.labelEx2.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.labelEx2.CursorDefault = null;
            this.labelEx2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.labelEx2.ExStyleTransparent = false;
            this.labelEx2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.labelEx2.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.labelEx2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(126)))), ((int)(((byte)(130)))), ((int)(((byte)(135)))));
            this.labelEx2.Location = new System.Drawing.Point(319, 64);
            this.labelEx2.Margin = new System.Windows.Forms.Padding(2);
            this.labelEx2.Name = "labelEx2";
            this.labelEx2.Size = new System.Drawing.Size(21, 58);
            this.labelEx2.TabIndex = 6;
            this.labelEx2.Text = "x";
            this.labelEx2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            //
            // btnAdjustCropReset
            //
            this.btnAdjustCropReset.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(89)))), ((int)(((byte)(94)))), ((int)(((byte)(100)))));
            this.btnAdjustCropReset.BorderColor = System.Drawing.Color.Empty;
            this.btnAdjustCropReset.CornerRadius = new Zenvitor.CustomTypes.ArcRadiusF(6F);
            this.btnAdjustCropReset.DisableBackgroundImage = null;
            this.btnAdjustCropReset.DisableImage = null;
            this.btnAdjustCropReset.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnAdjustCropReset.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.btnAdjustCropReset.DownBackgroundImage = null;
            this.btnAdjustCropReset.DownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(209)))), ((int)(((byte)(231)))), ((int)(((byte)(242)))));
            this.btnAdjustCropReset.DownImage = null;
            this.btnAdjustCropReset.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.btnAdjustCropReset.FlatAppearance.BorderSize = 0;
            this.btnAdjustCropReset.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustCropReset.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustCropReset.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnAdjustCropReset.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnAdjustCropReset.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnAdjustCropReset.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnAdjustCropReset.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.btnAdjustCropReset.HoverBackgroundImage = null;
            this.btnAdjustCropReset.HoverForeColor = System.Drawing.Color.White;
            this.btnAdjustCropReset.HoverImage = null;
            this.btnAdjustCropReset.Location = new System.Drawing.Point(60, 148);
            this.btnAdjustCropReset.Margin = new System.Windows.Forms.Padding(48, 12, 24, 0);
            this.btnAdjustCropReset.Name = "btnAdjustCropReset";
            this.btnAdjustCropReset.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(89)))), ((int)(((byte)(94)))), ((int)(((byte)(100)))));
            this.btnAdjustCropReset.NormalBackgroundImage = null;
            this.btnAdjustCropReset.NormalForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.btnAdjustCropReset.NormalImage = null;
            this.btnAdjustCropReset.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnAdjustCropReset.Size = new System.Drawing.Size(194, 56);
            this.btnAdjustCropReset.TabIndex = 1;
            this.btnAdjustCropReset.Text = "Reset";
            this.btnAdjustCropReset.TooltipText = null;
            this.btnAdjustCropReset.UseVisualStyleBackColor = false;
            this.btnAdjustCropReset.Click += new System.EventHandler(this.btnAdjustCropReset_Click);
            //
            // tpEffect
            //
            this.tpEffect.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(48)))), ((int)(((byte)(56)))), ((int)(((byte)(66)))));
            this.tpEffect.Controls.Add(this.tableLayoutPanelEx10);
            this.tpEffect.Location = new System.Drawing.Point(8, 45);
            this.tpEffect.Margin = new System.Windows.Forms.Padding(0);
            this.tpEffect.Name = "tpEffect";
            this.tpEffect.Padding = new System.Windows.Forms.Padding(48, 56, 48, 48);
            this.tpEffect.Size = new System.Drawing.Size(684, 1027);
            this.tpEffect.TabIndex = 2;
            this.tpEffect.Text = "Effect";
            //
            // tableLayoutPanelEx10
            //
            this.tableLayoutPanelEx10.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx10.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx10.CellBorderPen = null;
            this.tableLayoutPanelEx10.ColumnCount = 2;
            this.tableLayoutPanelEx10.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx10.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 136F));
            this.tableLayoutPanelEx10.Controls.Add(this.udlongEffectSaturation, 1, 9);
            this.tableLayoutPanelEx10.Controls.Add(this.udlongEffectBrightness, 1, 7);
            this.tableLayoutPanelEx10.Controls.Add(this.udlongEffectContrast, 1, 5);
            this.tableLayoutPanelEx10.Controls.Add(this.udlongEffectVolume, 1, 3);
            this.tableLayoutPanelEx10.Controls.Add(this.trackEffectSaturation, 0, 9);
            this.tableLayoutPanelEx10.Controls.Add(this.lblEffectSaturation, 0, 8);
            this.tableLayoutPanelEx10.Controls.Add(this.trackEffectBrightness, 0, 7);
            this.tableLayoutPanelEx10.Controls.Add(this.lblEffectBrightness, 0, 6);
            this.tableLayoutPanelEx10.Controls.Add(this.trackEffectContrast, 0, 5);
            this.tableLayoutPanelEx10.Controls.Add(this.lblEffectContrast, 0, 4);
            this.tableLayoutPanelEx10.Controls.Add(this.trackEffectVolume, 0, 3);
            this.tableLayoutPanelEx10.Controls.Add(this.lblEffectVolume, 0, 2);
            this.tableLayoutPanelEx10.Controls.Add(this.trackEffectSpeed, 0, 1);
            this.tableLayoutPanelEx10.Controls.Add(this.lblEffectSpeed, 0, 0);
            this.tableLayoutPanelEx10.Controls.Add(this.btnEffectReset, 0, 11);
            this.tableLayoutPanelEx10.Controls.Add(this.uddoubleEffectSpeed, 1, 1);
            this.tableLayoutPanelEx10.CursorDefault = null;
            this.tableLayoutPanelEx10.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx10.ExStyleTransparent = false;
            this.tableLayoutPanelEx10.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx10.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx10.Location = new System.Drawing.Point(48, 56);
            this.tableLayoutPanelEx10.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanelEx10.Name = "tableLayoutPanelEx10";
            this.tableLayoutPanelEx10.RowCount = 12;
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx10.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelEx10.Size = new System.Drawing.Size(588, 923);
            this.tableLayoutPanelEx10.TabIndex = 0;
            //
            // udlongEffectSaturation
            //
            this.udlongEffectSaturation.AutoSize = true;
            this.udlongEffectSaturation.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udlongEffectSaturation.BackColor = System.Drawing.Color.Transparent;
            this.udlongEffectSaturation.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udlongEffectSaturation.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectSaturation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udlongEffectSaturation.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udlongEffectSaturation.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udlongEffectSaturation.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udlongEffectSaturation.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udlongEffectSaturation.ImageArrowDown = null;
            this.udlongEffectSaturation.ImageArrowUp = null;
            this.udlongEffectSaturation.Increment = ((long)(1));
            this.udlongEffectSaturation.Location = new System.Drawing.Point(460, 483);
            this.udlongEffectSaturation.Margin = new System.Windows.Forms.Padding(8, 6, 2, 6);
            this.udlongEffectSaturation.MaxValue = ((long)(100));
            this.udlongEffectSaturation.MinimumSize = new System.Drawing.Size(96, 48);
            this.udlongEffectSaturation.MinValue = ((long)(-100));
            this.udlongEffectSaturation.Name = "udlongEffectSaturation";
            this.udlongEffectSaturation.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectSaturation.Size = new System.Drawing.Size(126, 50);
            this.udlongEffectSaturation.TabIndex = 14;
            this.udlongEffectSaturation.Value = ((long)(0));
            this.udlongEffectSaturation.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udlongEffectSaturation_ValueChanged);
            //
            // udlongEffectBrightness
            //
            this.udlongEffectBrightness.AutoSize = true;
            this.udlongEffectBrightness.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udlongEffectBrightness.BackColor = System.Drawing.Color.Transparent;
            this.udlongEffectBrightness.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udlongEffectBrightness.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectBrightness.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udlongEffectBrightness.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udlongEffectBrightness.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udlongEffectBrightness.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udlongEffectBrightness.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udlongEffectBrightness.ImageArrowDown = null;
            this.udlongEffectBrightness.ImageArrowUp = null;
            this.udlongEffectBrightness.Increment = ((long)(1));
            this.udlongEffectBrightness.Location = new System.Drawing.Point(460, 374);
            this.udlongEffectBrightness.Margin = new System.Windows.Forms.Padding(8, 6, 2, 6);
            this.udlongEffectBrightness.MaxValue = ((long)(100));
            this.udlongEffectBrightness.MinimumSize = new System.Drawing.Size(96, 48);
            this.udlongEffectBrightness.MinValue = ((long)(-100));
            this.udlongEffectBrightness.Name = "udlongEffectBrightness";
            this.udlongEffectBrightness.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectBrightness.Size = new System.Drawing.Size(126, 50);
            this.udlongEffectBrightness.TabIndex = 11;
            this.udlongEffectBrightness.Value = ((long)(0));
            this.udlongEffectBrightness.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udlongEffectBrightness_ValueChanged);
            //
            // udlongEffectContrast
            //
            this.udlongEffectContrast.AutoSize = true;
            this.udlongEffectContrast.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udlongEffectContrast.BackColor = System.Drawing.Color.Transparent;
            this.udlongEffectContrast.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udlongEffectContrast.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectContrast.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udlongEffectContrast.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udlongEffectContrast.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udlongEffectContrast.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udlongEffectContrast.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udlongEffectContrast.ImageArrowDown = null;
            this.udlongEffectContrast.ImageArrowUp = null;
            this.udlongEffectContrast.Increment = ((long)(1));
            this.udlongEffectContrast.Location = new System.Drawing.Point(460, 265);
            this.udlongEffectContrast.Margin = new System.Windows.Forms.Padding(8, 6, 2, 6);
            this.udlongEffectContrast.MaxValue = ((long)(100));
            this.udlongEffectContrast.MinimumSize = new System.Drawing.Size(96, 48);
            this.udlongEffectContrast.MinValue = ((long)(-100));
            this.udlongEffectContrast.Name = "udlongEffectContrast";
            this.udlongEffectContrast.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectContrast.Size = new System.Drawing.Size(126, 50);
            this.udlongEffectContrast.TabIndex = 8;
            this.udlongEffectContrast.Value = ((long)(0));
            this.udlongEffectContrast.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udlongEffectContrast_ValueChanged);
            //
            // udlongEffectVolume
            //
            this.udlongEffectVolume.AutoSize = true;
            this.udlongEffectVolume.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.udlongEffectVolume.BackColor = System.Drawing.Color.Transparent;
            this.udlongEffectVolume.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(62)))), ((int)(((byte)(72)))), ((int)(((byte)(85)))));
            this.udlongEffectVolume.DisableBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectVolume.Dock = System.Windows.Forms.DockStyle.Fill;
            this.udlongEffectVolume.DownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(23)))), ((int)(((byte)(134)))), ((int)(((byte)(191)))));
            this.udlongEffectVolume.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.udlongEffectVolume.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(205)))), ((int)(((byte)(207)))), ((int)(((byte)(210)))));
            this.udlongEffectVolume.HoverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(28)))), ((int)(((byte)(163)))), ((int)(((byte)(233)))));
            this.udlongEffectVolume.ImageArrowDown = null;
            this.udlongEffectVolume.ImageArrowUp = null;
            this.udlongEffectVolume.Increment = ((long)(1));
            this.udlongEffectVolume.Location = new System.Drawing.Point(460, 156);
            this.udlongEffectVolume.Margin = new System.Windows.Forms.Padding(8, 6, 2, 6);
            this.udlongEffectVolume.MaxValue = ((long)(200));
            this.udlongEffectVolume.MinimumSize = new System.Drawing.Size(96, 48);
            this.udlongEffectVolume.MinValue = ((long)(0));
            this.udlongEffectVolume.Name = "udlongEffectVolume";
            this.udlongEffectVolume.NormalBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(78)))), ((int)(((byte)(90)))), ((int)(((byte)(108)))));
            this.udlongEffectVolume.Size = new System.Drawing.Size(126, 50);
            this.udlongEffectVolume.TabIndex = 5;
            this.udlongEffectVolume.Value = ((long)(100));
            this.udlongEffectVolume.ValueChanged += new System.EventHandler<DataChangedEventArgs<long>>(this.udlongEffectVolume_ValueChanged);
            //
            // trackEffectSaturation
            //
            this.trackEffectSaturation.BackColor = System.Drawing.Color.Transparent;
            this.trackEffectSaturation.ClipRangeHigh = ((long)(0));
            this.trackEffectSaturation.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackEffectSaturation.ClipRangeImageHigh")));
            this.trackEffectSaturation.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackEffectSaturation.ClipRangeImageLow")));
            this.trackEffectSaturation.ClipRangeLow = ((long)(0));
            colorPack4.Border = System.Drawing.Color.Transparent;
            colorPack4.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack4.Highlight = System.Drawing.Color.White;
            this.trackEffectSaturation.ColorDown = colorPack4;
            colorPack5.Border = System.Drawing.Color.Transparent;
            colorPack5.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack5.Highlight = System.Drawing.Color.White;
            this.trackEffectSaturation.ColorHover = colorPack5;
            colorPack6.Border = System.Drawing.Color.Transparent;
            colorPack6.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack6.Highlight = System.Drawing.Color.White;
            this.trackEffectSaturation.ColorUp = colorPack6;
            this.trackEffectSaturation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackEffectSaturation.EnableClipRanges = false;
            this.trackEffectSaturation.FloatValue = false;
            this.trackEffectSaturation.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackEffectSaturation.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackEffectSaturation.IsKeepSections = true;
            this.trackEffectSaturation.JumpToMouse = true;
            this.trackEffectSaturation.Label = null;
            this.trackEffectSaturation.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackEffectSaturation.Location = new System.Drawing.Point(1, 478);
            this.trackEffectSaturation.Margin = new System.Windows.Forms.Padding(1);
            this.trackEffectSaturation.MinValue = -100;
            this.trackEffectSaturation.Name = "trackEffectSaturation";
            this.trackEffectSaturation.ShowFocus = false;
            this.trackEffectSaturation.Size = new System.Drawing.Size(450, 60);
        }
    }
}
