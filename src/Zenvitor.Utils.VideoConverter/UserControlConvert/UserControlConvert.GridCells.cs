/*
 * Hit-tests the rows of a data-bound grid of conversion tasks and suppresses the grid's own cell
 * painting. Both mouse handlers convert the pointer into row-local coordinates and rebuild the
 * same DPI-scaled layout of thumbnail, title and info band from fixed offsets, so hit areas are
 * recomputed on every event rather than stored. Mouse moves show a tooltip for an info field whose
 * measured text is wider than its slot, and remember the shown field in _lastInfoToolTipLocation
 * so the same tooltip is not re-shown on every move. Clicks go first to the delete square, then
 * the play area, then the four setting buttons, each of which removes the task, toggles a flag or
 * raises an event with the task as sender.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.VideoConverter.Resources;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        /// <summary>
        /// Runs on every pointer move over a cell. It rebuilds the info-band layout for the hovered
        /// row, measures the eight input and output texts, shrinks their slots to fit, and shows or
        /// hides a tooltip. When the checks on grid, row index, visibility or bound item fail, the
        /// method returns without touching the tooltip.
        /// </summary>
        private void dgvConversions_CellMouseMove(object sender, DataGridViewCellMouseEventArgs e)
        {
            ((Control)sender).Refresh();
            DataGridView dataGridView = sender as DataGridView;
            // The row index is checked through IsClampNeq against -1 and RowCount before it is
            // used to index Rows, so header and out-of-range positions stop here.
            if (dataGridView != null && e.RowIndex.IsClampNeq(-1, dataGridView.RowCount))
            {
                DataGridViewRow dataGridViewRow = dataGridView.Rows[e.RowIndex];
                // Rows scrolled out of view, or rows whose bound item is not a ConversionTask,
                // give no layout and no tooltip.
                if (dataGridViewRow.Displayed)
                {
                    ConversionTask conversionTask = dataGridViewRow.DataBoundItem as ConversionTask;
                    if (conversionTask != null)
                    {
                        Rectangle rowDisplayRectangle = dataGridView.GetRowDisplayRectangle(e.RowIndex, false);
                        Rectangle cellDisplayRectangle = dataGridView.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, false);
                        // point is the row's offset inside the grid and location is its negation.
                        // ptCell is the cell's offset inside the row, so e.Location, which is
                        // relative to the cell, plus ptCell gives location2, the pointer in row
                        // coordinates. For example, a row at (0,120) with its cell also at (0,120)
                        // and the pointer at (30,40) in the cell gives location2 = (30,40).
                        Point point = rowDisplayRectangle.Location - (Size)Point.Empty;
                        Point location = Point.Empty - (Size)rowDisplayRectangle.Location;
                        Point ptCell = cellDisplayRectangle.Location - (Size)rowDisplayRectangle.Location;
                        Point location2 = e.Location + (Size)ptCell;
                        // After this offset the row rectangle starts at (0,0) with its size
                        // unchanged. All rectangles below are therefore row-local, and only those
                        // passed to the tooltip are moved back by point.
                        rowDisplayRectangle.Offset(location);
                        // The thumbnail sits 14 units in from the left, spans to 164, and leaves
                        // 20 units above and below. Every layout constant in this file goes
                        // through GetScaledValue with DpiEx.ScaleXY.X, vertical ones included.
                        RectangleF rectThumbnail = RectangleF.FromLTRB((float)(rowDisplayRectangle.Left + 14.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 20.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Left + 164.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Bottom - 20.GetScaledValue(DpiEx.ScaleXY.X)));
                        // The title starts 25 units right of the thumbnail, stops 36 units before
                        // the row's right edge and is 22 units tall. The info band under it begins
                        // 4 units lower and ends 48 units below the title, so it is 44 units tall.
                        // The click handler builds these same three rectangles, and the two must
                        // match.
                        RectangleF rectTitle = RectangleF.FromLTRB(rectThumbnail.Right + 25.GetScaledValue(DpiEx.ScaleXY.X), rectThumbnail.Top, (float)(rowDisplayRectangle.Right - 36.GetScaledValue(DpiEx.ScaleXY.X)), rectThumbnail.Top + 22.GetScaledValue(DpiEx.ScaleXY.X));
                        RectangleF rectInfo = RectangleF.FromLTRB(rectTitle.Left, rectTitle.Bottom + 4.GetScaledValue(DpiEx.ScaleXY.X), rectTitle.Right, rectTitle.Bottom + 48.GetScaledValue(DpiEx.ScaleXY.X));
                        // This width is held back in the middle of the info band, between the
                        // input half on the left and the output half on the right.
                        int thumbExMaxW = 48.GetScaledValue(DpiEx.ScaleXY.X);
                        string sInFormat = string.Format("{0}: {1}", Languages.Get("source_format", false), conversionTask.InFormat);
                        // Hours come from TotalHours cast to int, so they are not capped at 24,
                        // and every field is padded to two digits. For example, 1 h 5 min 3 s
                        // gives "01:05:03", and 26 h gives "26:00:00".
                        string sInDuration = string.Format("{0}: {1:D2}:{2:D2}:{3:D2}", new object[]
                        {
                            Languages.Get("duration", false),
                            (int)conversionTask.InDuration.TotalHours,
                            conversionTask.InDuration.Minutes,
                            conversionTask.InDuration.Seconds
                        });
                        // Audio tasks label the third field with the "channels" text, and other
                        // tasks use "frame_size". Either way the field shows InResolution.
                        string sInRatio = string.Format("{0}: {1}", Languages.Get(conversionTask.IsAudio ? "channels" : "frame_size", false), conversionTask.InResolution);
                        string sInSize = string.Format("{0}: {1}", Languages.Get("file_size", false), conversionTask.InFileSize.ToFileSizeFormat());
                        string sOutFormat = string.Format("{0}: {1}", Languages.Get("source_format", false), conversionTask.OutFormat);
                        string sOutDuration = string.Format("{0}: {1:D2}:{2:D2}:{3:D2}", new object[]
                        {
                            Languages.Get("duration", false),
                            (int)conversionTask.OutDuration.TotalHours,
                            conversionTask.OutDuration.Minutes,
                            conversionTask.OutDuration.Seconds
                        });
                        string sOutRatio = string.Format("{0}: {1}", Languages.Get(conversionTask.IsAudio ? "channels" : "frame_size", false), conversionTask.OutResolution);
                        string sOutSize = string.Format("{0}: {1}", Languages.Get("file_size", false), conversionTask.OutFileSize.ToFileSizeFormat());
                        float lInFormatWidth;
                        float lInDurationWidth;
                        float lInRatioWidth;
                        float lInSizeWidth;
                        float lOutFormatWidth;
                        float lOutDurationWidth;
                        float lOutRatioWidth;
                        float lOutSizeWidth;
                        float maxInInfoWidth;
                        float maxInSizeWidth;
                        // Each text is measured from PointF.Empty with no layout box, which gives
                        // its full single-line width. That width is later compared with the slot
                        // width to tell whether the text would be cut.
                        using (Graphics graphics = dataGridView.CreateGraphics())
                        {
                            using (StringFormat stringFormat0 = new StringFormat(StringFormat.GenericDefault)
                            {
                                LineAlignment = StringAlignment.Center,
                                Trimming = StringTrimming.EllipsisCharacter,
                                FormatFlags = (StringFormat.GenericDefault.FormatFlags | StringFormatFlags.NoWrap)
                            })
                            {
                                // The measuring font uses the hovered cell's inherited font family
                                // at a fixed 8.25 size, whatever the style's own size is.
                                using (Font font = new Font(dataGridView.Rows[e.RowIndex].Cells[e.ColumnIndex].InheritedStyle.Font.FontFamily, 8.25f))
                                {
                                    lInFormatWidth = graphics.MeasureString(sInFormat, font, PointF.Empty, stringFormat0).Width;
                                    lInDurationWidth = graphics.MeasureString(sInDuration, font, PointF.Empty, stringFormat0).Width;
                                    lInRatioWidth = graphics.MeasureString(sInRatio, font, PointF.Empty, stringFormat0).Width;
                                    lInSizeWidth = graphics.MeasureString(sInSize, font, PointF.Empty, stringFormat0).Width;
                                    lOutFormatWidth = graphics.MeasureString(sOutFormat, font, PointF.Empty, stringFormat0).Width;
                                    lOutDurationWidth = graphics.MeasureString(sOutDuration, font, PointF.Empty, stringFormat0).Width;
                                    lOutRatioWidth = graphics.MeasureString(sOutRatio, font, PointF.Empty, stringFormat0).Width;
                                    lOutSizeWidth = graphics.MeasureString(sOutSize, font, PointF.Empty, stringFormat0).Width;
                                }
                            }
                        }
                        // Each half of the info band gets (band width − centre gap) / 2 − 18 units
                        // across its two columns. Each line is 19 units tall.
                        SizeF szText = new SizeF((float)(rectInfo.Width - thumbExMaxW) / 2f - 18.GetScaledValue(DpiEx.ScaleXY.X), (float)19.GetScaledValue(DpiEx.ScaleXY.X));
                        maxInInfoWidth = Math.Max(lInFormatWidth, lInRatioWidth);
                        maxInSizeWidth = Math.Max(lInDurationWidth, lInSizeWidth);
                        float maxOutInfoWidth = Math.Max(lOutFormatWidth, lOutRatioWidth);
                        float maxOutSizeWidth = Math.Max(lOutDurationWidth, lOutSizeWidth);
                        // wInSplit is how far the two widest input texts overrun the space for
                        // their half. The overrun is taken from the two columns in proportion to
                        // their widths. For example, with info 120, size 80 and room 150, the
                        // overrun of 50 takes 30 from info and 20 from size, leaving 90 and 60.
                        float wInSplit = maxInInfoWidth + maxInSizeWidth - szText.Width;
                        // When the texts fit, the overrun is negative and Clamp brings the cut to
                        // 0, so the columns keep their measured widths. The upper bound keeps a
                        // column from losing more than its own width.
                        float wInInfo = (wInSplit * maxInInfoWidth / (maxInInfoWidth + maxInSizeWidth)).Clamp(0f, maxInInfoWidth);
                        float wInSize = (wInSplit * maxInSizeWidth / (maxInInfoWidth + maxInSizeWidth)).Clamp(0f, maxInSizeWidth);
                        maxInInfoWidth -= wInInfo;
                        maxInSizeWidth -= wInSize;
                        // The output half is shrunk the same way, using its own two widest texts.
                        float wOutSplit = maxOutInfoWidth + maxOutSizeWidth - szText.Width;
                        float wOutInfo = (wOutSplit * maxOutInfoWidth / (maxOutInfoWidth + maxOutSizeWidth)).Clamp(0f, maxOutInfoWidth);
                        float wOutSize = (wOutSplit * maxOutSizeWidth / (maxOutInfoWidth + maxOutSizeWidth)).Clamp(0f, maxOutSizeWidth);
                        maxOutInfoWidth -= wOutInfo;
                        maxOutSizeWidth -= wOutSize;
                        // The input columns start 10 units in from the band's left and 3 units
                        // down, with an 8-unit gap between the format/ratio column and the
                        // duration/size column. The second line sits 22 units above the band's
                        // bottom.
                        RectangleF rectInFormat = new RectangleF(rectInfo.Left + 10.GetScaledValue(DpiEx.ScaleXY.X), rectInfo.Top + 3.GetScaledValue(DpiEx.ScaleXY.X), maxInInfoWidth, szText.Height);
                        RectangleF rectInDuration = new RectangleF(rectInFormat.Right + 8.GetScaledValue(DpiEx.ScaleXY.X), rectInFormat.Top, maxInSizeWidth, szText.Height);
                        RectangleF rectInRatio = new RectangleF(rectInFormat.Left, rectInfo.Bottom - 22.GetScaledValue(DpiEx.ScaleXY.X), maxInInfoWidth, szText.Height);
                        RectangleF rectInSize = new RectangleF(rectInDuration.Left, rectInRatio.Top, maxInSizeWidth, szText.Height);
                        // The output columns are laid out from the right. Duration/size ends 10
                        // units before the band's right edge, and format/ratio ends 8 units before
                        // that.
                        RectangleF rectOutDuration = new RectangleF(rectInfo.Right - 10.GetScaledValue(DpiEx.ScaleXY.X) - maxOutSizeWidth, rectInfo.Top + 3.GetScaledValue(DpiEx.ScaleXY.X), maxOutSizeWidth, szText.Height);
                        RectangleF rectOutFormat = new RectangleF(rectOutDuration.Left - 8.GetScaledValue(DpiEx.ScaleXY.X) - maxOutInfoWidth, rectOutDuration.Top, maxOutInfoWidth, szText.Height);
                        RectangleF rectOutRatio = new RectangleF(rectOutFormat.Left, rectInfo.Bottom - 22.GetScaledValue(DpiEx.ScaleXY.X), maxOutInfoWidth, szText.Height);
                        RectangleF rectOutSize = new RectangleF(rectOutDuration.Left, rectOutRatio.Top, maxOutSizeWidth, szText.Height);
                        // A tooltip shows only when the pointer is over a field and that field's
                        // full text is wider than its shrunk slot, meaning it would be cut off
                        // with an ellipsis. A field that fits falls through to the later checks,
                        // just as empty space does.
                        if (rectInFormat.Contains(location2) && lInFormatWidth > rectInFormat.Width)
                        {
                            // The key pairs the row index with a field code: 0, 1, 10 and 11 for
                            // input format, duration, ratio and size, and 100, 101, 110 and 111
                            // for the matching output fields.
                            Tuple<int, int> tuple = Tuple.Create<int, int>(e.RowIndex, 0);
                            // If this field on this row already has a tooltip recorded, nothing is
                            // done, so moving within one field does not restart the 2000 ms
                            // tooltip. The same holds for the later branches.
                            if (!this._lastInfoToolTipLocation.Equals(tuple))
                            {
                                this._lastInfoToolTipLocation = tuple;
                                RectangleF rectangleF19 = rectInFormat;
                                // The slot is moved back into grid coordinates so the tooltip
                                // opens at its bottom-left corner, just under the cut-off text.
                                rectangleF19.Offset(point);
                                this.toolTip.Show(sInFormat, dataGridView, Point.Round(new PointF(rectangleF19.Left, rectangleF19.Bottom)), 2000);
                                return;
                            }
                        }
                        else
                        {
                            if (rectInDuration.Contains(location2) && lInDurationWidth > rectInDuration.Width)
                            {
                                Tuple<int, int> tuple2 = Tuple.Create<int, int>(e.RowIndex, 1);
                                if (!this._lastInfoToolTipLocation.Equals(tuple2))
                                {
                                    this._lastInfoToolTipLocation = tuple2;
                                    RectangleF rectangleF12 = rectInDuration;
                                    rectangleF12.Offset(point);
                                    this.toolTip.Show(sInDuration, dataGridView, Point.Round(new PointF(rectangleF12.Left, rectangleF12.Bottom)), 2000);
                                    return;
                                }
                            }
                            else
                            {
                                if (rectInRatio.Contains(location2) && lInRatioWidth > rectInRatio.Width)
                                {
                                    Tuple<int, int> tuple3 = Tuple.Create<int, int>(e.RowIndex, 10);
                                    if (!this._lastInfoToolTipLocation.Equals(tuple3))
                                    {
                                        this._lastInfoToolTipLocation = tuple3;
                                        RectangleF rectangleF13 = rectInRatio;
                                        rectangleF13.Offset(point);
                                        this.toolTip.Show(sInRatio, dataGridView, Point.Round(new PointF(rectangleF13.Left, rectangleF13.Bottom)), 2000);
                                        return;
                                    }
                                }
                                else
                                {
                                    if (rectInSize.Contains(location2) && lInSizeWidth > rectInSize.Width)
                                    {
                                        Tuple<int, int> tuple4 = Tuple.Create<int, int>(e.RowIndex, 11);
                                        if (!this._lastInfoToolTipLocation.Equals(tuple4))
                                        {
                                            this._lastInfoToolTipLocation = tuple4;
                                            RectangleF rectangleF14 = rectInSize;
                                            rectangleF14.Offset(point);
                                            this.toolTip.Show(sInSize, dataGridView, Point.Round(new PointF(rectangleF14.Left, rectangleF14.Bottom)), 2000);
                                            return;
                                        }
                                    }
                                    else
                                    {
                                        // The output half tests the left column (rectOutFormat,
                                        // rectOutRatio) against the first pair of output texts.
                                        // The right column (rectOutDuration, rectOutSize) holds
                                        // duration and size.
                                        if (rectOutFormat.Contains(location2) && lOutFormatWidth > rectOutFormat.Width)
                                        {
                                            Tuple<int, int> tuple5 = Tuple.Create<int, int>(e.RowIndex, 100);
                                            if (!this._lastInfoToolTipLocation.Equals(tuple5))
                                            {
                                                this._lastInfoToolTipLocation = tuple5;
                                                RectangleF rectangleF15 = rectOutFormat;
                                                rectangleF15.Offset(point);
                                                this.toolTip.Show(sOutFormat, dataGridView, Point.Round(new PointF(rectangleF15.Left, rectangleF15.Bottom)), 2000);
                                                return;
                                            }
                                        }
                                        else
                                        {
                                            if (rectOutDuration.Contains(location2) && lOutDurationWidth > rectOutDuration.Width)
                                            {
                                                Tuple<int, int> tuple6 = Tuple.Create<int, int>(e.RowIndex, 101);
                                                if (!this._lastInfoToolTipLocation.Equals(tuple6))
                                                {
                                                    this._lastInfoToolTipLocation = tuple6;
                                                    RectangleF rectangleF16 = rectOutDuration;
                                                    rectangleF16.Offset(point);
                                                    this.toolTip.Show(sOutDuration, dataGridView, Point.Round(new PointF(rectangleF16.Left, rectangleF16.Bottom)), 2000);
                                                    return;
                                                }
                                            }
                                            else
                                            {
                                                if (rectOutRatio.Contains(location2) && lOutRatioWidth > rectOutRatio.Width)
                                                {
                                                    Tuple<int, int> tuple7 = Tuple.Create<int, int>(e.RowIndex, 110);
                                                    if (!this._lastInfoToolTipLocation.Equals(tuple7))
                                                    {
                                                        this._lastInfoToolTipLocation = tuple7;
                                                        RectangleF rectangleF17 = rectOutRatio;
                                                        rectangleF17.Offset(point);
                                                        this.toolTip.Show(sOutRatio, dataGridView, Point.Round(new PointF(rectangleF17.Left, rectangleF17.Bottom)), 2000);
                                                        return;
                                                    }
                                                }
                                                else
                                                {
                                                    if (rectOutSize.Contains(location2) && lOutSizeWidth > rectOutSize.Width)
                                                    {
                                                        Tuple<int, int> tuple8 = Tuple.Create<int, int>(e.RowIndex, 111);
                                                        if (!this._lastInfoToolTipLocation.Equals(tuple8))
                                                        {
                                                            this._lastInfoToolTipLocation = tuple8;
                                                            RectangleF rectangleF18 = rectOutSize;
                                                            rectangleF18.Offset(point);
                                                            this.toolTip.Show(sOutSize, dataGridView, Point.Round(new PointF(rectangleF18.Left, rectangleF18.Bottom)), 2000);
                                                            return;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // The pointer is over no cut-off field of this row.
                                                        // The tooltip is hidden once, and the key is reset
                                                        // to (-1, 0), which no field key can equal because
                                                        // row indices here are not -1. A later return to the
                                                        // same field then shows it again.
                                                        Tuple<int, int> tuple9 = Tuple.Create<int, int>(-1, 0);
                                                        if (!this._lastInfoToolTipLocation.Equals(tuple9))
                                                        {
                                                            this._lastInfoToolTipLocation = tuple9;
                                                            this.toolTip.Hide(dataGridView);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Dispatches a click inside a task row by building, in order, the delete square, the play
        /// area and the four setting buttons, and acting on the first one that contains the
        /// pointer. Clicks that hit none of them do nothing.
        /// </summary>
        private void dgvConversions_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            DataGridView dataGridView = sender as DataGridView;
            if (dataGridView != null && e.RowIndex.IsClampNeq(-1, dataGridView.RowCount))
            {
                DataGridViewRow dataGridViewRow = dataGridView.Rows[e.RowIndex];
                if (dataGridViewRow.Displayed)
                {
                    ConversionTask conversionTask = dataGridViewRow.DataBoundItem as ConversionTask;
                    if (conversionTask != null)
                    {
                        Rectangle rowDisplayRectangle = dataGridView.GetRowDisplayRectangle(e.RowIndex, false);
                        Rectangle cellDisplayRectangle = dataGridView.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, false);
                        // The pointer is converted to row-local coordinates exactly as in the
                        // mouse-move handler. point moves rectangles back to grid coordinates when
                        // a screen rectangle is needed.
                        Point point = rowDisplayRectangle.Location - (Size)Point.Empty;
                        Point location = Point.Empty - (Size)rowDisplayRectangle.Location;
                        Point ptCell = cellDisplayRectangle.Location - (Size)rowDisplayRectangle.Location;
                        Point location2 = e.Location + (Size)ptCell;
                        rowDisplayRectangle.Offset(location);
                        // The delete area is a 16-unit square that ends 10 units in from the row's
                        // top-right corner. It is tested before anything else.
                        RectangleF rectDeleteBtn = RectangleF.FromLTRB((float)(rowDisplayRectangle.Right - 26.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 10.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Right - 10.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 26.GetScaledValue(DpiEx.ScaleXY.X)));
                        if (rectDeleteBtn.Contains(location2))
                        {
                            // Only the clicked task is passed, as a one-element array.
                            this.RemoveTasks(new ConversionTask[]
                            {
                                conversionTask
                            });
                        }
                        else
                        {
                            RectangleF rectThumbnail = RectangleF.FromLTRB((float)(rowDisplayRectangle.Left + 14.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 20.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Left + 164.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Bottom - 20.GetScaledValue(DpiEx.ScaleXY.X)));
                            // The play area is a 50 by 50 scaled square centred in the thumbnail
                            // rectangle.
                            Size sizePlay = 50.GetScaledSize(50);
                            RectangleF rectPlay = new RectangleF(new PointF(rectThumbnail.Left + (rectThumbnail.Width - (float)sizePlay.Width) / 2f, rectThumbnail.Top + (rectThumbnail.Height - (float)sizePlay.Height) / 2f), sizePlay);
                            if (rectPlay.Contains(location2))
                            {
                                // The task is passed as the event sender, with no extra data.
                                this.MouseClickOnPlay.Raise(conversionTask, EventArgs.Empty);
                            }
                            else
                            {
                                // These repeat the thumbnail, title and info rectangles of the
                                // mouse-move handler, so the buttons line up with the same band.
                                RectangleF rectTitle = RectangleF.FromLTRB(rectThumbnail.Right + 25.GetScaledValue(DpiEx.ScaleXY.X), rectThumbnail.Top, (float)(rowDisplayRectangle.Right - 36.GetScaledValue(DpiEx.ScaleXY.X)), rectThumbnail.Top + 22.GetScaledValue(DpiEx.ScaleXY.X));
                                RectangleF rectInfo = RectangleF.FromLTRB(rectTitle.Left, rectTitle.Bottom + 4.GetScaledValue(DpiEx.ScaleXY.X), rectTitle.Right, rectTitle.Bottom + 48.GetScaledValue(DpiEx.ScaleXY.X));
                                // rectConversion is the bottom strip of the details band. The four
                                // buttons sit along its lower 22 units.
                                RectangleF rectConversion = RectangleF.FromLTRB(rectInfo.Left, rectInfo.Bottom + 4.GetScaledValue(DpiEx.ScaleXY.X), rectInfo.Right, rectThumbnail.Bottom);
                                int thumbExMaxW = 48.GetScaledValue(DpiEx.ScaleXY.X);
                                // Only the "size" and "edit" labels are measured, because those
                                // two buttons are sized to their text. The audio and subtitle
                                // buttons always take the full slot width.
                                string sSize = Languages.Get("size", false);
                                string sEdit = Languages.Get("edit", false);
                                float lSizeWidth;
                                float lEditWidth;
                                using (Graphics graphics = dataGridView.CreateGraphics())
                                {
                                    using (StringFormat stringFormat = new StringFormat(StringFormat.GenericDefault)
                                    {
                                        LineAlignment = StringAlignment.Center,
                                        Trimming = StringTrimming.EllipsisCharacter,
                                        FormatFlags = (StringFormat.GenericDefault.FormatFlags | StringFormatFlags.NoWrap)
                                    })
                                    {
                                        using (Font font = new Font(dataGridView.Rows[e.RowIndex].Cells[e.ColumnIndex].InheritedStyle.Font.FontFamily, 8.25f))
                                        {
                                            lSizeWidth = graphics.MeasureString(sSize, font, PointF.Empty, stringFormat).Width;
                                            lEditWidth = graphics.MeasureString(sEdit, font, PointF.Empty, stringFormat).Width;
                                        }
                                    }
                                }
                                // The strip minus the centre gap is split into two halves, and
                                // each half, less a 26-unit gap, is split into two button slots.
                                // For example, with a 600-wide strip, a 48 gap and unscaled
                                // constants: (552 / 2 − 26) / 2 = 125.
                                float maxSetBtnWidth = ((float)(rectConversion.Width - thumbExMaxW) / 2f - 26.GetScaledValue(DpiEx.ScaleXY.X)) / 2f;
                                // The size and edit buttons are their label width plus 68 units,
                                // capped at the slot width.
                                float wSizeBtn = Math.Min(maxSetBtnWidth, lSizeWidth + 68.GetScaledValue(DpiEx.ScaleXY.X));
                                float wEditBtn = Math.Min(maxSetBtnWidth, lEditWidth + 68.GetScaledValue(DpiEx.ScaleXY.X));
                                // The audio and subtitle buttons are placed left to right with a
                                // 26-unit gap, on the strip's bottom 22 units.
                                RectangleF rectAudio = new RectangleF(rectConversion.Left, rectConversion.Bottom - 22.GetScaledValue(DpiEx.ScaleXY.X), maxSetBtnWidth, (float)22.GetScaledValue(DpiEx.ScaleXY.X));
                                RectangleF rectSubtitle = new RectangleF(rectAudio.Right + 26.GetScaledValue(DpiEx.ScaleXY.X), rectAudio.Top, maxSetBtnWidth, rectAudio.Height);
                                // The edit button is aligned to the strip's right edge, and the
                                // size button sits 26 units to its left, on the same line.
                                RectangleF rectEdit = new RectangleF(rectConversion.Right - wEditBtn, rectAudio.Top, wEditBtn, rectAudio.Height);
                                RectangleF rectSize = new RectangleF(rectEdit.Left - wSizeBtn - 26.GetScaledValue(DpiEx.ScaleXY.X), rectAudio.Top, wSizeBtn, rectAudio.Height);
                                if (rectAudio.Contains(location2))
                                {
                                    // When the audio setting is already open for this task, a
                                    // click only clears the flag and raises no event. Otherwise
                                    // the event opens it, so the button acts as a toggle.
                                    if (conversionTask.SettingTaskAudio)
                                    {
                                        conversionTask.SettingTaskAudio = false;
                                    }
                                    else
                                    {
                                        RectangleF rect = rectAudio;
                                        rect.Offset(point);
                                        // The button rectangle is moved into grid coordinates and
                                        // then to screen coordinates. ExpandRect produces the
                                        // Rectangle that RectangleToScreen needs, so listeners get
                                        // the button's on-screen bounds.
                                        this.MouseClickOnAudio.Raise(conversionTask, DataEventArgs.Create<Rectangle>(dataGridView.RectangleToScreen(rect.ExpandRect(0f, 0f))));
                                    }
                                }
                                else
                                {
                                    if (rectSubtitle.Contains(location2))
                                    {
                                        // Works like the audio button, using the
                                        // SettingTaskSubtitle flag and the MouseClickOnSubtitle
                                        // event.
                                        if (conversionTask.SettingTaskSubtitle)
                                        {
                                            conversionTask.SettingTaskSubtitle = false;
                                        }
                                        else
                                        {
                                            RectangleF rect2 = rectSubtitle;
                                            rect2.Offset(point);
                                            this.MouseClickOnSubtitle.Raise(conversionTask, DataEventArgs.Create<Rectangle>(dataGridView.RectangleToScreen(rect2.ExpandRect(0f, 0f))));
                                        }
                                    }
                                    else
                                    {
                                        if (rectSize.Contains(location2))
                                        {
                                            // The size and edit buttons keep no flag and raise
                                            // their events with EventArgs.Empty on every click.
                                            this.MouseClickOnSize.Raise(conversionTask, EventArgs.Empty);
                                        }
                                        else
                                        {
                                            if (rectEdit.Contains(location2))
                                            {
                                                this.MouseClickOnEdit.Raise(conversionTask, EventArgs.Empty);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Handles painting for every cell of the grid.
        /// </summary>
        private void dgvConversions_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            // Marking the event as handled stops the grid's default painting for each cell,
            // including headers. This handler draws nothing itself.
            e.Handled = true;
        }
    }
}
