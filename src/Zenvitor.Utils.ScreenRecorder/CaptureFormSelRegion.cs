using System.Collections.Generic;
using System.Drawing;

namespace Zenvitor.Utils.ScreenRecorder
{
    /// <summary>
    /// The frozen screen on which the recording region is selected: 025's capture form in region
    /// mode, with the setting window (if any) attached to show and edit the region.
    /// </summary>
    internal class CaptureFormSelRegion : CaptureForm
    {
        private readonly ISelectRegionSettingForm settingForm;

        public CaptureFormSelRegion(CaptureSurface surface, List<WindowDetails> windows, ISelectRegionSettingForm settingForm)
            : base(surface, true)
        {
            this.settingForm = settingForm;
            if (settingForm != null)
            {
                AttachSettingWindow(settingForm);
            }
        }

        /// <summary>
        /// Kept by the setting window, which steps the sizes by two when it is set.
        /// </summary>
        public bool EvenValueOnly
        {
            get { return settingForm != null && settingForm.EvenValueOnly; }
            set
            {
                if (settingForm != null)
                {
                    settingForm.EvenValueOnly = value;
                }
            }
        }

        /// <summary>
        /// The selected region in screen coordinates.
        /// </summary>
        public Rectangle SelectedRegion
        {
            get { return SelectedScreenRegion; }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && settingForm != null)
            {
                settingForm.Close();
            }
            base.Dispose(disposing);
        }
    }
}
