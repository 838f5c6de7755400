/*
 * Base for device options; it keeps the constructor's name as a localization key for subclasses.
 */
namespace Zenvitor.ScreenRecorderPro3.Models.Option
{
    class DeviceOption : OptionBase
    {
        protected readonly string nameKey;

        public DeviceOption(string name, string id) : base(name, id)
        {
            this.nameKey = name;

        }
    }
}
