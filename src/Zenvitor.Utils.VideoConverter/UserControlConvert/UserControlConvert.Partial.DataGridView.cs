/*
 * Paints each conversion row of the grid as a custom card, drawn over whatever the grid itself
 * painted for the row. Every paint reads the ConversionTask bound to the row. It computes the
 * layout from the row bounds. It then draws the thumbnail and title. Next comes either a progress
 * block or a box comparing source and output, then four button-like areas for audio, subtitle,
 * size and edit. Hover and pressed looks come from the mouse position and button sampled at paint
 * time, not from stored state. The merge flag on TaskS.Instance and the _indexDragged and
 * _indexHovering fields add the link icons and the drag and hover marks.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.VideoConverter.Resources;
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AppS = Zenvitor.Utils.VideoConverter.Infrastructure.Helper.Singleton<Zenvitor.Utils.VideoConverter.Model.ApplicationSettings>;
using TaskS = Zenvitor.Utils.VideoConverter.Infrastructure.Helper.Singleton<Zenvitor.Utils.VideoConverter.Model.ConversionParameters>;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        /// <summary>
        /// Runs after the grid paints a row. It returns without drawing for senders that are not a
        /// DataGridView, for rows that are not displayed, for indices rejected by IsClampNeq and
        /// for rows not bound to a ConversionTask. In those cases the grid's own painting stays
        /// visible.
        /// </summary>
        private void dgvConversions_RowPostPaint(object sender, DataGridViewRowPostPaintEventArgs e)
        {
            if (!(sender is DataGridView view)) return;
            try
            {
                // Rows[e.RowIndex] below is only read once the index has passed the IsClampNeq
                // check against -1 and view.RowCount.
                if ((e.State & DataGridViewElementStates.Displayed) == 0
                    || !e.RowIndex.IsClampNeq(-1, view.RowCount))
                    return;
                var row = view.Rows[e.RowIndex];
                // The as-cast gives null both for unbound rows and for bound items of other types,
                // so both are left as the grid painted them.
                var item = row.DataBoundItem as ConversionTask;
                if (item == null) return;

                // rowStyle supplies the back and selection colours, the title font and the font
                // family used for all smaller text on the card.
                var rowStyle = e.InheritedRowStyle;
                // Mono's inherited row style holds only the row's own style; on .NET the grid's
                // default cell style (colours, font) lies under it.
                if (rowStyle.Font == null) { rowStyle = new DataGridViewCellStyle(view.DefaultCellStyle); rowStyle.ApplyStyle(e.InheritedRowStyle); }
                // Rectangle widths are subtracted from Right and Bottom throughout, so the
                // one-pixel shrink keeps right and bottom edges on the row's last pixels. For
                // example, a 400x160 row at (0,0) gets Right 399 and Bottom 159, keeping the
                // divider and hover border inside the clip.
                RectangleF rect = e.RowBounds;
                if (!DpiEx.Scaled) rect = new RectangleF(e.RowBounds.Left, e.RowBounds.Top, e.RowBounds.Width - 1, e.RowBounds.Height - 1);
                // MousePosition and MouseButtons are the static Control values at paint time,
                // converted to grid client coordinates. Each hover or pressed look below depends
                // on them, so a row only changes look when it is repainted.
                var mousePt = MousePosition;
                var relativeMousePt = view.PointToClient(mousePt);
                var containMouseInRow = rect.Contains(relativeMousePt);
                var leftButtonDown = MouseButtons == MouseButtons.Left;

                // The delete button is a square 16 units wide, 10 in from the top and right edges.
                // The thumbnail spans 14 to 164 from the left with a 20 margin above and below.
                // For a 400x160 row, unscaled, that is a delete button at 373..389 x 10..26 and a
                // thumbnail at 14..164 x 20..140.
                var rectDeleteBtn = RectangleF.FromLTRB(rect.Right - DpiEx.GetScaledValue(26), rect.Top + DpiEx.GetScaledValue(10), rect.Right - DpiEx.GetScaledValue(10), rect.Top + DpiEx.GetScaledValue(26));
                var rectThumbnail = RectangleF.FromLTRB(rect.Left + DpiEx.GetScaledValue(14), rect.Top + DpiEx.GetScaledValue(20), rect.Left + DpiEx.GetScaledValue(164), rect.Bottom - DpiEx.GetScaledValue(20));
                // Title, info and conversion areas stack right of the thumbnail and stop 36 short
                // of the right edge, clear of the delete button. With the 160-high row above, the
                // title is 20..42, info 46..90 and the conversion area 94..140. The conversion
                // area takes whatever height remains down to the thumbnail bottom.
                var rectTitle = RectangleF.FromLTRB(rectThumbnail.Right + DpiEx.GetScaledValue(25), rectThumbnail.Top, rect.Right - DpiEx.GetScaledValue(36), rectThumbnail.Top + DpiEx.GetScaledValue(22));
                var rectInfo = RectangleF.FromLTRB(rectTitle.Left, rectTitle.Bottom + DpiEx.GetScaledValue(4), rectTitle.Right, rectTitle.Bottom + DpiEx.GetScaledValue(48));
                var rectConversion = RectangleF.FromLTRB(rectInfo.Left, rectInfo.Bottom + DpiEx.GetScaledValue(4), rectInfo.Right, rectThumbnail.Bottom);
                var sizePlay = DpiEx.GetScaledSize(50, 50);
                // The play button is centred in the thumbnail. For the 150x120 thumbnail above, a
                // 50x50 button lands at left 64, top 55.
                var rectPlay = new RectangleF(new PointF(rectThumbnail.Left + (rectThumbnail.Width - sizePlay.Width) / 2f, rectThumbnail.Top + (rectThumbnail.Height - sizePlay.Height) / 2f), sizePlay);
                // Width kept free in the middle of the info box for the arrow image. It is
                // subtracted before the box is split into source and output halves, and again when
                // sizing the buttons.
                var thumbExMaxW = DpiEx.GetScaledValue(48);


                var g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit;
                // PixelOffsetMode.Half is only set when scaled, matching the unscaled one-pixel
                // shrink of rect above.
                if (DpiEx.Scaled)
                    g.PixelOffsetMode = PixelOffsetMode.Half;

                // Clipping to the row keeps all drawing inside this row. The merge link images
                // that overhang the row edges are cut at the boundary too.
                g.SetClip(e.RowBounds);
                // Clear fills the whole clip, erasing the grid's own painting of the row before
                // the card is drawn. The selection back colour is used for selected rows.
                g.Clear((e.State & DataGridViewElementStates.Selected) == 0 ? rowStyle.BackColor : rowStyle.SelectionBackColor);
                if (row.DividerHeight > 0)
                {
                    // The divider is omitted for the last row when the grid is at least as tall as
                    // its parent. Otherwise the line is centred h/2 above rect.Bottom, so its full
                    // thickness stays inside the row.
                    if (!(view.Height >= view.Parent.Height && e.RowIndex == view.RowCount - 1))
                    {
                        var h = DpiEx.GetScaledValue(row.DividerHeight);
                        using (Pen pen = new Pen(Color.FromArgb(229, 234, 237), h)) g.DrawLine(pen, rect.Left, rect.Bottom - h / 2f, rect.Right, rect.Bottom - h / 2f);
                    }

                }
                // Selected rows in an enabled grid get a 4-unit accent strip down the left edge.
                if (view.Enabled && (e.State & DataGridViewElementStates.Selected) != 0)
                {
                    using (var brushSlt = new SolidBrush(Color.FromArgb(99, 168, 235)))
                        g.FillRectangle(brushSlt, new RectangleF(rect.Left, rect.Top, DpiEx.GetScaledValue(4), rect.Height));
                }

                if (view.Enabled)
                {
                    // The delete button only appears on the row under the mouse or on selected
                    // rows. Its image is pressed, hover or normal depending on whether the mouse
                    // is over it and the left button is down.
                    if (containMouseInRow || (e.State & DataGridViewElementStates.Selected) != 0)
                    {
                        var image = DpiEx.GetScaledImage(rectDeleteBtn.Contains(relativeMousePt) ? (leftButtonDown ? Resources.Images.Images.BrowserButtonCloseTabDown : Resources.Images.Images.BrowserButtonCloseTabHover) : Resources.Images.Images.ConvertButtonListCloseNormal, false);
                        g.DrawImageCenter(image, rectDeleteBtn);
                    }
                }
                // The black fill lies under the zoomed thumbnail, so margins around it and a
                // missing thumbnail both show black.
                using (var brushBg = new SolidBrush(Color.Black)) g.FillRectangle(brushBg, rectThumbnail);

                var thumb = item.Thumbnail;
                if (thumb != null)
                    g.DrawImageZoom(thumb, rectThumbnail);
                if (view.Enabled)
                {
                    // The play button uses the same visibility rule as the delete button, with its
                    // own hit rectangle.
                    if (containMouseInRow || (e.State & DataGridViewElementStates.Selected) != 0)
                    {
                        var image = DpiEx.GetScaledImage(rectPlay.Contains(relativeMousePt) ? (leftButtonDown ? Images.other_list_play_down : Images.other_list_play_hover) : Images.other_list_play_normal, true);
                        g.DrawImageCenter(image, rectPlay);
                    }
                }

                // One single-line, vertically centred format with ellipsis trimming serves all
                // text. The fixed 8.25 font in the row font's family is used for everything except
                // the title, which uses rowStyle.Font itself.
                using (var sf = new StringFormat(StringFormat.GenericDefault)
                {
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormat.GenericDefault.FormatFlags | StringFormatFlags.NoWrap,
                })
                using (var font = new Font(rowStyle.Font.FontFamily, 8.25f))
                {
                    // Title
                    if (rectTitle.Width > 0)
                    {
                        var fileName = item.FileInfo.Name;
                        using (var brushFore = new SolidBrush(rowStyle.SelectionForeColor))
                            g.DrawString(fileName, rowStyle.Font, brushFore, rectTitle, sf);
                    }
                    // This grey brush draws all secondary text in both branches below.
                    using (var brushSubFore = new SolidBrush(Color.FromArgb(139, 139, 139)))
                        // Status
                        if (item.State == ConversionTask.TaskState.Waiting || item.State == ConversionTask.TaskState.Converting || item.State == ConversionTask.TaskState.ConvertSuspend)
                        {
                            var elapsedTime = item.ElapsedTime;
                            var remainingTime = item.RemainingTime;
                            // Hours come from (int)TotalHours, so long times do not wrap at a day:
                            // 1 day 2 h 5 min 9 s shows as 26:05:09.
                            var strRemainingTime = $"{Languages.Get("download_listheader_passedtime")}: {(int)elapsedTime.TotalHours:D2}:{elapsedTime.Minutes:D2}:{elapsedTime.Seconds:D2}   {Languages.Get("download_listheader_remainingtime")}: {(int)remainingTime.TotalHours:D2}:{remainingTime.Minutes:D2}:{remainingTime.Seconds:D2}";
                            var strState = Languages.Get(item.State == ConversionTask.TaskState.Waiting ? "list_waiting" : "list_converting");
                            // "list_progress" is used as a format string with item.Progress as its
                            // only argument.
                            var strProgress = string.Format(Languages.Get("list_progress"), item.Progress);

                            var rectProgress = rectConversion;
                            // The whole progress block sits 2 units lower than the conversion
                            // area.
                            rectProgress.Offset(DpiEx.GetScaledPoint(0, 2));
                            // Icon
                            var image = item.State == ConversionTask.TaskState.Waiting ? DpiEx.GetScaledImage(Resources.Images.Images.StatusWait) : DpiEx.GetScaledImage(Resources.Images.Images.ConvertStatusConvertingNormal);
                            // The 16x16 icon sits 2 in from the left and the state text starts at
                            // 24, both aligned to the block's top.
                            g.DrawImage(image, new RectangleF(new PointF(rectProgress.Left + DpiEx.GetScaledValue(2), rectProgress.Top), DpiEx.GetScaledSize(16, 16)));
                            // State Text
                            g.DrawString(strState, font, brushSubFore, rectProgress.Left + DpiEx.GetScaledValue(24), rectProgress.Top);
                            // Progress Text
                            using (var ssf = new StringFormat(sf) { Alignment = StringAlignment.Near, LineAlignment = StringAlignment.Far }) g.DrawString(strProgress, font, brushSubFore, rectProgress, ssf);
                            // Remaining Text
                            using (var rsf = new StringFormat(sf) { Alignment = StringAlignment.Far, LineAlignment = StringAlignment.Far }) g.DrawString(strRemainingTime, font, brushSubFore, rectProgress, rsf);

                            // Background Progress
                            var h = DpiEx.GetScaledValue(6, DpiEx.ScaleXY.Y);
                            using (var brushBgProgress = new SolidBrush(Color.FromArgb(229, 234, 237))) g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = new RectangleF(rectProgress.Left, rectProgress.Top + (rectProgress.Height - h) / 2f, rectProgress.Width, h), CornerRadius = new ArcRadiusF(3f), DrawBackground = true, BackgroundBrush = brushBgProgress, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });
                            using (var brushProgress = new SolidBrush(Color.FromArgb(99, 168, 235))) g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = new RectangleF(rectProgress.Left, rectProgress.Top + (rectProgress.Height - h) / 2f, (float)(rectProgress.Width * item.Progress), h), CornerRadius = new ArcRadiusF(3f), DrawBackground = true, BackgroundBrush = brushProgress, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });
                        }
                        else
                        {
                            // Background Info
                            using (var pen = new Pen(Color.FromArgb(214, 221, 229)) { DashPattern = new float[] { 2, 2 } }) g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = rectInfo, CornerRadius = new ArcRadiusF(6f), DrawBorder = true, BorderPen = pen, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });

                            var sInFormat = $"{Languages.Get("source_format")}: {item.InFormat}";
                            var sInDuration = $"{Languages.Get("duration")}: {(int)item.InDuration.TotalHours:D2}:{item.InDuration.Minutes:D2}:{item.InDuration.Seconds:D2}";
                            var sInRatio = $"{Languages.Get(item.IsAudio ? "channels" : "frame_size")}: {item.InResolution}";
                            var sInSize = $"{Languages.Get("file_size")}: {MathExt.ToFileSizeFormat(item.InFileSize)}";

                            var sOutFormat = $"{Languages.Get("source_format")}: {item.OutFormat}";
                            var sOutDuration = $"{Languages.Get("duration")}: {(int)item.OutDuration.TotalHours:D2}:{item.OutDuration.Minutes:D2}:{item.OutDuration.Seconds:D2}";
                            var sOutRatio = $"{Languages.Get(item.IsAudio ? "channels" : "frame_size")}: {item.OutResolution}";
                            // The output size shows "~" plus the estimated OutFileSize only when
                            // Quality is negative; otherwise it shows the localised "auto" text.
                            var sOutSize = $"{Languages.Get("file_size")}: {(item.Quality < 0 ? "~" + MathExt.ToFileSizeFormat(item.OutFileSize) : Languages.Get("auto"))}";

                            // Unbounded single-line widths of each label. These set the column
                            // widths below.
                            var lInFormatWidth = g.MeasureString(sInFormat, font, PointF.Empty, sf).Width;
                            var lInDurationWidth = g.MeasureString(sInDuration, font, PointF.Empty, sf).Width;
                            var lInRatioWidth = g.MeasureString(sInRatio, font, PointF.Empty, sf).Width;
                            var lInSizeWidth = g.MeasureString(sInSize, font, PointF.Empty, sf).Width;
                            var lOutFormatWidth = g.MeasureString(sOutFormat, font, PointF.Empty, sf).Width;
                            var lOutDurationWidth = g.MeasureString(sOutDuration, font, PointF.Empty, sf).Width;
                            var lOutRatioWidth = g.MeasureString(sOutRatio, font, PointF.Empty, sf).Width;
                            var lOutSizeWidth = g.MeasureString(sOutSize, font, PointF.Empty, sf).Width;

                            // Each half of the info box, source on the left and output on the
                            // right, gets half the width left after thumbExMaxW, minus 18. The
                            // line height is 19.
                            var szText = new SizeF((rectInfo.Width - thumbExMaxW) / 2f - DpiEx.GetScaledValue(18), DpiEx.GetScaledValue(19));
                            var maxInInfoWidth = Math.Max(lInFormatWidth, lInRatioWidth);
                            var maxInSizeWidth = Math.Max(lInDurationWidth, lInSizeWidth);
                            var maxOutInfoWidth = Math.Max(lOutFormatWidth, lOutRatioWidth);
                            var maxOutSizeWidth = Math.Max(lOutDurationWidth, lOutSizeWidth);

                            // When a half's two columns are too wide, the overflow is taken from
                            // each column in proportion to its width. For example, columns of 100
                            // and 60 with 130 available overflow by 30, so they lose 18.75 and
                            // 11.25 and end at 81.25 and 48.75. When they fit, the overflow is
                            // negative and clamps to 0, so the measured widths stay. The upper
                            // clamp stops a column going below zero.
                            var wInSplit = maxInInfoWidth + maxInSizeWidth - szText.Width;
                            var wInInfo = (wInSplit * maxInInfoWidth / (maxInInfoWidth + maxInSizeWidth)).Clamp(0, maxInInfoWidth);
                            var wInSize = (wInSplit * maxInSizeWidth / (maxInInfoWidth + maxInSizeWidth)).Clamp(0, maxInSizeWidth);
                            maxInInfoWidth -= wInInfo;
                            maxInSizeWidth -= wInSize;
                            var wOutSplit = maxOutInfoWidth + maxOutSizeWidth - szText.Width;
                            var wOutInfo = (wOutSplit * maxOutInfoWidth / (maxOutInfoWidth + maxOutSizeWidth)).Clamp(0, maxOutInfoWidth);
                            var wOutSize = (wOutSplit * maxOutSizeWidth / (maxOutInfoWidth + maxOutSizeWidth)).Clamp(0, maxOutSizeWidth);
                            maxOutInfoWidth -= wOutInfo;
                            maxOutSizeWidth -= wOutSize;

                            // Source columns run rightwards from 10 inside the left edge and
                            // output columns run leftwards from 10 inside the right edge, with 8
                            // between columns. The first line is 3 below the top and the second is
                            // 22 above the bottom.
                            var rectInFormat = new RectangleF(rectInfo.Left + DpiEx.GetScaledValue(10), rectInfo.Top + DpiEx.GetScaledValue(3), maxInInfoWidth, szText.Height);
                            var rectInDuration = new RectangleF(rectInFormat.Right + DpiEx.GetScaledValue(8), rectInFormat.Top, maxInSizeWidth, szText.Height);
                            var rectInRatio = new RectangleF(rectInFormat.Left, rectInfo.Bottom - DpiEx.GetScaledValue(22), maxInInfoWidth, szText.Height);
                            var rectInSize = new RectangleF(rectInDuration.Left, rectInRatio.Top, maxInSizeWidth, szText.Height);
                            var rectOutDuration = new RectangleF(rectInfo.Right - DpiEx.GetScaledValue(10) - maxOutSizeWidth, rectInfo.Top + DpiEx.GetScaledValue(3), maxOutSizeWidth, szText.Height);
                            var rectOutFormat = new RectangleF(rectOutDuration.Left - DpiEx.GetScaledValue(8) - maxOutInfoWidth, rectOutDuration.Top, maxOutInfoWidth, szText.Height);
                            var rectOutRatio = new RectangleF(rectOutFormat.Left, rectInRatio.Top, maxOutInfoWidth, szText.Height);
                            var rectOutSize = new RectangleF(rectOutDuration.Left, rectOutRatio.Top, maxOutSizeWidth, szText.Height);

                            // A column shrunk to zero width is skipped. Narrowed columns are
                            // trimmed with an ellipsis by sf.
                            if (rectInFormat.Width > 0)
                                g.DrawString(sInFormat, font, brushSubFore, rectInFormat, sf);
                            if (rectInDuration.Width > 0)
                                g.DrawString(sInDuration, font, brushSubFore, rectInDuration, sf);
                            if (rectInRatio.Width > 0)
                                g.DrawString(sInRatio, font, brushSubFore, rectInRatio, sf);
                            if (rectInSize.Width > 0)
                                g.DrawString(sInSize, font, brushSubFore, rectInSize, sf);

                            if (rectOutFormat.Width > 0)
                                g.DrawString(sOutFormat, font, brushSubFore, rectOutFormat, sf);
                            if (rectOutDuration.Width > 0)
                                g.DrawString(sOutDuration, font, brushSubFore, rectOutDuration, sf);
                            if (rectOutRatio.Width > 0)
                                g.DrawString(sOutRatio, font, brushSubFore, rectOutRatio, sf);
                            if (rectOutSize.Width > 0)
                                g.DrawString(sOutSize, font, brushSubFore, rectOutSize, sf);

                            // The arrow image is centred in the info box, in the gap that
                            // thumbExMaxW reserved, and only drawn when the box is wider than that
                            // gap.
                            if (rectInfo.Width > thumbExMaxW)
                            {
                                var image = DpiEx.GetScaledImage(containMouseInRow ? Resources.Images.Images.ConvertButtonListArrowImageHover : Resources.Images.Images.ConvertButtonListArrowImageNormal);
                                g.DrawImage(image, new PointF(rectInfo.Left + (rectInfo.Width - image.Width) / 2f, rectInfo.Top + (rectInfo.Height - image.Height) / 2f));
                            }
                        }

                    var sSize = Languages.Get("size");
                    var sEdit = Languages.Get("edit");
                    var lSizeWidth = g.MeasureString(sSize, font, PointF.Empty, sf).Width;
                    var lEditWidth = g.MeasureString(sEdit, font, PointF.Empty, sf).Width;
                    // Each half of the info box, less the arrow gap, holds two buttons with 26
                    // between them. For a 600-wide box and a 48 gap: (600 - 48) / 2 = 276, then
                    // 276 - 26 = 250, then 250 / 2 = 125. Size and edit shrink to label width plus
                    // 68 when that is smaller, e.g. a 40-wide label gives 108. Audio and subtitle
                    // always take the full width.
                    var maxSetBtnWidth = ((rectInfo.Width - thumbExMaxW) / 2f - DpiEx.GetScaledValue(26)) / 2;
                    var wSizeBtn = Math.Min(maxSetBtnWidth, lSizeWidth + DpiEx.GetScaledValue(68));
                    var wEditBtn = Math.Min(maxSetBtnWidth, lEditWidth + DpiEx.GetScaledValue(68));

                    // All four buttons are 22 high along the bottom of the conversion area. Audio
                    // and subtitle are left-aligned. Edit is right-aligned, with size 26 to its
                    // left.
                    var rectAudio = new RectangleF(rectConversion.Left, rectConversion.Bottom - DpiEx.GetScaledValue(22), maxSetBtnWidth, DpiEx.GetScaledValue(22));
                    var rectSubtitle = new RectangleF(rectAudio.Right + DpiEx.GetScaledValue(26), rectAudio.Top, maxSetBtnWidth, rectAudio.Height);
                    var rectEdit = new RectangleF(rectConversion.Right - wEditBtn, rectAudio.Top, wEditBtn, rectAudio.Height);
                    var rectSize = new RectangleF(rectEdit.Left - wSizeBtn - DpiEx.GetScaledValue(26), rectAudio.Top, wSizeBtn, rectAudio.Height);

                    // The normal, hover and pressed colour sets differ only in background; border
                    // and text colours are the same in all three.
                    var sColorBd = Color.FromArgb(214, 221, 229);
                    var sColorBg = Color.FromArgb(249, 249, 249);
                    var sColorFg = Color.FromArgb(85, 102, 118);
                    var sColorBdHv = Color.FromArgb(214, 221, 229);
                    var sColorBgHv = Color.FromArgb(243, 247, 250);
                    var sColorFgHv = Color.FromArgb(85, 102, 118);
                    var sColorBdLt = Color.FromArgb(214, 221, 229);
                    var sColorBgLt = Color.FromArgb(214, 221, 229);
                    var sColorFgLt = Color.FromArgb(85, 102, 118);

                    // Audio
                    {
                        // 0 is normal, 1 is the mouse over the button, 2 is the mouse over it with
                        // the left button down. The state picks the pen, brushes and arrow image.
                        int state = rectAudio.Contains(relativeMousePt) ? (leftButtonDown ? 2 : 1) : 0;
                        using (Pen pen = new Pen(state == 2 ? sColorBdLt : (state == 1 ? sColorBdHv : sColorBd)))
                        using (SolidBrush bgsb = new SolidBrush(state == 2 ? sColorBgLt : (state == 1 ? sColorBgHv : sColorBg)))
                        using (SolidBrush fgsb = new SolidBrush(state == 2 ? sColorFgLt : (state == 1 ? sColorFgHv : sColorFg)))
                        {
                            g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = rectAudio, CornerRadius = new ArcRadiusF(6f), DrawBackground = true, BackgroundBrush = bgsb, DrawBorder = true, BorderPen = pen, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });

                            var image = DpiEx.GetScaledImage(state == 2 ? Resources.Images.Images.ConvertButtonAccArrowDown : (state == 1 ? Resources.Images.Images.ConvertButtonAccArrowHover : Resources.Images.Images.ConvertButtonAccArrowNormal));
                            // Rotate180FlipX amounts to a vertical flip, so the arrow points the
                            // other way while SettingTaskAudio is set.
                            if (item.SettingTaskAudio) image = image.RotateFlipImage(RotateFlipType.Rotate180FlipX);
                            var locationImg = new PointF(rectAudio.Right - image.Width - DpiEx.GetScaledValue(6), rectAudio.Top + (rectAudio.Height - image.Height) / 2f);
                            if (rectAudio.Width > image.Width) g.DrawImage(image, locationImg);

                            var iconImg = DpiEx.GetScaledImage(Resources.Images.Images.ConvertButtonSoundFormatNormal);
                            // Without external audio, the label is the codec_name of the listed
                            // stream whose stream_index equals audio_stream. With external audio,
                            // it is that file's name. A missing list, no match or a null codec
                            // name falls back to the localised "none".
                            var txAudio = (item.Task.external_audioinfo == null ? item.Task.audioList?.FirstOrDefault(info => info.stream_index == item.Task.audio_stream)?.codec_name : Path.GetFileName(item.Task.external_audioinfo.audio_path)) ?? Languages.Get("none");
                            var lAudioWidth = g.MeasureString(txAudio, font, PointF.Empty, sf).Width;
                            // The side space centres the icon, text and arrow group. It is never
                            // below 6 and has no upper bound, unlike the size and edit buttons,
                            // which cap it at 24.
                            var space = ((rectAudio.Width - (image.Width + iconImg.Width + lAudioWidth + DpiEx.GetScaledValue(4))) / 2f).Clamp(DpiEx.GetScaledValue(6), int.MaxValue);
                            var locationIcon = new PointF(rectAudio.Left + space, rectAudio.Top + (rectAudio.Height - iconImg.Height) / 2f);
                            if (rectAudio.Width > iconImg.Width) g.DrawImage(iconImg, locationIcon);

                            // The text width is what remains after both side spaces, the arrow,
                            // the icon and the 4 gap. It can reach zero or less on narrow rows,
                            // and then the text is skipped.
                            var rectAudioText = new RectangleF(locationIcon.X + iconImg.Width + DpiEx.GetScaledValue(4), rectAudio.Top, rectAudio.Width - space * 2 - image.Width - iconImg.Width - DpiEx.GetScaledValue(4), rectAudio.Height);
                            if (rectAudioText.Width > 0)
                                g.DrawString(txAudio, font, fgsb, rectAudioText, sf);
                        }
                    }
                    // Subtitle
                    {
                        int state = rectSubtitle.Contains(relativeMousePt) ? (leftButtonDown ? 2 : 1) : 0;
                        using (Pen pen = new Pen(state == 2 ? sColorBdLt : (state == 1 ? sColorBdHv : sColorBd)))
                        using (SolidBrush bgsb = new SolidBrush(state == 2 ? sColorBgLt : (state == 1 ? sColorBgHv : sColorBg)))
                        using (SolidBrush fgsb = new SolidBrush(state == 2 ? sColorFgLt : (state == 1 ? sColorFgHv : sColorFg)))
                        {
                            g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = rectSubtitle, CornerRadius = new ArcRadiusF(6f), DrawBackground = true, BackgroundBrush = bgsb, DrawBorder = true, BorderPen = pen, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });

                            var image = DpiEx.GetScaledImage(state == 2 ? Resources.Images.Images.ConvertButtonAccArrowDown : (state == 1 ? Resources.Images.Images.ConvertButtonAccArrowHover : Resources.Images.Images.ConvertButtonAccArrowNormal));
                            if (item.SettingTaskSubtitle) image = image.RotateFlipImage(RotateFlipType.Rotate180FlipX);
                            var locationImg = new PointF(rectSubtitle.Right - image.Width - DpiEx.GetScaledValue(6), rectSubtitle.Top + (rectSubtitle.Height - image.Height) / 2f);
                            if (rectSubtitle.Width > image.Width) g.DrawImage(image, locationImg);

                            var iconImg = DpiEx.GetScaledImage(Resources.Images.Images.ConvertButtonSubtitleNormal);
                            // Follows the audio label rule, using sub_info, subList and
                            // subtitle_stream.
                            var txSubtitle = (item.Task.sub_info == null ? item.Task.subList?.FirstOrDefault(info => info.stream_index == item.Task.subtitle_stream)?.codec_name : Path.GetFileName(item.Task.sub_info.subtitles_path)) ?? Languages.Get("none");
                            var lAudioWidth = g.MeasureString(txSubtitle, font, PointF.Empty, sf).Width;
                            var space = ((rectSubtitle.Width - (image.Width + iconImg.Width + lAudioWidth + DpiEx.GetScaledValue(4))) / 2f).Clamp(DpiEx.GetScaledValue(6), int.MaxValue);
                            var locationIcon = new PointF(rectSubtitle.Left + space, rectSubtitle.Top + (rectSubtitle.Height - iconImg.Height) / 2f);
                            if (rectSubtitle.Width > iconImg.Width) g.DrawImage(iconImg, locationIcon);

                            var rectSubtitleText = new RectangleF(locationIcon.X + iconImg.Width + DpiEx.GetScaledValue(4), rectSubtitle.Top, rectSubtitle.Width - space * 2 - image.Width - iconImg.Width - DpiEx.GetScaledValue(4), rectSubtitle.Height);
                            if (rectSubtitleText.Width > 0)
                                g.DrawString(txSubtitle, font, fgsb, rectSubtitleText, sf);
                        }
                    }
                    // Size
                    {
                        int state = rectSize.Contains(relativeMousePt) ? (leftButtonDown ? 2 : 1) : 0;
                        using (Pen pen = new Pen(state == 2 ? sColorBdLt : (state == 1 ? sColorBdHv : sColorBd)))
                        using (SolidBrush bgsb = new SolidBrush(state == 2 ? sColorBgLt : (state == 1 ? sColorBgHv : sColorBg)))
                        using (SolidBrush fgsb = new SolidBrush(state == 2 ? sColorFgLt : (state == 1 ? sColorFgHv : sColorFg)))
                        {
                            g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = rectSize, CornerRadius = new ArcRadiusF(6f), DrawBackground = true, BackgroundBrush = bgsb, DrawBorder = true, BorderPen = pen, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });

                            // Image
                            var image = DpiEx.GetScaledImage(Resources.Images.Images.ConvertButtonSizeNormal);
                            // Capping the side space at 24 keeps the icon and label near the left
                            // of a wide button instead of centring them. These buttons have no
                            // arrow, so only the icon, gap and label are spaced.
                            var space = ((rectSize.Width - (image.Width + lSizeWidth + DpiEx.GetScaledValue(4))) / 2f).Clamp(DpiEx.GetScaledValue(6), DpiEx.GetScaledValue(24));
                            var locationIcon = new PointF(rectSize.Left + space, rectSize.Top + (rectSize.Height - image.Height) / 2f);
                            if (rectSize.Width > image.Width) g.DrawImage(image, locationIcon);

                            var rectText = new RectangleF(locationIcon.X + image.Width + DpiEx.GetScaledValue(4), rectSize.Top, rectSize.Width - space * 2 - image.Width - DpiEx.GetScaledValue(4), rectSize.Height);
                            if (rectText.Width > 0)
                                g.DrawString(sSize, font, fgsb, rectText, sf);
                        }
                    }
                    // Edit
                    {
                        int state = rectEdit.Contains(relativeMousePt) ? (leftButtonDown ? 2 : 1) : 0;
                        using (Pen pen = new Pen(state == 2 ? sColorBdLt : (state == 1 ? sColorBdHv : sColorBd)))
                        using (SolidBrush bgsb = new SolidBrush(state == 2 ? sColorBgLt : (state == 1 ? sColorBgHv : sColorBg)))
                        using (SolidBrush fgsb = new SolidBrush(state == 2 ? sColorFgLt : (state == 1 ? sColorFgHv : sColorFg)))
                        {
                            g.DrawRoundRectangle(new RoundRectangleArgs { Rectangle = rectEdit, CornerRadius = new ArcRadiusF(6f), DrawBackground = true, BackgroundBrush = bgsb, DrawBorder = true, BorderPen = pen, ScaleX = DpiEx.ScaleX, ScaleY = DpiEx.ScaleY });

                            var image = DpiEx.GetScaledImage(Resources.Images.Images.ConvertButtonListEditNormal);
                            // Same spacing rule as the size button, using the edit label's width.
                            var space = ((rectEdit.Width - (image.Width + lEditWidth + DpiEx.GetScaledValue(4))) / 2f).Clamp(DpiEx.GetScaledValue(6), DpiEx.GetScaledValue(24));
                            var locationIcon = new PointF(rectEdit.Left + space, rectEdit.Top + (rectEdit.Height - image.Height) / 2f);
                            if (rectEdit.Width > image.Width) g.DrawImage(image, locationIcon);

                            var rectText = new RectangleF(locationIcon.X + image.Width + DpiEx.GetScaledValue(4), rectEdit.Top, rectEdit.Width - space * 2 - image.Width - DpiEx.GetScaledValue(4), rectEdit.Height);
                            if (rectText.Width > 0)
                                g.DrawString(sEdit, font, fgsb, rectText, sf);
                        }
                    }
                }

                // Link
                if (TaskS.Instance.CurrentIsMerge)
                {
                    var image = Images.list_merge_lock;
                    var szImg = DpiEx.GetScaledSize(19f, 34f);
                    if (e.RowIndex > 0)
                    {
                        var rectLinkT = new RectangleF(new PointF(rectThumbnail.Right + DpiEx.GetScaledValue(3), rect.Top - DpiEx.GetScaledValue(17.5f)), szImg);
                        g.DrawImage(image, rectLinkT);
                    }
                    if (e.RowIndex < view.RowCount - 1)
                    {
                        var rectLinkB = new RectangleF(new PointF(rectThumbnail.Right + DpiEx.GetScaledValue(3), rect.Bottom - DpiEx.GetScaledValue(17.5f)), szImg);
                        g.DrawImage(image, rectLinkB);
                    }
                }

                // A dragged row is washed over with semi-transparent white. A hover mark is drawn
                // only when the row is not also the dragged one: a 2-unit red border, inset so it
                // stays within rect.
                if (e.RowIndex == _indexDragged)
                {
                    using (var brushBg = new SolidBrush(Color.FromArgb(153, Color.White))) g.FillRectangle(brushBg, rect);
                }
                else if (e.RowIndex == _indexHovering)
                {
                    using (var pen = new Pen(Color.FromArgb(102, Color.Red), DpiEx.GetScaledValue(2)) { Alignment = PenAlignment.Inset }) g.DrawRectangle(pen, rect);
                }
                // The clip is reset so later painting on this Graphics is not limited to the row.
                g.ResetClip();
            }
            catch (Exception ex)
            {
                // Every exception is swallowed so a paint failure never escapes the handler.
                // IndexOutOfRangeException is ignored silently, and all others are logged with the
                // method name.
                if (!(ex is IndexOutOfRangeException))
                    AnotarLogger.Error(Language.Language.Lang.Content.UnhandledEx + nameof(dgvConversions_RowPostPaint), ex);
            }
        }
    }
}
