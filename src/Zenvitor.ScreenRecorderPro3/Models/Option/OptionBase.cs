/*
 * Observable base for selectable options. Name raises property-change notices through Set while Id
 * does not, and UpdateLanguage is an empty hook that subclasses override to relocalize Name.
 */
using GalaSoft.MvvmLight;

namespace Zenvitor.ScreenRecorderPro3.Models.Option
{
    class OptionBase : ObservableObject
    {
        private string name;

        public OptionBase(string name, string id)
        {
            Name = name;
            Id = id;
        }

        public string Name
        {
            get { return name; }
            set
            {
                Set(ref name, value);
            }
        }

        public string Id { get; set; }

        public virtual void UpdateLanguage()
        {
        }
    }
}
