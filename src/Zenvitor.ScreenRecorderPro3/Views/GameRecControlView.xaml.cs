/*
 * Drives the game-recording control strip: an audio-source button with a dropdown menu, a
 * framerate dropdown, and two audio level meters. On Loaded it binds to a view model taken from
 * the locator, subscribes to view-model, language and app-settings change events, and builds each
 * meter on its own STA thread, embedding it here through a HostVisual. There are two parallel sets
 * of audio controls, one for idle and one for while recording; RecordingCtrlsVisibility decides
 * which set is updated. View-model changes set the checked menu items and the audio icon, and
 * volume changes are averaged and passed to the matching meter's thread.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Threading;
using System.Windows.Media;
using System.Windows.Interop;
using System.ComponentModel;

using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.CommUtilities;

using log4net;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class GameRecControlView : UserControl
    {
        #region 变量定义

        /// <summary>
        /// Used by the meter worker threads to log exceptions that end their message loops.
        /// </summary>
        private ILog log = LogManager.GetLogger(typeof(GameRecControlView));
        /// <summary>
        /// Assigned in OnLoaded and null until then; most handlers below check for null before
        /// using it.
        /// </summary>
        private GameRecControlViewModel vm;

        /// <summary>
        /// Owns spectrum1; WPF objects belong to the thread that created them, so the meter can
        /// only be touched through this thread's dispatcher.
        /// </summary>
        private Thread spectrum1Thread;
        private AudioSpectrum spectrum1;

        /// <summary>
        /// Same arrangement as spectrum1Thread, for the meter shown while recording controls are
        /// visible.
        /// </summary>
        private Thread spectrum1ThreadRecording;
        private AudioSpectrum spectrum1Recording;

        /// <summary>
        /// Ring buffer of the last 10 volume samples; audioVolumeIndex counts every sample
        /// received, and that count modulo 10 picks the slot.
        /// </summary>
        private double[] audioVolumes = new double[10];
        private int audioVolumeIndex = 0;

        #endregion

        #region 构造函数

        /// <summary>
        /// The data context is not set here but in OnLoaded.
        /// </summary>
        public GameRecControlView()
        {
            InitializeComponent();

            this.FontFamily = MediaFonts.FontFamilyDefault;
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The view model comes from the locator rather than being inherited from the parent's
            // DataContext.
            this.DataContext = ViewModelLocator.Instance.Main.MainRecControl.GameRecControl;
            vm = this.DataContext as GameRecControlViewModel;
            if (vm != null)
            {
                vm.PropertyChanged += OnVMPropertyChanged;

                // Audio buttons are set up here only if the view model asks for it; otherwise a
                // later NeedUpdateAudio change triggers InitAudios.
                if (vm.NeedUpdateAudio)
                {
                    InitAudios();
                }
            }

            // Called once right away so tooltips are filled before any language-change event
            // arrives.
            OnLanguageChanged();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;

            //------------------------------------------------------- Init

            spectrum1Wrapper.Child = CreateSpectrumElement1OnWorkerThread();
            // Each create call blocks until its worker thread has built its meter, so both meters
            // exist once this line finishes.
            spectrum1WrapperRecording.Child = CreateSpectrumRecordingElement1OnWorkerThread();

            // Brings the icons and checked items in line with the current state on first load.
            UpdateSelectedAudio();
            UpdateGameFramerateShow();
        }

        private void OnLanguageChanged()
        {
            // The tooltip is cleared when audio can be recorded and explains the missing device
            // otherwise.
            btnAudio.ToolTip = vm.UIRecOptions.CanRecordAudio ? null : Localization.Localization.Get("NoAudioDeviceAvailable");

            // Raising SelectedAudioInput runs UpdateSelectedAudio through OnVMPropertyChanged,
            // which refreshes the localized AudioDescription for the new language.
            vm?.RaisePropertyChanged("SelectedAudioInput");

            // The [#NewLine#] token in the localized text becomes a real line break.
            miGameFramerateTitle.BackToolTip = Localization.Localization.Get("GameFramerateTip").Replace("[#NewLine#]","\n");
        }

        #endregion

        #region 属性变更处理

        void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "CurAudioVolume":
                    // Runs on whatever thread raised the notification; OnCurAudioVolumeChanged
                    // marshals to the meter threads itself.
                    OnCurAudioVolumeChanged();
                    break;
                case "SelectedAudioInput":
                case "RecordAudioEnabled":
                    UpdateSelectedAudio();
                    break;
                case "NeedUpdateAudio":
                    // InitAudios touches UI elements, so it is run synchronously on the
                    // application dispatcher in case the notification comes from another thread.
                    Application.Current.Dispatcher.Invoke(InitAudios);
                    break;
                default:
                    break;
            }
        }

        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only the two framerate settings trigger a refresh; other settings are ignored.
            if (e.PropertyName == "RecGameFramerate" || e.PropertyName == "RecGameFramerateMode")
            {
                UpdateGameFramerateShow();
            }
        }

        private void UpdateGameFramerateShow()
        {
            var framerate = AppSettings.RecGameFramerate;
            // Any value other than 120, 60, 30 or 24 is shown as 60, so a stored 50 checks the 60
            // item and uses the 60 icons; the setting itself is not changed.
            if (framerate != 60 && framerate != 30 && framerate != 24 && framerate != 120)
            {
                framerate = 60;
            }

            miGameFramerate120.IsChecked = (framerate == 120);
            miGameFramerate60.IsChecked = (framerate == 60);
            miGameFramerate30.IsChecked = (framerate == 30);
            miGameFramerate24.IsChecked = (framerate == 24);

            // Icon names are built from the framerate, e.g. 30 gives framerate30, framerate30Hover
            // and framerate30Down.
            btnFramerate.SetImages(ImageResFileHelper.GetSvgImage(string.Format("framerate{0}", framerate)), ImageResFileHelper.GetSvgImage(string.Format("framerate{0}Hover", framerate)), ImageResFileHelper.GetSvgImage(string.Format("framerate{0}Down", framerate)));

            // Any mode other than Variable counts as fixed, so exactly one of the two mode items
            // is checked.
            miGameFramerateModeFixed.IsChecked = (AppSettings.RecGameFramerateMode != RecFramerateMode.Variable);
            miGameFramerateModeVariable.IsChecked = (AppSettings.RecGameFramerateMode == RecFramerateMode.Variable);
        }

        #endregion

        #region UI事件处理

        /// <summary>
        /// Keeps the button's dropdown flag in step when the menu closes by other means, such as
        /// clicking elsewhere.
        /// </summary>
        private void meuAudios_Closed(object sender, RoutedEventArgs e)
        {
            btnAudio.ShowingDropdown = false;
        }

        private void meuAudios_Opened(object sender, RoutedEventArgs e)
        {
            // Reports a usage event each time the audio menu opens.
            WpsBehavior.SubmitWpsBehaviorData(
                WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound_drop");
        }

        private void btnAudio_Click(object sender, RoutedEventArgs e)
        {
            // Clicks are ignored when no audio can be recorded, so the menu cannot be opened.
            if (vm.UIRecOptions.CanRecordAudio)
            {
                btnAudio.ShowingDropdown = !btnAudio.ShowingDropdown;
                OnButtonShowingDropdown(btnAudio, meuAudios);
            }
        }

        private void btnAudio_Initialized(object sender, EventArgs e)
        {
            // With ContextMenu cleared, right-click opens nothing; the dropdown only opens through
            // OnButtonShowingDropdown.
            btnAudio.ContextMenu = null;
        }

        /// <summary>
        /// Handles flag changes made from elsewhere, including the Closed handler resetting it.
        /// </summary>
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
            WpsBehavior.SubmitWpsBehaviorData(
                WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound_drop");
        }

        /// <summary>
        /// Same as btnAudio_Click, for the button shown while recording controls are visible.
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

        private void btnFramerate_Initialized(object sender, EventArgs e)
        {
            btnFramerate.ContextMenu = null;
        }

        private void meuFramerates_Closed(object sender, RoutedEventArgs e)
        {
            btnFramerate.ShowingDropdown = false;
        }

        /// <summary>
        /// Unlike the audio buttons, this toggle has no availability check.
        /// </summary>
        private void btnFramerate_Click(object sender, RoutedEventArgs e)
        {
            btnFramerate.ShowingDropdown = !btnFramerate.ShowingDropdown;
            OnButtonShowingDropdown(btnFramerate, meuFramerates);
        }

        #endregion

        #region 辅助函数

        private void SetHistoryMenuItem()
        {
        }

        /// <summary>
        /// Opens the menu under the button's CheckElement, or under the button itself when that is
        /// null; closes it only when it is open.
        /// </summary>
        private void OnButtonShowingDropdown(MainCircleImageButton button, ContextMenu menu)
        {
            if (button != null && menu != null)
            {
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
        }

        /// <summary>
        /// Only the audio button for the current mode gets its dropdown and enabled state set from
        /// CanRecordAudio; the other button is left as it was.
        /// </summary>
        private void InitAudios()
        {
            if (vm != null)
            {
                if (vm.RecordingCtrlsVisibility == Visibility.Visible)
                {
                    btnAudioRecording.HasDropdown = vm.UIRecOptions.CanRecordAudio;
                    btnAudioRecording.IsFunctional = vm.UIRecOptions.CanRecordAudio;
                }
                else
                {
                    btnAudio.HasDropdown = vm.UIRecOptions.CanRecordAudio;
                    btnAudio.IsFunctional = vm.UIRecOptions.CanRecordAudio;
                }

                UpdateSelectedAudio();
            }
        }

        /// <summary>
        /// Checks the menu item for the selected source, swaps the matching button icon, refreshes
        /// the description and, while recording, applies the source to the live recording.
        /// </summary>
        private void UpdateSelectedAudio()
        {
            if (vm != null)
            {
                var audioName = vm.UIRecOptions.SelectedAudioInput;

                // The idle controls are updated when recording controls are hidden, the recording
                // controls otherwise.
                if (vm.RecordingCtrlsVisibility != Visibility.Visible)
                {
                    miAudioSystem.IsChecked = (vm.UIRecOptions.RecordAudioEnabled && audioName == "System");
                    miAudioMike.IsChecked = (vm.UIRecOptions.RecordAudioEnabled && audioName == "Microphone");
                    miAudioBoth.IsChecked = (vm.UIRecOptions.RecordAudioEnabled && audioName == "Both");
                    // None is checked whenever audio is disabled, whatever the source name; the
                    // icon still shows the stored source.
                    miAudioNone.IsChecked = (!vm.UIRecOptions.RecordAudioEnabled);

                    // A name other than Both, Microphone or System leaves the current icon and
                    // size as they are.
                    if (audioName == "Both")
                    {
                        btnAudio.SetImages(ImageResFileHelper.GetSvgImage("audioRecord"), ImageResFileHelper.GetSvgImage("audioRecordHover"), ImageResFileHelper.GetSvgImage("audioRecordDown"));
                        btnAudio.ImageWidth = 34;
                        btnAudio.ImageHeight = 34;
                    }
                    else if (audioName == "Microphone")
                    {
                        btnAudio.SetImages(ImageResFileHelper.GetSvgImage("microphone-normal"), ImageResFileHelper.GetSvgImage("microphone-hover"), ImageResFileHelper.GetSvgImage("microphone-down"));
                        btnAudio.ImageWidth = 25.15;
                        btnAudio.ImageHeight = 37;
                    }
                    else if (audioName == "System")
                    {
                        btnAudio.SetImages(ImageResFileHelper.GetSvgImage("loudspeak-normal"), ImageResFileHelper.GetSvgImage("loudspeak-hover"), ImageResFileHelper.GetSvgImage("loudspeak-down"));
                        btnAudio.ImageWidth = 38;
                        btnAudio.ImageHeight = 28;
                    }
                }
                else
                {
                    miAudioSystemRecording.IsChecked = (vm.UIRecOptions.RecordAudioEnabled && audioName == "System");
                    miAudioMikeRecording.IsChecked = (vm.UIRecOptions.RecordAudioEnabled && audioName == "Microphone");
                    miAudioBothRecording.IsChecked = (vm.UIRecOptions.RecordAudioEnabled && audioName == "Both");
                    miAudioNoneRecording.IsChecked = (!vm.UIRecOptions.RecordAudioEnabled);

                    if (audioName == "Both")
                    {
                        btnAudioRecording.SetImages(ImageResFileHelper.GetSvgImage("audioRecord"), ImageResFileHelper.GetSvgImage("audioRecordHover"), ImageResFileHelper.GetSvgImage("audioRecordDown"));
                        btnAudioRecording.ImageWidth = 34;
                        btnAudioRecording.ImageHeight = 34;
                    }
                    else if (audioName == "Microphone")
                    {
                        btnAudioRecording.SetImages(ImageResFileHelper.GetSvgImage("microphone-normal"), ImageResFileHelper.GetSvgImage("microphone-hover"), ImageResFileHelper.GetSvgImage("microphone-down"));
                        btnAudioRecording.ImageWidth = 25.15;
                        btnAudioRecording.ImageHeight = 37;
                    }
                    else if (audioName == "System")
                    {
                        btnAudioRecording.SetImages(ImageResFileHelper.GetSvgImage("loudspeak-normal"), ImageResFileHelper.GetSvgImage("loudspeak-hover"), ImageResFileHelper.GetSvgImage("loudspeak-down"));
                        btnAudioRecording.ImageWidth = 38;
                        btnAudioRecording.ImageHeight = 28;
                    }
                }

                // The source name is used directly as the localization key.
                vm.AudioDescription = Localization.Localization.Get(audioName);

                // During a recording the change also reaches the recorder, not just the UI.
                if (RecordManager.IsRecording)
                {
                    RecordManager.SetRecordingSoundBehavior(audioName);
                }
            }
        }

        #endregion

        #region 声音可视化显示

        /// <summary>
        /// HostVisual lets a visual tree owned by another thread appear in this control; WaitOne
        /// blocks until the worker signals, so spectrum1 is assigned before the visual is returned.
        /// </summary>
        private Visual CreateSpectrumElement1OnWorkerThread()
        {
            HostVisual hostVisual = new HostVisual();
            AutoResetEvent resetEvent = new AutoResetEvent(false);
            this.spectrum1Thread = new Thread(() => { SpectrumWorker1ThreadProc(hostVisual, resetEvent); });
            // WPF objects need an STA thread; the background flag stops this thread from keeping
            // the process alive.
            this.spectrum1Thread.SetApartmentState(ApartmentState.STA);
            this.spectrum1Thread.IsBackground = true;
            this.spectrum1Thread.Start();
            resetEvent.WaitOne();
            return hostVisual;
        }

        private Visual CreateSpectrumRecordingElement1OnWorkerThread()
        {
            HostVisual hostVisual = new HostVisual();
            AutoResetEvent resetEvent = new AutoResetEvent(false);
            this.spectrum1ThreadRecording = new Thread(() => { SpectrumWorker1ThreadProcRecording(hostVisual, resetEvent); });
            this.spectrum1ThreadRecording.SetApartmentState(ApartmentState.STA);
            this.spectrum1ThreadRecording.IsBackground = true;
            this.spectrum1ThreadRecording.Start();
            resetEvent.WaitOne();
            return hostVisual;
        }

        private void SpectrumWorker1ThreadProc(HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                // The presentation source connects this thread's visual tree to the HostVisual
                // owned by the UI thread.
                VisualTargetPresentationSource vs = new VisualTargetPresentationSource(hostVisual);
                spectrum1 = new AudioSpectrum();
                spectrum1.InitLayout(24, 3);

                vs.RootVisual = spectrum1;

                // Signalled only after RootVisual is set, which releases the UI thread waiting in
                // WaitOne.
                notify.Set();

                // Pumps this thread's messages until its dispatcher shuts down; meter updates
                // arrive as Invoke calls from OnCurAudioVolumeChanged.
                Dispatcher.Run();
            }
            catch (Exception ex)
            {
                // Only the message is logged and the thread ends, so the meter stops updating.
                log.ErrorFormat("Error while spectrum1 Dispatcher Run, {0}.", ex.Message);
            }
        }

        private void SpectrumWorker1ThreadProcRecording(HostVisual hostVisual, AutoResetEvent notify)
        {
            try
            {
                VisualTargetPresentationSource vs = new VisualTargetPresentationSource(hostVisual);
                spectrum1Recording = new AudioSpectrum();
                spectrum1Recording.InitLayout(24, 3);

                vs.RootVisual = spectrum1Recording;

                // Same hand-off as the idle meter: signal after the root visual is attached.
                notify.Set();

                Dispatcher.Run();
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error SpectrumWorker1ThreadProcRecording, {0}.", ex.Message);
            }
        }

        /// <summary>
        /// Divides each filled slot by 10 rather than by the sample count, so the level ramps up:
        /// three samples of 0.5 give 0.15, and only from the tenth sample on is it a true average
        /// of the last ten.
        /// </summary>
        private void OnCurAudioVolumeChanged()
        {
            // A factor of 1 leaves the volume unchanged.
            double amplificationFactor = 1;//放大倍数

            double val = vm.UIRecOptions.CurAudioVolume * amplificationFactor;
            // The 13th sample (index 12) lands in slot 2, overwriting the 3rd sample.
            audioVolumes[(audioVolumeIndex++) % 10] = val;

            //平均音量
            double aVolume = 0;
            // Stops at the number of samples received so far, capped at 10.
            for (int i = 0; i < audioVolumeIndex && i < 10; i++)
            {
                aVolume += audioVolumes[i] / 10;
            }

            if (vm.RecordingCtrlsVisibility != Visibility.Visible)
            {
                // FromThread returns null when the thread has no dispatcher, and the update is
                // then skipped; Invoke is synchronous, so the caller waits for the meter thread.
                Dispatcher.FromThread(spectrum1Thread)?.Invoke(new Action(() =>
                {
                    // A hidden meter is not redrawn; all three bars get the same averaged value.
                    if (spectrum1.IsVisible)
                    {
                        spectrum1.SetData(new double[] { aVolume, aVolume, aVolume });
                    }
                }));
            }
            else
            {
                Dispatcher.FromThread(spectrum1ThreadRecording)?.Invoke(new Action(() => {
                    if (spectrum1Recording.IsVisible)
                    {
                        spectrum1Recording.SetData(new double[] { aVolume, aVolume, aVolume });
                    }
                }));
            }
        }

        #endregion
    }
}
