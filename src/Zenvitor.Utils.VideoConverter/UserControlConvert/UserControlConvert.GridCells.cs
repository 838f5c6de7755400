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
        /// Shows a tooltip for any source or output detail text that is cut off in the row. The
        /// slot layout here repeats the geometry that is drawn, so if the drawing code changes,
        /// these rectangles must change to match.
        /// </summary>
        private void dgvConversions_CellMouseMove(object sender, DataGridViewCellMouseEventArgs e)
        {
            ((Control)sender).Refresh();
            DataGridView dataGridView = sender as DataGridView;
            // The row index must be a real data row. Header rows (-1) and indexes out of range are
            // ignored.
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
                        // point is the row origin in grid coordinates. It is used later to move
                        // row-relative rectangles back onto the grid.
                        Point point = rowDisplayRectangle.Location - (Size)Point.Empty;
                        Point location = Point.Empty - (Size)rowDisplayRectangle.Location;
                        // e.Location is relative to the cell. Adding the cell's offset inside the
                        // row turns location2 into row-relative coordinates, which is the space
                        // the layout below uses.
                        Point ptCell = cellDisplayRectangle.Location - (Size)rowDisplayRectangle.Location;
                        Point location2 = e.Location + (Size)ptCell;
                        // The row rectangle is moved to (0,0), so every layout rectangle below is
                        // row-relative.
                        rowDisplayRectangle.Offset(location);
                        // This is the thumbnail area on the left. The details band starts 25 units
                        // to its right and stops 36 units before the row's right edge, leaving
                        // room for the remove button.
                        RectangleF rectangleF = RectangleF.FromLTRB((float)(rowDisplayRectangle.Left + 14.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 20.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Left + 164.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Bottom - 20.GetScaledValue(DpiEx.ScaleXY.X)));
                        RectangleF rectangleF2 = RectangleF.FromLTRB(rectangleF.Right + 25.GetScaledValue(DpiEx.ScaleXY.X), rectangleF.Top, (float)(rowDisplayRectangle.Right - 36.GetScaledValue(DpiEx.ScaleXY.X)), rectangleF.Top + 22.GetScaledValue(DpiEx.ScaleXY.X));
                        RectangleF rectangleF3 = RectangleF.FromLTRB(rectangleF2.Left, rectangleF2.Bottom + 4.GetScaledValue(DpiEx.ScaleXY.X), rectangleF2.Right, rectangleF2.Bottom + 48.GetScaledValue(DpiEx.ScaleXY.X));
                        int scaledValue = 48.GetScaledValue(DpiEx.ScaleXY.X);
                        string text = string.Format("{0}: {1}", Languages.Get("source_format", false), conversionTask.InFormat);
                        // The hours are the total hours, so durations longer than a day show as
                        // something like 27:05:09 and do not wrap around.
                        string text2 = string.Format("{0}: {1:D2}:{2:D2}:{3:D2}", new object[]
                        {
                            Languages.Get("duration", false),
                            (int)conversionTask.InDuration.TotalHours,
                            conversionTask.InDuration.Minutes,
                            conversionTask.InDuration.Seconds
                        });
                        string text3 = string.Format("{0}: {1}", Languages.Get(conversionTask.IsAudio ? "channels" : "frame_size", false), conversionTask.InResolution);
                        string text4 = string.Format("{0}: {1}", Languages.Get("file_size", false), conversionTask.InFileSize.ToFileSizeFormat());
                        // The output line reuses the "source_format" label.
                        string text5 = string.Format("{0}: {1}", Languages.Get("source_format", false), conversionTask.OutFormat);
                        string text6 = string.Format("{0}: {1:D2}:{2:D2}:{3:D2}", new object[]
                        {
                            Languages.Get("duration", false),
                            (int)conversionTask.OutDuration.TotalHours,
                            conversionTask.OutDuration.Minutes,
                            conversionTask.OutDuration.Seconds
                        });
                        string text7 = string.Format("{0}: {1}", Languages.Get(conversionTask.IsAudio ? "channels" : "frame_size", false), conversionTask.OutResolution);
                        string text8 = string.Format("{0}: {1}", Languages.Get("file_size", false), conversionTask.OutFileSize.ToFileSizeFormat());
                        float width;
                        float width2;
                        float width3;
                        float width4;
                        float width5;
                        float width6;
                        float width7;
                        float width8;
                        float num;
                        float num2;
                        using (Graphics graphics = dataGridView.CreateGraphics())
                        {
                            using (StringFormat stringFormat0 = new StringFormat(StringFormat.GenericDefault)
                            {
                                LineAlignment = StringAlignment.Center,
                                Trimming = StringTrimming.EllipsisCharacter,
                                FormatFlags = (StringFormat.GenericDefault.FormatFlags | StringFormatFlags.NoWrap)
                            })
                            {
                                // Measures with a font of fixed 8.25 size built from the cell's
                                // font family. The widths only match what is on screen if the
                                // drawing code uses the same font and format.
                                using (Font font = new Font(dataGridView.Rows[e.RowIndex].Cells[e.ColumnIndex].InheritedStyle.Font.FontFamily, 8.25f))
                                {
                                    width = graphics.MeasureString(text, font, PointF.Empty, stringFormat0).Width;
                                    width2 = graphics.MeasureString(text2, font, PointF.Empty, stringFormat0).Width;
                                    width3 = graphics.MeasureString(text3, font, PointF.Empty, stringFormat0).Width;
                                    width4 = graphics.MeasureString(text4, font, PointF.Empty, stringFormat0).Width;
                                    width5 = graphics.MeasureString(text5, font, PointF.Empty, stringFormat0).Width;
                                    width6 = graphics.MeasureString(text6, font, PointF.Empty, stringFormat0).Width;
                                    width7 = graphics.MeasureString(text7, font, PointF.Empty, stringFormat0).Width;
                                    width8 = graphics.MeasureString(text8, font, PointF.Empty, stringFormat0).Width;
                                }
                            }
                        }
                        // Each of the four text slots in a row half gets at most half of the
                        // details band, minus the 48-unit gap between halves and an 18-unit
                        // margin. Example at 100% scale with a 400-wide band: (400 - 48) / 2 - 18
                        // = 158 per half.
                        SizeF sizeF = new SizeF((float)(rectangleF3.Width - scaledValue) / 2f - 18.GetScaledValue(DpiEx.ScaleXY.X), (float)19.GetScaledValue(DpiEx.ScaleXY.X));
                        num = Math.Max(width, width3);
                        num2 = Math.Max(width2, width4);
                        float num3 = Math.Max(width5, width7);
                        float num4 = Math.Max(width6, width8);
                        // The overflow of the two columns together is shared out in proportion to
                        // their widths. Example: widths 120 and 80 with a 158 budget give an
                        // overflow of 42, so 25.2 and 16.8 are cut, leaving 94.8 and 63.2. When
                        // everything fits, the overflow is negative and the clamp keeps each cut
                        // at zero.
                        float num5 = num + num2 - sizeF.Width;
                        // When both widths are zero the division gives NaN. Clamp's result is not
                        // guaranteed to be zero in that case, so this column could end up NaN and
                        // its Contains test would never match.
                        float num6 = (num5 * num / (num + num2)).Clamp(0f, num);
                        float num7 = (num5 * num2 / (num + num2)).Clamp(0f, num2);
                        num -= num6;
                        num2 -= num7;
                        // The output half is shared out the same way as the source half, but it is
                        // anchored to the right edge further down.
                        float num8 = num3 + num4 - sizeF.Width;
                        float num9 = (num8 * num3 / (num3 + num4)).Clamp(0f, num3);
                        float num10 = (num8 * num4 / (num3 + num4)).Clamp(0f, num4);
                        num3 -= num9;
                        num4 -= num10;
                        RectangleF rectangleF4 = new RectangleF(rectangleF3.Left + 10.GetScaledValue(DpiEx.ScaleXY.X), rectangleF3.Top + 3.GetScaledValue(DpiEx.ScaleXY.X), num, sizeF.Height);
                        RectangleF rectangleF5 = new RectangleF(rectangleF4.Right + 8.GetScaledValue(DpiEx.ScaleXY.X), rectangleF4.Top, num2, sizeF.Height);
                        RectangleF rectangleF6 = new RectangleF(rectangleF4.Left, rectangleF3.Bottom - 22.GetScaledValue(DpiEx.ScaleXY.X), num, sizeF.Height);
                        RectangleF rectangleF7 = new RectangleF(rectangleF5.Left, rectangleF6.Top, num2, sizeF.Height);
                        RectangleF rectangleF8 = new RectangleF(rectangleF3.Right - 10.GetScaledValue(DpiEx.ScaleXY.X) - num4, rectangleF3.Top + 3.GetScaledValue(DpiEx.ScaleXY.X), num4, sizeF.Height);
                        RectangleF rectangleF9 = new RectangleF(rectangleF8.Left - 8.GetScaledValue(DpiEx.ScaleXY.X) - num3, rectangleF8.Top, num3, sizeF.Height);
                        RectangleF rectangleF10 = new RectangleF(rectangleF9.Left, rectangleF3.Bottom - 22.GetScaledValue(DpiEx.ScaleXY.X), num3, sizeF.Height);
                        RectangleF rectangleF11 = new RectangleF(rectangleF8.Left, rectangleF10.Top, num4, sizeF.Height);
                        // A tooltip only shows when the mouse is over a slot and the full text is
                        // wider than that slot, which means the text is being drawn with an
                        // ellipsis. The branches are tested in a fixed order and the first hit
                        // wins.
                        if (rectangleF4.Contains(location2) && width > rectangleF4.Width)
                        {
                            // The second part of the key names the slot. The tens digit is the
                            // line (0 is top, 10 is bottom), the ones digit is the column, and 100
                            // is added for the output half. Every slot gets its own value, so
                            // moving between slots shows the tooltip again, while staying in one
                            // slot keeps it from being shown again on every mouse move.
                            Tuple<int, int> tuple = Tuple.Create<int, int>(e.RowIndex, 0);
                            if (!this._lastInfoToolTipLocation.Equals(tuple))
                            {
                                this._lastInfoToolTipLocation = tuple;
                                RectangleF rectangleF19 = rectangleF4;
                                // The slot was worked out relative to the row, so the row's offset
                                // is added back to place the tooltip in grid coordinates, just
                                // below the slot's left edge.
                                rectangleF19.Offset(point);
                                this.toolTip.Show(text, dataGridView, Point.Round(new PointF(rectangleF19.Left, rectangleF19.Bottom)), 2000);
                                return;
                            }
                        }
                        else
                        {
                            if (rectangleF5.Contains(location2) && width2 > rectangleF5.Width)
                            {
                                Tuple<int, int> tuple2 = Tuple.Create<int, int>(e.RowIndex, 1);
                                if (!this._lastInfoToolTipLocation.Equals(tuple2))
                                {
                                    this._lastInfoToolTipLocation = tuple2;
                                    RectangleF rectangleF12 = rectangleF5;
                                    rectangleF12.Offset(point);
                                    this.toolTip.Show(text2, dataGridView, Point.Round(new PointF(rectangleF12.Left, rectangleF12.Bottom)), 2000);
                                    return;
                                }
                            }
                            else
                            {
                                if (rectangleF6.Contains(location2) && width3 > rectangleF6.Width)
                                {
                                    Tuple<int, int> tuple3 = Tuple.Create<int, int>(e.RowIndex, 10);
                                    if (!this._lastInfoToolTipLocation.Equals(tuple3))
                                    {
                                        this._lastInfoToolTipLocation = tuple3;
                                        RectangleF rectangleF13 = rectangleF6;
                                        rectangleF13.Offset(point);
                                        this.toolTip.Show(text3, dataGridView, Point.Round(new PointF(rectangleF13.Left, rectangleF13.Bottom)), 2000);
                                        return;
                                    }
                                }
                                else
                                {
                                    if (rectangleF7.Contains(location2) && width4 > rectangleF7.Width)
                                    {
                                        Tuple<int, int> tuple4 = Tuple.Create<int, int>(e.RowIndex, 11);
                                        if (!this._lastInfoToolTipLocation.Equals(tuple4))
                                        {
                                            this._lastInfoToolTipLocation = tuple4;
                                            RectangleF rectangleF14 = rectangleF7;
                                            rectangleF14.Offset(point);
                                            this.toolTip.Show(text4, dataGridView, Point.Round(new PointF(rectangleF14.Left, rectangleF14.Bottom)), 2000);
                                            return;
                                        }
                                    }
                                    else
                                    {
                                        // The output half tests the left column (rectangleF9,
                                        // rectangleF10) against the first pair of output texts.
                                        // The right column (rectangleF8, rectangleF11) holds
                                        // duration and size.
                                        if (rectangleF9.Contains(location2) && width5 > rectangleF9.Width)
                                        {
                                            Tuple<int, int> tuple5 = Tuple.Create<int, int>(e.RowIndex, 100);
                                            if (!this._lastInfoToolTipLocation.Equals(tuple5))
                                            {
                                                this._lastInfoToolTipLocation = tuple5;
                                                RectangleF rectangleF15 = rectangleF9;
                                                rectangleF15.Offset(point);
                                                this.toolTip.Show(text5, dataGridView, Point.Round(new PointF(rectangleF15.Left, rectangleF15.Bottom)), 2000);
                                                return;
                                            }
                                        }
                                        else
                                        {
                                            if (rectangleF8.Contains(location2) && width6 > rectangleF8.Width)
                                            {
                                                Tuple<int, int> tuple6 = Tuple.Create<int, int>(e.RowIndex, 101);
                                                if (!this._lastInfoToolTipLocation.Equals(tuple6))
                                                {
                                                    this._lastInfoToolTipLocation = tuple6;
                                                    RectangleF rectangleF16 = rectangleF8;
                                                    rectangleF16.Offset(point);
                                                    this.toolTip.Show(text6, dataGridView, Point.Round(new PointF(rectangleF16.Left, rectangleF16.Bottom)), 2000);
                                                    return;
                                                }
                                            }
                                            else
                                            {
                                                if (rectangleF10.Contains(location2) && width7 > rectangleF10.Width)
                                                {
                                                    Tuple<int, int> tuple7 = Tuple.Create<int, int>(e.RowIndex, 110);
                                                    if (!this._lastInfoToolTipLocation.Equals(tuple7))
                                                    {
                                                        this._lastInfoToolTipLocation = tuple7;
                                                        RectangleF rectangleF17 = rectangleF10;
                                                        rectangleF17.Offset(point);
                                                        this.toolTip.Show(text7, dataGridView, Point.Round(new PointF(rectangleF17.Left, rectangleF17.Bottom)), 2000);
                                                        return;
                                                    }
                                                }
                                                else
                                                {
                                                    if (rectangleF11.Contains(location2) && width8 > rectangleF11.Width)
                                                    {
                                                        Tuple<int, int> tuple8 = Tuple.Create<int, int>(e.RowIndex, 111);
                                                        if (!this._lastInfoToolTipLocation.Equals(tuple8))
                                                        {
                                                            this._lastInfoToolTipLocation = tuple8;
                                                            RectangleF rectangleF18 = rectangleF11;
                                                            rectangleF18.Offset(point);
                                                            this.toolTip.Show(text8, dataGridView, Point.Round(new PointF(rectangleF18.Left, rectangleF18.Bottom)), 2000);
                                                            return;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // (-1, 0) is the "no tooltip" key. The hide call
                                                        // runs only once per move out of a slot, not on
                                                        // every mouse move. When a slot is hit but its key
                                                        // already matches, nothing runs here, so the tooltip
                                                        // stays as it is.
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
        /// Hit-tests a click against the same row layout that is drawn, and sends it to the remove,
        /// play, audio, subtitle, size or edit action. Only the first region that matches is
        /// handled.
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
                        Point point = rowDisplayRectangle.Location - (Size)Point.Empty;
                        Point location = Point.Empty - (Size)rowDisplayRectangle.Location;
                        Point ptCell = cellDisplayRectangle.Location - (Size)rowDisplayRectangle.Location;
                        Point location2 = e.Location + (Size)ptCell;
                        rowDisplayRectangle.Offset(location);
                        // This is the 16×16 remove button near the top-right corner of the row. It
                        // is tested first, so it takes priority over everything else.
                        RectangleF rectangleF = RectangleF.FromLTRB((float)(rowDisplayRectangle.Right - 26.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 10.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Right - 10.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 26.GetScaledValue(DpiEx.ScaleXY.X)));
                        if (rectangleF.Contains(location2))
                        {
                            this.RemoveTasks(new ConversionTask[]
                            {
                                conversionTask
                            });
                        }
                        else
                        {
                            RectangleF rectangleF2 = RectangleF.FromLTRB((float)(rowDisplayRectangle.Left + 14.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Top + 20.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Left + 164.GetScaledValue(DpiEx.ScaleXY.X)), (float)(rowDisplayRectangle.Bottom - 20.GetScaledValue(DpiEx.ScaleXY.X)));
                            Size scaledSize = 50.GetScaledSize(50);
                            // The play button is a 50×50 square centred in the thumbnail area, so
                            // clicks elsewhere on the thumbnail do nothing.
                            RectangleF rectangleF3 = new RectangleF(new PointF(rectangleF2.Left + (rectangleF2.Width - (float)scaledSize.Width) / 2f, rectangleF2.Top + (rectangleF2.Height - (float)scaledSize.Height) / 2f), scaledSize);
                            if (rectangleF3.Contains(location2))
                            {
                                this.MouseClickOnPlay.Raise(conversionTask, EventArgs.Empty);
                            }
                            else
                            {
                                RectangleF rectangleF4 = RectangleF.FromLTRB(rectangleF2.Right + 25.GetScaledValue(DpiEx.ScaleXY.X), rectangleF2.Top, (float)(rowDisplayRectangle.Right - 36.GetScaledValue(DpiEx.ScaleXY.X)), rectangleF2.Top + 22.GetScaledValue(DpiEx.ScaleXY.X));
                                RectangleF rectangleF5 = RectangleF.FromLTRB(rectangleF4.Left, rectangleF4.Bottom + 4.GetScaledValue(DpiEx.ScaleXY.X), rectangleF4.Right, rectangleF4.Bottom + 48.GetScaledValue(DpiEx.ScaleXY.X));
                                // rectangleF6 is the bottom strip of the details band. The four
                                // buttons sit along its lower 22 units.
                                RectangleF rectangleF6 = RectangleF.FromLTRB(rectangleF5.Left, rectangleF5.Bottom + 4.GetScaledValue(DpiEx.ScaleXY.X), rectangleF5.Right, rectangleF2.Bottom);
                                int scaledValue = 48.GetScaledValue(DpiEx.ScaleXY.X);
                                string text = Languages.Get("size", false);
                                string text2 = Languages.Get("edit", false);
                                float width;
                                float width2;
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
                                            width = graphics.MeasureString(text, font, PointF.Empty, stringFormat).Width;
                                            width2 = graphics.MeasureString(text2, font, PointF.Empty, stringFormat).Width;
                                        }
                                    }
                                }
                                // Each button gets a quarter of the strip, after taking off the
                                // 48-unit middle gap and the 26-unit gaps between buttons. Example
                                // with a 400-wide strip: ((400 - 48) / 2 - 26) / 2 = 75. Audio and
                                // subtitle always use that full width. Size and edit shrink to fit
                                // their label plus 68 units, and are right-aligned.
                                float num = ((float)(rectangleF6.Width - scaledValue) / 2f - 26.GetScaledValue(DpiEx.ScaleXY.X)) / 2f;
                                float num2 = Math.Min(num, width + 68.GetScaledValue(DpiEx.ScaleXY.X));
                                float num3 = Math.Min(num, width2 + 68.GetScaledValue(DpiEx.ScaleXY.X));
                                RectangleF rectangleF7 = new RectangleF(rectangleF6.Left, rectangleF6.Bottom - 22.GetScaledValue(DpiEx.ScaleXY.X), num, (float)22.GetScaledValue(DpiEx.ScaleXY.X));
                                RectangleF rectangleF8 = new RectangleF(rectangleF7.Right + 26.GetScaledValue(DpiEx.ScaleXY.X), rectangleF7.Top, num, rectangleF7.Height);
                                RectangleF rectangleF9 = new RectangleF(rectangleF6.Right - num3, rectangleF7.Top, num3, rectangleF7.Height);
                                RectangleF rectangleF10 = new RectangleF(rectangleF9.Left - num2 - 26.GetScaledValue(DpiEx.ScaleXY.X), rectangleF7.Top, num2, rectangleF7.Height);
                                if (rectangleF7.Contains(location2))
                                {
                                    // A second click on audio while its setting is open closes it
                                    // instead of raising the event again.
                                    if (conversionTask.SettingTaskAudio)
                                    {
                                        conversionTask.SettingTaskAudio = false;
                                    }
                                    else
                                    {
                                        RectangleF rect = rectangleF7;
                                        rect.Offset(point);
                                        // The event carries the button's rectangle in screen
                                        // coordinates, after moving it from row-relative space
                                        // back to grid space.
                                        this.MouseClickOnAudio.Raise(conversionTask, DataEventArgs.Create<Rectangle>(dataGridView.RectangleToScreen(rect.ExpandRect(0f, 0f))));
                                    }
                                }
                                else
                                {
                                    if (rectangleF8.Contains(location2))
                                    {
                                        if (conversionTask.SettingTaskSubtitle)
                                        {
                                            conversionTask.SettingTaskSubtitle = false;
                                        }
                                        else
                                        {
                                            RectangleF rect2 = rectangleF8;
                                            rect2.Offset(point);
                                            this.MouseClickOnSubtitle.Raise(conversionTask, DataEventArgs.Create<Rectangle>(dataGridView.RectangleToScreen(rect2.ExpandRect(0f, 0f))));
                                        }
                                    }
                                    else
                                    {
                                        if (rectangleF10.Contains(location2))
                                        {
                                            this.MouseClickOnSize.Raise(conversionTask, EventArgs.Empty);
                                        }
                                        else
                                        {
                                            if (rectangleF9.Contains(location2))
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
        /// Marking every cell paint as handled turns off the grid's default cell drawing.
        /// Everything in the row must be drawn elsewhere.
        /// </summary>
        private void dgvConversions_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            e.Handled = true;
        }
    }
}
