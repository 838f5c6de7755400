/*
 * Holds the display state of one selectable function entry (name, icons, selection, order) and
 * performs media import for it. GetVideoItems sets IsImporting and starts StartSingeProgress's
 * looping progress. On a worker thread it then checks each path with CheckSourceCanImport and
 * builds a VideoItem or AudioItem on the dispatcher thread while updating a count text.
 * IsImporting is shared state: it keeps the progress loop alive. Clearing it during an import
 * skips the remaining paths and makes the method return an empty list. The progress loop stops
 * when SingleCancel is set or IsImporting becomes false, and then resets both on the UI thread.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class OperateFunction : ViewModelBase
    {
        private string id;
        public string Id
        {
            get
            {
                return id;
            }
            set
            {
                Set(() => this.Id, ref id, value);
            }
        }

        private bool isHome;
        public bool IsHome
        {
            get
            {
                return isHome;
            }
            set
            {
                Set(() => this.IsHome, ref isHome, value);
            }
        }

        private string name;
        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                Set(() => this.Name, ref name, value);
            }
        }

        private bool isShowIcon;
        public bool IsShowIcon
        {
            get
            {
                return isShowIcon;
            }
            set
            {
                Set(() => this.IsShowIcon, ref isShowIcon, value);
            }
        }

        private bool isSelected;
        public bool IsSelected
        {
            get
            {
                return isSelected;
            }
            set
            {
                Set(() => this.IsSelected, ref isSelected, value);
            }
        }

        private ImageSource icon;
        public ImageSource Icon
        {
            get
            {
                return icon;
            }
            set
            {
                Set(() => this.Icon, ref icon, value);
            }
        }

        private double iconHeight = 20;
        public double IconHeight
        {
            get
            {
                return iconHeight;
            }
            set
            {
                Set(() => this.IconHeight, ref iconHeight, value);
            }
        }

        private ImageSource iconHover;
        public ImageSource IconHover
        {
            get
            {
                return iconHover;
            }
            set
            {
                Set(() => this.IconHover, ref iconHover, value);
            }
        }

        private ImageSource iconDown;
        public ImageSource IconDown
        {
            get
            {
                return iconDown;
            }
            set
            {
                Set(() => this.IconDown, ref iconDown, value);
            }
        }

        private bool isImporting = false;
        public bool IsImporting
        {
            get
            {
                return isImporting;
            }
            set
            {
                Set(() => this.IsImporting, ref isImporting, value);
            }
        }

        private string importText;
        public string ImportText
        {
            get
            {
                return importText;
            }
            set
            {
                Set(() => this.ImportText, ref importText, value);
            }
        }

        /// <summary>
        /// Cycles through 1 to 100 while an import runs, and is 0 when idle.
        /// </summary>
        private int singleProgress = 0;
        public int SingleProgress
        {
            get
            {
                return singleProgress;
            }
            set
            {
                Set(() => this.SingleProgress, ref singleProgress, value);
            }
        }

        /// <summary>
        /// Stop flag read by the background loop in StartSingeProgress.
        /// </summary>
        private bool singleCancel = false;
        public bool SingleCancel
        {
            get
            {
                return singleCancel;
            }
            set
            {
                Set(() => this.SingleCancel, ref singleCancel, value);
            }
        }

        private int orderIndex = 0;
        public int OrderIndex
        {
            get
            {
                return orderIndex;
            }
            set
            {
                Set(() => this.OrderIndex, ref orderIndex, value);
            }
        }

        private ImageSource cover;
        public ImageSource Cover
        {
            get
            {
                return this.cover;
            }
            set
            {
                Set(() => this.Cover, ref cover, value);
            }
        }

        public ImageSource LogoIcon { get; set; }

        public OperateFunction()
        {

        }

        /// <summary>
        /// On the thread pool, every 10 ms the loop adds 1 on the dispatcher, first wrapping 100
        /// back to 0. Example: at 100 the next tick gives 0 and then 1, so one cycle takes about
        /// one second plus dispatch time.
        /// </summary>
        public void StartSingeProgress()
        {
            SingleCancel = false;
            SingleProgress = 0;

            Task.Run(() =>
            {
                // IsImporting is part of the condition, so calling this while no import is flagged
                // ends the loop immediately.
                while (!SingleCancel && IsImporting)
                {
                    System.Threading.Thread.Sleep(10);
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        if (SingleProgress == 100)
                        {
                            SingleProgress = 0;
                        }
                        SingleProgress += 1;
                    });
                }

                // The loop's exit also clears IsImporting, so stopping through SingleCancel ends
                // the import state as well.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    IsImporting = false;
                    SingleProgress = 0;
                });
            });
        }

        /// <summary>
        /// The loop notices the flag on its next iteration, about 10 ms later.
        /// </summary>
        public void StopSingeProgress()
        {
            SingleCancel = true;
            SingleProgress = 0;
        }

        /// <summary>
        /// convertTask is always assigned, even when the method returns false. A negative
        /// CheckInputMedia result rejects the path; otherwise the task's in_file must exist on
        /// disk.
        /// </summary>
        public static bool CheckSourceCanImport(string fullPath, out ConvertTask convertTask)
        {
            convertTask = new ConvertTask(fullPath);
            if (ConvertTask.CheckInputMedia(convertTask) < 0)
            {
                return false;
            }
            return System.IO.File.Exists(convertTask.in_file);
        }

        public async Task<List<TrackItem>> GetVideoItems(List<string> inPaths)
        {
            IsImporting = true;
            StartSingeProgress();
            int count = 0;
            // Example: three paths show "（0/3）" at the start.
            ImportText = $"（{count}/{inPaths.Count}）";
            var videoItems = new List<TrackItem>();
            // Paths are handled one after another in a single background task. Each item is
            // created through a synchronous Dispatcher.Invoke, so videoItems and count change only
            // on the UI thread.
            await Task.Run(() =>
            {
                inPaths.ForEach(inPath =>
                {

                    ConvertTask convertTask;
                    bool canImport = CheckSourceCanImport(inPath, out convertTask);
                    Console.WriteLine("canImport:" + canImport);
                    // Paths that fail the check are skipped without incrementing count. Example:
                    // three paths with one bad file end at "（2/3）". Once IsImporting is cleared,
                    // all later paths are skipped.
                    if (canImport && IsImporting)
                    {
                        Console.WriteLine("开始导入");
                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            DescriptionVideo desc = new DescriptionVideo(convertTask.in_file);
                            TrackItem item = null;
                            // Anything other than MediaType.Video becomes an AudioItem.
                            if (desc.MediaType == MediaType.Video)
                            {
                                item = new VideoItem(desc);
                            }
                            else
                            {
                                item = new AudioItem(desc);
                            }

                            videoItems.Add(item);
                            count++;
                            ImportText = $"（{count}/{inPaths.Count}）";
                        });
                    }
                });
            });

            // A cancelled import discards even the items already created.
            if (!IsImporting)
            {
                Console.WriteLine("清除");
                videoItems.Clear();
            }

            // Clearing IsImporting also ends the progress loop at its next check.
            IsImporting = false;
            ImportText = "";

            return videoItems;
        }

    }
}
