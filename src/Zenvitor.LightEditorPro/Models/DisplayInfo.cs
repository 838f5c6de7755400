/*
 * Pairs a type number and display text with a bindable BValue flag; only BValue raises change
 * notifications, and ToString returns Display so list controls show that text.
 */
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models
{
    public class DisplayInfo : ViewModelBase
    {
        public int Type { get; set; }
        public string Display { get; set; }

        bool bValue;
        public bool BValue
        {
            get { return bValue; }

            set { Set(() => BValue,ref bValue,value); }
        }

        public override string ToString()
        {
            return Display;
        }
    }
}
