/*
 * Handles this partial view's output folder, profile and merge switch, preview player buttons,
 * file drag and drop, and the context menu of the conversion grid. Most actions read
 * conversionTaskBindingSource, either its current item or the row found by a hit test, and pass
 * that ConversionTask to PlayTask, EditTask, RemoveTasks or AddFiles. The output folder is saved
 * through CallbackService under the "ConvertOutputDir" key, both from the folder picker and from
 * the text box when it loses focus. Context menu items locate their row again from the menu's
 * screen position, so they act on the row that was under the cursor when the menu opened.
 */
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.UserControlConvert.Forms;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using System.Security.Permissions;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        private void btnChooseDir_Click(object sender, EventArgs e)
        {
            // The picker is called on the stored output folder, and blank results are dropped. A
            // missing folder is created inside Do, on whatever thread the source emits, and
            // Take(1) ends the chain after the first folder. ObserveOn then moves only the
            // settings write onto this control's UI thread.
            CallbackService.AppSettingsGet<string>("ConvertOutputDir").GetFolderPath(Languages.Get("select_output_folder", false)).Where(dir => !string.IsNullOrWhiteSpace(dir)).Select(dir => new DirectoryInfo(dir)).Do(info =>
            {
                if (!info.Exists)
                {
                    info.Create();
                }
            }).Take(1).ObserveOn(new ControlSchedulerEx(this)).Subscribe(info =>
            {
                CallbackService.AppSettingsSet("ConvertOutputDir", info.FullName);
            });
        }

        private void textOutput_Leave(object sender, EventArgs e)
        {
            var box = sender as TextBox;
            if (box != null)
            {
                try
                {
                    // Any exception in this block leaves the setting unchanged, for example a
                    // blank path (the DirectoryInfo constructor throws), a failed permission
                    // demand or a failed create.
                    var target = new DirectoryInfo(box.Text);
                    new FileIOPermission(FileIOPermissionAccess.AllAccess, target.FullName).Demand();
                    var exists = target.Exists;
                    // Creating the folder checks that the path can really be made. The finally
                    // block deletes the folder again when it did not exist before, so typing a
                    // path does not leave a new empty folder behind.
                    try
                    {
                        target.Create();
                    }
                    finally
                    {
                        if (!exists)
                        {
                            target.Delete();
                        }
                    }
                    try
                    {
                        // This line is reached only if the create-and-delete check above did not
                        // throw.
                        CallbackService.AppSettingsSet("ConvertOutputDir", target.FullName);
                    }
                    catch
                    {
                    }
                }
                catch
                {
                }
            }
        }

        private void pnlOutputPath_Click(object sender, EventArgs e)
        {
            // A click anywhere on the path panel moves the caret into the text box, so the panel
            // acts like the text box.
            textOutput.Focus();
        }

        private void drpbtnProfile_TextChanged(object sender, EventArgs e)
        {
            // Merging needs at least two tasks, and the GIF profile never allows it. With three
            // tasks and the GIF profile, the box is disabled and also unchecked, so a merge picked
            // earlier is not carried over.
            var multiMerge = conversionTaskBindingSource.Count > 1 && !string.Equals("GIF", Singleton<ConversionParameters>.Instance.CurrentProfile.Name, StringComparison.OrdinalIgnoreCase);
            chkMerge.Enabled = multiMerge;
            if (multiMerge == false)
            {
                chkMerge.Checked = false;
            }
        }

        private void chkPlayerStart_CheckedChanging(object sender, HandledEventArgs e)
        {
            var chk = sender as ImageCheckBox;
            // This runs before the check state flips, so Checked == false means the player is
            // about to start.
            if (chk != null && chk.Checked == false)
            {
                var conversionTask = picPlayer.GetTask();
                var playingTask = picPlayer.GetPlayingTask();

                if (conversionTask == null && playingTask == null)
                {
                    // NULL状态：将选中项设置为inputfile
                    if (conversionTaskBindingSource.Position.IsClampNeq(-1, conversionTaskBindingSource.Count))
                    {
                        // The player gets the selected list item only when it holds neither a
                        // loaded task nor a playing task; otherwise its current content is kept.
                        picPlayer.SetTask((conversionTaskBindingSource.Current as ConversionTask), false);
                    }
                }
            }
        }

        private void btnShowFullscreen_Click(object sender, EventArgs e)
        {
            var task = picPlayer.GetPlayingTask();
            if (task == null)
            {
                // Nothing is playing, so fullscreen opens the grid's current item. If there is no
                // valid selection, nothing happens.
                if (conversionTaskBindingSource.Position.IsClampNeq(-1, conversionTaskBindingSource.Count))
                {
                    PlayTask(conversionTaskBindingSource.Current as ConversionTask, -1, true);
                }
            }
            else
            {
                // Something is playing, so the list entry whose input file matches the playing
                // task's in_file (case-insensitive) is chosen. Rows with a null Task or in_file
                // are skipped, and selectedTask is null when no row matches.
                var selectedTask = conversionTaskBindingSource.OfType<ConversionTask>().Where(conversionTask => conversionTask != null && conversionTask.Task != null && conversionTask.Task.in_file != null).FirstOrDefault(conversionTask => string.Equals(conversionTask.Task.in_file, task.in_file, StringComparison.OrdinalIgnoreCase));
                PlayTask(selectedTask, -1, true);
            }
        }

        private void btnSnapshot_Click(object sender, EventArgs e)
        {
            picPlayer.TakeSnapshot(CallbackService.AppSettingsGet<string>("ConvertSnapshotsDir"));
        }

        private void btnOpenSnapshot_Click(object sender, EventArgs e)
        {
            var info = new DirectoryInfo(CallbackService.AppSettingsGet<string>("ConvertSnapshotsDir"));
            // Picks the snapshot with the latest write time, so the folder opens with the newest
            // one selected. In an empty folder file is null.
            var file = info.GetFiles().OrderByDescending(item => item.LastWriteTime).Select(item => item.FullName).FirstOrDefault();
            info.FullName.OpenFolderAndSelectFiles(file);
        }

        private void tablePanelListArea_DragEnter(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                // The Link effect is set before calling the helper, so DragDropExt sees the effect
                // this control will accept.
                e.Effect = DragDropEffects.Link;
            }
            try
            {
                // Errors from the drag helper are swallowed so the drag itself goes on.
                DragDropExt.DragEnter(sender as Control, e.Data, new Point(e.X, e.Y), e.Effect);
            }
            catch
            {
            }
        }

        private void tablePanelListArea_DragLeave(object sender, EventArgs e)
        {
            try
            {
                DragDropExt.DragLeave();
            }
            catch
            {
            }
        }

        private void tablePanelListArea_DragOver(object sender, DragEventArgs e)
        {
            try
            {
                DragDropExt.DragOver(new Point(e.X, e.Y), e.Effect);
            }
            catch
            {
            }
        }

        private void tablePanelListArea_DragDrop(object sender, DragEventArgs e)
        {
            try
            {
                // The helper is notified first. The file paths below are still added even if that
                // call throws.
                e.Data.Drop(new Point(e.X, e.Y), e.Effect);
            }
            catch
            {
            }
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                var filePaths = e.Data.GetData(DataFormats.FileDrop) as string[];
                // A drop with no paths adds nothing.
                if (!filePaths.IsNullOrEmpty())
                {
                    AddFiles(filePaths);
                }
            }
        }

        #region menuConvertList

        private void menuConvertList_Opening(object sender, CancelEventArgs e)
        {
            var row = false;
            var menu = sender as ContextMenuStrip;
            if (menu != null)
            {
                var size = menu.GetPreferredSize(new Size(int.MaxValue, int.MaxValue));
                // Widens the menu by 16 pixels, scaled for the current DPI, over its preferred
                // width.
                menu.Size = new Size(size.Width + 16.GetScaledValue(DpiEx.ScaleXY.X), size.Height);
                // The menu's screen position is turned into grid coordinates to find the row under
                // the point where the menu opened. HitTest reports RowIndex -1 when that point is
                // not on a row.
                var srcPoint = dgvConversions.PointToClient(menu.Location);
                var info = dgvConversions.HitTest(srcPoint.X, srcPoint.Y);
                if (info.RowIndex.IsClampNeq(-1, conversionTaskBindingSource.Count))
                {
                    row = conversionTaskBindingSource[info.RowIndex] is ConversionTask;
                }
            }
            // Play, Edit and Remove need both a task row and an enabled grid. Add and Clear need
            // only an enabled grid. Open and Info below need only a task row, so they still work
            // while the grid is disabled.
            tsmiConvertPlay.Enabled = row && dgvConversions.Enabled;
            tsmiConvertEdit.Enabled = row && dgvConversions.Enabled;
            tsmiConvertAdd.Enabled = dgvConversions.Enabled;
            tsmiConvertRemove.Enabled = row && dgvConversions.Enabled;
            tsmiConvertClear.Enabled = dgvConversions.Enabled;
            tsmiConvertOpen.Enabled = row;
            tsmiConvertInfo.Enabled = row;
        }

        private void tsmiConvertPlay_Click(object sender, EventArgs e)
        {
            var menuitem = sender as ToolStripMenuItem;
            if (menuitem != null && dgvConversions.Enabled)
            {
                var menu = menuitem.Owner as ContextMenuStrip;
                if (menu != null)
                {
                    // The row is found again from the menu position instead of the grid selection,
                    // so the action hits the row that was right-clicked.
                    var srcPoint = dgvConversions.PointToClient(menu.Location);
                    var info = dgvConversions.HitTest(srcPoint.X, srcPoint.Y);
                    if (info.RowIndex.IsClampNeq(-1, conversionTaskBindingSource.Count))
                    {
                        var task = conversionTaskBindingSource[info.RowIndex] as ConversionTask;
                        if (task != null)
                        {
                            PlayTask(task, 1, true);
                        }
                    }
                }
            }
        }

        private void tsmiConvertEdit_Click(object sender, EventArgs e)
        {
            var menuitem = sender as ToolStripMenuItem;
            if (menuitem != null && dgvConversions.Enabled)
            {
                var menu = menuitem.Owner as ContextMenuStrip;
                if (menu != null)
                {
                    var srcPoint = dgvConversions.PointToClient(menu.Location);
                    var info = dgvConversions.HitTest(srcPoint.X, srcPoint.Y);
                    if (info.RowIndex.IsClampNeq(-1, conversionTaskBindingSource.Count))
                    {
                        var task = conversionTaskBindingSource[info.RowIndex] as ConversionTask;
                        if (task != null)
                        {
                            EditTask(task);
                        }
                    }
                }
            }
        }

        private void tsmiConvertAdd_Click(object sender, EventArgs e)
        {
            // Delegates to the toolbar button so adding from the menu runs the same handler.
            btnAddFile.PerformClick();
        }

        private void tsmiConvertRemove_Click(object sender, EventArgs e)
        {
            var menuitem = sender as ToolStripMenuItem;
            if (menuitem != null && dgvConversions.Enabled)
            {
                var menu = menuitem.Owner as ContextMenuStrip;
                if (menu != null)
                {
                    var srcPoint = dgvConversions.PointToClient(menu.Location);
                    var info = dgvConversions.HitTest(srcPoint.X, srcPoint.Y);
                    if (info.RowIndex.IsClampNeq(-1, conversionTaskBindingSource.Count))
                    {
                        var task = conversionTaskBindingSource[info.RowIndex] as ConversionTask;
                        if (task != null)
                        {
                            // A single-item array reuses the batch removal path.
                            RemoveTasks(new[] { task });
                        }
                    }
                }
            }
        }

        private void tsmiConvertClear_Click(object sender, EventArgs e)
        {
            // Delegates to the Clear button so clearing from the menu runs the same handler.
            btnClear.PerformClick();
        }

        private void tsmiConvertOpen_Click(object sender, EventArgs e)
        {
            var menuitem = sender as ToolStripMenuItem;
            if (menuitem != null)
            {
                var menu = menuitem.Owner as ContextMenuStrip;
                if (menu != null)
                {
                    var srcPoint = dgvConversions.PointToClient(menu.Location);
                    var info = dgvConversions.HitTest(srcPoint.X, srcPoint.Y);
                    if (info.RowIndex.IsClampNeq(-1, conversionTaskBindingSource.Count))
                    {
                        var task = conversionTaskBindingSource[info.RowIndex] as ConversionTask;
                        if (task != null)
                        {
                            task.FileInfo.FullName.OpenFolderAndSelectFiles();
                        }
                    }
                }
            }
        }

        private void tsmiConvertInfo_Click(object sender, EventArgs e)
        {
            var menuitem = sender as ToolStripMenuItem;
            if (menuitem != null)
            {
                var menu = menuitem.Owner as ContextMenuStrip;
                if (menu != null)
                {
                    var srcPoint = dgvConversions.PointToClient(menu.Location);
                    var info = dgvConversions.HitTest(srcPoint.X, srcPoint.Y);
                    if (info.RowIndex.IsClampNeq(-1, conversionTaskBindingSource.Count))
                    {
                        var task = conversionTaskBindingSource[info.RowIndex] as ConversionTask;
                        // The information window opens only for a source file that still exists on
                        // disk.
                        if (task != null && task.FileInfo.Exists)
                        {
                            var formParent = FindForm();
                            if (formParent != null)
                            {
                                var conversionInformation = new FormInformation()
                                {
                                    FilePath = task.FileInfo.FullName
                                };
                                // The handler is attached before Show, so closing the window
                                // always re-enables the parent. Disabling the parent makes the
                                // modeless window behave like a modal one.
                                conversionInformation.FormClosed += (o, args) =>
                                {
                                    formParent.Enabled = true;
                                };
                                formParent.Enabled = false;
                                conversionInformation.Show(formParent);
                            }
                        }
                    }
                }
            }
        }

        #endregion
    }
}
