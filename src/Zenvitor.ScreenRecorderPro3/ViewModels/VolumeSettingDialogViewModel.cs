/*
 * Backs the audio settings dialog. It lists system audio and microphone devices, lets the user
 * pick one of each, toggles audio enhancements, runs short playback or capture tests, and writes
 * the choices to AppSettings on OK. The input mode given to the constructor decides the logo and
 * which device sections are enabled. LoadAudioDevices fills parallel name and GUID arrays that
 * start with a localized Default entry, and changing a selected index re-initializes that device
 * in RecordModel. Handles of running tests from the native media library are kept in AudioMicFile
 * and AudioSystemFile and are stopped on OK or close.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Helpers;
namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VolumeSettingDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Set once in the constructor. Logo, SystemEnabled and MicrophoneEnabled all read it.
        /// </summary>
        private enumAudioInput audioInput;

        /// <summary>
        /// Parallel to systemAudioDevices and microphoneDevices: entry i of the names and entry i
        /// of the GUIDs describe the same device, and a non-empty list starts with "default". These
        /// arrays are null until LoadAudioDevices assigns them, so the index setters do not
        /// initialize devices during the first load.
        /// </summary>
        private string[] audioDevicesGUID;
        private string[] micDevicesGUID;

        private int systemAudioDeviceIndex;

        private string[] systemAudioDevices;

        /// <summary>
        /// System plus microphone shows one icon and microphone only shows another. Every other
        /// mode, including system audio only, shows the loudspeaker icon.
        /// </summary>
        public override ImageSource Logo
        {
            get
            {
                if (audioInput == enumAudioInput.AudioInput_System_Mic)
                {
                     return ImageResFileHelper.GetSvgImage("audioPopTopIcon");
                }
                else if (audioInput == enumAudioInput.AudioInput_Mic)
                {
                    return ImageResFileHelper.GetSvgImage("microphone-1");
                }

                return ImageResFileHelper.GetSvgImage("loudspeak_1");
            }
        }

        public UIRecOptions UIRecOptions
        {
            get
            {
                return UIRecOptions.Instance;
            }
        }

        /// <summary>
        /// True for either mode that records system audio; MicrophoneEnabled below works the same
        /// way for the microphone.
        /// </summary>
        public bool SystemEnabled
        {
            get
            {
                return audioInput == enumAudioInput.AudioInput_System_Mic ||
                    audioInput == enumAudioInput.AudioInput_System;
            }
        }

        public bool MicrophoneEnabled
        {
            get
            {
                return audioInput == enumAudioInput.AudioInput_System_Mic ||
                    audioInput == enumAudioInput.AudioInput_Mic;
            }
        }

        /// <summary>
        /// Every set calls OnAudioDeviceChange, even when the value is unchanged, so the chosen
        /// device is initialized again. An index of -1 sends an empty GUID.
        /// </summary>
        public int SystemAudioDeviceIndex
        {
            get { return systemAudioDeviceIndex; }
            set { Set("SystemAudioDeviceIndex", ref systemAudioDeviceIndex, value); OnAudioDeviceChange(); }
        }

        public string[] SystemAudioDevices
        {
            get { return systemAudioDevices; }
        }

        private int microphoneDeviceIndex;

        public int MicrophoneDeviceIndex
        {
            get { return microphoneDeviceIndex; }
            set { Set("MicrophoneDeviceIndex", ref microphoneDeviceIndex, value); OnMicrophoneDeviceChange(); }
        }

        private string[] microphoneDevices;

        public string[] MicrophoneDevices
        {
            get { return microphoneDevices; }
        }

        private bool audioStronger;

        public bool AudioStronger
        {
            get { return audioStronger; }
            set { Set("AudioStronger", ref audioStronger, value); }
        }
        private bool audioNoiseReduction;

        public bool AudioNoiseReduction
        {
            get { return audioNoiseReduction; }
            set { Set("AudioNoiseReduction", ref audioNoiseReduction, value); }
        }

        private bool audioCollectStrongerChk;
        public bool AudioCollectStrongerChk
        {
            get { return audioCollectStrongerChk; }
            set { Set("AudioCollectStrongerChk", ref audioCollectStrongerChk, value); }
        }
        public string AuditionText
        {
            get { return auditionText; }
            set { Set("AuditionText", ref auditionText, value); }
        }
        public string AuditionMicText
        {
            get { return auditionMicText; }
            set { Set("AuditionMicText", ref auditionMicText, value); }
        }
        public Visibility CollectStrongerVisibility
        {
            get { return collectStrongerVisibility; }
            set { Set("CollectStrongerVisibility", ref collectStrongerVisibility, value); }
        }

        private string auditionText = Localization.Localization.Get("Audition");
        private string auditionMicText = Localization.Localization.Get("Audition");

        /// <summary>
        /// Native handles for running tests; IntPtr.Zero means no test is running.
        /// </summary>
        public IntPtr AudioMicFile = IntPtr.Zero;
        public IntPtr AudioSystemFile = IntPtr.Zero;

        private Visibility collectStrongerVisibility = Visibility.Collapsed;
        public Visibility AuditionSystemVisibility
        {
            get { return auditionSystemVisibility; }
            set { Set("AuditionSystemVisibility", ref auditionSystemVisibility, value); }
        }
        public Visibility AuditionMicVisibility
        {
            get { return auditionMicVisibility; }
            set { Set("AuditionMicVisibility", ref auditionMicVisibility, value); }
        }
        private Visibility auditionSystemVisibility = Visibility.Collapsed;
        private Visibility auditionMicVisibility = Visibility.Collapsed;

        public ICommand OpenSoundDialogCommand { get; private set; }
        public ICommand AuditionSystemCommand { get; private set; }
        public ICommand AuditionMicCommand { get; private set; }

        /// <summary>
        /// Devices are loaded before the commands are created, so the device lists and test buttons
        /// are in place when the view binds.
        /// </summary>
        public VolumeSettingDialogViewModel(enumAudioInput input)
        {
            this.audioInput = input;
            LoadAudioDevices();

            OpenSoundDialogCommand = new RelayCommand<string>((param) =>
            {
                OpenSoundDialogCommandImp(param);
            });

            AuditionSystemCommand = new RelayCommand<string>((param) =>
            {
                AuditionSystemCommandImp(param);
            });
            AuditionMicCommand = new RelayCommand<string>((param) =>
            {
                AuditionMicCommandImp(param);
            });
        }

        /// <summary>
        /// A negative index stores "". Otherwise the GUID at that index is stored, so choosing the
        /// Default entry stores "default". Stronger audio and noise reduction are saved as true
        /// only when RegisterMgr reports the product as registered, whatever the checkboxes show.
        /// LoadAudioDevices must have run first, because GetValueOfArrary reads the arrays' length.
        /// </summary>
        public void SaveAudioDevices()
        {
            AppSettings.RecAudioDevice =
                        SystemAudioDeviceIndex < 0 ? "" : GetValueOfArrary<string>(audioDevicesGUID, SystemAudioDeviceIndex, "");

            AppSettings.RecMicrophoneDevice = 
                MicrophoneDeviceIndex < 0 ? "" : GetValueOfArrary<string>(micDevicesGUID, MicrophoneDeviceIndex, "");

            AppSettings.RecAudioStronger = AudioStronger && RegisterMgr.IsRegistered;
            AppSettings.RecAudioNoiseReduction = AudioNoiseReduction && RegisterMgr.IsRegistered;
            AppSettings.AudioCollectStronger = AudioCollectStrongerChk;

            AppSettings.SaveConfig();
        }

        /// <summary>
        /// Splits RecordModel.AudioDevices by type into names and GUIDs, adds a Default entry,
        /// picks the saved device's index, and then sets option values and which sections are
        /// visible.
        /// </summary>
        private void LoadAudioDevices()
        {
            List<string> systemDevices = new List<string>();
            List<string> mircophoneDevices = new List<string>();

            List<string> audioGUIDs = new List<string>();
            List<string> micGUIDs = new List<string>();

            // Resetting to 0 first gives a starting index when no saved device can be looked up.
            SystemAudioDeviceIndex = 0;
            MicrophoneDeviceIndex = 0;
            foreach (AudioDevice device in RecordModel.AudioDevices)
            {
                if (device.Type == enumAudioDeviceType.Sys_Audio)
                {
                    // The default device name is cached on the shared UIRecOptions and fetched
                    // only while it is still empty.
                    if (string.IsNullOrEmpty(UIRecOptions.SysDefaultName))
                        UIRecOptions.SysDefaultName = WXMediaInfoLib.WXWasapiGetDefaultName(1);

                    systemDevices.Add(device.Name);
                    audioGUIDs.Add(device.GUID);
                }
                else if (device.Type == enumAudioDeviceType.Microphone)
                {
                    if (string.IsNullOrEmpty(UIRecOptions.MicDefaultName))
                        UIRecOptions.MicDefaultName = WXMediaInfoLib.WXWasapiGetDefaultName(0);

                    mircophoneDevices.Add(device.Name);
                    micGUIDs.Add(device.GUID);
                }
            }
            if (AppSettings.RecAudioDevice != "" && audioGUIDs != null && audioGUIDs.Count > 1)
            {
                SystemAudioDeviceIndex = audioGUIDs.IndexOf(AppSettings.RecAudioDevice);
            }
            if (AppSettings.RecMicrophoneDevice != "" && micGUIDs != null && micGUIDs.Count > 1)
            {
                MicrophoneDeviceIndex = micGUIDs.IndexOf(AppSettings.RecMicrophoneDevice);
            }
            // Inserting Default moves every device down by one, so the index is looked up again.
            // Example: GUIDs [A, B] with saved B become ["default", A, B], giving index 2. A saved
            // "default" gives 0, and an empty or unknown setting gives -1.
            if (systemDevices.Count > 0)
            {
                systemDevices.Insert(0, Localization.Localization.Get("Default"));
                audioGUIDs.Insert(0, "default");
                SystemAudioDeviceIndex = audioGUIDs.IndexOf(AppSettings.RecAudioDevice);
            }
            if (mircophoneDevices.Count > 0)
            {
                mircophoneDevices.Insert(0, Localization.Localization.Get("Default"));
                micGUIDs.Insert(0, "default");
                MicrophoneDeviceIndex = micGUIDs.IndexOf(AppSettings.RecMicrophoneDevice);
            }

            // The arrays are assigned only now, after the indices are settled.
            systemAudioDevices = systemDevices.ToArray();
            microphoneDevices = mircophoneDevices.ToArray();
            audioDevicesGUID = audioGUIDs.ToArray();
            micDevicesGUID = micGUIDs.ToArray();
            // Stronger audio and noise reduction show as checked only when both the saved setting
            // and registration allow them.
            AudioStronger = AppSettings.RecAudioStronger && RegisterMgr.IsRegistered;
            AudioNoiseReduction = AppSettings.RecAudioNoiseReduction && RegisterMgr.IsRegistered;
            AudioCollectStrongerChk = AppSettings.AudioCollectStronger;
            // More than one entry means there is at least one real device besides Default.
            if(systemAudioDevices.Count() > 1 || microphoneDevices.Count() > 1)
            {
                CollectStrongerVisibility = Visibility.Visible;
            }
            // The microphone test is offered only when the Windows-version flag is set and a real
            // microphone is listed.
            if(AppSettings.IsVersionGreaterThanWin8 && microphoneDevices.Count() > 1)
            {
                AuditionMicVisibility = Visibility.Visible;
            }
            if (AppSettings.IsVersionGreaterThanWin8)
            {
                if((systemAudioDevices.Count() > 1 || systemAudioDevices.Count() == 1 
                    && systemAudioDevices[0] != Localization.Localization.Get("Default")))
                {
                    AuditionSystemVisibility = Visibility.Visible;
                }
            }
        }

        /// <summary>
        /// Passes the GUID at the current index to RecordModel.InitDevice; an out-of-range index
        /// passes "".
        /// </summary>
        private void OnAudioDeviceChange()
        {
            if (audioDevicesGUID != null)
            {
                RecordModel.InitDevice(GetValueOfArrary<string>(audioDevicesGUID, SystemAudioDeviceIndex, ""), enumAudioDeviceType.Sys_Audio);
            }
        }

        private void OnMicrophoneDeviceChange()
        {
            if (micDevicesGUID != null)
            {
                RecordModel.InitDevice(GetValueOfArrary<string>(micDevicesGUID, MicrophoneDeviceIndex, ""), enumAudioDeviceType.Microphone);
            }
        }

        /// <summary>
        /// "2" passes a different page argument to the sound control panel. "1", any other value
        /// and null all use the same argument.
        /// </summary>
        private void OpenSoundDialogCommandImp(string param)
        {
            switch (param)
            {
                case "1":
                    System.Diagnostics.Process.Start("rundll32.exe", "shell32.dll,Control_RunDLL mmsys.cpl @1");
                    break;
                case "2":
                    System.Diagnostics.Process.Start("rundll32.exe", "shell32.dll,Control_RunDLL mmsys.cpl,,1");
                    break;
                default:
                    System.Diagnostics.Process.Start("rundll32.exe", "shell32.dll,Control_RunDLL mmsys.cpl @1");
                    break;
            }
        }

        /// <summary>
        /// The bound parameter is the button's current caption. The localized Audition text starts
        /// playback of test.mp3 from the current working directory and changes the caption to Stop.
        /// Any other text changes the caption back and stops playback, if a handle exists.
        /// </summary>
        private void AuditionSystemCommandImp(string param)
        {
            string audioFilePath = System.Environment.CurrentDirectory + "\\test.mp3";
            if (param == Localization.Localization.Get("Audition"))
            {
                AuditionText = Localization.Localization.Get("Stop");
                AudioSystemFile = WXMediaInfoLib.WXAudioFilePlayerStart(audioFilePath);
            }
            else
            {
                AuditionText = Localization.Localization.Get("Audition");
                if(AudioSystemFile != IntPtr.Zero)
                {
                    WXMediaInfoLib.WXAudioFilePlayerStop(AudioSystemFile);
                    AudioSystemFile = IntPtr.Zero;
                }    
            }
        }
        /// <summary>
        /// Works as a toggle like the system test, but starts a capture test instead. It passes
        /// "conf" when stronger capture is checked and "default" otherwise.
        /// </summary>
        private void AuditionMicCommandImp(string param)
        {
            if (param == Localization.Localization.Get("Audition"))
            {
                AuditionMicText = Localization.Localization.Get("Stop");
                AudioMicFile = WXMediaInfoLib.WXAudioTestStart(AudioCollectStrongerChk ? "conf" : "default", 0);
            }
            else
            {
                AuditionMicText = Localization.Localization.Get("Audition");
                if(AudioMicFile != IntPtr.Zero)
                {
                    WXMediaInfoLib.WXAudioTestStop(AudioMicFile);
                    AudioMicFile = IntPtr.Zero;
                }
            }
        }
        /// <summary>
        /// Any running tests are stopped before saving, and their handles are then cleared.
        /// </summary>
        protected override bool OnOK()
        {
            base.OnOK();
            if (AudioMicFile != IntPtr.Zero)
            {
                WXMediaInfoLib.WXAudioTestStop(AudioMicFile);
                AudioMicFile = IntPtr.Zero;
            }
            if (AudioSystemFile != IntPtr.Zero)
            {
                WXMediaInfoLib.WXAudioFilePlayerStop(AudioSystemFile);
                AudioSystemFile = IntPtr.Zero;
            }
            MessageBoxResult ret = MessageBoxResult.None;
            // Turning on stronger capture needs a restart. The dialog stays open unless the
            // message box returns OK, so SaveAudioDevices is then skipped.
            if (AudioCollectStrongerChk && !AppSettings.AudioCollectStronger)
            {
               ret = MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, Localization.Localization.Get("CollectStrongerReStart"), "", MessageBoxButton.OK, MessageBoxImage.Information);
                if(ret != MessageBoxResult.OK)
                {
                    return false;
                }
            }
            SaveAudioDevices();
            // Dispatcher.Invoke runs this block on the UI thread and waits for it to finish.
            Application.Current.Dispatcher.Invoke(() =>
            {
                if (ret == MessageBoxResult.Yes)
                {
                    App.RunAsGeneral = true;
                    LastRecord.IsGameOn = true;
                    ViewModelLocator.Instance.Main.ExitCommand?.Execute(null);
                }
            });
            return true;
        }

        /// <summary>
        /// Stops any running tests so no native playback or capture outlives the dialog. Returns
        /// true whatever base.OnClose returned.
        /// </summary>
        protected override bool OnClose()
        {
            base.OnClose();
            if (AudioMicFile != IntPtr.Zero)
            {
                WXMediaInfoLib.WXAudioTestStop(AudioMicFile);
                AudioMicFile = IntPtr.Zero;
            }
            if (AudioSystemFile != IntPtr.Zero)
            {
                WXMediaInfoLib.WXAudioFilePlayerStop(AudioSystemFile);
            }
            return true;
        }
        /// <summary>
        /// Bounds-checked lookup: any index outside the array, including -1, gives defaultValue.
        /// values must not be null, because its Length is read.
        /// </summary>
        private T GetValueOfArrary<T>(T[] values, int index, T defaultValue)
        {
            if (index >= 0 && index < values.Length)
            {
                return values[index];
            }

            return defaultValue;
        }
    }
}
