/*
 * Wraps a copied FollowRecord for an editing view and turns its stored settings into list
 * positions and back. Process, audio input and camera choices are each exposed as a list plus a
 * selected item or index, and each setter writes the choice into the inherited ProcessFilePath,
 * AudioInput or Webcam. The region and fullscreen commands set RegionMode, Region and ChosenScreen
 * directly. The process list comes from ProgressHelper and is re-read by raising a ProcessList
 * change, either after ProgressHelper signals an update or after a manual refresh.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.ScreenshotLight;
using GalaSoft.MvvmLight.Command;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class FollowRecordViewModel : FollowRecord
    {
        /// <summary>
        /// Reading the list also syncs SelectedProcessInfo with ProcessFilePath, and a path missing
        /// from the list is still resolved through GetProcessInfoFromFilePath. Setting
        /// SelectedProcessInfo writes ProcessFilePath back from the found entry's Path.
        /// </summary>
        public ProgressHelper.ProcessFileInfo[] ProcessList
        {
            get
            {
                var list = ProgressHelper.ProcessArray.Values.ToArray();
                // With no processes yet, subscribes to ProcessListUpdated so OnProcessListUpdated
                // can raise ProcessList and bindings read the getter again once entries arrive.
                if (list.Length == 0)
                {
                    ProgressHelper.ProcessListUpdated += OnProcessListUpdated;
                    return list;
                }
                else
                {
                    if (!string.IsNullOrEmpty(ProcessFilePath))
                    {
                        SelectedProcessInfo = list.FirstOrDefault(pi => pi.Path == ProcessFilePath) ?? ProgressHelper.GetProcessInfoFromFilePath(ProcessFilePath);
                    }
                }
                return list;
            }
        }

        public bool IsProcessListShowing { get; set; }

        public string[] ValidAudioInputs
        {
            get
            {
                return RecordModel.AudioInputs;
            }
        }

        private int selectedAudioInputIndex = -1;
        public int SelectedAudioInputIndex
        {
            get
            {
                return selectedAudioInputIndex;
            }
            set
            {
                // Writing the index also recomputes AudioInput, so the base record follows the
                // list selection.
                Set("SelectedAudioInputIndex", ref selectedAudioInputIndex, value);
                AudioInput = GetSelectedAudioInput();
            }
        }

        ProgressHelper.ProcessFileInfo selectedProcessInfo;
        public ProgressHelper.ProcessFileInfo SelectedProcessInfo
        {
            get
            {
                return selectedProcessInfo;
            }
            set
            {
                Set("SelectedProcessInfo", ref selectedProcessInfo, value);
                ProcessFilePath = selectedProcessInfo != null ? selectedProcessInfo.Path : "";
            }
        }

        public string[] ValidCameras
        {
            get
            {
                // Index 0 is the localized "None" entry and devices start at index 1, which is why
                // UpdateSelectedCamera subtracts one.
                var validCameras = new List<string> { Localization.Localization.Get("None") };
                validCameras.AddRange(WebcamModel.Instance.WebcamDevices.Select(x => x.Name));
                return validCameras.ToArray();
            }
        }

        bool hasSelectedWebcam = false;
        public bool HasSelectedWebcam
        {
            get
            {
                return hasSelectedWebcam;
            }
            set
            {
                Set("HasSelectedWebcam", ref hasSelectedWebcam, value);
            }
        }

        private int selectedCameraIndex = -1;
        public int SelectedCameraIndex
        {
            get
            {
                return selectedCameraIndex;
            }
            set
            {
                Set("SelectedCameraIndex", ref selectedCameraIndex, value);
                UpdateSelectedCamera();
            }
        }

        public ICommand SetRegionModeCommand { get; private set; }
        public ICommand SetFullscreenCommand { get; private set; }       
        public ICommand SetWebcamCommand { get; private set; }
        public ICommand RefreshProcessListCommand { get; private set; }

        bool isRefreshingProcessList = false;
        public bool IsRefreshingProcessList
        {
            get
            {
                return isRefreshingProcessList;
            }
            set
            {
                Set("IsRefreshingProcessList", ref isRefreshingProcessList, value);
            }
        }

        public FollowRecordViewModel(FollowRecord frec)
        {
            // Copy from FollowRecord
            CopyData(frec);
            // CopyData must fill AudioInput and Webcam before they become indexes, and setting the
            // indexes writes normalized values back: a saved webcam name not in the list maps to
            // index 0 and Webcam becomes "".
            CreateCommands();
            SelectedAudioInputIndex = GetSelectedAudioInputIndex(AudioInput);
            SelectedCameraIndex = GetSelectedCameraIndex(Webcam);
        }

        private void CreateCommands()
        {
            SetRegionModeCommand = new RelayCommand<string>((param) => SetRegionModeCommandImp(param));
            SetFullscreenCommand = new RelayCommand<string>((param) => { ChosenScreen = param; });
            SetWebcamCommand = new RelayCommand<object>((param) => SetWebcamCommandImp(param));
            RefreshProcessListCommand = new RelayCommand(() => RefreshProcessListCommandImp());
        }

        private void SetRegionModeCommandImp(string param)
        {
            // "0" and "1" pick None and Fullscreen. "2" opens interactive selection, and only a
            // region with positive width and height replaces Region and switches to Custom, so a
            // cancelled selection keeps the previous mode. Other values do nothing.
            if (param == "0")
            {
                RegionMode = RecordModel.SupportedRegionMode.None;
            }
            else if (param == "1")
            {
                RegionMode = RecordModel.SupportedRegionMode.Fullscreen;
            }
            else if (param == "2")
            {
                var rinfo = SelectRegionHelper.SelectRegion();
                if (rinfo.Width > 0 && rinfo.Height > 0)
                {
                    this.Region = rinfo;
                    RegionMode = RecordModel.SupportedRegionMode.Custom;
                }
            }
        }

        private void SetWebcamCommandImp(object param)
        {
            // Does nothing when no camera is chosen; the owner handle comes from a Window
            // parameter, or IntPtr.Zero for anything else.
            selectedWebcamDevice?.DisplayPropertyPage((param as Window)?.GetHandle() ?? IntPtr.Zero);
        }

        private void RefreshProcessListCommandImp()
        {
            IsRefreshingProcessList = true;
            // Waits 500 ms on a background task and raises ProcessList so bound views re-read the
            // getter, then clears IsRefreshingProcessList through the dispatcher.
            Task.Factory.StartNew(() =>
            {
                System.Threading.Thread.Sleep(500);
                RaisePropertyChanged("ProcessList");

                Application.Current.Dispatcher.Invoke(() => IsRefreshingProcessList = false);
            });
        }

        void OnProcessListUpdated(object sender, EventArgs e)
        {
            // Unsubscribes first, since the getter subscribes again only while the list is still
            // empty.
            ProgressHelper.ProcessListUpdated -= OnProcessListUpdated;
            RaisePropertyChanged("ProcessList");
        }

        Zenvitor.Utils.Record.enumAudioInput GetSelectedAudioInput()
        {
            int idx = SelectedAudioInputIndex;
            // "System", "Microphone" and "Both" map to their enumAudioInput values; any other
            // entry, and any index outside the array such as the initial -1, gives va_no_audio.
            if (idx >= 0 && idx < RecordModel.AudioInputs.Length)
            {
                var val = RecordModel.AudioInputs[idx];
                switch (val)
                {
                    case "System": return Zenvitor.Utils.Record.enumAudioInput.va_system;
                    case "Microphone": return Zenvitor.Utils.Record.enumAudioInput.va_microphone;
                    case "Both": return Zenvitor.Utils.Record.enumAudioInput.va_2_input;
                    default: return Zenvitor.Utils.Record.enumAudioInput.va_no_audio;
                }
            }
            return Zenvitor.Utils.Record.enumAudioInput.va_no_audio;

        }

        int GetSelectedAudioInputIndex(Zenvitor.Utils.Record.enumAudioInput input)
        {
            for (int i = 0; i < RecordModel.AudioInputs.Length; i++)
            {
                var val = RecordModel.AudioInputs[i];
                if (val == "System" && input == Zenvitor.Utils.Record.enumAudioInput.va_system ||
                    (val == "Microphone" && input == Zenvitor.Utils.Record.enumAudioInput.va_microphone) ||
                    (val == "Both" && input == Zenvitor.Utils.Record.enumAudioInput.va_2_input) ||
                    (val == "None" && input == Zenvitor.Utils.Record.enumAudioInput.va_no_audio))
                {
                    return i;
                }
            }
            // With no match, returns the first entry's index, or -1 when there are no inputs; for
            // example, inputs {"None","System"} with va_microphone requested give 0.
            return RecordModel.AudioInputs.Length == 0 ? -1 : 0;
        }


        int GetSelectedCameraIndex(string webcam)
        {
            // Returns 0, the "None" entry, when no name is stored, no devices exist or the name is
            // not listed.
            if (!string.IsNullOrEmpty(webcam) && WebcamModel.Instance.WebcamDevices.Length > 0)
            {
                for (int i = 0; i < ValidCameras.Length; i++)
                {
                    if (ValidCameras[i] == webcam)
                    {
                        return i;
                    }
                }
            }
            return 0;
        }

        WebCamDevice selectedWebcamDevice = null;
        
        void UpdateSelectedCamera()
        {
            var index = SelectedCameraIndex;
            // Device indexes run from 1 to the device count; with two devices, index 2 selects
            // WebcamDevices[1], while 0 or an out-of-range index clears the selection.
            selectedWebcamDevice = index > 0 && index <= WebcamModel.Instance.WebcamDevices.Length ? WebcamModel.Instance.WebcamDevices[index - 1] : null;
            Webcam = selectedWebcamDevice != null ? selectedWebcamDevice.Name : "";
            HasSelectedWebcam = (selectedWebcamDevice != null);
        }

        private void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Entering Custom region mode asks for a region straight away.
            if (e.PropertyName == "RegionMode" && RegionMode == Models.RecordModel.SupportedRegionMode.Custom)
            {
                this.Region = SelectRegion();
            }
        }

        private Rectangle SelectRegion()
        {
            // Passes 10 instead of 0 as the third argument when AppSettings.RecHideUI is set; a
            // selection with zero width or height falls back to a 100 by 100 rectangle at the
            // origin.
            var info = Zenvitor.Utils.ScreenshotLight.Screenshot.SelectRegion(true, true, AppSettings.RecHideUI ? 10 : 0, 100);
            if (info.Width > 0 && info.Height > 0)
            {
                return info;
            }
            return new Rectangle(0, 0, 100, 100);
        }
    }
}
