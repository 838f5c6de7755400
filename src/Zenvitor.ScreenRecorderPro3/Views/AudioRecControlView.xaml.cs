/*
 * Shows the audio-source button of the recording panel and keeps its dropdown menu, icon and check
 * marks in step with the view model's selected audio input. It also drives a live level spectrum.
 * On load the view binds to the shared AudioRecControl view model, listens for its property
 * changes and for language changes, and builds the spectrum on its own STA thread, which runs a
 * separate dispatcher. Selection changes flow from the view model through UpdateSelectedAudio,
 * which also restarts or stops the wave-polling task. That task reads sample levels from the view
 * model about every 100 ms and hands scaled values to the spectrum through the worker thread's
 * dispatcher.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using GalaSoft.MvvmLight;
using System.Windows.Threading;
using System.ComponentModel;
using System.Collections.Generic;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Controls;
using log4net;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// AudioRecControlView.xaml 的交互逻辑
    /// </summary>
    public partial class AudioRecControlView : UserControl
    {
        /// <summary>
        /// Set in OnLoaded; handlers that run after load assume it is set.
        /// </summary>
        private AudioRecControlViewModel vm;
        /// <summary>
        /// Created and owned by the spectrum worker thread; other threads reach it only through
        /// that thread's dispatcher, as CheckDataWaveProc does.
        /// </summary>
        private AudioSpectrum spectrum2;
        /// <summary>
        /// Kept so that Dispatcher.FromThread can find the spectrum's dispatcher.
        /// </summary>
        private Thread spectrum2Thread;
        private static readonly ILog log = LogManager.GetLogger(typeof(AudioRecControlView));
        /// <summary>
        /// Token source of the current wave-polling task, null while no polling is requested;
        /// replacing it cancels the previous task.
        /// </summary>
        private CancellationTokenSource waveTokenSource;

        /// <summary>
        /// default constructor
        /// </summary>
        public AudioRecControlView()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;
            // Setup that reads the view model and the named controls waits for Loaded.
            Loaded += OnLoaded;
        }
        
        /// <summary>
        /// init viewmodel and audio list
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The view model comes from the global locator, not from an inherited DataContext, so
            // this view always shows the same shared instance.
            DataContext = ViewModelLocator.Instance.Main.MainRecControl.AudioRecControl;
            vm = DataContext as AudioRecControlViewModel;
            if(vm!=null)
            {
                vm.PropertyChanged += OnVMPropertyChanged;
                // The menu state is built here only when the view model asks for it; later
                // requests arrive through OnVMPropertyChanged.
                if(vm.NeedUpdateAudio)
                {
                    InitAudios();
                }
            }
            // Blocks until the worker thread has attached the spectrum, then hosts it here; see
            // CreateSpectrumElementOnWorkerThread.
            spectrum2Wrapper.Child = CreateSpectrumElementOnWorkerThread();
            // Called once directly so that the tooltip and description match the current language
            // before any change event arrives.
            OnLanguageChanged();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            UpdateSelectedAudio();
        }

        /// <summary>
        /// on language changed
        /// </summary>
        private void OnLanguageChanged()
        {
            // The tooltip appears only when no audio device is available, explaining why the
            // button is disabled.
            btnAudio.ToolTip = vm.UIRecOptions.CanRecordAudio ? null : Localization.Localization.Get("NoAudioDeviceAvailable");
            // Raising SelectedAudioInput on the view model refreshes its bindings and also loops
            // back through OnVMPropertyChanged into UpdateSelectedAudio, which re-localizes
            // AudioDescription.
            vm?.RaisePropertyChanged(nameof(UIRecOptions.SelectedAudioInput));
        }
        
        /// <summary>
        /// 初始化audio的选项菜单
        /// </summary>
        private void InitAudios()
        {
            if(vm!=null)
            {
                var audioInput = new List<string>();
                var audioOutput = new List<string>();
                // Devices are split by type; any type other than input or output is ignored.
                foreach (var item in RecordModel.AudioDevices)
                {
                    if (item.Type == enumAudioDeviceType.AudioInput)
                    {
                        audioInput.Add(item.Name);
                    }
                    else if (item.Type == enumAudioDeviceType.AudioOutput)
                    {
                        audioOutput.Add(item.Name);
                    }
                }

                btnAudio.HasDropdown = vm.UIRecOptions.CanRecordAudio;
                // The extra audio button needs Windows 8 or later, the ability to record audio,
                // and either at least one input or more than one output; for example, zero inputs
                // and a single output give false.
                btnAudio.HasAudioBtn = AppSettings.IsVersionGreaterThanWin8 && vm.UIRecOptions.CanRecordAudio &&
                    (audioInput.Count >= 1 || audioOutput.Count > 1);
                btnAudio.IsFunctional = vm.UIRecOptions.CanRecordAudio;
                
                UpdateSelectedAudio();
            }
        }

        /// <summary>
        /// update audio button icon and
        /// </summary>
        private void UpdateSelectedAudio()
        {
            if(vm!=null)
            {
                try
                {
                    var audio = vm.UIRecOptions.SelectedAudioInput;
                    // At most one of the three source items is checked, and only while recording
                    // audio is enabled; None is checked exactly when it is disabled.
                    miAudioSystem.IsChecked = vm.UIRecOptions.RecordAudioEnabled && audio == "System";
                    miAudioMike.IsChecked = vm.UIRecOptions.RecordAudioEnabled && audio == "Microphone";
                    miAudioBoth.IsChecked = vm.UIRecOptions.RecordAudioEnabled && audio == "Both";
                    miAudioNone.IsChecked = !vm.UIRecOptions.RecordAudioEnabled;
                    // A value other than the three known strings leaves the previous icon and size
                    // in place.
                    if (audio == "Both")
                    {
                        btnAudio.SetImages(Helpers.ImageResFileHelper.GetSvgImage("audioRecord"),
                            Helpers.ImageResFileHelper.GetSvgImage("audioRecordHover"),
                            Helpers.ImageResFileHelper.GetSvgImage("audioRecordDown"));
                        btnAudio.ImageWidth = 34;
                        btnAudio.ImageHeight = 34;
                    }
                    else if (audio == "Microphone")
                    {
                        btnAudio.SetImages(Helpers.ImageResFileHelper.GetSvgImage("microphone-normal"),
                            Helpers.ImageResFileHelper.GetSvgImage("microphone-hover"),
                            Helpers.ImageResFileHelper.GetSvgImage("microphone-down"));
                        btnAudio.ImageWidth = 25.15;
                        btnAudio.ImageHeight = 37;
                    }
                    else if (audio == "System")
                    {
                        btnAudio.SetImages(Helpers.ImageResFileHelper.GetSvgImage("loudspeak-normal"),
                            Helpers.ImageResFileHelper.GetSvgImage("loudspeak-hover"),
                            Helpers.ImageResFileHelper.GetSvgImage("loudspeak-down"));
                        btnAudio.ImageWidth = 38;
                        btnAudio.ImageHeight = 28;
                    }

                    // The raw selection string doubles as the localization key.
                    vm.AudioDescription = Localization.Localization.Get(audio);
                    // While a recording is running, the new source is applied to it at once, not
                    // only to the next recording.
                    if (RecordManager.IsRecording)
                    {
                        RecordManager.SetRecordingSoundBehavior(audio);
                    }
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("UpdateSelectedAudio Error:{0}", ex.ToString());
                }
                
            }

            // This runs even when polling has not changed, so each call while
            // CheckingAudioWaveData is true starts a fresh polling task in place of the old one.
            OnCheckingAudioWaveDataChanged();
        }

        /// <summary>
        /// on audio menu closed
        /// </summary>
        private void meuAudios_Closed(object sender, RoutedEventArgs e)
        {
            // Keeps the button's dropdown flag in step when the menu closes by any means, such as
            // a click outside it.
            btnAudio.ShowingDropdown = false;
        }

        /// <summary>
        /// on audio menu opened
        /// </summary>
        private void meuAudios_Opened(object sender, RoutedEventArgs e)
        {
            // Reports a usage event for the sound dropdown through WpsBehavior.
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "sound_drop");
        }

        /// <summary>
        /// btnAudio click will open or close menu
        /// </summary>
        private void btnAudio_Click(object sender, RoutedEventArgs e)
        {
            // With no audio capability the click does nothing, which matches the button being
            // marked non-functional in InitAudios.
            if (vm.UIRecOptions.CanRecordAudio)
            {
                // OnButtonShowingDropdown only sets the menu to match the flag, so calling it
                // again from ShowingDropdownChanged has no further effect.
                btnAudio.ShowingDropdown = !btnAudio.ShowingDropdown;
                OnButtonShowingDropdown(btnAudio, meuAudios);
            }
        }

        /// <summary>
        /// since we have two context menus we should clear the context menu explicitly
        /// </summary>
        private void btnAudio_Initialized(object sender, EventArgs e)
        {
            btnAudio.ContextMenu = null;
        }

        /// <summary>
        /// btnAudio.ShowingDropdown changed
        /// </summary>
        private void btnAudio_ShowingDropdownChanged(object sender, EventArgs e)
        {
            OnButtonShowingDropdown(btnAudio, meuAudios);
        }

        /// <summary>
        /// open or close the specified menu
        /// </summary>
        private void OnButtonShowingDropdown(MainCircleImageButton button, ContextMenu menu)
        {
            if(button!=null && menu!=null)
            {
                if(button.ShowingDropdown)
                {
                    // The menu anchors to the button's CheckElement when it has one, otherwise to
                    // the button itself, and opens below it.
                    menu.PlacementTarget = button.CheckElement ?? button;
                    menu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                    menu.IsOpen = true;
                }
                else if(menu.IsOpen)
                {
                    // Closing is skipped when the menu is already shut, for example after
                    // meuAudios_Closed has cleared the flag.
                    menu.IsOpen = false;
                }
            }
        }

        #region spectrum
        /// <summary>
        /// 创建波动的spectrum
        /// </summary>
        private Visual CreateSpectrumElementOnWorkerThread()
        {
            // A HostVisual lets a visual tree owned by another thread be shown inside this UI
            // thread's tree.
            var hostVisual = new HostVisual();
            // Signals that the worker has attached its root visual.
            var notify = new AutoResetEvent(false);
            try
            {
                spectrum2Thread = new Thread(() => SpectrumWorkerThreadProc(hostVisual, notify));
                // WPF elements need an STA thread; as a background thread it does not keep the
                // process alive.
                spectrum2Thread.SetApartmentState(ApartmentState.STA);
                spectrum2Thread.IsBackground = true;
                spectrum2Thread.Start();
                // The UI thread waits here so that spectrum2 exists and is attached before the
                // host is returned and used.
                notify.WaitOne();
            }
            catch(Exception ex)
            {
                log.ErrorFormat("SpectrumWorkerThreadProc Error:{0}", ex.ToString());
            }

            return hostVisual;
        }

        /// <summary>
        /// the spectrum should be displayed on a different thread than the ui
        /// we need this extra thread to keep it animated while we process data e.g. when "minimize to tray" is enabled
        /// </summary>
        private void SpectrumWorkerThreadProc(object hostVisual, AutoResetEvent notify)
        {
            try
            {
                // Connects the worker's visual tree to the HostVisual created on the UI thread.
                var source = new VisualTargetPresentationSource(hostVisual as HostVisual);

                spectrum2 = new AudioSpectrum
                {
                    Width = 361,
                    Height = 90,
                };

                spectrum2.InitLayout(29, 154);

                source.RootVisual = spectrum2;
                // Released only after RootVisual is set, since the UI thread is blocked on this
                // signal.
                notify.Set();
                // Runs this thread's message loop so the spectrum keeps rendering and
                // Dispatcher.FromThread can return a dispatcher for it; the call returns only when
                // that dispatcher shuts down.
                Dispatcher.Run();
            }
            catch(Exception ex)
            {
                log.ErrorFormat("SpectrumWorkerThreadProc Error:{0}", ex.ToString());
            }
        }

        /// <summary>
        /// 检测vm的相应属性改变通知
        /// </summary>
        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch(e.PropertyName)
            {
                case nameof(AudioRecControlViewModel.CheckingAudioWaveData):
                    OnCheckingAudioWaveDataChanged();
                    break;
                case nameof(UIRecOptions.SelectedAudioInput):
                case nameof(UIRecOptions.RecordAudioEnabled):
                    UpdateSelectedAudio();
                    break;
                case nameof(AudioRecControlViewModel.NeedUpdateAudio):
                    // InitAudios touches controls, so it runs on the application dispatcher, and
                    // the handler waits for it to finish.
                    Application.Current.Dispatcher.Invoke(new Action(InitAudios));
                    break;
            }
        }

        /// <summary>
        /// 检测数据输入, CheckingAudioWaveData的改变
        /// </summary>
        private void OnCheckingAudioWaveDataChanged()
        {
            if(vm.CheckingAudioWaveData)
            {
                // The previous loop stops at its next cancellation check before the new one takes
                // over.
                waveTokenSource?.Cancel();
                waveTokenSource = new CancellationTokenSource();
                var waveToken = waveTokenSource.Token;
                // Passing the token to StartNew also keeps the task from starting at all if it is
                // cancelled before it is scheduled.
                Task.Factory.StartNew(()=>CheckDataWaveProc(waveToken), waveToken);
            }
            else
            {
                waveTokenSource?.Cancel();
                // Cleared so that a later Cancel through ?. does nothing while no task is running.
                waveTokenSource = null;
            }
        }

        /// <summary>
        /// 检测数据输入，改变声音图显示
        /// </summary>
        private void CheckDataWaveProc(CancellationToken token)
        {
            // The loop ends when the view model stops checking or when this task's token is
            // cancelled; the token is only checked after each read, so a cancelled loop may still
            // deliver one last frame.
            while (vm.CheckingAudioWaveData)
            {
                try
                {
                    int[] datas = null;
                    datas = vm.GetAudioWareDataPairSwapped();



                    if (datas != null && datas.Length > 0)
                    {
                        var len = datas.Length;
                        double[] uidata = new double[len];
                        for (int i = 0; i < len; i++)
                        {
                            // Samples are treated as 16-bit amplitudes and scaled to percent:
                            // 16384 gives about 50.0, 32767 gives 100, and anything higher is
                            // capped at 100; only the upper end is capped.
                            var percent = (datas[i] / 32767d) * 100;
                            uidata[i] = percent > 100 ? 100 : percent;
                        }
                        try
                        {
                            // spectrum2 belongs to the worker thread, so SetData is marshaled
                            // there, and Invoke waits until the frame is applied; if that thread
                            // has no dispatcher, FromThread yields null and the frame is dropped.
                            Dispatcher.FromThread(spectrum2Thread)?.Invoke(new Action(()=>
                            {
                                spectrum2.SetData(uidata);
                            }));
                        }
                        catch (Exception ex)
                        {
                            log.ErrorFormat("Error while Audio Task CheckDataWaveProc, {0}.", ex.Message);
                        }
                    }

                    if (token.IsCancellationRequested)
                        break;
                    // Polls about ten times a second.
                    Thread.Sleep(100);
                }
                catch (Exception ex)
                {
                    // Errors are logged and the loop continues, so one bad read does not stop the
                    // spectrum.
                    log.ErrorFormat("Error while Audio Task CheckDataWaveProc2, {0}.", ex.Message);
                }
            }
        }

        #endregion
    }
}
