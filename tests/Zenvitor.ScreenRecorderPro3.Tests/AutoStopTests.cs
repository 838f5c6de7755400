using Xunit;
using Zenvitor.ScreenRecorderPro3.Models.AutoStop;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>When a recording stops on its own and when it is split into parts.</summary>
    public class AutoStopTests
    {
        private const long MB = 1024 * 1024;

        [Fact]
        public void StopTimerGoesBeforeTheSetting()
        {
            Assert.False(AutoStopModel.ReachedAutoStop(true, 120, 1, 10, 0, 60, 0));
            Assert.True(AutoStopModel.ReachedAutoStop(true, 120, 0, 0, 0, 120, 0));
        }

        [Fact]
        public void AutoStopByDuration()
        {
            Assert.False(AutoStopModel.ReachedAutoStop(false, 0, 1, 300, 0, 299, 0));
            Assert.True(AutoStopModel.ReachedAutoStop(false, 0, 1, 300, 0, 300, 0));
        }

        [Fact]
        public void AutoStopBySize()
        {
            Assert.False(AutoStopModel.ReachedAutoStop(false, 0, 2, 0, 100, 9999, 99 * MB));
            Assert.True(AutoStopModel.ReachedAutoStop(false, 0, 2, 0, 100, 1, 100 * MB));
        }

        [Fact]
        public void NoAutoStopWhenItIsOff()
        {
            Assert.False(AutoStopModel.ReachedAutoStop(false, 0, 0, 1, 1, 100000, 100000 * MB));
        }

        [Fact]
        public void AutoSplitByTimeAndSize()
        {
            Assert.False(AutoStopModel.ReachedAutoCut((int)AppSettings.AutoCutRecordOption.StopByTimer, 10, 0, 599, 0));
            Assert.True(AutoStopModel.ReachedAutoCut((int)AppSettings.AutoCutRecordOption.StopByTimer, 10, 0, 600, 0));
            Assert.False(AutoStopModel.ReachedAutoCut((int)AppSettings.AutoCutRecordOption.StopBySize, 0, 500, 1, 499 * MB));
            Assert.True(AutoStopModel.ReachedAutoCut((int)AppSettings.AutoCutRecordOption.StopBySize, 0, 500, 1, 500 * MB));
            Assert.False(AutoStopModel.ReachedAutoCut((int)AppSettings.AutoCutRecordOption.None, 1, 1, 99999, 99999 * MB));
        }
    }
}
