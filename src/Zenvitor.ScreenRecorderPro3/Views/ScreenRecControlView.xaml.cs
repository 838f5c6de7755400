/*
 * Drives the recorder's control bar: image buttons whose dropdown menus pick the capture region,
 * screen, audio source and webcam, plus two audio level meters. On load it takes its view model
 * from the locator, fills the menus from the view model's options, and subscribes to view model,
 * language and camera re-init events. Later view model changes arrive through OnVMPropertyChanged,
 * which routes them to Update methods that re-check menu items and swap button icons. Several
 * controls exist twice, an idle set and a Recording set, and RecordingCtrlsVisibility picks which
 * set is refreshed. Each level meter lives on its own STA thread with its own dispatcher, and
 * volume samples are marshalled there.
 */
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Threading;
using log4net;
using Thread = System.Threading.Thread;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// ScreenRecControlView.xaml 的交互逻辑
    /// </summary>
    public partial class ScreenRecControlView : UserControl
    {
        /// <summary>
        /// Typed view model taken from DataContext in OnLoaded; it is null until then, and several
        /// Init and Update methods return early while it is null.
        /// </summary>
        ScreenRecControlViewModel vm;

        /// <summary>
        /// The fixed-region submenu built by InitPresetRegions; UpdateSlectedRegionSize walks its
        /// children to check the entry matching the current region size.
        /// </summary>
        MenuItem fixedRegionMenuItem;

        /// <summary>
        /// The fixed-size entry whose size info is flagged IsScreenSize; OnLanguageChanged rewrites
        /// its header and tag with the full-screen bounds text.
        /// </summary>
        MenuItemEx screenMenuItemEx;

        ILog log = LogManager.GetLogger(typeof(ScreenRecControlView));

        /// <summary>
        /// Worker thread hosting the idle-state level meter; OnCurAudioVolumeChanged finds its
        /// dispatcher with Dispatcher.FromThread to send volume data.
        /// </summary>
        Thread spectrum1Thread;
        /// <summary>
        /// Meter created on spectrum1Thread, so it is only touched through that thread's
        /// dispatcher.
        /// </summary>
        AudioSpectrum spectrum1;

        /// <summary>
        /// Same thread and meter pairing as above, for the meter shown while recording.
        /// </summary>
        Thread spectrum1ThreadRecording;
        AudioSpectrum spectrum1Recording;

        /// <summary>
        /// History-region items currently in the regions menu, kept so SetHistoryMenuItem can
        /// remove exactly these before adding the fresh list.
        /// </summary>
        List<MenuItemEx> historyMenuItemList = new List<MenuItemEx>();

        /// <summary>
        /// Count of volume samples received; taken modulo 10 it is the next slot to write in
        /// audioVolumes.
        /// </summary>
        int audioVolumeIndex;
        /// <summary>
        /// Ring buffer of the last ten volume samples used to smooth the meters.
        /// </summary>
        readonly double[] audioVolumes = new double[10];

        /// <summary>
        /// Only the font and the Loaded hook are set here; everything that needs the view model
        /// waits for OnLoaded, where the DataContext is assigned.
        /// </summary>
        public ScreenRecControlView()
        {
            InitializeComponent();

            FontFamily = MediaFonts.FontFamilyDefault;

            Loaded += OnLoaded;
        }

        void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The control view model comes from the shared locator rather than being inherited
            // from a parent, and a typed reference is kept for the handlers.
            DataContext = ViewModelLocator.Instance.Main.MainRecControl.ScreenRecControl;
            vm = DataContext as ScreenRecControlViewModel;

            if (vm != null)
            {
                // History changes rebuild the history section of the regions menu; all other view
                // model changes go through OnVMPropertyChanged.
                vm.HistoryMenuItemChanged += SetHistoryMenuItem;
                vm.PropertyChanged += OnVMPropertyChanged;

                // The regions menu is built first so screenMenuItemEx exists when
                // OnLanguageChanged below rewrites its header.
                InitPresetRegions();
                InitPresetScreen();
                InitScreenDevices();

                // Audio and webcam menus are filled here only when the view model flags them as
                // stale; otherwise the NeedUpdateAudio and NeedUpdateWebcam property changes run
                // the same methods later.
                if (vm.NeedUpdateAudio)
                {
                    InitAudios();
                }
                if (vm.NeedUpdateWebcam)
                {
                    InitCameras();
                }
            }

            // Runs once now to apply the current language to code-built texts, then again on each
            // language switch.
            OnLanguageChanged();
            Localization.Localization.LanguageChanged += OnLanguageChanged;

            // Each call starts a worker thread and blocks until that thread has created its meter,
            // so both meters exist before the mode and audio updates below run.
            spectrum1Wrapper.Child = CreateSpectrumElement1OnWorkerThread();
            spectrum1WrapperRecording.Child = CreateSpectrumRecordingElement1OnWorkerThread();
            // Lets the shared options object ask this view to rebuild its webcam menus.
            UIRecOptions.Instance.InitCameras += InitCameras;

            // Sets the initial button icons, region grid visibility and audio check marks from the
            // current state.
            OnRegionModeChanged();
            UpdateNonRecordingCtrlsVisibility();

            UpdateSelectedAudio();
        }

        /// <summary>
        /// Refreshes texts that are built in code rather than bound. The full-screen size entry is
        /// rebuilt from the size ScreenHelper.GetAllScreenBounds returns, e.g. a 3840 by 1080 size
        /// gives a header of "3840x1080" followed by the localized region word in parentheses.
        /// </summary>
        void OnLanguageChanged()
        {
            // The tooltip only explains why the audio button does nothing when audio cannot be
            // recorded; otherwise it is cleared.
            this.btnAudio.ToolTip = vm.UIRecOptions.CanRecordAudio ? null : Localization.Localization.Get("NoAudioDeviceAvailable");

            var wholeScreenSize = ScreenHelper.GetAllScreenBounds().Size;
            SizeInfo.FullScreenInfo = new SizeInfo(string.Format("{0}x{1} ({2})", wholeScreenSize.Width, wholeScreenSize.Height, Localization.Localization.Get("ScreenRegion")), new System.Drawing.Size(wholeScreenSize.Width, wholeScreenSize.Height));
            // screenMenuItemEx is only set once InitPresetRegions has found a screen-size entry.
            if (screenMenuItemEx != null)
            {
                screenMenuItemEx.Header = SizeInfo.FullScreenInfo.Desc;
                screenMenuItemEx.Tag = SizeInfo.FullScreenInfo;
            }

            // Raising SelectedAudioInput loops back through OnVMPropertyChanged into
            // UpdateSelectedAudio, which re-localizes AudioDescription.
            vm?.RaisePropertyChanged("SelectedAudioInput");

            btnSelectRegion.Description = Localization.LangEx.Get("DescribeArea");
            // Recomputes DescribeAllScreen in the new language before it is assigned to the
            // button.
            UpdateSelectedScreen();
            btnSelectScreen.Description = DescribeAllScreen;
        }

        /// <summary>
        /// Maps view model property names to the matching refresh; names not listed are ignored.
        /// </summary>
        void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "RegionWidth":
                case "RegionHeight":
                    UpdateSlectedRegionSize();
                    break;
                case "CurAudioVolume":
                    OnCurAudioVolumeChanged();
                    break;
                case "RegionMode":
                    OnRegionModeChanged();
                    break;
                case "SelectedWebcamIndex":
                    UpdateSelectedWebcam();
                    break;
                case "SelectedScreen":
                    UpdateSelectedScreen();
                    break;
                case "SelectedAudioInput":
                case "RecordAudioEnabled":
                    UpdateSelectedAudio();
                    break;
                case "NeedUpdateAudio":
                    // Menu rebuilding is pushed onto the application dispatcher with a synchronous
                    // Invoke, so the menus are touched on the UI thread whichever thread raised
                    // the change.
                    Application.Current.Dispatcher.Invoke(InitAudios);
                    break;
                case "NonRecordingCtrlsVisibility":
                    UpdateNonRecordingCtrlsVisibility();
                    break;
                case "NeedUpdateWebcam":
                    Application.Current.Dispatcher.Invoke(InitCameras);
                    break;
            }
        }

        /// <summary>
        /// Game mode hides the region controls regardless of the view model's requested visibility.
        /// </summary>
        private void UpdateNonRecordingCtrlsVisibility()
        {
            if (vm.UIRecOptions.GameModeOn)
            {
                gridRegion.Visibility = Visibility.Collapsed;
            }
            else
            {
                gridRegion.Visibility = vm.UIRecOptions.NonRecordingCtrlsVisibility;
            }
        }

        /// <summary>
        /// Clearing ContextMenu stops a right-click from opening the menu; the dropdown menus here
        /// are opened only through OnButtonShowingDropdown.
        /// </summary>
        private void btnSelectRegion_Initialized(object sender, EventArgs e)
        {
            btnSelectRegion.ContextMenu = null;
        }

        /// <summary>
        /// When the menu closes by itself, such as after a click elsewhere, the button flag is
        /// reset so the next toggle opens it again; the resulting ShowingDropdownChanged finds the
        /// menu already closed and does nothing.
        /// </summary>
        private void meuRegions_Closed(object sender, RoutedEventArgs e)
        {
            btnSelectRegion.ShowingDropdown = false;
        }

        /// <summary>
        /// Submits the dropdown click event, then rebuilds the history entries so the menu shows
        /// the current history list.
        /// </summary>
        private void meuRegions_Opened(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click,"area_drop");
            SetHistoryMenuItem();
        }

        /// <summary>
        /// A plain click on the button starts region selection directly; the menu is opened by the
        /// check element handler below.
        /// </summary>
        private void btnSelectRegion_Click(object sender, RoutedEventArgs e)
        {
            vm.SelectRegionCommand.Execute(null);
        }

        /// <summary>
        /// Mouse-down on the button's check element toggles the dropdown and marks the event
        /// handled so it stops routing further.
        /// </summary>
        private void btnSelectRegion_CheckPreviewMouseLeftButtonDown(object sender, EventArgs e)
        {
            btnSelectRegion.ShowingDropdown = !btnSelectRegion.ShowingDropdown;
            OnButtonShowingDropdown(btnSelectRegion, meuRegions);
            (e as MouseButtonEventArgs).Handled = true;
        }

        /// <summary>
        /// Keeps the menu's open state in line with ShowingDropdown whenever that flag changes,
        /// whatever set it.
        /// </summary>
        private void btnSelectRegion_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnSelectRegion, meuRegions);
        }

        private void btnSelectScreen_Initialized(object sender, EventArgs e)
        {
            btnSelectScreen.ContextMenu = null;
        }

        private void meuScreens_Closed(object sender, RoutedEventArgs e)
        {
            btnSelectScreen.ShowingDropdown = false;
        }

        private void meuScreens_Opened(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "area_drop");
        }

        /// <summary>
        /// With several screens the button toggles the screen menu; otherwise it runs full-screen
        /// recording straight away with no screen parameter.
        /// </summary>
        private void btnSelectScreen_Click(object sender, RoutedEventArgs e)
        {
            if (vm.UIRecOptions.ScreenDevices.Length > 1)
            {
                btnSelectScreen.ShowingDropdown = !btnSelectScreen.ShowingDropdown;
                OnButtonShowingDropdown(btnSelectScreen, meuScreens);
            }
            else
            {
                vm.SetFullscreenCommand.Execute(null);
            }
        }

        private void btnSelectScreen_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnSelectScreen, meuScreens);
        }

        private void btnAudio_Initialized(object sender, EventArgs e)
        {
            btnAudio.ContextMenu = null;
        }

        private void meuAudios_Closed(object sender, RoutedEventArgs e)
        {
            btnAudio.ShowingDropdown = false;
        }

        private void meuAudios_Opened(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound_drop");
        }

        /// <summary>
        /// When audio cannot be recorded the click does nothing; the tooltip set in
        /// OnLanguageChanged explains why.
        /// </summary>
        private void btnAudio_Click(object sender, RoutedEventArgs e)
        {
            if (vm.UIRecOptions.CanRecordAudio)
            {
                btnAudio.ShowingDropdown = !btnAudio.ShowingDropdown;
                OnButtonShowingDropdown(btnAudio, meuAudios);
            }
        }

        private void btnAudio_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnAudio, meuAudios);
        }

        private void btnAudioRecording_Initialized(object sender, EventArgs e)
        {
            btnAudioRecording.ContextMenu = null;
        }

        private void meuAudiosRecording_Closed(object sender, RoutedEventArgs e)
        {
            btnAudioRecording.ShowingDropdown = false;
        }

        private void meuAudiosRecording_Opened(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound_drop");
        }

        /// <summary>
        /// Recording-state counterpart of btnAudio_Click, toggling the recording audio menu under
        /// the same condition.
        /// </summary>
        private void btnAudioRecording_Click(object sender, RoutedEventArgs e)
        {
            if (vm.UIRecOptions.CanRecordAudio)
            {
                btnAudioRecording.ShowingDropdown = !btnAudioRecording.ShowingDropdown;
                OnButtonShowingDropdown(btnAudioRecording, meuAudiosRecording);
            }
        }

        private void btnAudioRecording_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnAudioRecording, meuAudiosRecording);
        }

        private void btnCamera_Initialized(object sender, EventArgs e)
        {
            btnCamera.ContextMenu = null;
        }

        private void meuCameras_Closed(object sender, RoutedEventArgs e)
        {
            btnCamera.ShowingDropdown = false;
        }

        /// <summary>
        /// Refreshes the webcam check marks each time the menu opens.
        /// </summary>
        private void meuCameras_Opened(object sender, RoutedEventArgs e)
        {
            UpdateSelectedWebcam();
        }

        /// <summary>
        /// Without a usable webcam, a tip is shown instead of the menu.
        /// </summary>
        private void btnCamera_Click(object sender, RoutedEventArgs e)
        {
            if (vm.UIRecOptions.CanRecordWebcam)
            {
                btnCamera.ShowingDropdown = !btnCamera.ShowingDropdown;
                OnButtonShowingDropdown(btnCamera, meuCameras);
            }
            else
            {
                NoneWebcamClickTip();
            }
        }

        private void btnCamera_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnCamera, meuCameras);
        }

        /// <summary>
        /// Checks the camera entries of whichever control set is showing. The no-camera entry is
        /// checked when no webcams exist or webcam recording is off. Webcam entries are matched by
        /// menu position, which works because InitCameras places WebcamList[i] at item index i;
        /// e.g. SelectedWebcamIndex 1 with webcam recording on checks only the second item.
        /// </summary>
        private void UpdateSelectedWebcam()
        {
            if (vm != null)
            {
                if (vm.RecordingCtrlsVisibility != Visibility.Visible)
                {
                    miNoCamera.IsChecked = vm.UIRecOptions.WebcamList.Length == 0 || !vm.UIRecOptions.RecordWebcamEnabled;

                    var index = vm.UIRecOptions.SelectedWebcamIndex;
                    for (int i = 0; i < meuCameras.Items.Count; i++)
                    {
                        var item = meuCameras.Items[i] as MenuItemEx;
                        if (item != null && item.Tag is WebCamDevice)
                        {
                            item.IsChecked = vm.UIRecOptions.RecordWebcamEnabled && i == index;
                        }
                    }
                }
                else
                {
                    miNoCameraRecording.IsChecked = vm.UIRecOptions.WebcamList.Length == 0 || !vm.UIRecOptions.RecordWebcamEnabled;

                    var index = vm.UIRecOptions.SelectedWebcamIndex;
                    for (int i = 0; i < meuCamerasRecording.Items.Count; i++)
                    {
                        var item = meuCamerasRecording.Items[i] as MenuItemEx;
                        if (item != null && item.Tag is WebCamDevice)
                        {
                            item.IsChecked = vm.UIRecOptions.RecordWebcamEnabled && i == index;
                        }
                    }
                }
            }
        }

        private void btnCameraRecording_Initialized(object sender, EventArgs e)
        {
            btnCameraRecording.ContextMenu = null;
        }

        private void meuCamerasRecording_Closed(object sender, RoutedEventArgs e)
        {
            btnCameraRecording.ShowingDropdown = false;
        }

        private void meuCamerasRecording_Opened(object sender, RoutedEventArgs e)
        {
            UpdateSelectedWebcam();
        }

        private void btnCameraRecording_Click(object sender, RoutedEventArgs e)
        {
            if (vm.UIRecOptions.CanRecordWebcam)
            {
                btnCameraRecording.ShowingDropdown = !btnCameraRecording.ShowingDropdown;
                OnButtonShowingDropdown(btnCameraRecording, meuCamerasRecording);
            }
            else
            {
                NoneWebcamClickTip();
            }
        }

        private void btnCameraRecording_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnCameraRecording, meuCamerasRecording);
        }

        /// <summary>
        /// Rebuilds the history part of the regions menu, which sits after the preset entries added
        /// by InitPresetRegions.
        /// </summary>
        private void SetHistoryMenuItem()
        {
            // With no history left, the history header and its separator are removed. The header
            // is found by comparing its shown text with the current localized HistoryArea text,
            // the separator by its HistorySeparator tag; index 0 is not removed because the preset
            // entries come first.
            if (vm.HistoryRegionRectangles.Count() == 0)
            {
                int seperatorIndex = -1;
                foreach (var x in meuRegions.Items)
                {
                    if (x is MenuItemEx && (x as MenuItemEx).Header.ToString() == Localization.Localization.Get("HistoryArea"))
                    {
                        seperatorIndex = meuRegions.Items.IndexOf(x);
                    }
                }
                if (seperatorIndex > 0)
                {
                    meuRegions.Items.RemoveAt(seperatorIndex);
                }
                seperatorIndex = -1;
                foreach (var x in meuRegions.Items)
                {
                    if (x is Separator && (x as Separator).Tag != null && (x as Separator).Tag.ToString() == "HistorySeparator")
                    {
                        seperatorIndex = meuRegions.Items.IndexOf(x);
                    }
                }
                if (seperatorIndex > 0)
                {
                    meuRegions.Items.RemoveAt(seperatorIndex);
                }
            }
            // Separator and header are added only when no history items are present yet and there
            // is history to show; otherwise the previous history items are removed and any
            // existing header stays.
            if (historyMenuItemList.Count == 0 && vm.HistoryRegionRectangles != null && vm.HistoryRegionRectangles.Length != 0)
            {
                meuRegions.Items.Add(new Separator() { Style = Application.Current.Resources["HorizontalDarkSeparator"] as Style, Tag = "HistorySeparator" });
                var header = new MenuItemEx() { ImageWidth = 10.45, ImageHeight = 14.27, Style = Application.Current.Resources["DefaultMenuItemExDark"] as Style, IsEnabled = false, IconMargin = new Thickness(5, 1, 0, 1) };
                LangTextExtension bind = new LangTextExtension("HistoryArea");
                header.SetBinding(HeaderedItemsControl.HeaderProperty, bind);
                meuRegions.Items.Add(header);
            }
            else
            {
                foreach (var x in historyMenuItemList)
                {
                    meuRegions.Items.Remove(x);
                }
            }
            // Called before HistoryRegionRectangles is read below.
            UIRecOptions.Instance.UpdateHistoryRegionByFixed();
            historyMenuItemList.Clear();
            // Each history rectangle becomes an item that applies that region when clicked; a
            // rectangle with both width and height zero is skipped.
            foreach (var x in vm.HistoryRegionRectangles)
            {
                if (x.DrawingRectangle.Width == 0 && x.DrawingRectangle.Height == 0)
                {
                    continue;
                }
                var menuItem = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    Header = x.Desc,
                    Tag = x,
                    IconMargin = new Thickness(5, 1, 0, 1),
                    HasBackIcon = true,
                    IsBackCheck = vm.UIRecOptions.BackPressRegionList.Any(o => o.Width == x.DrawingRectangle.Width && o.Height == x.DrawingRectangle.Height && o.Left == x.DrawingRectangle.Left && o.Top == x.DrawingRectangle.Top)
                };
                // The item carries two commands: TCommand runs BackPressCommand with the item
                // itself, while Command applies the history rectangle. IsBackCheck above starts
                // true when BackPressRegionList holds a rectangle with the same left, top, width
                // and height.
                menuItem.TCommand = vm.BackPressCommand;
                menuItem.TCommandParameter = menuItem;
                menuItem.Command = vm.SetRegionRectangleCommand;
                menuItem.CommandParameter = menuItem.Tag;
                menuItem.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");
                meuRegions.Items.Add(menuItem);
                historyMenuItemList.Add(menuItem);
            }
        }

        /// <summary>
        /// Opens the menu under the button's CheckElement, or under the button itself when it has
        /// none, while ShowingDropdown is set; otherwise closes the menu if it is open. A null
        /// button or menu does nothing.
        /// </summary>
        void OnButtonShowingDropdown(MainCircleImageButton button, ContextMenu menu)
        {
            if (button != null && menu != null)
            {
                if (button.ShowingDropdown)
                {
                    menu.PlacementTarget = button.CheckElement ?? button;
                    menu.Placement = PlacementMode.Bottom;
                    menu.IsOpen = true;
                }
                else if (menu.IsOpen)
                {
                    menu.IsOpen = false;
                }
            }
        }

        /// <summary>
        /// Builds the top of the regions menu: a select-region entry, then a fixed-region submenu
        /// with one entry per FixedRegionSizes item followed by a custom-size entry. Fixed entries
        /// take their header from each size's Desc, while the other headers are bound through
        /// LangTextExtension so they follow language changes.
        /// </summary>
        void InitPresetRegions()
        {
            var menuItem = new MenuItemEx()
            {
                ImageWidth = 10.45,
                ImageHeight = 14.27,
                Command = vm.SelectRegionCommand,
                IconMargin = new Thickness(5, 1, 0, 1)
            };
            LangTextExtension bind = new LangTextExtension("TaskSelectRegion1");
            menuItem.SetBinding(HeaderedItemsControl.HeaderProperty, bind);
            meuRegions.Items.Add(menuItem);

            var submenuItem = new MenuItemEx()
            {
                ImageWidth = 10.45,
                ImageHeight = 14.27,
                IconMargin = new Thickness(5, 1, 0, 1),
                ItemContainerStyle = Application.Current.Resources["BaseMenuItemEx"] as Style
            };
            bind = new LangTextExtension("FixedRegion");
            submenuItem.SetBinding(HeaderedItemsControl.HeaderProperty, bind);

            MenuItemEx fixedMenuItem;
            foreach (var v in vm.FixedRegionSizes)
            {
                fixedMenuItem = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    Header = v.Desc,
                    Tag = v,
                    IconMargin = new Thickness(5, 1, 0, 1)
                };
                fixedMenuItem.Command = vm.SetFixedSizeCommand;
                fixedMenuItem.CommandParameter = fixedMenuItem.Tag;
                fixedMenuItem.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");
                // If more than one size is flagged IsScreenSize, the last one is kept.
                if (v.IsScreenSize)
                {
                    screenMenuItemEx = fixedMenuItem;
                }
                submenuItem.Items.Add(fixedMenuItem);
            }

            menuItem = new MenuItemEx()
            {
                ImageWidth = 10.45,
                ImageHeight = 14.27,
                Command = vm.CustomRegionCommand,
                IconMargin = new Thickness(5, 1, 0, 1)
            };
            bind = new LangTextExtension("CustomSize");
            menuItem.SetBinding(HeaderedItemsControl.HeaderProperty, bind);
            submenuItem.Items.Add(menuItem);

            meuRegions.Items.Add(submenuItem);
            fixedRegionMenuItem = submenuItem;

            // History entries go after the submenu, and only when history exists.
            if (vm.HistoryRegionRectangles != null && vm.HistoryRegionRectangles.Length != 0)
            {
                SetHistoryMenuItem();
            }

            // Checks the fixed entry matching the current region size right away.
            UpdateSlectedRegionSize();
        }

        /// <summary>
        /// Fills the screens menu. With more than one screen, each screen gets an entry that runs
        /// SetFullscreenCommand with that screen as parameter, headed by the localized screen word
        /// plus its 1-based number, e.g. three screens give headers ending 1, 2 and 3, followed by
        /// a more-screens entry, and the button shows a dropdown. Otherwise a single full-screen
        /// entry is added and the dropdown is turned off.
        /// </summary>
        void InitPresetScreen()
        {
            if (vm == null)
            {
                return;
            }

            if (vm.UIRecOptions.ScreenDevices.Length > 1)
            {
                MenuItemEx screenDevice;
                for (int i = 0; i < vm.UIRecOptions.ScreenDevices.Length; i++)
                {
                    var s = vm.UIRecOptions.ScreenDevices[i];
                    screenDevice = new MenuItemEx()
                    {
                        ImageWidth = 10.45,
                        ImageHeight = 14.27,
                        Tag = s,
                        IconMargin = new Thickness(5, 1, 0, 1),
                        Header = Localization.Localization.Get("ScreenShow") + (i + 1).ToString()
                    };
                    screenDevice.Command = vm.SetFullscreenCommand;
                    screenDevice.CommandParameter = screenDevice.Tag;
                    screenDevice.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");
                    meuScreens.Items.Add(screenDevice);
                }

                // Extra entry that runs MoreScreenRecordCommand without a command parameter.
                var more = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    Tag = "MoreScreenRecord",
                    IconMargin = new Thickness(5, 1, 0, 1)
                };
                more.Header = Localization.Localization.Get("MoreScreenRecord");
                more.Command = vm.MoreScreenRecordCommand;
                more.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");
                meuScreens.Items.Add(more);
                btnSelectScreen.HasDropdown = true;
            }
            else
            {
                var menuItem = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    IconMargin = new Thickness(5, 1, 0, 1),
                    ItemContainerStyle = Application.Current.Resources["BaseMenuItemEx"] as Style
                };
                LangTextExtension bind = new LangTextExtension("Fullscreen");
                menuItem.SetBinding(HeaderedItemsControl.HeaderProperty, bind);
                btnSelectScreen.HasDropdown = false;
                menuItem.Command = vm.SetFullscreenCommand;
                meuScreens.Items.Add(menuItem);
            }
        }

        /// <summary>
        /// Only multi-screen setups need initial check marks, since a single screen has no
        /// per-screen entries.
        /// </summary>
        void InitScreenDevices()
        {
            if (vm != null && vm.UIRecOptions.ScreenDevices.Length > 1)
            {
                UpdateSelectedScreen();
            }
        }

        /// <summary>
        /// Updates the audio button of whichever control set is showing. For the idle button,
        /// HasAudioBtn also needs IsVersionGreaterThanWin8 and either at least one Multi device or
        /// more than one Speaker device, e.g. one speaker and no Multi gives false while two
        /// speakers give true. Devices of other types count toward neither list.
        /// </summary>
        void InitAudios()
        {
            if (vm != null)
            {
                if (vm.RecordingCtrlsVisibility != Visibility.Visible)
                {
                    var inputs = new List<string>();
                    var outputs = new List<string>();
                    foreach (var audioDevice in RecordModel.AudioDevices)
                    {
                        if (audioDevice.Type == enumAudioDeviceType.Multi)
                        {
                            inputs.Add(audioDevice.Name);
                        }
                        else if (audioDevice.Type == enumAudioDeviceType.Speaker)
                        {
                            outputs.Add(audioDevice.Name);
                        }
                    }

                    btnAudio.HasDropdown = vm.UIRecOptions.CanRecordAudio;
                    btnAudio.HasAudioBtn = AppSettings.IsVersionGreaterThanWin8 && vm.UIRecOptions.CanRecordAudio && (inputs.Count >= 1 || outputs.Count > 1);
                    btnAudio.IsFunctional = vm.UIRecOptions.CanRecordAudio;
                }
                else
                {
                    btnAudioRecording.HasDropdown = vm.UIRecOptions.CanRecordAudio;
                    btnAudioRecording.IsFunctional = vm.UIRecOptions.CanRecordAudio;
                }

                UpdateSelectedAudio();
            }
        }

        /// <summary>
        /// Rebuilds the webcam entries of both camera menus. Entries tagged with a WebCamDevice are
        /// removed first, so repeated calls do not pile up entries, and other entries such as the
        /// no-camera one stay.
        /// </summary>
        void InitCameras()
        {
            if (vm == null)
            {
                return;
            }

            foreach (var old in meuCameras.Items.OfType<MenuItemEx>().Where(x => x.Tag is WebCamDevice).ToList())
                meuCameras.Items.Remove(old);
            foreach (var old in meuCamerasRecording.Items.OfType<MenuItemEx>().Where(x => x.Tag is WebCamDevice).ToList())
                meuCamerasRecording.Items.Remove(old);

            // Walking the list backwards and inserting at 0 leaves the webcams at the top in list
            // order: for [A, B], B is inserted first and A then goes in front of it, giving A at
            // index 0 and B at 1. UpdateSelectedWebcam relies on this index match.
            for (int i = vm.UIRecOptions.WebcamList.Length - 1; i >= 0; i--)
            {
                var webcam = vm.UIRecOptions.WebcamList[i];
                var item = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    Header = webcam.Name,
                    Tag = webcam,
                    IconMargin = new Thickness(5, 1, 0, 1)
                };
                item.Command = vm.SelectWebcamCommand;
                item.CommandParameter = item.Tag;
                item.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");
                meuCameras.Items.Insert(0, item);
            }
            // Same build for the recording-state menu; each menu gets its own item instances
            // because a WPF element can have only one logical parent.
            for (int i = vm.UIRecOptions.WebcamList.Length - 1; i >= 0; i--)
            {
                var webcam = vm.UIRecOptions.WebcamList[i];
                var item = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    Header = webcam.Name,
                    Tag = webcam,
                    IconMargin = new Thickness(5, 1, 0, 1)
                };
                item.Command = vm.SelectWebcamCommand;
                item.CommandParameter = item.Tag;
                item.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");
                meuCamerasRecording.Items.Insert(0, item);
            }

            UpdateSelectedWebcam();

            // Only the idle camera button's dropdown is set here, read from the shared options
            // instance.
            btnCamera.HasDropdown = UIRecOptions.Instance.CanRecordWebcam;
        }

        /// <summary>
        /// Checks the fixed-size entry whose size equals RegionWidth by RegionHeight and unchecks
        /// the rest, e.g. 1280 by 720 checks only a 1280x720 entry. The custom-size entry has no
        /// SizeInfo tag and is left alone.
        /// </summary>
        void UpdateSlectedRegionSize()
        {
            if (vm != null && fixedRegionMenuItem != null)
            {
                var selectedSize = new System.Drawing.Size(vm.RegionWidth, vm.RegionHeight);
                foreach (var x in fixedRegionMenuItem.Items)
                {
                    var menuItem = x as MenuItemEx;
                    if (menuItem != null && menuItem.Tag is SizeInfo)
                    {
                        menuItem.IsChecked = (menuItem.Tag as SizeInfo).Size == selectedSize;
                    }
                }
            }
        }

        /// <summary>
        /// Mirrors the selected audio input on the showing control set. With audio recording on,
        /// the System, Microphone or Both entry matching the input string is checked; with it off,
        /// only None is checked.
        /// </summary>
        void UpdateSelectedAudio()
        {
            if (vm != null)
            {
                var curAudioInputType = vm.UIRecOptions.SelectedAudioInput;

                if (vm.RecordingCtrlsVisibility != Visibility.Visible)
                {
                    miAudioSystem.IsChecked = vm.UIRecOptions.RecordAudioEnabled && "System" == curAudioInputType;
                    miAudioMike.IsChecked = vm.UIRecOptions.RecordAudioEnabled && "Microphone" == curAudioInputType;
                    miAudioBoth.IsChecked = vm.UIRecOptions.RecordAudioEnabled && "Both" == curAudioInputType;
                    miAudioNone.IsChecked = !vm.UIRecOptions.RecordAudioEnabled;

                    // Icon and its size follow the input type; any other value leaves the current
                    // icon in place.
                    if ("Both" == curAudioInputType)
                    {
                        btnAudio.SetImages(ImageResFileHelper.GetSvgImage("audioRecord"), ImageResFileHelper.GetSvgImage("audioRecordHover"), ImageResFileHelper.GetSvgImage("audioRecordDown"));
                        btnAudio.ImageWidth = 34;
                        btnAudio.ImageHeight = 34;
                    }
                    else if ("Microphone" == curAudioInputType)
                    {
                        btnAudio.SetImages(ImageResFileHelper.GetSvgImage("microphone-normal"), ImageResFileHelper.GetSvgImage("microphone-hover"), ImageResFileHelper.GetSvgImage("microphone-down"));
                        btnAudio.ImageWidth = 25.15;
                        btnAudio.ImageHeight = 37;
                    }
                    else if ("System" == curAudioInputType)
                    {
                        btnAudio.SetImages(ImageResFileHelper.GetSvgImage("loudspeak-normal"), ImageResFileHelper.GetSvgImage("loudspeak-hover"), ImageResFileHelper.GetSvgImage("loudspeak-down"));
                        btnAudio.ImageWidth = 38;
                        btnAudio.ImageHeight = 28;
                    }
                }
                else
                {
                    miAudioSystemRecording.IsChecked = vm.UIRecOptions.RecordAudioEnabled && "System" == curAudioInputType;
                    miAudioMikeRecording.IsChecked = vm.UIRecOptions.RecordAudioEnabled && "Microphone" == curAudioInputType;
                    miAudioBothRecording.IsChecked = vm.UIRecOptions.RecordAudioEnabled && "Both" == curAudioInputType;
                    miAudioNoneRecording.IsChecked = !vm.UIRecOptions.RecordAudioEnabled;

                    if ("Both" == curAudioInputType)
                    {
                        btnAudioRecording.SetImages(ImageResFileHelper.GetSvgImage("audioRecord"), ImageResFileHelper.GetSvgImage("audioRecordHover"), ImageResFileHelper.GetSvgImage("audioRecordDown"));
                        btnAudioRecording.ImageWidth = 34;
                        btnAudioRecording.ImageHeight = 34;
                    }
                    else if ("Microphone" == curAudioInputType)
                    {
                        btnAudioRecording.SetImages(ImageResFileHelper.GetSvgImage("microphone-normal"), ImageResFileHelper.GetSvgImage("microphone-hover"), ImageResFileHelper.GetSvgImage("microphone-down"));
                        btnAudioRecording.ImageWidth = 25.15;
                        btnAudioRecording.ImageHeight = 37;
                    }
                    else if ("System" == curAudioInputType)
                    {
                        btnAudioRecording.SetImages(ImageResFileHelper.GetSvgImage("loudspeak-normal"), ImageResFileHelper.GetSvgImage("loudspeak-hover"), ImageResFileHelper.GetSvgImage("loudspeak-down"));
                        btnAudioRecording.ImageWidth = 38;
                        btnAudioRecording.ImageHeight = 28;
                    }
                }

                // The description is the localized string keyed by the input type name. During an
                // active recording the new sound choice is also passed to RecordManager.
                vm.AudioDescription = Localization.Localization.Get(curAudioInputType);
                if (RecordManager.IsRecording)
                {
                    RecordManager.SetRecordingSoundBehavior(curAudioInputType);
                }
            }
        }

        /// <summary>
        /// Creates a HostVisual for the UI tree and starts an STA background thread that builds the
        /// meter inside it. WaitOne blocks the UI thread until the worker has created spectrum1 and
        /// signalled, so the field is set when this returns. As a background thread it does not
        /// keep the process alive.
        /// </summary>
        System.Windows.Media.Visual CreateSpectrumElement1OnWorkerThread()
        {
            var hostVisual = new System.Windows.Media.HostVisual();
            var notify = new AutoResetEvent(false);

            spectrum1Thread = new Thread(() => SpectrumWorker1ThreadProc(hostVisual, notify));
            spectrum1Thread.SetApartmentState(ApartmentState.STA);
            spectrum1Thread.IsBackground = true;
            spectrum1Thread.Start();
            notify.WaitOne();

            return hostVisual;
        }

        /// <summary>
        /// Same as above for the recording-state meter, which sets spectrum1Recording before
        /// signalling.
        /// </summary>
        System.Windows.Media.Visual CreateSpectrumRecordingElement1OnWorkerThread()
        {
            var hostVisual = new System.Windows.Media.HostVisual();
            var notify = new AutoResetEvent(false);

            spectrum1ThreadRecording = new Thread(() => SpectrumWorker1ThreadProcRecording(hostVisual, notify));
            spectrum1ThreadRecording.SetApartmentState(ApartmentState.STA);
            spectrum1ThreadRecording.IsBackground = true;
            spectrum1ThreadRecording.Start();
            notify.WaitOne();

            return hostVisual;
        }

        /// <summary>
        /// Runs on the worker: makes a new meter the root of a presentation source over hostVisual,
        /// signals the waiting UI thread, then pumps this thread's dispatcher so the meter can
        /// render and accept Invoke calls. Any exception is only logged and ends the thread.
        /// </summary>
        void SpectrumWorker1ThreadProc(System.Windows.Media.HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                var pSource = new VisualTargetPresentationSource(hostVisual);
                spectrum1 = new AudioSpectrum();
                spectrum1.InitLayout(24, 3);
                pSource.RootVisual = spectrum1;

                notify.Set();

                System.Windows.Threading.Dispatcher.Run();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while spectrum1 Dispatcher Run, {0}.", ex.Message);
            }
        }

        /// <summary>
        /// Recording-state twin of SpectrumWorker1ThreadProc, filling spectrum1Recording instead.
        /// </summary>
        void SpectrumWorker1ThreadProcRecording(System.Windows.Media.HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                var pSource = new VisualTargetPresentationSource(hostVisual);
                spectrum1Recording = new AudioSpectrum();
                spectrum1Recording.InitLayout(24, 3);
                pSource.RootVisual = spectrum1Recording;

                notify.Set();

                System.Windows.Threading.Dispatcher.Run();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error SpectrumWorker1ThreadProcRecording, {0}.", ex.Message);
            }
        }

        /// <summary>
        /// Smooths volume over the last ten samples: each sample goes into slot audioVolumeIndex
        /// mod 10, then the filled slots are summed and divided by ten. E.g. with ten samples
        /// stored, nine of 0.5 and one of 1.0, the average is 0.55. The result goes as three equal
        /// values to the meter of the showing control set.
        /// </summary>
        void OnCurAudioVolumeChanged()
        {
            double max = 1;
            double strength = vm.UIRecOptions.CurAudioVolume * max;

            audioVolumes[(audioVolumeIndex++) % 10] = strength;
            var avgvol = 0.0;
            for (int i = 0; i < audioVolumeIndex && i < 10; i++)
            {
                avgvol += audioVolumes[i] / 10.0;
            }

            if (vm.RecordingCtrlsVisibility != Visibility.Visible)
            {
                // Invoke runs on the meter's own thread and blocks until done; FromThread gives
                // null if that thread has no dispatcher, and then nothing is sent. The IsVisible
                // check skips updates to a hidden meter.
                System.Windows.Threading.Dispatcher.FromThread(spectrum1Thread)?.Invoke(() =>
                {
                    if (spectrum1.IsVisible)
                    {
                        spectrum1.SetData(
                            new double[]
                            {
                                avgvol, avgvol, avgvol
                            });
                    }
                } );
            }
            else
            {
                System.Windows.Threading.Dispatcher.FromThread(spectrum1ThreadRecording)?.Invoke(() =>
                {
                    if (spectrum1Recording.IsVisible)
                    {
                        spectrum1Recording.SetData(new double[] {
                            avgvol, avgvol, avgvol
                        });
                    }
                });
            }
        }

        /// <summary>
        /// Maps the region mode to the button that gets its active icon: Fullscreen to the screen
        /// button, the region-style modes to the region button. Any other mode leaves both buttons
        /// unchanged.
        /// </summary>
        void OnRegionModeChanged()
        {
            bool? showAsFullscreen = null;
            switch (vm.UIRecOptions.RegionMode)
            {
                case RecordModel.SupportedRegionMode.Fullscreen:
                    showAsFullscreen = true;
                    break;
                case RecordModel.SupportedRegionMode.Custom:
                case RecordModel.SupportedRegionMode.AroundMouse:
                case RecordModel.SupportedRegionMode.FixedSize:
                case RecordModel.SupportedRegionMode.Window:
                    showAsFullscreen = false;
                    break;
            }

            if (showAsFullscreen == true)
            {
                this.RegionShowAsFullscreen();
            }
            else if (showAsFullscreen == false)
            {
                this.RegionShowAsRegion();
            }
        }

        /// <summary>
        /// Also refreshes the per-screen check marks so the screen button's description names the
        /// chosen screen.
        /// </summary>
        void RegionShowAsFullscreen()
        {
            btnSelectScreen.NormalImage = ImageResFileHelper.GetSvgImage("screenRecord");
            btnSelectScreen.HoverImage = ImageResFileHelper.GetSvgImage("screenRecordHover");
            btnSelectScreen.PressedImage = ImageResFileHelper.GetSvgImage("screenRecordDown");
            btnSelectScreen.ImageWidth = 30;
            btnSelectScreen.ImageHeight = 30;

            UpdateSelectedScreen();

            btnSelectScreen.Description = DescribeAllScreen;
        }

        void RegionShowAsRegion()
        {
            btnSelectRegion.NormalImage = ImageResFileHelper.GetSvgImage("selectScreenMode");
            btnSelectRegion.HoverImage = ImageResFileHelper.GetSvgImage("selectScreenModeHover");
            btnSelectRegion.PressedImage = ImageResFileHelper.GetSvgImage("selectScreenModeDown");
            btnSelectRegion.ImageWidth = 33;
            btnSelectRegion.ImageHeight = 37;

            btnSelectRegion.Description = LangEx.Get("DescribeArea");
        }

        /// <summary>
        /// Screen button description built by UpdateSelectedScreen, such as the localized text plus
        /// the chosen screen number; reused by OnLanguageChanged and RegionShowAsFullscreen.
        /// </summary>
        string DescribeAllScreen;
        /// <summary>
        /// Checks the screen menu entry whose string tag equals SelectedScreen and takes the last
        /// character of its header as the screen number, e.g. a header ending in 2 gives "2".
        /// </summary>
        void UpdateSelectedScreen()
        {
            if (vm == null)
            {
                return;
            }
            string screenNumber = "";
            if (meuScreens.Items.Count > 0)
            {
                foreach (var x in meuScreens.Items)
                {
                    var item = x as MenuItemEx;
                    if (item != null)
                    {
                        item.IsChecked = (item.Tag as string) == vm.UIRecOptions.SelectedScreen;
                        if (item.IsChecked)
                        {
                            string n = item.Header as string;
                            if (!string.IsNullOrEmpty(n))
                                screenNumber = n.Substring(n.Length - 1);
                        }
                    }
                }
            }

            // With screen devices present, the numbered description is used. If no item is
            // checked, screenNumber stays empty.
            if (vm.UIRecOptions.ScreenDevices.Length != 0)
            {
                DescribeAllScreen = Localization.Localization.Get("DescribeAllScreen2") + screenNumber;
            }
            else
            {
                DescribeAllScreen = Localization.Localization.Get("DescribeAllScreen");
            }
            
            // The description is applied to the screen button only in full-screen mode; other
            // modes keep their own description.
            if (vm.UIRecOptions.RegionMode == RecordModel.SupportedRegionMode.Fullscreen)
            {
                btnSelectScreen.Description = DescribeAllScreen;
            }
        }

        /// <summary>
        /// Shows the no-webcam message through the main control's tip text and visibility.
        /// </summary>
        void NoneWebcamClickTip()
        {
            ViewModelLocator.Instance.Main.MainRecControl.AlreadyTip = Localization.Localization.Get("WebCamNone");
            ViewModelLocator.Instance.Main.MainRecControl.AlreadyTipVisibility = Visibility.Visible;
        }
    }
}
