/*
 * One entry in the multi-screen picker, holding a display's device name, one-based number,
 * localised name, thumbnail and check state. Every property except the thumbnail raises change
 * notifications for the view.
 */
using Zenvitor.ScreenRecorderPro3.Localization;
using GalaSoft.MvvmLight;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    public class ScreenSelect : ViewModelBase
    {
        private bool isSelected;
        private string screenDevice = "";
        /// <summary>
        /// One-based: LoadSoure sets it to the device's position in the list plus one.
        /// </summary>
        private int screenIndex;
        private string screenName = "";
        private ImageSource screenPicSource;

        public bool IsSelected
        {
            get
            {
                return this.isSelected;
            }
            set
            {
                base.Set("IsSelected", ref this.isSelected, value);
            }
        }

        public string ScreenDevice
        {
            get
            {
                return this.screenDevice;
            }
            set
            {
                base.Set("ScreenDevice", ref this.screenDevice, value);
            }
        }

        public int ScreenIndex
        {
            get
            {
                return this.screenIndex;
            }
            set
            {
                base.Set("ScreenIndex", ref this.screenIndex, value);
            }
        }

        public string ScreenName
        {
            get
            {
                return this.screenName;
            }
            set
            {
                base.Set("ScreenName", ref this.screenName, value);
            }
        }

        public ImageSource ScreenPicSource
        {
            get
            {
                return this.screenPicSource;
            }
            set
            {
                // No change notification is raised here, so a thumbnail replaced after the view
                // has bound the item is not shown; LoadSoure sets it when the item is created.
                this.screenPicSource = value;
            }
        }

        public void SetScreenName()
        {
            // Builds the localised "Screen" text followed by ScreenIndex, e.g. index 2 gives that
            // text plus "2"; it is called again on each language change.
            this.ScreenName = Localization.Localization.Get("Screen") + this.ScreenIndex.ToString();
        }
    }
}
