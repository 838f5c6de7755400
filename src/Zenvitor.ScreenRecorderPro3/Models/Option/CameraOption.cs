/*
 * Wraps a webcam entry for selection lists. When no device object is attached, the name is treated
 * as a localization key and looked up again on each UpdateLanguage call.
 */
using Zenvitor.ScreenRecorderPro3.Localization;
using WebCamDevice = Zenvitor.Utils.Record.WebCamDevice;

namespace Zenvitor.ScreenRecorderPro3.Models.Option
{
    class CameraOption : DeviceOption
    {
        public CameraOption(string name, string id, WebCamDevice camDevice) : base(name, id)
        {
            CamDevice = camDevice;
            UpdateLanguage();
        }

        public WebCamDevice CamDevice { get; }

        public override void UpdateLanguage()
        {
            base.UpdateLanguage();
            if(CamDevice == null)
                Name = LangEx.Get(nameKey);
        }
    }
}
