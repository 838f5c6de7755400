/*
 * Connects a data grid of recordings and screenshots to the MainListViewModel found in
 * DataContext. Clicks, keys, cell edits and menu choices are passed on to the view model's
 * commands, and the view model gets callbacks that start a rename, select a row or focus the grid.
 * OnLoaded must run with that view model in place before any callback works. Selection, language
 * and file-status changes all end in UpdateRecOperable, which sets each menu item's enabled state
 * from the first selected item and the size of the selection. Many actions send usage counts
 * through BehaviorStatistics or WpsBehavior before running their command.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class MainListView
    {
        /// <summary>
        /// Read again on every access, so it follows DataContext changes; it is null whenever
        /// DataContext is not a MainListViewModel, and OnLoaded then wires nothing.
        /// </summary>
        private MainListViewModel MainListVM => DataContext as MainListViewModel;

        private log4net.ILog log = log4net.LogManager.GetLogger(typeof(MainListView));

        /// <summary>
        /// 文件名一列的索引
        /// </summary>
        private readonly int recFileNameColumn = 1;

        /// <summary>
        /// The screenshot handler goes through Dispatcher.Invoke, so the grid is only touched on
        /// the UI thread whichever thread raises ScreenshotFileSaved.
        /// </summary>
        public MainListView()
        {
            InitializeComponent();
            ScreenshotModel.ScreenshotFileSaved += OnScreenshotFileSaved;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Without a view model nothing is wired; a later Loaded with a view model in place
            // still does all the wiring.
            if (MainListVM == null) return;

            // The view model's calls back into the list (rename, select, focus). Loaded comes
            // again each time the list is shown, so the events are taken off before being added.
            MainListVM.RenameFileCallback = OnRenameFileCallback;
            // These delegates are plain assignments, so repeated loads replace them instead of
            // stacking; only the events need the remove-then-add pair below.
            MainListVM.ListIndex = OnSetListIndex;
            MainListVM.CheckItems = OnCheckItems;
            MainListVM.FocusDataGird -= MainListVM_FocusDataGird;
            MainListVM.FocusDataGird += MainListVM_FocusDataGird;
            Localization.Localization.LanguageChanged -= OnLanguageChanged;
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            // Runs once straight away so the select-all header and menu states match the current
            // language and selection before any change event arrives.
            OnLanguageChanged();
        }

        /// <summary>
        /// An upload destination (the menu item's Tag, e.g. "YouTube") for the selected file.
        /// </summary>
        private void miUpload_Click(object sender, RoutedEventArgs e)
        {
            // A Tag that is not a string passes null as the destination; a sender that is not a
            // FrameworkElement does nothing.
            var item = sender as FrameworkElement;
            if (item != null && MainListVM != null)
            {
                popRecUpload.IsOpen = false;
                // The command receives the grid's live SelectedItems list and the destination
                // packed in a Tuple<IList,string>, the same shape btnShowMoreUpload_Click sends
                // with "ShowMore".
                MainListVM.UploadRecFileCommand.Execute(new Tuple<IList, string>(this.recDataGrid.SelectedItems, item.Tag as string));
            }
        }

        private void OnLanguageChanged()
        {
            // When every data row is selected the header reads DeselectAll, which matches
            // RecSelectAll_Click unselecting everything in that case.
            this.recSelectAll.Header = this.recDataGrid.IsSelectedAllDataItems ? Localization.Localization.Get("DeselectAll") : Localization.Localization.Get("SelectAll");
            // UpdateRecOperable also sets miRecView's header through Localization, so it must
            // rerun when the language changes.
            UpdateRecOperable();
        }

        private void MainListVM_FocusDataGird()
        {
            this.recDataGrid.Focus();
        }

        /// <summary>
        /// Finds the first row whose FullPath equals the saved path exactly, using ordinal
        /// comparison so paths differing only in case don't match. It marks that row as a
        /// screenshot and refreshes its image. It puts the resolution in Duration (a 1920 by 1080
        /// image gives "1920*1080") and selects the row. With no match nothing changes.
        /// </summary>
        private void OnScreenshotFileSaved(string filePath)
        {
            this.Dispatcher.Invoke(() =>
            {
                for (int i = 0; i < this.recDataGrid.Items.Count; i++)
                {
                    RecordAVFile file = this.recDataGrid.Items[i] as RecordAVFile;
                    if (file != null && file.FullPath == filePath)
                    {
                        file.FileProperties = enumFilePropertity.ScreenShotFiles;
                        file.SetScreenshotSource();

                        // 设置文件详情显示截图文件的分辨率
                        using (System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(filePath))
                        {
                            // Opening the Bitmap from the path holds the file until it is
                            // disposed; the using block releases it once width and height are
                            // read.
                            file.Duration = bmp.Width.ToString() + "*" + bmp.Height.ToString();
                        }
                        // Selecting the row raises SelectionChanged if the index changes, which
                        // reruns UpdateRecOperable now that the file counts as a screenshot.
                        this.recDataGrid.SelectedIndex = i;
                        break;
                    }
                }
            });
        }

        /// <summary>
        /// The grid takes focus first so key handling such as F2 in recDataGrid_PreviewKeyDown
        /// works after a double-click; the view model then opens the row's bound item.
        /// </summary>
        private void RecDataGridRow_LeftMouseDoubleClickEx(DataGridEx sender, DataGridRow row)
        {
            this.recDataGrid.Focus();
            MainListVM?.ViewRecFile(row.DataContext);
        }

        private void RecDataGrid_DelectAction(DataGridEx obj)
        {
            // Acts on the whole selection, like the batch delete button.
            MainListVM.DeleteRecFileCommand.Execute(this.recDataGrid.SelectedItems);
        }

        private void OnCellEditChange(string param)
        {
            // Only this parameter value ends the name edit. A commit that reaches
            // RecDataGrid_CellEditEnding with action Commit is what performs the rename.
            if (param == "MainListFileTitle")
            {
                this.recDataGrid.CommitEdit(recFileNameColumn);
            }
        }

        /// <summary>
        /// Batch delete needs at least two selected items of any kind. Merge needs at least two
        /// selected items that are RealTimeFiles and not audio. For example, two recordings plus a
        /// screenshot enable both buttons, while one recording plus a screenshot enables delete
        /// only.
        /// </summary>
        private void OnSelectItemsChanged()
        {
            if (this.recDataGrid.SelectedItems != null && this.recDataGrid.SelectedItems.Count >= 2)
            {
                this.btnDeleteAll.IsEnabled = true;
                int realRecordCount = 0;                
                foreach (object item in this.recDataGrid.SelectedItems)
                {
                    if (item != null && item is RecordAVFile && (item as RecordAVFile).FileProperties == enumFilePropertity.RealTimeFiles && !((RecordAVFile)item).IsAudio)// 只有录制文件才能合并
                    {
                        realRecordCount++;
                    }
                    // Counting stops at two, since only "more than one" matters.
                    if (realRecordCount > 1)
                    {
                        break;
                    }
                }
                //先检测是否选中两个及两个以上
                if (realRecordCount > 1)
                {
                    this.btnMergeVideo.IsEnabled = true;
                }
                else
                {
                    this.btnMergeVideo.IsEnabled = false;
                }
            }
            else
            {
                // Reached when SelectedItems is null or holds fewer than two items.
                btnDeleteAll.IsEnabled = false;
                btnMergeVideo.IsEnabled = false;
            }
        }

        private void OnCheckItems(List<string> list)
        {
            // Only the first title in the list is looked up. Index i is used both in the static
            // FileList and in the grid's Items, so both must list files in the same order.
            for (int i = 0; i < RecordAVFileList.FileList.Count; i++)
            {
                if (RecordAVFileList.FileList[i].FileTitle == list[0])
                {
                    this.recDataGrid.SelectedIndex = i;
                    this.recDataGrid.ScrollIntoView(this.recDataGrid.Items[i]);
                    break;
                }
            }
        }

        private void RecDataGridRow_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            //选择文件后，提出右键菜单
            DataGridRow row = sender as DataGridRow;
            // Right-clicking an unselected row replaces the selection with that row.
            // Right-clicking a row already inside a multi-selection keeps the selection, so the
            // menu acts on all of it.
            if (row != null && !row.IsSelected)
            {
                this.recDataGrid.SelectedIndex = row.GetIndex();
            }

            //WPS录屏，如果是gif文件，隐藏编辑菜单 2017/7/3
            if (App.IsWPS && row != null && row.DataContext != null)
            {
                // miRecEdit's visibility is only updated when App.IsWPS is true; otherwise it
                // keeps its current value.
                RecordAVFile file = row.DataContext as RecordAVFile;
                // The check is a substring test on ".gif", not an extension comparison. Any other
                // row shows the edit item again.
                if (file != null && file.FileProperties == enumFilePropertity.RealTimeFiles && file.FileName.Contains(".gif"))
                {
                    miRecEdit.Visibility = Visibility.Collapsed;
                }
                else
                {
                    miRecEdit.Visibility = Visibility.Visible;
                }
            }
        }

        private void RecDataGrid_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            // Renames only when the edit ends on the column whose display index is
            // recFileNameColumn (1) and the action is Commit; a cancelled edit leaves the name
            // alone.
            if (e.Column.DisplayIndex == recFileNameColumn && e.EditAction == DataGridEditAction.Commit)
            {
                // The new text is null if the editing element is not a TextBox; RenameRecordAVFile
                // receives it as is.
                this.MainListVM?.RenameRecordAVFile(e.Row.DataContext, (e.EditingElement as TextBox)?.Text);
            }
        }

        private void RecDataGrid_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.recDataGrid.Focus();
        }

        private void recDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Menu states and the select-all header are recomputed on every selection change,
            // including changes made from code such as SelectedIndex assignments.
            UpdateRecOperable();
            this.recSelectAll.Header = this.recDataGrid.IsSelectedAllDataItems ? Localization.Localization.Get("DeselectAll") : Localization.Localization.Get("SelectAll");
        }

        private void recDataGrid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F2)
            {
                // F2 starts a rename only when exactly one item is selected. The key is not marked
                // handled, so the grid still receives it.
                if (this.recDataGrid.IsSingleItemSelected)
                {
                    MainListVM.BeginRecEditNameCommand.Execute(this.recDataGrid.SelectedItems);
                }
            }
        }

        /// <summary>
        /// Attached in recDataGrid_ItemsAdded to files that are not yet operable, or are
        /// screenshots. It detaches on the first change where CanOperate is true, or on any change
        /// once the file is a screenshot. So it selects the file's row and refreshes the menus at
        /// most once per subscription.
        /// </summary>
        private void OnRecordAVFilePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            RecordAVFile file = (sender as RecordAVFile);
            if (file != null)
            {
                if ((e.PropertyName == "CanOperate" && file.CanOperate) || (file.FileProperties == enumFilePropertity.ScreenShotFiles))
                {
                    //转码完成/截图保存成功解除注册
                    file.PropertyChanged -= OnRecordAVFilePropertyChanged;

                    // Grid access is marshalled to the UI thread, since PropertyChanged is raised
                    // on whichever thread changed the file.
                    this.Dispatcher.Invoke(() =>
                    {
                        for (int i = 0; i < this.recDataGrid.Items.Count; i++)
                        {
                            if ((this.recDataGrid.Items[i] as RecordAVFile).FullPath == file.FullPath)
                            {
                                this.recDataGrid.SelectedIndex = i;
                                break;
                            }
                        }
                        // Runs even when no row matched, so the menus still reflect the file
                        // becoming operable.
                        UpdateRecOperable();
                    });
                }
            }
        }

        private void RecSelectAll_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(Models.RecordManager.EmptySecession, "clicks_of_select_all_mainlist", 1);

            // Same two-entry pattern as the context menu items: one click event on
            // "rightclick_menu", then the item that was chosen.
            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
            {
                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "select_all")
            });

            // Toggles by the same IsSelectedAllDataItems test that sets the header text.
            if (this.recDataGrid.IsSelectedAllDataItems)
            {
                this.recDataGrid.UnselectAll();
            }
            else
            {
                this.recDataGrid.SelectAll();
            }
        }

        private void recDataGrid_ItemsAdded(IList newItems)
        {
            // Only single-item additions are handled; adding several items at once neither scrolls
            // nor watches their progress.
            if (newItems.Count == 1 && newItems[0] is RecordAVFile)
            {
                RecordAVFile file = (newItems[0] as RecordAVFile);
                // A file that cannot be operated yet, or is a screenshot, is watched until ready
                // so its row is selected then.
                if (!file.CanOperate || file.FileProperties == enumFilePropertity.ScreenShotFiles)
                {
                    file.PropertyChanged += OnRecordAVFilePropertyChanged;
                }
                this.recDataGrid.ScrollIntoView(newItems[0]);
            }
        }

        private void btnShowMoreUpload_Click(object sender, RoutedEventArgs e)
        {
            var btn = sender as Button;
            if (btn != null)
            {
                // The one-element array holds only the button's own row, so the upload acts on
                // that row whatever the grid selection is.
                var data = new Tuple<IList, string>(new RecordAVFile[] { btn.DataContext as RecordAVFile }, "ShowMore");
                MainListVM.UploadRecFileCommand.Execute(data);
            }
        }

        private void btnShowMoreManager_Click(object sender, RoutedEventArgs e)
        {
            var btn = sender as Button;
            if (btn != null)
            {
                MainListVM.ManageShowMoreCommand.Execute(btn.DataContext as RecordAVFile);
            }
        }

        private void popRecUpload_Closed(object sender, EventArgs e)
        {
            // Clears pressButton's IsClick whenever popRecUpload closes, including the close in
            // miUpload_Click.
            pressButton.IsClick = false;
        }

        /// <summary>
        /// Dispatches on the sender's Name; nameof cases and string literals both compare that name
        /// string. Context menu cases (mi prefix) only report usage here. Row buttons (btn prefix)
        /// act on their own row's DataContext rather than on the grid selection.
        /// </summary>
        private void btnButton_Click(object sender, RoutedEventArgs e)
        {
            var btn = sender as Control;
            if (btn != null)
            {
                switch (btn.Name)
                {
                    case nameof(miRecView):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "preview")
                        });
                        break;
                    case nameof(miRecCompress):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "compress")
                        });
                        break;
                    case nameof(miRecEdit):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "edit")
                        });
                        break;
                    case nameof(miRecDelete):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "delete")
                        });
                        break;
                    case nameof(miOpenRecFolder):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "open")
                        });
                        break;
                    case nameof(miRecRename):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "rightclick_menu"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.rightclick_menu, "rename")
                        });
                        break;
                    case "btnRecView":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "preview")
                        });
                        // The view command takes a Tuple with "preview", while compress, edit,
                        // delete and open receive a bare RecordAVFile array.
                        var listView = new Tuple<IList, string>(new RecordAVFile[] { btn.DataContext as RecordAVFile }, "preview");
                        MainListVM.ViewRecFileCommand.Execute(listView);
                        break;
                    case "btnScreenProView":
                        // Same preview as btnRecView but with no usage report.
                        var listView2 = new Tuple<IList, string>(new RecordAVFile[] { btn.DataContext as RecordAVFile }, "preview");
                        MainListVM.ViewRecFileCommand.Execute(listView2);
                        break;
                    case "btnRecCompress":
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "compress")
                        });
                        var listComp = new RecordAVFile[] { btn.DataContext as RecordAVFile };
                        MainListVM.CompressRecFileCommand.Execute(listComp);
                        break;
                    case nameof(btnRecEdit):
                        WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                        {
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                            new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "edit")
                        });
                        var listEdit = new RecordAVFile[] { btn.DataContext as RecordAVFile };
                        MainListVM.EditRecFileCommand.Execute(listEdit);
                        break;
                    case "btnRecUpload":
                        // Only counted here; the upload itself is not started in this case.
                        BehaviorStatistics.AddNewCount(Models.RecordManager.EmptySecession, "clicks_of_upload_mainlist", 1);
                        break;
                    case "btnRecDelete":
                        // Usage is reported only for RealTimeFiles rows, but the delete command
                        // runs for any row kind.
                        if ((btn.DataContext as RecordAVFile).FileProperties == enumFilePropertity.RealTimeFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                            {
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "delete")
                            });
                        }
                        var listDelete = new RecordAVFile[] { btn.DataContext as RecordAVFile };
                        MainListVM.DeleteRecFileCommand.Execute(listDelete);
                        break;
                    case "btnRecOpenFolder":
                        // As with delete, only RealTimeFiles rows are reported, while the folder
                        // command runs for every row.
                        if ((btn.DataContext as RecordAVFile).FileProperties == enumFilePropertity.RealTimeFiles)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(new List<WpsSendData>
                            {
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.click, "bottom_bar"),
                                new WpsSendData(WPSSendEvent.apowerrec_filelist, WpsSendKey.bottom_bar, "open")
                            });
                        }
                        var listOpen = new RecordAVFile[] { btn.DataContext as RecordAVFile };
                        MainListVM.OpenRecFolderCommand.Execute(listOpen);
                        break;
                    // Any other name is ignored.
                    default:
                        break;
                }
            }
        }

        private void MergeVideo_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(Models.RecordManager.EmptySecession, "clicks_of_merge_mainlist", 1);
            // The whole selection goes to the command. OnSelectItemsChanged only enables the
            // button when at least two non-audio recordings are selected, but any screenshots or
            // audio files in the selection are passed along too.
            MainListVM.MergeVideoCommand.Execute(this.recDataGrid.SelectedItems);
        }

        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            BehaviorStatistics.AddNewCount(Models.RecordManager.EmptySecession, "clicks_of_batch_delete_mainlist", 1);
            // Batch delete passes every selected item, whatever its kind.
            MainListVM.DeleteRecFileCommand.Execute(this.recDataGrid.SelectedItems);
        }

        private void OnSetListIndex()
        {
            // Selects the first row whenever the view model asks for it.
            this.recDataGrid.SelectedIndex = 0;
        }

        private void OnRenameFileCallback()
        {
            // Starts editing the name column. The new name is applied later in
            // RecDataGrid_CellEditEnding when the edit is committed.
            this.recDataGrid.BeginEdit(recFileNameColumn);
        }

        private void UpdateRecOperable()
        {
            // Only SelectedItems[0] decides which case applies, so a mixed selection is judged by
            // that one item. It is null when nothing is selected or the first item is not a
            // RecordAVFile.
            RecordAVFile selectedFile = recDataGrid.SelectedItems.Count > 0 ? recDataGrid.SelectedItems[0] as RecordAVFile : null;
            bool canView = false, canEdit = false, canUpload = false;
            bool canUploadMax = false, canDelete = false, canCompress = false;
            bool hasEnabled = false;

            // Reset to "Play" each time; only the screenshot case changes it to "View".
            miRecView.Header = Localization.Localization.Get("Play");
            if (selectedFile == null)//切换录制时
            {
                // With no usable first item, only delete can be enabled, and only if something is
                // selected.
                hasEnabled = recDataGrid.SelectedItems.Count > 0;
            }
            else if (selectedFile != null && selectedFile.FileProperties == enumFilePropertity.RealTimeFiles)
            {
                // For a recording, each single-item action needs exactly one selected item that
                // CanOperate. With two recordings selected, only the delete item can be enabled.
                canView = recDataGrid.IsSingleItemSelected && selectedFile.CanOperate;
                canCompress = recDataGrid.IsSingleItemSelected && selectedFile.CanOperate;
                canEdit = recDataGrid.IsSingleItemSelected && selectedFile.CanOperate;
                canUpload = recDataGrid.IsSingleVideoItemSelected && selectedFile.CanOperate;
                // Compared with "ts" exactly (no dot, case-sensitive). An operable single "mp4"
                // recording enables upload and the show-more items; a "ts" one enables upload but
                // not show-more.
                canUploadMax = canUpload && selectedFile.FileExt != "ts";
                canDelete = recDataGrid.IsSingleItemSelected && selectedFile.CanOperate;
                hasEnabled = recDataGrid.SelectedItems.Count > 0;
                if (hasEnabled)
                {
                    // Delete stays enabled only while every selected recording CanOperate.
                    // Screenshots and other items in the selection don't affect it.
                    foreach (object file in recDataGrid.SelectedItems)
                    {
                        RecordAVFile trueFile = file as RecordAVFile;
                        if (trueFile != null && trueFile.FileProperties == enumFilePropertity.RealTimeFiles)
                        {
                            hasEnabled &= trueFile.CanOperate;
                            if (!hasEnabled)
                            {
                                break;
                            }
                        }
                    }
                }
            }
            else if (selectedFile != null && selectedFile.FileProperties == enumFilePropertity.ScreenShotFiles)
            {
                // Screenshots allow only view and delete, each for a single selection; compress,
                // edit and upload stay false.
                canView = recDataGrid.IsSingleItemSelected;
                canDelete = recDataGrid.IsSingleItemSelected;
                hasEnabled = recDataGrid.SelectedItems.Count > 0;
                miRecView.Header = Localization.Localization.Get("View");

                // A multi-selection led by a screenshot switches the header back to "Play" as soon
                // as it contains any recording.
                if (recDataGrid.SelectedItems.Count > 1)
                {
                    foreach (object file in recDataGrid.SelectedItems)
                    {
                        RecordAVFile trueFile = file as RecordAVFile;
                        if (trueFile != null && trueFile.FileProperties == enumFilePropertity.RealTimeFiles)
                        {
                            miRecView.Header = Localization.Localization.Get("Play");
                            break;
                        }
                    }
                }
            }

            // The flags map onto items as written. miRecUpload follows canEdit, miRecRename
            // follows canDelete, miRecDelete follows hasEnabled, and both edit items follow
            // canCompress. All of these except miRecDelete come down to one operable item being
            // selected.
            miRecView.IsEnabled = canView;
            miRecCompress.IsEnabled = canCompress;
            miRecUpload.IsEnabled = canEdit;
            miRecRename.IsEnabled = canDelete;
            miRecDelete.IsEnabled = hasEnabled;
            miRecEdit.IsEnabled = canCompress;//Same with compress
            miAdvancedRecEdit.IsEnabled = canCompress;
            // Each upload item exists in two copies, and both copies are set from the same flag:
            // canUploadMax for show-more, canUpload for the per-site items.
            miShowMore.IsEnabled = miShowMore2.IsEnabled = canUploadMax;
            miYouTube.IsEnabled = miVimeo.IsEnabled = miYOUKU.IsEnabled = miiQIYI.IsEnabled = canUpload;
            miYouTube2.IsEnabled = miVimeo2.IsEnabled = miYOUKU2.IsEnabled = miiQIYI2.IsEnabled = canUpload;
        }
    }
}
