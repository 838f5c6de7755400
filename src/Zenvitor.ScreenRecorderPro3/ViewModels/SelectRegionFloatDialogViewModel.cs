/*
 * Backs the small floating dialog that shows the recording region's size and offers full-screen,
 * fixed-size, drag-to-select and typed-size choices. Width and height are forced even and clamped.
 * An edit to either one re-centres UIRecOptions.SelectedRegion on its old centre inside the
 * combined screen bounds. A change to the options region flows back into the two sizes and, when
 * the size changed, into the dialog's position and label. The constructor subscribes to option,
 * recording and selection events. RegisterMethod must also be called once the frame's view model
 * exists, so that the dialog follows the frame's visibility, and both places here that show the
 * dialog require Custom or FixedSize mode.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Properties;
using System.Drawing;


namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class SelectRegionFloatDialogViewModel : ViewModelBase
    {
        public bool IsShow;
        ILog log = LogManager.GetLogger(typeof(ScreenRecControlViewModel));

        /// <summary>
        /// Region as of the last UpdateWindowLocation. Only a size change against it moves the
        /// dialog, so moving the region alone leaves the dialog and its label where they were.
        /// </summary>
        Rectangle oldRegion;

        private int regionWidth;

        private int regionHeight;

        private double windowLeft;

        private double windowTop;

        private string btnRegionContent = "";

        public UIRecOptions UIRecOptions { get { return UIRecOptions.Instance; } }

        /// <summary>
        /// 录制区域宽度
        /// (ToDevice = true)
        /// </summary>
        public int RegionWidth
        {
            get
            {
                return this.regionWidth;
            }
            set
            {
                // The value is evened and clamped before Set. Set raises PropertyChanged only when
                // the result differs, and that event drives OnRegionWidthChanged; for example,
                // 1281 becomes 1280 first.
                Set(ref this.regionWidth, CheckWidthHeightValue(value,UIRecOptions.MaxRegionWidth,UIRecOptions.MinRegionWidth));
            }
        }

        /// <summary>
        /// 录制区域高度
        /// (ToDevice = true)
        /// </summary>
        public int RegionHeight
        {
            get
            {
                return this.regionHeight;
            }
            set
            {
                // Same rule as the width: the value is evened, clamped to the height limits, and
                // OnRegionHeightChanged runs on a real change.
                Set(ref this.regionHeight, CheckWidthHeightValue(value,UIRecOptions.MaxRegionHeight,UIRecOptions.MinRegionHeight));
            }
        }

        public double WindowLeft
        {
            get
            {
                return windowLeft;
            }
            set
            {
                Set(ref this.windowLeft, value);
            }
        }

        public double WindowTop
        {
            get
            {
                return windowTop;
            }
            set
            {
                Set(ref this.windowTop, value);
            }
        }

        public string BtnRegionContent
        {
            get
            {
                return btnRegionContent;
            }
            set
            {
                Set(ref btnRegionContent, value);
            }
        }    

        public SizeInfo[] FixedRegionSizes
        {
            get
            {
                // Recomputed on each read. It walks KnowSizes in order and keeps the first six
                // entries that fit inside the combined screen bounds in both dimensions.
                var screenSize = ScreenHelper.GetAllScreenBounds().Size;
                var result = new List<SizeInfo>();
                foreach (var item in SizeInfo.KnowSizes)
                {
                    if (item.Size.Width <= screenSize.Width && item.Size.Height <= screenSize.Height)
                    {
                        result.Add(item);
                        if (result.Count >= 6)
                        {
                            break;
                        }
                    }
                }
                return result.ToArray();
            }
        }

        public ICommand SetFullscreenCommand
        {
            get;
            private set;
        }

        public ICommand SetFixedSizeCommand
        {
            get;
            private set;
        }
        public ICommand SelectRegionCommand
        {
            get;
            private set;
        }
        public ICommand CustomRegionCommand
        {
            get;
            private set;
        }

        public SelectRegionFloatDialogViewModel()
        {
            // The commands take their argument as object: a screen name string for full screen,
            // and a SizeInfo or size text for fixed size.
            this.SetFullscreenCommand = new RelayCommand<Object>(
                       (param) => { SetFullscreenCommandImp(param); });
            this.SetFixedSizeCommand = new RelayCommand<Object>(
                    (param) => { SetFixedSizeCommandImp(param); });
            this.SelectRegionCommand = new RelayCommand(SelectRegionCommandImp);
            this.CustomRegionCommand = new RelayCommand(CustomRegionCommandImp);
            // This object's own PropertyChanged routes width and height edits to the methods that
            // rewrite the options region.
            this.PropertyChanged += OnPropertyChanged;
            UIRecOptions.Instance.PropertyChanged += OnUIRecOptionsChanged;
            UIRecOptions.Instance.BeginSelectRegion += OnBeginSelectRegion;
            RecordManager.IsStartingChanged += OnIsStartingChanged;
            RecordManager.RecordingTypeChanged += OnRecordingTypeChange;
        }


        /// <summary>
        /// Called by the frame's view model on its first show; it ties this dialog's visibility to
        /// the frame's VisibleChanged.
        /// </summary>
        public void RegisterMethod()
        {
            var regionViewModel = ViewModelLocator.Instance.Main.RecRegin;
            regionViewModel.VisibleChanged += OnVisibleChanged;
        }

        void SetFullscreenCommandImp(object param)
        {
            // A non-string argument falls back to the currently selected screen.
            var screenName = param as string ?? UIRecOptions.SelectedScreen;
            ViewModelLocator.Instance.Main.ListVisibility = Visibility.Collapsed;
            // Game mode is switched off before the check, but its old value decides the outcome.
            // Coming from game mode, the full-screen command runs again even for the same screen.
            var oldGameModeOn = UIRecOptions.GameModeOn;
            UIRecOptions.GameModeOn = false;
            if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Fullscreen
                && UIRecOptions.SelectedScreen == screenName
                && oldGameModeOn == false)
            {
                // Already full screen on this screen: a visible frame blinks and the "already" tip
                // appears, while a hidden frame is only re-evaluated for visibility.
                if (ViewModelLocator.Instance.Main.RecRegin.Visible)
                {
                    ViewModelLocator.Instance.Main.RecRegin.Flicker();
                    //已经是全屏
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("AlreadyFullScreenMode");
                    ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible; 
                }
                else
                {
                    ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
                }
                return;
            }

            // The actual switch is done by UIRecOptions, and the log line afterwards reads the
            // region it produced.
            UIRecOptions.Instance.SetFullscreenCommand.Execute(param);
            ViewModelLocator.Instance.Main.UpdateMainLocation();

            log.InfoFormat(string.Format(
                "Full Screen Switch Name:{4}, SIze:{0}*{1}*{2}*{3}",
                UIRecOptions.Instance.SelectedRegion.Left,
                UIRecOptions.Instance.SelectedRegion.Top,
                UIRecOptions.Instance.SelectedRegion.Width,
                UIRecOptions.Instance.SelectedRegion.Height,
                screenName));

            Application.Current.Dispatcher.Invoke(()=>
            { 
                ViewModelLocator.Instance.Main.RecRegin.Visible = true; 
            });
        }

        /// <summary>
        /// 点击"选区"菜单
        /// </summary>
        void SelectRegionCommandImp()
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.area_drop, "select_area");
            var window = ViewModelLocator.Instance.Main;
            window.ListVisibility = Visibility.Collapsed;
            // Saved so the main window's visibility is restored on both the empty-result path and
            // the success path.
            var oldVisibility = ViewModelLocator.Instance.Main.WindowVisibility;
            window.WindowVisibility = Visibility.Hidden;
            ViewModelLocator.Instance.Main.WindowState = WindowState.Normal;
            // BeginSelectRegion hides the frame and this dialog before the interactive selection
            // starts.
            UIRecOptions.RaiseEvent(nameof(UIRecOptions.BeginSelectRegion));
            // Starts from the current region and returns the chosen one; a zero width or height is
            // treated as no selection.
            var region = SelectRegionModel.SelectRegion(window, UIRecOptions.SelectedRegion, 100, 30);
            if (region.Width == 0 || region.Height == 0)
            {
                // Nothing chosen: visibility is restored and EndSelectRegion is raised, which
                // shows the frame again with the unchanged region.
                window.WindowVisibility = oldVisibility;
                UIRecOptions.RaiseEvent(nameof(UIRecOptions.EndSelectRegion));
                return;
            }

            UIRecOptions.GameModeOn = false;
            UIRecOptions.RecordRegionEnabled = true;
            // The mode is set to Custom before SelectedRegion, so the options handler below sees
            // Custom and repositions this dialog for the new size. The mode change itself also
            // shows the dialog.
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.Custom;
            UIRecOptions.SelectedRegion = region;
            ViewModelLocator.Instance.Main.WindowVisibility = oldVisibility;
            UIRecOptions.RaiseEvent(nameof(UIRecOptions.EndSelectRegion));
            ViewModelLocator.Instance.Main.UpdateMainLocation();
            UIRecOptions.LockSizeRatio = false;
            ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
        }

        void SetFixedSizeCommandImp(object param)
        {
            ViewModelLocator.Instance.Main.ListVisibility = Visibility.Collapsed;
            // A SizeInfo gives its size directly. Anything else is parsed as text, and a
            // non-string argument is passed as null text.
            var size = param is Models.SizeInfo ? (param as Models.SizeInfo).Size : SizeHelper.GetSizeFromText(param as string);
            // Sizes with a zero or negative side are ignored.
            if (size.Width <= 0 || size.Height <= 0)
            {
                return;
            }
            SetBehaviorStatistics(param);

            UIRecOptions.GameModeOn = false;

            // Only the size is compared. A region that already has this size just blinks and the
            // main window is relocated, even when the mode is not FixedSize.
            if (UIRecOptions.SelectedRegion.Size == size)
            {
                ViewModelLocator.Instance.Main.RecRegin.Flicker();
                ViewModelLocator.Instance.Main.UpdateMainLocation();
                return;
            }

            // SettingFixedSize blocks OnRegionWidthChanged and OnRegionHeightChanged, so setting
            // width and then height does not write two half-updated regions.
            // SetSelectedRegionFromSize then writes a single region with both sizes.
            UIRecOptions.SettingFixedSize = true;
            UIRecOptions.RegionMode = RecordModel.SupportedRegionMode.FixedSize;
            // The setters even and clamp the values, so the applied size can differ from the
            // requested one; for example, 1279 becomes 1278.
            this.RegionWidth = size.Width;
            this.RegionHeight = size.Height;
            this.SetSelectedRegionFromSize();
            UIRecOptions.SettingFixedSize = false;

            UIRecOptions.RecordRegionEnabled = true;
            ViewModelLocator.Instance.Main.RecRegin.UpdateVisible();
        }

        /// <summary>
        /// 自定义区域大小[选区]
        /// </summary>
        void CustomRegionCommandImp()
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.area_drop, "custom");
            CustomRegionSizeDialogViewModel viewModel = new CustomRegionSizeDialogViewModel(RegionWidth, RegionHeight);
            // The dialog returns true on confirm. Width and height are then set one after the
            // other, and each writes its own re-centred region because SettingFixedSize is false.
            if (CustomRegionSizeDialogHelper.Show(ViewModelLocator.Instance.Main, viewModel))
            {
                UIRecOptions.GameModeOn = false;
                RegionWidth = viewModel.RegionWidth;
                RegionHeight = viewModel.RegionHeight;

            }
        }

        /// <summary>
        /// The dialog is hidden whenever the recorder's starting state changes, in either
        /// direction.
        /// </summary>
        void OnIsStartingChanged()
        {
            SelectRegionFloatDialogHelper.Hide();
        }

        void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(RegionWidth):
                    OnRegionWidthChanged();
                    break;
                case nameof(RegionHeight):
                    OnRegionHeightChanged();
                    break;
            }
        }

        void OnUIRecOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(UIRecOptions.SelectedRegion):
                    // Option values pass through the even-and-clamp setters, and if that alters
                    // one, its change handler writes the adjusted size back. Example: width 1281
                    // gives 1280, then X += (1281 - 1280) / 2, which is 0 in integer division, and
                    // width 1280 is stored.
                    this.RegionWidth = UIRecOptions.RegionWidth;
                    this.RegionHeight = UIRecOptions.RegionHeight;
                    // The dialog position is refreshed only in Custom and FixedSize modes, and
                    // only when the size differs from oldRegion.
                    if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Custom
                        || UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.FixedSize)
                    {
                        if (oldRegion.Width != UIRecOptions.SelectedRegion.Width
                            || oldRegion.Height != UIRecOptions.SelectedRegion.Height)
                        {
                            UpdateWindowLocation();
                        }
                    }
                    break;
                case nameof(UIRecOptions.RegionMode):
                    OnRegionModeChange();
                    break;
            }
        }

        void OnRegionModeChange()
        {
            if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Custom
                || UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.FixedSize)
            {
                SelectRegionFloatDialogHelper.Show();
            }
            else
            {
                SelectRegionFloatDialogHelper.Hide();
            }
        }

        void OnBeginSelectRegion()
        {
            SelectRegionFloatDialogHelper.Hide();
        }

        void OnRecordingTypeChange()
        {
            if (RecordManager.RecordingType != RecordType.Vedio)
            {
                SelectRegionFloatDialogHelper.Hide();
            }
        }

        /// <summary>
        /// Follows the frame: the dialog hides with it, and shows with it only in Custom or
        /// FixedSize mode.
        /// </summary>
        void OnVisibleChanged(bool visible)
        {
            if (visible)
            {
                if (UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Custom
                        || UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.FixedSize)
                {
                    SelectRegionFloatDialogHelper.Show();
                }
            }
            else
            {
                SelectRegionFloatDialogHelper.Hide();
            }
        }

        public void UpdateWindowLocation()
        {
            var rect = Models.UIRecOptions.Instance.SelectedRegion;

            BtnRegionContent = string.Format("{0} X {1}", rect.Width, rect.Height);
            // The label shows the SelectedRegion size, such as "1280 X 720". The dialog is placed
            // from the region's right edge and top after conversion: a right edge converting to
            // 1000 gives left 1000 - 155 - 6 = 839, and top is the converted top plus 6.
            int left = CoordinateHelper.ToDeviceIndependent(rect.X + rect.Width) - 155 - 6;
            int top = CoordinateHelper.ToDeviceIndependent(rect.Y) + 6;
            WindowLeft = left;
            WindowTop = top;

            oldRegion = rect;
        }

        private int CheckWidthHeightValue(int value,int maxValue,int minValue)
        { 
            // Integer division evens the value toward zero before clamping, so 7 becomes 6 and -3
            // becomes -2. The bounds are returned as given, so an odd bound stays odd.
            value = value / 2 * 2;
            if(value > maxValue)
            {
                return maxValue;
            }
            else if(value < minValue)
            {
                return minValue;
            }
            return value;
        }
        void SetBehaviorStatistics(object param)
        {
            if (param is Models.SizeInfo && (param as Models.SizeInfo).IsScreenSize)
            {
                return;
            }
            System.Drawing.Size size = param is Models.SizeInfo ? (param as Models.SizeInfo).Size : SizeHelper.GetSizeFromText(param as string);
        }

        void SetSelectedRegionFromSize()
        {
            // Re-centres on the old centre on both axes with integer division, then pushes the
            // region back inside the combined screen bounds. Example: X 100, width 400 and new
            // width 800 give X = 100 + (400 - 800) / 2 = -100, and with bounds starting at 0, X
            // becomes 0.
            var screen = ScreenHelper.GetAllScreenBounds();
            var region = UIRecOptions.SelectedRegion;
            region.X = region.Left + (region.Width - this.RegionWidth) / 2;
            region.Width = this.RegionWidth;

            if (region.X < screen.Left)
            {
                region.X = screen.Left;
            }
            else if (region.Right > screen.Right)
            {
                region.X = screen.Right - region.Width;
            }

            region.Y = region.Top + (region.Height - this.RegionHeight) / 2;
            region.Height = this.RegionHeight;

            if (region.Y < screen.Top)
            {
                region.Y = screen.Top;
            }
            else if (region.Bottom > screen.Bottom)
            {
                region.Y = screen.Bottom - region.Height;
            }
            UIRecOptions.SelectedRegion = region;
        }

        void OnRegionWidthChanged()
        {
            // Skipped when the width already matches the options, which holds when the options
            // handler copied an unchanged value. Also skipped while a fixed size is being applied.
            if (this.RegionWidth != UIRecOptions.RegionWidth
                && UIRecOptions.SettingFixedSize == false)    // 如果是点的设置，那么这个条件不满足
            {
                // Same horizontal re-centre and clamp as SetSelectedRegionFromSize; only X and
                // Width change.
                var screen = ScreenHelper.GetAllScreenBounds();
                var region = UIRecOptions.SelectedRegion;
                region.X = region.Left + (region.Width - this.RegionWidth) / 2;
                region.Width = this.RegionWidth;

                if (region.X < screen.Left)
                {
                    region.X = screen.Left;
                }
                else if (region.Right > screen.Right)
                {
                    region.X = screen.Right - region.Width;
                }
                UIRecOptions.SelectedRegion = region;
            }
        }

        void OnRegionHeightChanged()
        {
            // Vertical counterpart with the same guards; only Y and Height change.
            if (this.RegionHeight != UIRecOptions.RegionHeight
                && UIRecOptions.SettingFixedSize == false)    // 如果是点的设置，那么这个条件不满足
            {
                var screen = ScreenHelper.GetAllScreenBounds();
                var region = UIRecOptions.SelectedRegion;
                region.Y = region.Top + (region.Height - this.RegionHeight) / 2;
                region.Height = this.RegionHeight;

                if (region.Y < screen.Top)
                {
                    region.Y = screen.Top;
                }
                else if (region.Bottom > screen.Bottom)
                {
                    region.Y = screen.Bottom - region.Height;
                }
                UIRecOptions.SelectedRegion = region;
            }
        }
    }
}
