using System.Drawing;
using System.Reflection;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack
{
    public static class IconHelper
    {
        private static Icon _entryAssemblyIcon;

        /// <summary>
        /// The icon of the host program, or the system application icon when it has none.
        /// </summary>
        public static Icon EntryAssemblyIcon
        {
            get
            {
                if (_entryAssemblyIcon == null)
                {
                    try
                    {
                        _entryAssemblyIcon = Icon.ExtractAssociatedIcon((Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).Location);
                    }
                    catch
                    {
                        // no icon in the host file
                    }
                    _entryAssemblyIcon = _entryAssemblyIcon ?? SystemIcons.Application;
                }
                return _entryAssemblyIcon;
            }
        }
    }
}
