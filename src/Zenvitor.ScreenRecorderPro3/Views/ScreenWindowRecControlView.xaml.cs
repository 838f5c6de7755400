/*
 * Code-behind for a recording control panel that takes its view model from ViewModelLocator on
 * Loaded and reflects the chosen audio source in two parallel sets of audio buttons and menus. It
 * also shows the input volume in two audio spectrum visuals. One set (btnAudio, meuAudios,
 * spectrum1) serves the idle panel, and the other (the Recording-suffixed controls) serves while
 * RecordingCtrlsVisibility is Visible. Every audio update checks that property to pick a set.
 * After load, view model PropertyChanged notifications drive the updates. Each spectrum lives on
 * its own STA thread with its own dispatcher and is hosted in this control's tree through a
 * HostVisual, so volume data is pushed to it with Dispatcher.Invoke.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.Utils.Record;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// ScreenWindowRecControlView.xaml 的交互逻辑
    /// </summary>
    public partial class ScreenWindowRecControlView : UserControl
    {
        log4net.ILog log = log4net.LogManager.GetLogger(typeof(ScreenWindowRecControlView));

        /// <summary>
        /// Set in OnLoaded from the DataContext; the handlers below read it after that point.
        /// </summary>
        private ScreenWindowRecControlViewModel vm = null;

        /// <summary>
        /// Worker threads and the spectrum visuals they own. A WPF visual belongs to the thread
        /// that created it, which is why OnCurAudioVolumeChanged reaches each spectrum through
        /// Dispatcher.FromThread.
        /// </summary>
        private Thread spectrum1Thread;
        private AudioSpectrum spectrum1;
        private Thread spectrum1ThreadRecording;
        private AudioSpectrum spectrum1Recording;

        public ScreenWindowRecControlView()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;

            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // 绑定 ViewModel
            this.DataContext = ViewModelLocator.Instance.Main.MainRecControl.ScreenWindowRecControl;

            // vm must be assigned before the subscriptions and Init calls below, because each of
            // them reads it.
            vm = this.DataContext as ScreenWindowRecControlViewModel;
            if (vm != null)
            {
                vm.HistoryMenuItemChanged += SetHistoryMenuItem;
                vm.PropertyChanged += OnVMPropertyChanged;

                InitPresetRegions();
                InitScreenDevices();
                // The audio buttons are set up now only when the view model flags it; otherwise
                // InitAudios runs later from the NeedUpdateAudio notification.
                if (vm.NeedUpdateAudio)
                {
                    InitAudios();
                }

            }

            // Applies the current language once, then follows later language switches.
            OnLanguageChanged();
            Localization.Localization.LanguageChanged += OnLanguageChanged;

            // Each call blocks the UI thread until its worker has built the spectrum and
            // signalled, so the returned HostVisual already has its root visual when it is placed
            // in the wrapper.
            spectrum1Wrapper.Child = CreateSpectrumElement1OnWorkerThread();
            spectrum1WrapperRecording.Child = CreateSpectrumRecordingElement1OnWorkerThread();

            UpdateNonRecordingCtrlsVisibility();
            UpdateSelectedAudio();
        }

        private void OnLanguageChanged()
        {
            btnAudio.ToolTip = vm.UIRecOptions.CanRecordAudio ? null : Localization.Localization.Get("NoAudioDeviceAvailable");

            // 触发语言相关的绑定刷新，更新 ViewModel.AudioDescription
            vm?.RaisePropertyChanged("SelectedAudioInput");
        }

        /// <summary>
        /// Routes view model notifications by property name and ignores any other name. Only the
        /// NeedUpdateAudio case is sent synchronously to the application dispatcher before the
        /// audio buttons are rebuilt; the other cases run on whichever thread raised the event.
        /// </summary>
        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "CurAudioVolume":
                    OnCurAudioVolumeChanged();
                    break;
                case "SelectedAudioInput":
                case "RecordAudioEnabled":
                    UpdateSelectedAudio();
                    break;
                case "NeedUpdateAudio":
                    App.Current.Dispatcher.Invoke(() => { InitAudios(); });
                    break;
                case "NonRecordingCtrlsVisibility":
                    UpdateNonRecordingCtrlsVisibility();
                    break;
                default:
                    break;
            }
        }

        private void UpdateNonRecordingCtrlsVisibility()
        {
            // Game mode keeps the region grid collapsed whatever the view model's
            // NonRecordingCtrlsVisibility says.
            if (vm.UIRecOptions.GameModeOn)
            {
                gridRegion.Visibility = Visibility.Collapsed;
                return;
            }

            gridRegion.Visibility = vm.UIRecOptions.NonRecordingCtrlsVisibility;
        }

        /// <summary>
        /// Clearing ContextMenu stops a right-click from opening a menu on the button; the audio
        /// menu is opened from code through OnButtonShowingDropdown instead.
        /// </summary>
        private void btnAudio_Initialized(object sender, EventArgs e)
        {
            btnAudio.ContextMenu = null;
        }

        /// <summary>
        /// Keeps the button's dropdown state in step when the menu closes some other way, such as a
        /// click elsewhere, so the next click toggles it open again.
        /// </summary>
        private void meuAudios_Closed(object sender, RoutedEventArgs e)
        {
            btnAudio.ShowingDropdown = false;
        }


        /// <summary>
        /// Reports the dropdown being opened as a usage event.
        /// </summary>
        private void meuAudios_Opened(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound_drop");
        }

        /// <summary>
        /// Does nothing when audio can't be recorded. Otherwise it flips ShowingDropdown and opens
        /// or closes meuAudios to match.
        /// </summary>
        private void btnAudio_Click(object sender, RoutedEventArgs e)
        {
            if (!vm.UIRecOptions.CanRecordAudio)
            {
                return;
            }

            btnAudio.ShowingDropdown = !btnAudio.ShowingDropdown;

            OnButtonShowingDropdown(btnAudio, meuAudios);
        }

        /// <summary>
        /// Performs the same sync as the click path when ShowingDropdown changes from elsewhere,
        /// for example when meuAudios_Closed sets it to false.
        /// </summary>
        private void btnAudio_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnAudio, meuAudios);
        }

        /// <summary>
        /// The handlers from here to OnButtonShowingDropdown are the recording-time counterparts of
        /// those above, wired to btnAudioRecording and meuAudiosRecording.
        /// </summary>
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

        private void btnAudioRecording_Click(object sender, RoutedEventArgs e)
        {
            if (!vm.UIRecOptions.CanRecordAudio)
            {
                return;
            }

            btnAudioRecording.ShowingDropdown = !btnAudioRecording.ShowingDropdown;

            OnButtonShowingDropdown(btnAudioRecording, meuAudiosRecording);
        }

        private void btnAudioRecording_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnAudioRecording, meuAudiosRecording);
        }


        /// <summary>
        /// Cleared and rebuilt on each SetHistoryMenuItem call.
        /// </summary>
        private List<MenuItemEx> historyMenuItemList = new List<MenuItemEx>();
        /// <summary>
        /// Runs on load and whenever the view model raises HistoryMenuItemChanged. It first lets
        /// UIRecOptions refresh its history regions, then turns each usable history rectangle into
        /// a menu item whose Tag carries the rectangle info.
        /// </summary>
        private void SetHistoryMenuItem()
        {
            UIRecOptions.Instance.UpdateHistoryRegionByFixed();

            // 显示历史选区
            historyMenuItemList.Clear();
            DrawingRectangleInfo[] rcs = vm.HistoryRegionRectangles;
            foreach (DrawingRectangleInfo rc in rcs)
            {
                // A rectangle is skipped only when both width and height are zero; a 0×50
                // rectangle still gets an item.
                if (rc.DrawingRectangle.Width == 0 && rc.DrawingRectangle.Height == 0)
                {
                    continue;
                }

                // IsBackCheck is set when BackPressRegionList holds a region whose width, height,
                // left and top all exactly equal this rectangle's.
                MenuItemEx mi = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    Header = rc.Desc,
                    Tag = rc,
                    IconMargin = new Thickness(5, 1, 0, 1),
                    HasBackIcon = true,
                    IsBackCheck = vm.UIRecOptions.BackPressRegionList.Any(
                        o =>
                            o.Width == rc.DrawingRectangle.Width &&
                            o.Height == rc.DrawingRectangle.Height &&
                            o.Left == rc.DrawingRectangle.Left &&
                            o.Top == rc.DrawingRectangle.Top)
                };
                mi.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");

                historyMenuItemList.Add(mi);
            }
        }

        /// <summary>
        /// When ShowingDropdown is true, opens the menu below the button, or below its CheckElement
        /// when one exists. When it is false, closes the menu if it is open. Null arguments do
        /// nothing.
        /// </summary>
        private void OnButtonShowingDropdown(MainCircleImageButton button, ContextMenu menu)
        {
            if (button == null || menu == null)
            {
                return;
            }

            if (button.ShowingDropdown)
            {
                menu.PlacementTarget = button.CheckElement ?? button;
                menu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;

                menu.IsOpen = true;
            }
            else
            {
                if (menu.IsOpen)
                {
                    menu.IsOpen = false;
                }
            }
        }
        private void InitPresetRegions()
        {
            if (vm == null)
            {
                return;
            }

            // History menu items are built only when at least one stored rectangle exists.
            if (vm.HistoryRegionRectangles != null && vm.HistoryRegionRectangles.Length > 0)
            {
                SetHistoryMenuItem();
            }

        }

        private void InitScreenDevices()
        {
            if (vm != null)
            {
                int screenDeviceCount = vm.UIRecOptions.ScreenDevices.Length;
            }

            if (vm != null)
            {
                int screenDeviceCount = vm.UIRecOptions.ScreenDevices.Length;
            }
        }

        /// <summary>
        /// Sets up whichever audio button is currently in use, then refreshes the checked menu item
        /// and icon. For the idle button, HasAudioBtn needs a Windows version newer than 8, audio
        /// recording to be possible, and either at least one speaker render device or more than one
        /// microphone. For example, 0 speakers and 1 microphone give false, while 0 speakers and 2
        /// microphones give true.
        /// </summary>
        private void InitAudios()
        {
            if (vm == null)
            {
                return;
            }

            if (vm.RecordingCtrlsVisibility != System.Windows.Visibility.Visible)
            {
                // 获取【声音】菜单
                List<string> devices = new List<string>();
                List<string> microphones = new List<string>();

                foreach (var device in RecordModel.AudioDevices)
                {
                    if (device.Type == enumAudioDeviceType.SpeakerRender)
                    {
                        devices.Add(device.Name);
                    }
                    else if (device.Type == enumAudioDeviceType.MicrophoneCapture)
                    {
                        microphones.Add(device.Name);
                    }
                }
                // 主界面声音按钮
                btnAudio.HasDropdown = vm.UIRecOptions.CanRecordAudio;
                btnAudio.HasAudioBtn = AppSettings.IsVersionGreaterThanWin8 && vm.UIRecOptions.CanRecordAudio && (devices.Count >= 1 || microphones.Count > 1);
                btnAudio.IsFunctional = vm.UIRecOptions.CanRecordAudio;
            }
            else
            {
                btnAudioRecording.HasDropdown = vm.UIRecOptions.CanRecordAudio;
                btnAudioRecording.IsFunctional = vm.UIRecOptions.CanRecordAudio;
            }

            UpdateSelectedAudio();
        }

        /// <summary>
        /// Reflects UIRecOptions.SelectedAudioInput and RecordAudioEnabled in the active menu and
        /// button. The three source items are checked only while recording audio is enabled, and
        /// the None item is checked exactly when it is not. With RecordAudioEnabled false and input
        /// "Both", only None is checked. The button icon follows the input string alone, and any
        /// value other than "System", "Microphone" or "Both" leaves the icon as it was.
        /// </summary>
        private void UpdateSelectedAudio()
        {
            if (vm == null)
            {
                return;
            }

            string selectedAudioInput = vm.UIRecOptions.SelectedAudioInput;
            if (vm.RecordingCtrlsVisibility != System.Windows.Visibility.Visible)
            {
                miAudioSystem.IsChecked = vm.UIRecOptions.RecordAudioEnabled && selectedAudioInput == "System";
                miAudioMike.IsChecked = vm.UIRecOptions.RecordAudioEnabled && selectedAudioInput == "Microphone";
                miAudioBoth.IsChecked = vm.UIRecOptions.RecordAudioEnabled && selectedAudioInput == "Both";
                miAudioNone.IsChecked = !vm.UIRecOptions.RecordAudioEnabled;

                if (selectedAudioInput == "Both")
                {
                    btnAudio.SetImages(
                        ImageResFileHelper.GetSvgImage("audioRecord"),
                        ImageResFileHelper.GetSvgImage("audioRecordHover"),
                        ImageResFileHelper.GetSvgImage("audioRecordDown"));
                    btnAudio.ImageWidth = 34;
                    btnAudio.ImageHeight = 34;
                }
                else if (selectedAudioInput == "Microphone")
                {
                    btnAudio.SetImages(
                        ImageResFileHelper.GetSvgImage("microphone-normal"),
                        ImageResFileHelper.GetSvgImage("microphone-hover"),
                        ImageResFileHelper.GetSvgImage("microphone-down"));
                    btnAudio.ImageWidth = 25.15;
                    btnAudio.ImageHeight = 37;
                }
                else if (selectedAudioInput == "System")
                {
                    btnAudio.SetImages(
                        ImageResFileHelper.GetSvgImage("loudspeak-normal"),
                        ImageResFileHelper.GetSvgImage("loudspeak-hover"),
                        ImageResFileHelper.GetSvgImage("loudspeak-down"));
                    btnAudio.ImageWidth = 38;
                    btnAudio.ImageHeight = 28;
                }
            }
            else
            {
                miAudioSystemRecording.IsChecked = vm.UIRecOptions.RecordAudioEnabled && selectedAudioInput == "System";
                miAudioMikeRecording.IsChecked = vm.UIRecOptions.RecordAudioEnabled && selectedAudioInput == "Microphone";
                miAudioBothRecording.IsChecked = vm.UIRecOptions.RecordAudioEnabled && selectedAudioInput == "Both";
                miAudioNoneRecording.IsChecked = !vm.UIRecOptions.RecordAudioEnabled;
                if (selectedAudioInput == "Both")
                {
                    btnAudioRecording.SetImages(
                        ImageResFileHelper.GetSvgImage("audioRecord"),
                        ImageResFileHelper.GetSvgImage("audioRecordHover"),
                        ImageResFileHelper.GetSvgImage("audioRecordDown"));
                    btnAudioRecording.ImageWidth = 34;
                    btnAudioRecording.ImageHeight = 34;
                }
                else if (selectedAudioInput == "Microphone")
                {
                    btnAudioRecording.SetImages(
                        ImageResFileHelper.GetSvgImage("microphone-normal"),
                        ImageResFileHelper.GetSvgImage("microphone-hover"),
                        ImageResFileHelper.GetSvgImage("microphone-down"));
                    btnAudioRecording.ImageWidth = 25.15;
                    btnAudioRecording.ImageHeight = 37;
                }
                else if (selectedAudioInput == "System")
                {
                    btnAudioRecording.SetImages(
                        ImageResFileHelper.GetSvgImage("loudspeak-normal"),
                        ImageResFileHelper.GetSvgImage("loudspeak-hover"),
                        ImageResFileHelper.GetSvgImage("loudspeak-down"));
                    btnAudioRecording.ImageWidth = 38;
                    btnAudioRecording.ImageHeight = 28;
                }
            }

            // The input string also serves as the localization key for the description text.
            vm.AudioDescription = Localization.Localization.Get(selectedAudioInput);

            // While a recording is in progress, the new choice is also handed to RecordManager.
            if (RecordManager.IsRecording)
            {
                RecordManager.SetRecordingSoundBehavior(selectedAudioInput);
            }
        }

        /// <summary>
        /// Starts an STA background thread that builds the idle spectrum and runs its own
        /// dispatcher. The UI thread waits on the AutoResetEvent until that thread has attached the
        /// spectrum to the HostVisual. As a background thread, it does not keep the process alive
        /// at exit.
        /// </summary>
        private Visual CreateSpectrumElement1OnWorkerThread()
        {
            HostVisual spectrumHost = new HostVisual();
            // ManualResetEvent would cause UI thread to block and notice some terrible issues.
            AutoResetEvent notify = new AutoResetEvent(false);
            spectrum1Thread = new Thread(() => SpectrumWorker1ThreadProc(spectrumHost, notify));
            spectrum1Thread.SetApartmentState(ApartmentState.STA);
            spectrum1Thread.IsBackground = true;
            spectrum1Thread.Start();
            notify.WaitOne();
            return spectrumHost;
        }
        
        /// <summary>
        /// Same as above, for the spectrum shown while recording.
        /// </summary>
        private Visual CreateSpectrumRecordingElement1OnWorkerThread()
        {
            HostVisual spectrumHost = new HostVisual();
            // ManualResetEvent would cause UI thread to block and notice some terrible issues.
            AutoResetEvent notify = new AutoResetEvent(false);
            spectrum1ThreadRecording = new Thread(() => SpectrumWorker1ThreadProcRecording(spectrumHost, notify));
            spectrum1ThreadRecording.SetApartmentState(ApartmentState.STA);
            spectrum1ThreadRecording.IsBackground = true;
            spectrum1ThreadRecording.Start();
            notify.WaitOne();
            return spectrumHost;
        }
        
        /// <summary>
        /// Runs on the worker thread. It makes a new AudioSpectrum the root of a presentation
        /// source tied to the HostVisual, signals the waiting UI thread, then blocks in
        /// Dispatcher.Run to process this thread's messages. Exceptions are logged by message.
        /// </summary>
        private void SpectrumWorker1ThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                VisualTargetPresentationSource visualTarget = new VisualTargetPresentationSource(hostVisual);
                spectrum1 = new AudioSpectrum();
                spectrum1.InitLayout(24, 3);

                visualTarget.RootVisual = spectrum1;

                // Set comes after RootVisual is assigned because the UI thread places the
                // HostVisual in the tree as soon as it wakes.
                notify.Set();
                Dispatcher.Run();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error while spectrum1 Dispatcher Run, {0}.", ex.Message);
            }
        }

        private void SpectrumWorker1ThreadProcRecording(HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                VisualTargetPresentationSource visualTarget = new VisualTargetPresentationSource(hostVisual);
                spectrum1Recording = new AudioSpectrum();
                spectrum1Recording.InitLayout(24, 3);

                visualTarget.RootVisual = spectrum1Recording;

                notify.Set();
                Dispatcher.Run();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error SpectrumWorker1ThreadProcRecording, {0}.", ex.Message);
            }
        }

        /// <summary>
        /// Ring buffer of the last 10 volume samples. audioVolumeIndex counts samples, and that
        /// count modulo 10 gives the next slot.
        /// </summary>
        private int audioVolumeIndex;
        private double[] audioVolumes = new double[10];
        /// <summary>
        /// Smooths the volume over the last 10 samples. The sum is always divided by 10, so until
        /// the buffer fills the result is scaled down: after three samples of 0.6 it is 1.8 / 10 =
        /// 0.18. Once 10 samples exist, it is their plain mean. The same value fills all three
        /// spectrum bars.
        /// </summary>
        private void OnCurAudioVolumeChanged()
        {
            double volume = 1;
            double value = vm.UIRecOptions.CurAudioVolume * volume;

            audioVolumes[audioVolumeIndex++ % 10] = value;
            double newValue = 0;
            // The i < audioVolumeIndex bound keeps unwritten slots out of the sum during the first
            // 10 calls.
            for (int i = 0; i < audioVolumeIndex && i < 10; ++i)
            {
                newValue += audioVolumes[i] / 10;
            }

            // The smoothed value goes to the spectrum of whichever control set is visible.
            // FromThread returns null when the worker has no dispatcher, and the ?. then skips the
            // update. Otherwise Invoke waits until the worker thread has run the delegate.
            if (vm.RecordingCtrlsVisibility != System.Windows.Visibility.Visible)
            {
                Dispatcher.FromThread(spectrum1Thread)?.Invoke(
                    new Action(
                        delegate ()
                        {
                            if (spectrum1.IsVisible)
                            {
                                spectrum1.SetData(new double[] { newValue, newValue, newValue });
                            }
                        }));
            }
            else
            {
                Dispatcher.FromThread(spectrum1ThreadRecording)?.Invoke(
                    new Action(delegate ()
                    {
                        if (spectrum1Recording.IsVisible)
                        {
                            spectrum1Recording.SetData(new double[] { newValue, newValue, newValue });
                        }
                    }));
            }
        }
    }
}
