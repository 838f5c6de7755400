/*
 * Edits whether recording uses a variable frame rate, the inverse of the stored
 * AppSettings.RecForceFps, and saves it when the dialog is confirmed.
 */
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class FrameRateOptionsDialogViewModel : DialogViewModel
    {
        bool useVariableFrameRate = !AppSettings.RecForceFps;
        /// <summary>
        /// Static, so the SVG logo is loaded once and shared by every instance.
        /// </summary>
        static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("setPopTop");

        public override ImageSource Logo
        {
            get
            {
                return logo;
            }
        }

        public bool UseVariableFrameRate
        {
            get
            {
                return useVariableFrameRate;
            }
            set
            {
                Set("UseVariableFrameRate", ref useVariableFrameRate, value, false);
            }
        }

        public FrameRateOptionsDialogViewModel()
        {
            
        }

        protected override bool OnOK()
        {
            base.OnOK();
            // Stores the inverted flag and persists the config; returning true accepts the dialog.
            AppSettings.RecForceFps = !UseVariableFrameRate;
            AppSettings.SaveConfig();
            return true;
        }
    }
}
