using System.Drawing;
using System.IO;
using Xunit;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>
    /// The settings file (Ini over kernel32's profile functions, Windows only): what is not in the
    /// file comes back as the given default, typed.
    /// </summary>
    public class SettingsTests
    {
        private static Ini MissingFile()
        {
            return new Ini(Path.Combine(Path.GetTempPath(), "005-no-such-dir", "Config.ini"));
        }

        [Fact]
        public void MissingValuesGiveTheTypedDefaults()
        {
            var ini = MissingFile();
            Assert.Equal("English", ini.Get("Main", "Language", "English"));
            Assert.Equal("", ini.Get("Main", "AppType"));
            Assert.Equal(42, ini.Get("Recording", "Bitrate", 42));
            Assert.Equal(1.5f, ini.Get("Recording", "Zoom", 1.5f));
            Assert.True(ini.Get("Main", "ExitConfirm", true));
            Assert.Equal(Color.Red.ToArgb(), ini.Get("Mouse", "Color", Color.Red).ToArgb());
        }

        [Fact]
        public void HotkeyKeysAreComposedFromTheirParts()
        {
            var info = new Models.HotkeyInfo("Screenshot", "Screenshot", "Ctrl+Alt+Q");
            Assert.True(info.IsCtrl);
            Assert.True(info.IsAlt);
            Assert.False(info.IsShift);
            Assert.Equal("Q", info.MainKey);

            info.IsShift = true;
            info.MainKey = "F5";
            Assert.Equal("Ctrl+Alt+Shift+F5", info.AllKeys);

            info.MainKey = "None";
            Assert.Equal("None", info.AllKeys);
        }
    }
}
