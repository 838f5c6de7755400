/*
 * Backs the multi-screen picker with one ScreenSelect per display, each holding a thumbnail, a
 * localised name and a check state, plus a select-all flag kept in step with them. The unchecked
 * displays are saved as a semicolon-joined device list when AppSettings saves. That list is read
 * back on construction, so the first LoadSoure restores it; later LoadSoure calls keep each
 * display's current state by device name. DeviceSelectedList gives callers the checked device
 * names, and ShowTip shows a one-time hint popup.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using MvvmDialogs;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    public class MoreScreenSelectViewModel : ViewModelBase
    {
        private bool isSelectedAll = true;
        private bool isOpen;
        /// <summary>
        /// Defaults to 528; the constructor lowers it to 320 when ScreenDevices has at most three
        /// entries.
        /// </summary>
        private double viewHeight = 528;
        private ObservableCollection<ScreenSelect> screenSelectList;

        public bool IsSelectedAll
        {
            get
            {
                return this.isSelectedAll;
            }
            set
            {
                base.Set("IsSelectedAll", ref this.isSelectedAll, value);
            }
        }

        public bool IsOpen
        {
            get
            {
                return this.isOpen;
            }
            set
            {
                base.Set("IsOpen", ref this.isOpen, value);
            }
        }

        public double ViewHeight
        {
            get
            {
                return this.viewHeight;
            }
            set
            {
                base.Set("ViewHeight", ref this.viewHeight, value);
            }
        }

        public ObservableCollection<ScreenSelect> ScreenSelectList
        {
            get
            {
                return this.screenSelectList;
            }
            set
            {
                base.Set("ScreenSelectList", ref this.screenSelectList, value);
            }
        }

        public List<string> DeviceSelectedList
        {
            get
            {
                return (from o in this.ScreenSelectList.ToList<ScreenSelect>()
                        where o.IsSelected
                        select o).Select(o => o.ScreenDevice).ToList<string>();
            }
        }

        /// <summary>
        /// Parsed once in the constructor and consulted only on the first LoadSoure.
        /// </summary>
        private List<string> LastNotSeletedDeviceNames
        {
            get; set;
        }

        public ICommand ClickCommand
        {
            get;
            private set;
        }

        public ICommand SelectAllCommand
        {
            get;
            private set;
        }

        public MoreScreenSelectViewModel()
        {
            string notSelectedDeviceNames = AppSettings.NotSelectedDeviceNames;
            // For example, a saved value "A;B" gives ["A","B"], so those two devices start
            // unchecked and every other device starts checked.
            LastNotSeletedDeviceNames = notSelectedDeviceNames.Split(';').ToList<string>();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            AppSettings.BeforeSaving += BeforeSaving;

            this.ClickCommand = new RelayCommand<ScreenSelect>((ScreenSelect screen) => this.ClickCommandImpl(screen));
            this.SelectAllCommand = new RelayCommand(() => this.SelectAllCommandImpl());

            //设置选区框的高度
            if (UIRecOptions.Instance.ScreenDevices.Length <= 3)
                this.ViewHeight = 320;

            LoadSoure(true);
        }

        public void LoadSoure(bool isFirst = false)
        {
            // The previous items are copied before the collection is replaced, so their check
            // states can be carried over.
            List<ScreenSelect> screenSelectOldList = this.ScreenSelectList == null ? new List<ScreenSelect>() : ScreenSelectList.ToList().ToList<ScreenSelect>();
            this.ScreenSelectList = new ObservableCollection<ScreenSelect>();
            for (int index = 0; index < UIRecOptions.Instance.AllScreenDevices.Length; index++)
            {
                //单个屏幕信息
                var screen = new ScreenSelect()
                {
                    ScreenDevice = UIRecOptions.Instance.AllScreenDevices[index],
                    ScreenIndex = index + 1,
                    ScreenPicSource = this.GetScreenThumbnail(UIRecOptions.Instance.AllScreenDevices[index])
                };

                screen.SetScreenName();

                // Matching is by device name. A display missing from the old list starts
                // unchecked, except on the first load, where it is checked when its name is not in
                // the saved list.
                var oldScreen = screenSelectOldList.FirstOrDefault(item => item.ScreenDevice == screen.ScreenDevice);
                if (oldScreen != null)
                {
                    screen.IsSelected = oldScreen.IsSelected;
                }
                else if (isFirst)
                {
                    screen.IsSelected = !LastNotSeletedDeviceNames.Contains(screen.ScreenDevice);
                }

                this.ScreenSelectList.Add(screen);
            }
            // Select-all is on only when every screen is checked, so two of three checked gives
            // false; with no screens it is true.
            this.IsSelectedAll = (!this.ScreenSelectList.Any<ScreenSelect>(o => !o.IsSelected));
        }

        /// <summary>
        /// Passes through with the caller's member name filled in, so callers can omit the property
        /// name.
        /// </summary>
        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
        }

        /// <summary>
        /// 截取屏幕缩略图
        /// </summary>
        private ImageSource GetScreenThumbnail(string device)
        {
            // Copies the display's current contents at full size, then hands the bitmap to the
            // helper with 135.
            var screenBounds = Zenvitor.ScreenRecorderPro3.Helpers.ScreenHelper.GetScreenByDeviceName(device).Bounds;
            //创建一个和屏幕一样大小的图片
            Bitmap map = new Bitmap(screenBounds.Width, screenBounds.Height);
            //从一个继承自Image类的对象中创建Graphics对象
            Graphics g = Graphics.FromImage(map);
            //把屏幕图片拷贝到我们创建的空图片中
            g.CopyFromScreen(screenBounds.Left, screenBounds.Top, 0, 0, screenBounds.Size);
            //Image转ImageSource
            return ImageResFileHelper.BitmapToImageSource(map, 135);
        }

        private void OnLanguageChanged()
        {
            // Rebuilds each name so it follows the new language.
            this.ScreenSelectList.ToList<ScreenSelect>().ForEach(item => item.SetScreenName());
        }
        /// <summary>
        /// Runs on AppSettings.BeforeSaving and stores the unchecked devices, the inverse of the
        /// parse in the constructor.
        /// </summary>
        private void BeforeSaving()
        {
            var screenSelectLastList = this.ScreenSelectList.ToList<ScreenSelect>()
                .Where(o => !o.IsSelected).Select(o => o.ScreenDevice).ToList<string>();
            AppSettings.NotSelectedDeviceNames = string.Join(";", screenSelectLastList);
        }

        private void ClickCommandImpl(ScreenSelect screen)
        {
            if (screen == null)
            {
                // With no screen given, the flag is simply recomputed from the current states.
                this.IsSelectedAll = !this.ScreenSelectList.Any<ScreenSelect>(o => !o.IsSelected);
            }
            else
            {
                // The item's IsSelected is read as its state before this click takes effect, so
                // the new state is its negation. Example: with three screens and two checked,
                // clicking the third gives true and true, so select-all turns on.
                bool clickedWillBeSelected = !screen.IsSelected;
                bool othersAllSelected = !this.ScreenSelectList.Any<ScreenSelect>(o => !o.IsSelected && o.ScreenDevice != screen.ScreenDevice);
                this.IsSelectedAll = clickedWillBeSelected && othersAllSelected;
            }
        }

        private void SelectAllCommandImpl()
        {
            // Copies the already updated IsSelectedAll value onto every screen.
            this.ScreenSelectList.ToList().ForEach(item => item.IsSelected = IsSelectedAll);
        }

        public void ShowTip()
        {
            if (!AppSettings.FirstShowAllSelect)
            {
                return;
            }
                
            // The flag is cleared before the popup opens, so later calls return at once.
            AppSettings.FirstShowAllSelect = false;
            Task.Factory.StartNew(() =>
            {
                DateTime now = DateTime.Now;
                Application.Current.Dispatcher.Invoke(() =>
                {
                    // Closing first forces a change from false to true, so the popup reopens even
                    // if it was already open.
                    IsOpen = false;
                    IsOpen = true;
                });
                TimeSpan timeSpan;
                do
                {
                    // The background task waits about five seconds before closing the popup on the
                    // UI thread.
                    timeSpan = DateTime.Now - now;
                }
                while (timeSpan.TotalSeconds <= 5.0);
                Application.Current.Dispatcher.Invoke(delegate
                {
                    return IsOpen = false;
                });
            });
        }
    }
}
