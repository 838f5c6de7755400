using System.Windows.Media;
using GalaSoft.MvvmLight;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>How a tool of the tools panel is paid for.</summary>
    public enum ChargingMode
    {
        Free,
        Vip,
        Purchase,
        Purchased,
        Limited,
        None,
    }

    /// <summary>
    /// A tool of the tools panel: its id, the product it is bought as (0 for none), how it is paid
    /// for, its localized name and tip, its icon and the button width.
    /// </summary>
    class ToolComponent : ObservableObject
    {
        private readonly string nameKey;
        private readonly string tipKey;

        public ToolComponent(string toolID, int productID, ChargingMode toolModel, string nameKey, string tipKey, string icon, double width)
        {
            ToolID = toolID;
            ProductID = productID;
            this.toolModel = toolModel;
            this.nameKey = nameKey;
            this.tipKey = tipKey;
            Icon = ImageResFileHelper.GetSvgImage(icon);
            Width = width;
            SetLangValue();
        }

        public string ToolID { get; }
        public int ProductID { get; }
        public ImageSource Icon { get; }
        public double Width { get; }
        public bool HasPurchase { get; set; }

        private ChargingMode toolModel;
        public ChargingMode ToolModel
        {
            get { return toolModel; }
            set { Set(ref toolModel, value); }
        }

        private string name;
        public string Name
        {
            get { return name; }
            private set { Set(ref name, value); }
        }

        private string tip;
        public string Tip
        {
            get { return tip; }
            private set { Set(ref tip, value); }
        }

        public void SetLangValue()
        {
            Name = Localization.Localization.Get(nameKey);
            Tip = Localization.Localization.Get(tipKey);
        }
    }
}
