/*
 * Describes one display by key, name and zero-based index. Its text form is the localised
 * "ScreenShow" string followed by the one-based number, so index 0 shows as that string plus "1".
 */
using Zenvitor.ScreenRecorderPro3.Localization;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    public class ScreenDevice
    {
        public ScreenDevice()
        {
        }

        public ScreenDevice(string deviceKey, string deviceName, int deviceIndex)
        {
            DeviceKey = deviceKey;
            DeviceName = deviceName;
            DeviceIndex = deviceIndex;
        }
        public string DeviceKey { get; set; }
        public string DeviceName { get; set; }
        public int DeviceIndex { get; set; }

        public override string ToString()
        {
            return Localization.Localization.Get("ScreenShow") + (DeviceIndex + 1).ToString();
        }
    }
}
