/*
 * Keeps one shared instance that tracks the selected webcam, its selected resolution property, and
 * which callers are using each camera's preview. Setting SelectedWebcamIndex flows through
 * OnPropertyChanged to resolve the device, move the frame and ready handlers from the old device
 * to the new one, and stop the old preview. Frames from the selected device are forwarded through
 * SelectedDeviceNewFrame. Starting a preview registers the caller under the device GUID, and
 * stopping halts the device only once no caller remains. Choosing a property index while the
 * device runs changes its resolution on a background task.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Zenvitor.Utils.Record;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    class WebcamModel : NotifyPropertyChangedObject
    {
        public static readonly WebcamModel Instance = new WebcamModel();
        log4net.ILog log = log4net.LogManager.GetLogger(typeof(WebcamModel));

        public WebCamDevice[] WebcamDevices
        {
            get
            {
                // Falls back to an empty array so callers can read Length and loop without a null
                // check.
                return RecWebcam.WebCamDevices ?? new WebCamDevice[0];
            }
        }

        /// <summary>
        /// -1 means no webcam selected; OnSelectedWebcamIndexChanged maps any out-of-range value to
        /// a null device.
        /// </summary>
        private int selectedWebcamIndex = -1;
        public int SelectedWebcamIndex
        {
            get
            {
                return selectedWebcamIndex;
            }
            set
            {
                Set(nameof(SelectedWebcamIndex), ref selectedWebcamIndex, value);
            }
        }

        private WebCamDevice selectedWebCamDevice;
        public WebCamDevice SelectedWebCamDevice
        {
            get
            {
                return selectedWebCamDevice;
            }
            private set
            {
                // The previous device is captured before Set so the change handler can unhook and
                // stop it.
                var oldDevice = selectedWebCamDevice;
                if (Set(nameof(SelectedWebCamDevice), ref selectedWebCamDevice, value))
                {
                    OnSelectedWebcamDeviceChanged(oldDevice, selectedWebCamDevice);
                }
            }
        }
        public WebCamDevice.DeviceProperty[] DeviceProperties
        {
            get
            {
                // Null when no device is selected.
                return SelectedWebCamDevice?.DeviceProperties;
            }
        }

        /// <summary>
        /// -1 means no resolution chosen; changes go through OnSelectedPropertyIndexChanged.
        /// </summary>
        private int selectedPropertyIndex = -1;
        public int SelectedPropertyIndex
        {
            get
            {
                return selectedPropertyIndex;
            }
            set
            {
                Set(nameof(SelectedPropertyIndex), ref selectedPropertyIndex, value);
            }
        }

        public ICommand SetRecOptionsCommand { get; private set; }

        private object cameraUsersMutex = new object();
        /// <summary>
        /// Maps a device GUID to the callers that started its preview; every read and write happens
        /// under cameraUsersMutex.
        /// </summary>
        private Dictionary<string, List<object>> cameraUsers = new Dictionary<string, List<object>>();

        public delegate void SelectedDeviceNewFrameEventHandler(IntPtr buff, int width, int height, bool sizeChange);
        /// <summary>
        /// Starts with an empty handler so the event can be raised without a null check.
        /// </summary>
        public event SelectedDeviceNewFrameEventHandler SelectedDeviceNewFrame = new SelectedDeviceNewFrameEventHandler((buff, width, height, sizeChange) => { });

        private WebcamModel()
        {
            SetRecOptionsCommand = new RelayCommand(() =>
            {
                // Does nothing when no device is selected.
                SelectedWebCamDevice?.DisplayPropertyPage(IntPtr.Zero);
            });
        }

        /// <summary>
        /// Runs the follow-up for the two index properties after the base notification.
        /// </summary>
        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);

            switch (propertyName)
            {
                case nameof(SelectedWebcamIndex):
                    OnSelectedWebcamIndexChanged();
                    break;
                case nameof(SelectedPropertyIndex):
                    OnSelectedPropertyIndexChanged();
                    break;
            }
        }

        /// <summary>
        /// Touches only a running device and logs any failure instead of throwing, so callers can
        /// stop several devices in a row.
        /// </summary>
        private void TryStopDevicePreview(WebCamDevice device)
        {
            if (device != null && device.IsRunning)
            {
                try
                {
                    device.PreviewStop();
                }
                catch (Exception exc)
                {
                    log.ErrorFormat("Failed to stop webcam device, {0}, {1}, {2}.", device.Name, device.Index, exc.Message);
                }
            }
        }

        private object cameraOperate = new object();

        /// <summary>
        /// Previews into the given window, or into a sink when the handle is zero, and registers
        /// the user only when the start reports success, so StopWebcamDevicePreview can count
        /// users. Start failures are logged, not thrown.
        /// </summary>
        public void StartWebcamDevicePreview(WebCamDevice device, IntPtr drawWinHandle, object user)
        {
            // With the rgb setting, frames are requested as rgb32; any other setting leaves
            // ImageDataType as it was.
            if (AppSettings.RecWebcamType == "rgb")
                RecWebcam.ImageDataType = "rgb32";

            if (device == null)
                return;

            // Seeds the resolution index on first start: it matches the device's chosen property
            // by Index, else picks the first property. With an empty property list, the index
            // stays unset until the device reports ready.
            if (SelectedPropertyIndex < 0)
            {
                // If no property has the selected property's Index, the resolution index stays -1.
                if (device.SelectedProperty != null)
                {
                    for (int i = 0; i < device.DeviceProperties.Length; i++)
                    {
                        if (device.DeviceProperties[i].Index == device.SelectedProperty.Index)
                        {
                            SelectedPropertyIndex = i;
                            break;
                        }
                    }
                }
                else if (device.DeviceProperties.Length > 0)
                {
                    device.SelectedProperty = device.DeviceProperties[0];
                    SelectedPropertyIndex = 0;
                }
            }

            try
            {
                bool retVal;

                if (drawWinHandle != IntPtr.Zero)
                    retVal = device.PreviewStart(drawWinHandle);
                else
                    retVal = device.PreviewStartWithSink();

                if (retVal)
                {
                    RegisterCameraUser(device.GUID, user);
                }
                // The flip setting is applied even when the start returned false.
                device.SetHorizontalFlip(AppSettings.IsWebcamLefRightFlip);
            }
            catch (Exception exc)
            {
                log.ErrorFormat("Failed to start webcam device, {0}, {1}, {2}.", device.Name, device.Index, exc.Message);
            }
            return;
        }

        /// <summary>
        /// Removes this user and stops the device only when no other user is left; two views
        /// sharing one camera keep it running until both have stopped.
        /// </summary>
        public void StopWebcamDevicePreview(WebCamDevice device, object user)
        {
            if (device == null)
                return;

            UnRegisterCameraUser(device.GUID, user);
            if (!CheckCameraHasUser(device.GUID))
            {
                TryStopDevicePreview(device);
            }
        }

        /// <summary>
        /// Registrations are cleared first, so later StopWebcamDevicePreview calls find no users
        /// for any device.
        /// </summary>
        public void StopAllPreview()
        {
            lock (cameraUsersMutex)
            {
                cameraUsers.Clear();
            }

            foreach (var device in WebcamDevices)
            {
                TryStopDevicePreview(device);
            }
        }

        public WebCamDevice GetWebcamDeviceByName(string deviceName)
        {
            if (!String.IsNullOrEmpty(deviceName))
            {
                // Returns the first device whose name matches exactly, or null for an empty or
                // unknown name.
                return WebcamDevices.FirstOrDefault((cam) => cam != null && cam.Name == deviceName);
            }
            return null;
        }

        /// <summary>
        /// Returns the first matching position in WebcamDevices, which is also a valid
        /// SelectedWebcamIndex, or -1 for an empty or unknown name.
        /// </summary>
        public int GetWebcamIndexByName(string deviceName)
        {
            if (!String.IsNullOrEmpty(deviceName))
            {
                for (int i = 0; i < WebcamDevices.Length; i++)
                {
                    if (WebcamDevices[i].Name == deviceName)
                    {
                        return i;
                    }
                }
            }
            return -1;
        }

        private void OnSelectedWebcamIndexChanged()
        {
            // For example, index 2 with only two devices gives null, which unhooks and stops the
            // old device.
            SelectedWebCamDevice = selectedWebcamIndex >= 0 && selectedWebcamIndex < WebcamDevices.Length
                ? WebcamDevices[selectedWebcamIndex] : null;
        }

        private void OnSelectedWebcamDeviceChanged(WebCamDevice oldDevice, WebCamDevice newDevice)
        {
            if (oldDevice != null)
            {
                // Handlers are removed before the stop so the old device's frames and ready
                // callbacks no longer reach this model.
                oldDevice.NewFrame -= OnWebcamDeviceNewFrame;
                oldDevice.onDeviceReady -= OnWebcamDeviceReady;
                TryStopDevicePreview(oldDevice);
            }

            if (newDevice == null)
                return;

            // The new device is only hooked up here; its preview starts later through
            // StartWebcamDevicePreview.
            newDevice.ResumeAfterRecording = true;
            newDevice.onDeviceReady += OnWebcamDeviceReady;
            newDevice.NewFrame += OnWebcamDeviceNewFrame;
        }

        /// <summary>
        /// Subscriber exceptions are swallowed so they never reach the device's frame callback;
        /// this path always reports sizeChange as false.
        /// </summary>
        private void OnWebcamDeviceNewFrame(object sender, IntPtr buff, int width, int height)
        {
            try
            {
                SelectedDeviceNewFrame(buff, width, height, false);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// A resolution change applies only to a running device and runs on a background task;
        /// device and index are read once so the task uses the values from this change.
        /// </summary>
        private void OnSelectedPropertyIndexChanged()
        {
            WebCamDevice device = SelectedWebCamDevice;
            int index = SelectedPropertyIndex;
            if (device != null && index >= 0 && index < DeviceProperties.Length && device.IsRunning)
            {
                var task = Task.Factory.StartNew(() =>
                {
                    device.ChangeResolution(DeviceProperties[index].Index);
                });
            }
        }

        /// <summary>
        /// Refreshes DeviceProperties for any device that becomes ready, then for the selected one
        /// re-syncs SelectedPropertyIndex: -1 with no properties, the position whose Index matches
        /// the device's SelectedProperty, otherwise 0.
        /// </summary>
        private void OnWebcamDeviceReady(WebCamDevice webcamDevice)
        {
            RaisePropertyChanged(nameof(DeviceProperties));
            if (webcamDevice == SelectedWebCamDevice)
            {
                if (DeviceProperties == null || DeviceProperties.Length == 0)
                {
                    SelectedPropertyIndex = -1;
                    return;
                }

                if (webcamDevice.SelectedProperty != null)
                {
                    for (int i = 0; i < DeviceProperties.Length; i++)
                    {
                        if (webcamDevice.SelectedProperty.Index == DeviceProperties[i].Index)
                        {
                            SelectedPropertyIndex = i;
                            return;
                        }
                    }
                }

                SelectedPropertyIndex = 0;
            }
        }

        /// <summary>
        /// Empty GUIDs and null users are ignored; a user is listed at most once per device, so
        /// repeated starts by the same user need only one stop.
        /// </summary>
        private void RegisterCameraUser(string guid, object user)
        {
            if (!string.IsNullOrEmpty(guid) && user != null)
            {
                lock (cameraUsersMutex)
                {
                    if (!cameraUsers.ContainsKey(guid))
                    {
                        cameraUsers[guid] = new List<object>();
                    }
                    if (!cameraUsers[guid].Contains(user))
                    {
                        cameraUsers[guid].Add(user);
                    }
                }
            }
        }

        /// <summary>
        /// Unknown GUIDs or users are ignored; an emptied list stays in the dictionary and counts
        /// as no users.
        /// </summary>
        private void UnRegisterCameraUser(string guid, object user)
        {
            if (!string.IsNullOrEmpty(guid) && user != null)
            {
                lock (cameraUsersMutex)
                {
                    if (cameraUsers.ContainsKey(guid) && cameraUsers[guid] != null
                        && cameraUsers[guid].Contains(user))
                    {
                        cameraUsers[guid].Remove(user);
                    }
                }
            }
        }

        /// <summary>
        /// False for an empty GUID, an unknown device or an empty list.
        /// </summary>
        private bool CheckCameraHasUser(string guid)
        {
            if (!string.IsNullOrEmpty(guid))
            {
                lock (cameraUsersMutex)
                {
                    return cameraUsers.ContainsKey(guid) && cameraUsers[guid] != null
                        && cameraUsers[guid].Count > 0;
                }
            }
            return false;
        }

        /// <summary>
        /// Selects the first device with that exact name; an empty or unknown name leaves the
        /// selection unchanged.
        /// </summary>
        public void SelectDeviceByName(string deviceName)
        {
            if (!String.IsNullOrEmpty(deviceName))
            {
                for (int i = 0; i < WebcamDevices.Length; i++)
                {
                    if (WebcamDevices[i].Name == deviceName)
                    {
                        SelectedWebcamIndex = i;
                        return;
                    }
                }
            }
        }
    }
}
