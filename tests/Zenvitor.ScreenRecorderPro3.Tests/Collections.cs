using Xunit;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>Tests that change the static AppSettings run one after another.</summary>
    [CollectionDefinition("AppSettings", DisableParallelization = true)]
    public class AppSettingsCollection
    {
    }
}
