/*
 * Runs the conversion panel's main workflow: files dropped from outside are added to the task
 * grid, rows are reordered by dragging, the toolbar buttons edit the task list and settings, and
 * the convert check box starts or stops converting every task. Row dragging shares three index
 * fields, _indexToDrag, _indexDragged and _indexHovering, where -1 means none; a global mouse hook
 * starts the drag, the grid's drag events track the hovered row, and mouse-up or drag-finished
 * resets all three. The grid's Enabled flag doubles as the "not converting" gate for the list
 * buttons. CheckedChanging vets a start or stop before CheckedChanged acts on it.
 */
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Invoker;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.Resources.Images;
using Zenvitor.Utils.VideoConverter.UserControlConvert.Forms;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;
using Images = Zenvitor.Utils.VideoConverter.Resources.Images.Images;
using Gma.System.MouseKeyHook;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using System.Security.Permissions;
using System.Windows.Forms;
using MouseKeyHookEventArgs = Gma.System.MouseKeyHook.MouseEventExtArgs;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        #region Main Process

        #region DataGridView

        /// <summary>
        /// Grid data errors carrying an IndexOutOfRangeException are swallowed silently; any other
        /// exception is only logged, and ThrowException and Cancel are left as they came, so the
        /// grid's default handling still decides what happens next.
        /// </summary>
        private void dgvConversions_DataError(object sender, DataGridViewDataErrorEventArgs e)
        {
            if (e.Exception != null)
            {
                // Setting ThrowException to false and Cancel to true stops the grid from
                // rethrowing and cancels the operation that failed.
                if (e.Exception is IndexOutOfRangeException)
                {
                    e.ThrowException = false;
                    e.Cancel = true;
                    return;
                }

                AnotarLogger.Error(nameof(dgvConversions_DataError), e.Exception);
            }
        }

        /// <summary>
        /// A left-button release ends any row drag: all three drag indices go back to -1, and the
        /// refresh repaints the grid so any dragged or hover styling for those rows is cleared.
        /// </summary>
        private void dgvConversions_MouseUp(object sender, MouseEventArgs e)
        {
            if (sender is DataGridView dataGridView && e.Button == MouseButtons.Left)
            {
                this._indexToDrag = -1;
                this._indexDragged = -1;
                this._indexHovering = -1;

                dataGridView.Refresh();
            }
        }

        /// <summary>
        /// Sets the drop effect as a drag enters the grid. External files get Link. A row payload
        /// gets Move only over a different row, and the hovered row is tracked so that only the
        /// rows whose hover state changed are repainted.
        /// </summary>
        private void dgvConversions_DragEnter(object sender, DragEventArgs e)
        {
            if (sender is DataGridView dataGridView)
            {
                if (e.Data.GetDataPresent(DataFormats.FileDrop))
                {
                    e.Effect = DragDropEffects.Link;
                }
                else if (e.Data.GetDataPresent(DragDropIndexFormat))
                {
                    // The drag event reports screen coordinates, so they are converted to grid
                    // client coordinates before hit-testing; over empty space RowIndex comes back
                    // as -1.
                    var clientLocation = dataGridView.PointToClient(new Point(e.X, e.Y));
                    var hitTestInfo = dataGridView.HitTest(clientLocation.X, clientLocation.Y);

                    // Only the previously hovered row and the newly hovered row are invalidated,
                    // and only when they differ. Each index is checked with IsClampNeq against -1
                    // and RowCount before InvalidateRow is called.
                    int lastIndexHovering = this._indexHovering;
                    this._indexHovering = hitTestInfo.RowIndex;
                    if (lastIndexHovering != this._indexHovering)
                    {
                        if (lastIndexHovering.IsClampNeq(-1, dataGridView.RowCount))
                        {
                            this.dgvConversions.InvalidateRow(lastIndexHovering);
                        }

                        if (this._indexHovering.IsClampNeq(-1, dataGridView.RowCount))
                        {
                            this.dgvConversions.InvalidateRow(this._indexHovering);
                        }
                    }

                    // The payload is read back as a nullable int, so a missing or non-int value
                    // becomes -1 and yields DragDropEffects.None. For example, dragging row 2 over
                    // row 2 also gives None, while dragging row 2 over row 5 gives Move.
                    int indexDragged = (e.Data.GetData(DragDropIndexFormat) as int?) ?? -1;
                    e.Effect = indexDragged.IsClampNeq(-1, dataGridView.RowCount) && hitTestInfo.RowIndex != indexDragged ? DragDropEffects.Move : DragDropEffects.None;
                }
            }

            // The DragDropExt calls feed the drag image helper with the effect computed above; any
            // failure there is swallowed so the drop itself still works.
            try
            {
                DragDropExt.DragEnter(sender as Control, e.Data, new Point(e.X, e.Y), e.Effect);
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Tells the drag image helper the cursor has left the grid, ignoring any failure.
        /// </summary>
        private void dgvConversions_DragLeave(object sender, EventArgs e)
        {
            try
            {
                DragDropExt.DragLeave();
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Repeats the effect and hover logic of DragEnter on every move, then auto-scrolls the
        /// host panel when the cursor nears its top or bottom edge, so rows outside the view can be
        /// reached during a row drag.
        /// </summary>
        private void dgvConversions_DragOver(object sender, DragEventArgs e)
        {
            if (sender is DataGridView dataGridView)
            {
                if (e.Data.GetDataPresent(DataFormats.FileDrop))
                {
                    e.Effect = DragDropEffects.Link;
                }
                else if (e.Data.GetDataPresent(DragDropIndexFormat))
                {
                    var clientLocation = dataGridView.PointToClient(new Point(e.X, e.Y));
                    var hitTestInfo = dataGridView.HitTest(clientLocation.X, clientLocation.Y);

                    int lastIndexHovering = this._indexHovering;
                    this._indexHovering = hitTestInfo.RowIndex;
                    if (lastIndexHovering != this._indexHovering)
                    {
                        if (lastIndexHovering.IsClampNeq(-1, dataGridView.RowCount))
                        {
                            this.dgvConversions.InvalidateRow(lastIndexHovering);
                        }

                        if (this._indexHovering.IsClampNeq(-1, dataGridView.RowCount))
                        {
                            this.dgvConversions.InvalidateRow(this._indexHovering);
                        }
                    }

                    int indexDragged = (e.Data.GetData(DragDropIndexFormat) as int?) ?? -1;
                    e.Effect = indexDragged.IsClampNeq(-1, dataGridView.RowCount) && hitTestInfo.RowIndex != indexDragged ? DragDropEffects.Move : DragDropEffects.None;

                    // The number of pixels occupied by the row height.
                    int pixelsOfRowHeight = DpiEx.GetScaledValue(32, DpiEx.ScaleXY.Y);

                    // Check whether the position of the cursor near the top of the parent control.
                    var parentLocation = this.pnlHostConversions.PointToClient(new Point(e.X, e.Y));
                    // The auto-scroll zones are measured in the host panel's client coordinates,
                    // because the panel scrolls and not the grid.
                    var parentRectangle = this.pnlHostConversions.ClientRectangle;
                    var parentVerticalScroll = this.pnlHostConversions.VerticalScroll;

                    // Within two row heights of the top, the panel scrolls up by SmallChange times
                    // 8, or times 24 within one row height. For example, if the scaled row height
                    // is 32, SmallChange is 10, the value is 100 and the cursor is at Y=20, the
                    // new value is 100-240=-140, which is passed through Clamp with Minimum and
                    // Maximum. The Value > Minimum test skips this work once the top is reached.
                    if (parentVerticalScroll.Value > parentVerticalScroll.Minimum && parentLocation.Y < parentRectangle.Top + pixelsOfRowHeight * 2)
                    {
                        // Scroll up the control.
                        parentVerticalScroll.Value = (parentVerticalScroll.Value - parentVerticalScroll.SmallChange * (parentLocation.Y < parentRectangle.Top + pixelsOfRowHeight ? 24 : 8)).Clamp(parentVerticalScroll.Minimum, parentVerticalScroll.Maximum);
                    }

                    // Mirror of the upward case: within two row heights of the bottom the panel
                    // scrolls down by 8 or 24 SmallChange steps, and it stops once Value reaches
                    // Maximum.
                    if (parentVerticalScroll.Value < parentVerticalScroll.Maximum && parentLocation.Y > parentRectangle.Bottom - pixelsOfRowHeight * 2)
                    {
                        // Scroll down the control.
                        parentVerticalScroll.Value = (parentVerticalScroll.Value + parentVerticalScroll.SmallChange * (parentLocation.Y > parentRectangle.Bottom - pixelsOfRowHeight ? 24 : 8)).Clamp(parentVerticalScroll.Minimum, parentVerticalScroll.Maximum);
                    }
                }
            }

            // Moves the drag image helper to the cursor with the effect just computed, ignoring
            // failures.
            try
            {
                DragDropExt.DragOver(new Point(e.X, e.Y), e.Effect);
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// The helper is notified of the drop first, whatever the payload. External files are then
        /// added as tasks, and a row payload reorders the bound task list.
        /// </summary>
        private void dgvConversions_DragDrop(object sender, DragEventArgs e)
        {
            try
            {
                DragDropExt.Drop(e.Data, new Point(e.X, e.Y), e.Effect);
            }
            catch
            {
                // ignored
            }

            if (sender is DataGridView dataGridView)
            {
                if (e.Data.GetDataPresent(DataFormats.FileDrop))
                {
                    // The file list must be a non-empty string array; anything else is dropped
                    // without effect.
                    if (e.Data.GetData(DataFormats.FileDrop) is string[] files && !files.IsNullOrEmpty())
                    {
                        this.AddFiles(files);
                    }
                }
                else if (e.Data.GetDataPresent(DragDropIndexFormat))
                {
                    int indexDragged = (e.Data.GetData(DragDropIndexFormat) as int?) ?? -1;
                    // Reordering needs a valid dragged index and a different, valid target row. A
                    // drop on empty grid space gives RowIndex -1 and is ignored.
                    if (indexDragged.IsClampNeq(-1, dataGridView.RowCount))
                    {
                        var clientLocation = dataGridView.PointToClient(new Point(e.X, e.Y));
                        int indexHovering = dataGridView.HitTest(clientLocation.X, clientLocation.Y).RowIndex;

                        if (indexDragged != indexHovering && indexHovering.IsClampNeq(-1, dataGridView.RowCount))
                        {
                            // Binding is suspended while the list is changed, so the grid is not
                            // refreshed between the two steps of a move; ResumeBinding and Refresh
                            // show the final order at once.
                            this.conversionTaskBindingSource.SuspendBinding();
                            object taskDragged = this.conversionTaskBindingSource[indexDragged];

                            // Neighbouring rows are swapped in place. For example, dropping row 2
                            // on row 3 puts each task in the other's slot.
                            if (Math.Abs(indexDragged - indexHovering) == 1)
                            {
                                this.conversionTaskBindingSource[indexDragged] = this.conversionTaskBindingSource[indexHovering];
                                this.conversionTaskBindingSource[indexHovering] = taskDragged;
                            }
                            else
                            {
                                // Distant rows use remove then insert, so the dragged task ends up
                                // at the target index. Dragging 1 onto 4: RemoveAt(1) shifts rows
                                // 2 to 4 up to 1 to 3, then Insert(4) places the task after the
                                // former row 4. Dragging 4 onto 1 puts it before the former row 1.
                                this.conversionTaskBindingSource.RemoveAt(indexDragged);
                                this.conversionTaskBindingSource.Insert(indexHovering, taskDragged);
                            }

                            this.conversionTaskBindingSource.ResumeBinding();
                            dataGridView.Refresh();
                        }
                    }
                }
            }
        }

        #endregion DataGridView

        #region MouseKeyHooker

        /// <summary>
        /// Raised by the global mouse hook when a drag gesture begins. A drag starts only if a
        /// valid row was marked in _indexToDrag, which is then moved into _indexDragged and
        /// cleared, so one mark starts at most one drag.
        /// </summary>
        private void MouseKeyHookerOnMouseDragStarted(object sender, MouseEventArgs e)
        {
            if (this._indexToDrag.IsClampNeq(-1, this.dgvConversions.RowCount))
            {
                // Mark to be dragged.
                this._indexDragged = this._indexToDrag;
                // The refresh happens before DoDragDrop, so the dragged row is repainted in its
                // dragged style before the modal drag loop begins.
                this._indexToDrag = -1;

                // Notify the currently to be dragged row.
                this.dgvConversions.Refresh();

                try
                {
                    // Stays null when the row is not a ConversionTask, the filename is blank or
                    // drawing throws; the fallback image is then used instead.
                    Bitmap dragImage = null;

                    try
                    {
                        // Get the filename.
                        if (this.dgvConversions.Rows[this._indexDragged].DataBoundItem is ConversionTask task)
                        {
                            // Only the file name without its directory is shown on the drag image.
                            string filename = task.FileInfo.Name;

                            // Calculate the size of the filename text.
                            var textSize = Size.Empty;
                            // The text is measured and drawn at 10 points in the control's own
                            // font family, with the same typographic format in both places, so the
                            // image fits the drawn text.
                            using (var fontDocument = new Font(this.Font.FontFamily, 10F))
                            {
                                if (!string.IsNullOrWhiteSpace(filename))
                                {
                                    using (var graphics = this.CreateGraphics())
                                    {
                                        graphics.SmoothingMode = SmoothingMode.AntiAlias;
                                        graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit;
                                        graphics.PixelOffsetMode = PixelOffsetMode.Half;

                                        // Measured size rounded up to whole pixels; it stays
                                        // Size.Empty for a blank filename, which skips the image.
                                        textSize = Size.Ceiling(graphics.MeasureString(filename, fontDocument, PointF.Empty, StringFormat.GenericTypographic));
                                    }
                                }

                                // Create the drag-drop indicator as a picture.
                                if (!textSize.IsEmpty)
                                {
                                    // Calculate the size of the drag-drop indicator.
                                    textSize += DpiEx.GetScaledSize(2, 2);

                                    // The bitmap is the measured text plus a DPI-scaled 2x2
                                    // margin. The text is drawn at a scaled (1,1) offset and a
                                    // black border is stroked along the full bounds, giving black
                                    // text on white in a frame.
                                    dragImage = new Bitmap(textSize.Width, textSize.Height, PixelFormat.Format32bppArgb);
                                    using (var graphics = Graphics.FromImage(dragImage))
                                    {
                                        // Start drawing.
                                        graphics.SmoothingMode = SmoothingMode.AntiAlias;
                                        graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit;
                                        graphics.PixelOffsetMode = PixelOffsetMode.Half;

                                        // Draw background.
                                        graphics.Clear(Color.White);

                                        // Draw text.
                                        graphics.DrawString(filename, fontDocument, Brushes.Black, DpiEx.GetScaledPoint(1, 1), StringFormat.GenericTypographic);

                                        // Draw border.
                                        using (var pen = new Pen(Color.Black, DpiEx.GetScaledValue(2, DpiEx.ScaleXY.X)))
                                        {
                                            graphics.DrawRectangle(pen, new Rectangle(Point.Empty, textSize));
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch
                    {
                        // ignored
                    }

                    // Falls back to the ConvertButtonConvertStop image when no filename image was
                    // built. Whichever bitmap is used, the using block disposes it once DoDragDrop
                    // returns.
                    var bitmap = dragImage ?? Images.ConvertButtonConvertStop as Bitmap;
                    using (bitmap)
                    {
                        // The cursor hotspot is the image centre, for example (60,10) for a 120x20
                        // image. The payload carries the dragged row index under
                        // DragDropIndexFormat, which the grid's DragOver and DragDrop handlers
                        // read back.
                        this.dgvConversions.DoDragDrop(bitmap, bitmap == null ? Point.Empty : new Point(bitmap.Width / 2, bitmap.Height / 2), DragDropEffects.Move,
                            new KeyValuePair<string, object>(DragDropIndexFormat, this._indexDragged));
                    }
                }
                catch
                {
                    // ignored
                }
            }
        }

        /// <summary>
        /// Raised by the mouse hook when a drag ends; it resets every drag index whatever the
        /// button and repaints the grid.
        /// </summary>
        private void MouseKeyHookerOnMouseDragFinished(object sender, MouseEventArgs mouseEventArgs)
        {
            this._indexToDrag = -1;
            this._indexDragged = -1;
            this._indexHovering = -1;

            this.dgvConversions.Refresh();
        }

        #endregion MouseKeyHooker

        #region btnSettings

        /// <summary>
        /// Opens the preset dialog seeded from the shared ConversionParameters and writes the
        /// chosen profile and quality back only when it returns OK. Nothing happens if the control
        /// is not on a form.
        /// </summary>
        private void btnSettings_Click(object sender, EventArgs e)
        {
            var formParent = this.FindForm();

            if (formParent != null)
            {
                using (var formPreset = new FormPresetSetting
                {
                    Profiles = Singleton<ConversionParameters>.Instance.Profiles,
                    Profile = Singleton<ConversionParameters>.Instance.CurrentProfile,
                    Quality = Singleton<ConversionParameters>.Instance.CurrentQuality
                })
                {
                    // The re-enable handler is attached before the parent form is disabled, so the
                    // parent comes back whichever way the dialog closes.
                    formPreset.FormClosed += (o, args) => formParent.Enabled = true;

                    formParent.Enabled = false;

                    if (formPreset.ShowDialog(formParent) == DialogResult.OK)
                    {
                        Singleton<ConversionParameters>.Instance.CurrentProfile = formPreset.Profile;
                        Singleton<ConversionParameters>.Instance.CurrentQuality = formPreset.Quality;
                    }
                }
            }
        }

        #endregion btnSettings

        #region btnAddFile

        /// <summary>
        /// Ignored while the grid is disabled, which is the case during a conversion. Only the
        /// first emitted set of chosen paths is added.
        /// </summary>
        private void btnAddFile_Click(object sender, EventArgs e)
        {
            if (this.dgvConversions.Enabled)
            {
                RxExt.GetOpenFilePaths(Global.SupportedFormats.GetMediasFilter(true), true).Take(1).Subscribe(this.AddFiles);
            }
        }

        #endregion btnAddFile

        #region btnEdit

        /// <summary>
        /// Edits the current task only when the grid is enabled and the binding source's position
        /// is a valid index. A Current that is not a ConversionTask reaches EditTask as null.
        /// </summary>
        private void btnEdit_Click(object sender, EventArgs e)
        {
            if (this.dgvConversions.Enabled &&
                this.conversionTaskBindingSource.Position.IsClampNeq(-1, this.conversionTaskBindingSource.Count))
            {
                this.EditTask(this.conversionTaskBindingSource.Current as ConversionTask);
            }
        }

        #endregion btnEdit

        #region btnClear

        /// <summary>
        /// Clears all tasks, asking for confirmation only when the ConvertConfirmOnDelete setting
        /// is on; without it the clear is immediate.
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            if (this.dgvConversions.Enabled)
            {
                if (!CallbackService.AppSettingsGet<bool>(@"ConvertConfirmOnDelete") ||
                    FormMessageBox.Show(this.FindForm(), Languages.Get("clear_convert_task_confirm"), Languages.Get("confirm"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    // Every task is disposed before the list is emptied, while the binding source
                    // still holds them.
                    this.conversionTaskBindingSource.OfType<ConversionTask>().ForEach(task => task.Dispose());
                    this.conversionTaskBindingSource.Clear();
                }
            }
        }

        #endregion btnClear

        #region btnRemove

        /// <summary>
        /// Hands the tasks behind the selected rows to RemoveTasks. A row whose item is not a
        /// ConversionTask contributes a null entry.
        /// </summary>
        private void btnRemove_Click(object sender, EventArgs e)
        {
            if (this.dgvConversions.Enabled)
            {
                this.RemoveTasks(this.dgvConversions.SelectedRows.OfType<DataGridViewRow>().Select(row => row.DataBoundItem as ConversionTask).ToArray());
            }
        }

        #endregion btnRemove

        #region chkMerge

        /// <summary>
        /// Repaints the grid five times, 10 ms apart (about 50 ms in all), after the merge box
        /// toggles. The timer ticks off the UI thread, so ObserveOn marshals each refresh onto this
        /// control.
        /// </summary>
        private void chkMerge_CheckedChanged(object sender, EventArgs e)
        {
            Observable.Interval(TimeSpan.FromMilliseconds(10)).Take(5).ObserveOn(new ControlSchedulerEx(this)).Subscribe(i => this.dgvConversions.Refresh());
        }

        #endregion chkMerge

        #region btnOpenOutput

        /// <summary>
        /// Checks that the typed output path can be used before opening it. On any failure the path
        /// text is selected and an error balloon is shown, and no folder is opened.
        /// </summary>
        private void btnOpenOutput_Click(object sender, EventArgs e)
        {
            try
            {
                // An invalid path fails in the DirectoryInfo constructor or in the permission
                // Demand, and either failure lands in the outer catch.
                var outputDirectory = new DirectoryInfo(this.textOutput.Text);
                new FileIOPermission(FileIOPermissionAccess.AllAccess, outputDirectory.FullName).Demand();

                // The existence flag is read before Create, so the finally block deletes only a
                // directory that this check created; a folder that already existed is left alone.
                bool exists = outputDirectory.Exists;

                try
                {
                    outputDirectory.Create();
                }
                finally
                {
                    if (!exists)
                    {
                        outputDirectory.Delete();
                    }
                }

                // The validated path is saved as ConvertOutputDir. If saving fails the error is
                // ignored, and the folder opened below is whatever that setting already held.
                try
                {
                    CallbackService.AppSettingsSet(@"ConvertOutputDir", outputDirectory.FullName);
                }
                catch
                {
                    // ignored
                }
            }
            catch
            {
                this.textOutput.Focus();
                this.textOutput.SelectAll();
                this.textOutput.ShowBalloonTip(Languages.Get("invalid_directory"), Languages.Get("error"), ToolTipIcon.Error);
                return;
            }

            // Opens the folder read back from the ConvertOutputDir setting, not straight from the
            // text box.
            PathExt.OpenFolderAndSelectFiles(CallbackService.AppSettingsGet<string>(@"ConvertOutputDir"));
        }

        #endregion btnOpenOutput

        #region chkConvert

        /// <summary>
        /// Re-fits the convert button's font whenever its size changes, passing 21.75 and a
        /// DPI-scaled 90 to AdjustFont; TextChanged below does the same when the caption changes.
        /// </summary>
        private void chkConvert_SizeChanged(object sender, EventArgs e)
        {
            if (sender is Control control)
            {
                control.AdjustFont(21.75f, DpiEx.GetScaledValue(90, DpiEx.ScaleXY.X));
            }
        }

        private void chkConvert_TextChanged(object sender, EventArgs e)
        {
            if (sender is Control control)
            {
                control.AdjustFont(21.75f, DpiEx.GetScaledValue(90, DpiEx.ScaleXY.X));
            }
        }

        /// <summary>
        /// Runs before the check state flips, and setting Handled to true cancels the flip. A
        /// checked box means a conversion is running, so this branch is a stop request; an
        /// unchecked box means a start request.
        /// </summary>
        private void chkConvert_CheckedChanging(object sender, HandledEventArgs e)
        {
            if (sender is ImageCheckBox control)
            {
                // Stopping asks for confirmation only when ConvertConfirmOnStop is on. Any answer
                // other than Yes keeps the conversion running.
                if (control.Checked)
                {
                    if (CallbackService.AppSettingsGet<bool>(@"ConvertConfirmOnStop") &&
                        FormMessageBox.Show(this.FindForm(), Languages.Get("stop_convert_confirm"), Languages.Get("confirm"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) !=
                        DialogResult.Yes)
                    {
                        // Suspend the ImageCheckBox.CheckedChanged event handler.
                        e.Handled = true;
                    }
                }
                else
                {
                    // Create output directory.
                    try
                    {
                        // A start requires the output directory to exist, so it is created here
                        // and kept, unlike the temporary check in btnOpenOutput_Click. Its full
                        // path is saved as ConvertOutputDir, ignoring any save failure.
                        var outputDirectory = new DirectoryInfo(this.textOutput.Text);
                        new FileIOPermission(FileIOPermissionAccess.AllAccess, outputDirectory.FullName).Demand();
                        outputDirectory.Create();

                        try
                        {
                            CallbackService.AppSettingsSet(@"ConvertOutputDir", outputDirectory.FullName);
                        }
                        catch
                        {
                            // ignored
                        }
                    }
                    catch
                    {
                        // Suspend the ImageCheckBox.CheckedChanged event handler.
                        e.Handled = true;

                        this.textOutput.Focus();
                        this.textOutput.SelectAll();
                        this.textOutput.ShowBalloonTip(Languages.Get("invalid_directory"), Languages.Get("error"), ToolTipIcon.Error);
                    }
                }
            }
        }

        /// <summary>
        /// Sets the static IsProduct flag, which decides which trial warning
        /// chkConvert_CheckedChanged shows to unregistered users.
        /// </summary>
        public static void GetProduct(bool isProduct)
        {
            IsProduct = isProduct;
        }

        /// <summary>
        /// Acts on the flipped state: a checked box starts converting a snapshot of all tasks with
        /// the UI locked; an unchecked box asks the shared parameters to stop all conversions.
        /// </summary>
        private void chkConvert_CheckedChanged(object sender, EventArgs e)
        {
            if (sender is ImageCheckBox control)
            {
                if (control.Checked)
                {
                    // Unregistered users get a trial warning chosen by IsProduct, and the
                    // conversion still starts afterwards.
                    if (!CallbackService.IsRegistered())
                    {
                        if (IsProduct)
                        {
                            WarnTrialWithCommT();
                        }
                        else
                        {
                            WarnTrialT();
                        }
                    }
                    // The merge box's enabled state is remembered here, because the panels
                    // disabled below are restored to enabled later but the merge box is restored
                    // to this saved value.
                    bool chkMergeCheck = this.chkMerge.Enabled;
                    // Disable the controllers.

                    this.dgvConversions.Enabled = false;
                    this.pnlTop.Enabled = false;
                    this.pnlPlayerControler.Enabled = false;
                    this.pnlControlPanelLeft.Enabled = false;
                    this.pnlControlPanelRight.Enabled = false;
                    this.pnlControlPanelProfile.Enabled = false;
                    this.btnSettings.Enabled = false;

                    // Stop all players, before converting.
                    PlayerService.StopAll();

                    // Build a new task array.
                    var tasks = this.conversionTaskBindingSource.OfType<ConversionTask>().ToArray();

                    // Invoke the convert service.
                    Singleton<ConversionParameters>.Instance
                        .StartConvertAll(tasks, null, null, control.FindForm())
                        .Take(1)
                        .ObserveOn(new ControlSchedulerEx(this))
                        .Subscribe(result =>
                        {
                            // Enable the controllers.
                            control.SetChecked(false, false);
                            // Runs on the UI thread for the first result only. It unchecks the
                            // button through SetChecked(false, false), re-enables the controls,
                            // clears IsMerging and resets every task's output profile to the
                            // current profile.
                            this.dgvConversions.Enabled = true;
                            this.pnlTop.Enabled = true;
                            this.pnlPlayerControler.Enabled = true;
                            this.pnlControlPanelLeft.Enabled = true;
                            this.pnlControlPanelRight.Enabled = true;
                            this.pnlControlPanelProfile.Enabled = true;
                            this.btnSettings.Enabled = true;
                            this.chkMerge.Enabled = chkMergeCheck;

                            // Merge done.
                            Singleton<ConversionParameters>.Instance.IsMerging = false;

                            // Reset the output profile of all tasks.
                            tasks.ForEach(task => task.OutProfile = Singleton<ConversionParameters>.Instance.CurrentProfile);

                            // Pop up.
                            if (!Singleton<ConversionParameters>.Instance.IsLastCanceled)
                            {
                                // Counts tasks whose result tuple has a non-empty output path. For
                                // example, outputs "a.mp4", "" and "c.mp4" give 2. With zero
                                // successes, or after a canceled run, neither the prompt nor the
                                // folder opening happens.
                                int countSuccess = result.Item1.Count(v => !string.IsNullOrEmpty(v.Item2));

                                if (countSuccess > 0)
                                {
                                    // The completion message shows the success count, plus a merge
                                    // line only when the merge flag is non-null: merge_finished
                                    // when it is true and the merged file exists, otherwise the
                                    // fixed text "Merge failed.".
                                    if (CallbackService.AppSettingsGet<bool>(@"ConvertPromptOnComplete"))
                                    {
                                        // Prompt a message.
                                        FormMessageBox.Show(this.FindForm(), string.Format(Languages.Get("finished_tips"), countSuccess) + (result.Item2.Item1 == null
                                                                 ? string.Empty
                                                                 : Environment.NewLine + (result.Item2.Item1 == true && File.Exists(result.Item2.Item2) ? Languages.Get("merge_finished") : @"Merge failed.")), Languages.Get("finished"),
                                            MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                    // With ConvertOpenOnComplete on, a successful merge selects
                                    // the merged file in its folder; otherwise the existing output
                                    // files are selected, grouped by folder.
                                    if (CallbackService.AppSettingsGet<bool>(@"ConvertOpenOnComplete"))
                                    {
                                        // Opened the specified directory.
                                        try
                                        {
                                            if (result.Item2.Item1 == true)
                                            {
                                                var fileInfo = new FileInfo(result.Item2.Item2);
                                                PathExt.OpenFolderAndSelectFiles(fileInfo.DirectoryName, fileInfo.FullName);
                                            }
                                            else
                                            {
                                                // Output files that exist are grouped by directory,
                                                // ignoring case, so each folder opens once with all
                                                // of its files selected. For example, two outputs in
                                                // one folder and one in another open two windows.
                                                var lookup = result.Item1.Select(tuple => tuple.Item2).Where(File.Exists).ToLookup(Path.GetDirectoryName, file => file, StringComparer.OrdinalIgnoreCase);
                                                // When no output file exists, or when anything in
                                                // this block throws, the configured output folder is
                                                // opened instead.
                                                if (lookup.Count > 0)
                                                {
                                                    lookup.ForEach(group => PathExt.OpenFolderAndSelectFiles(group.Key, group.ToArray()));
                                                }
                                                else
                                                {
                                                    PathExt.OpenFolderAndSelectFiles(CallbackService.AppSettingsGet<string>(@"ConvertOutputDir"));
                                                }
                                            }
                                        }
                                        catch
                                        {
                                            PathExt.OpenFolderAndSelectFiles(CallbackService.AppSettingsGet<string>(@"ConvertOutputDir"));
                                        }
                                    }
                                }
                            }
                        });
                }
                else
                {
                    // Stopping only signals the shared parameters; the controls are re-enabled by
                    // the subscription above once StartConvertAll delivers its result.
                    Singleton<ConversionParameters>.Instance.StopConvertAll();
                }
            }
        }

        #endregion chkConvert

        #endregion Main Process
    }
}
