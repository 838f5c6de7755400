using System.Drawing;
using Xunit;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.Record;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>
    /// The trial gate of a recording (RecordManager.SetTrialVersionLimit): without an activated
    /// account the recording carries the trial logo and stops after the trial minutes (1, or 3 for
    /// Evviria: RegisterMgr.TrialRecMinutes).
    /// </summary>
    public class TrialLimitTests
    {
        private static readonly Image Logo = new Bitmap(8, 4);

        [Fact]
        public void NotRegisteredGetsTheOneMinuteLimitAndTheLogo()
        {
            var options = new Rec.Option { StopType = enumRecStopType.StopByUser };
            var bounds = new Rectangle(100, 10, 80, 40);

            Assert.True(TrialLimit.Apply(options, false, false, 1, Logo, bounds));
            Assert.Equal(enumRecStopType.Duration, options.StopType);
            Assert.Equal(60000L, options.StopForDuration);
            Assert.Same(Logo, options.WatermarkImage);
            Assert.Equal(bounds, options.WatermarkImageBounds);
        }

        [Fact]
        public void AShorterDurationStopIsKept()
        {
            var options = new Rec.Option { StopType = enumRecStopType.Duration, StopForDuration = 30000 };
            Assert.False(TrialLimit.Apply(options, false, false, 1, Logo, Rectangle.Empty));
            Assert.Equal(30000L, options.StopForDuration);
            Assert.Same(Logo, options.WatermarkImage);
        }

        [Fact]
        public void ALongerDurationStopIsCut()
        {
            var options = new Rec.Option { StopType = enumRecStopType.Duration, StopForDuration = 600000 };
            Assert.True(TrialLimit.Apply(options, false, false, 3, Logo, Rectangle.Empty));
            Assert.Equal(180000L, options.StopForDuration);
        }

        [Fact]
        public void RegisteredLosesALeftoverTrialWatermark()
        {
            var options = new Rec.Option { WatermarkText = "trial", WatermarkImage = Logo, StopType = enumRecStopType.Duration, StopForDuration = 60000 };
            Assert.False(TrialLimit.Apply(options, true, false, 1, null, Rectangle.Empty));
            Assert.Equal("", options.WatermarkText);
            Assert.Null(options.WatermarkImage);
            Assert.Equal(0L, options.StopForDuration);
        }

        [Fact]
        public void RegisteredWithoutWatermarkIsLeftAsItIs()
        {
            var options = new Rec.Option { StopType = enumRecStopType.StopByUser };
            Assert.False(TrialLimit.Apply(options, true, false, 1, null, Rectangle.Empty));
            Assert.Equal(enumRecStopType.StopByUser, options.StopType);
            Assert.Null(options.WatermarkImage);
        }

        [Fact]
        public void WpsEditionIsNotLimitedHere()
        {
            var options = new Rec.Option { StopType = enumRecStopType.StopByUser };
            Assert.False(TrialLimit.Apply(options, false, true, 1, Logo, Rectangle.Empty));
            Assert.Equal(enumRecStopType.StopByUser, options.StopType);
            Assert.Null(options.WatermarkImage);
        }
    }
}
