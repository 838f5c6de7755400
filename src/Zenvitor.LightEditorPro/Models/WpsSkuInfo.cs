/*
 * Bindable display state for a SKU: badge visibility, normal, hover and click icons, the badge
 * name, and the explain, guide and upgrade texts. Every setter goes through Set with broadcast
 * false. An assignment therefore raises PropertyChanged only when the value differs, and sends no
 * messenger message.
 */
using GalaSoft.MvvmLight;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Models
{
    public class WpsSkuInfo : ViewModelBase
    {
        /// <summary>
        /// Every string field starts as an empty string rather than null, so bound text is blank
        /// until assigned.
        /// </summary>
        private string sku = "";
        public string Sku
        {
            get { return sku; }
            set { Set(ref sku, value, false); }
        }

        private bool badgeVisible = false;
        public bool BadgeVisible
        {
            get { return badgeVisible; }
            set { Set(ref badgeVisible, value, false); }
        }

        /// <summary>
        /// The three badge icons start as null and are not loaded here; whoever fills this object
        /// must assign them.
        /// </summary>
        private ImageSource badgeIcon = null;
        public ImageSource BadgeIcon
        {
            get { return badgeIcon; }
            set { Set(ref badgeIcon, value, false); }
        }

        private ImageSource badgeHoverIcon = null;
        public ImageSource BadgeHoverIcon
        {
            get { return badgeHoverIcon; }
            set { Set(ref badgeHoverIcon, value, false); }
        }

        private ImageSource badgeClickIcon = null;
        public ImageSource BadgeClickIcon
        {
            get { return badgeClickIcon; }
            set { Set(ref badgeClickIcon, value, false); }
        }

        private string badgeName = "";
        public string BadgeName
        {
            get { return badgeName; }
            set { Set(ref badgeName, value, false); }
        }

        private string explainText = "";
        public string ExplainText
        {
            get { return explainText; }
            set { Set(ref explainText, value, false); }
        }

        private string guideText = "";
        public string GuideText
        {
            get { return guideText; }
            set { Set(ref guideText, value, false); }
        }

        private string buttonUpgrateVipText = "";
        public string ButtonUpgrateVipText
        {
            get { return buttonUpgrateVipText; }
            set { Set(ref buttonUpgrateVipText, value, false); }
        }

        /// <summary>
        /// The title's visibility is held apart from its text, so the two are set independently.
        /// </summary>
        private bool titleUpgrateVipVisible = false;
        public bool TitleUpgrateVipVisible
        {
            get { return titleUpgrateVipVisible; }
            set { Set(ref titleUpgrateVipVisible, value, false); }
        }

        private string titleUpgrateVipText = "";
        public string TitleUpgrateVipText
        {
            get { return titleUpgrateVipText; }
            set { Set(ref titleUpgrateVipText, value, false); }
        }
    }
}
