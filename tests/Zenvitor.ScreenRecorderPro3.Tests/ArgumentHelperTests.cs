using System;
using System.Text;
using Xunit;
using Zenvitor.ScreenRecorderPro3;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>The start arguments the program takes (App.ParseArguments goes through ArgumentHelper).</summary>
    [Collection("AppSettings")]
    public class ArgumentHelperTests
    {
        private static string Args(string json)
        {
            return "args=" + Convert.ToBase64String(Encoding.UTF8.GetBytes(json));
        }

        [Fact]
        public void StartPageGivesTheStartPageProcess()
        {
            var start = ArgumentHelper.ParseStartArguments(new[] { "StartPage,4711" });
            Assert.Equal(4711, start.StartPageProcessID);
            Assert.False(start.StartedWithWindows);
            Assert.False(start.IsRestart);
        }

        [Fact]
        public void StartPageWithoutANumberIsIgnored()
        {
            Assert.Equal(0, ArgumentHelper.ParseStartArguments(new[] { "StartPage,abc" }).StartPageProcessID);
        }

        [Fact]
        public void AutoStartMarksTheStartWithWindows()
        {
            Assert.True(ArgumentHelper.ParseStartArguments(new[] { "/autoStart" }).StartedWithWindows);
        }

        [Fact]
        public void RestartMarkerMarksARestart()
        {
            var start = ArgumentHelper.ParseStartArguments(new[] { ArgumentHelper.RestartArgument });
            Assert.True(start.IsRestart);
        }

        [Fact]
        public void NoArgumentsAndNullAreAPlainStart()
        {
            var start = ArgumentHelper.ParseStartArguments(null);
            Assert.Equal(0, start.StartPageProcessID);
            Assert.False(start.StartedWithWindows || start.IsRestart);
            Assert.Equal("", start.Language);
        }

        [Fact]
        public void HostArgumentsGiveParentLanguageChannelAndHandle()
        {
            var start = ArgumentHelper.ParseStartArguments(new[] { "parent=host.exe&lang=German&channel=web&handle=1234" });
            Assert.Equal("host.exe", start.Parent);
            Assert.Equal("German", start.Language);
            Assert.Equal("web", start.Channel);
            Assert.Equal("1234", start.Handle);
        }

        [Fact]
        public void ArgsJsonSetsTheFixedSettingsAndKeepsTheOthers()
        {
            ArgumentHelper.GetArgsFromStr(Args("{\"vformat\":\"mp4\",\"vbitrate\":\"3000\",\"vfps\":\"25\",\"aquality\":\"2\",\"recmode\":\"1\",\"recaudioinput\":\"3\",\"recauto\":\"1\",\"recmouse\":\"0\",\"Theme\":\"dark\"}"),
                out string parent, out string lang, out string channel, out string handle);

            Assert.Equal("MP4", AppSettings.OutputVideoFileFormat);
            Assert.Equal(3000, AppSettings.RecVideoBitrate);
            Assert.Equal(25, AppSettings.RecVideoFrameRate);
            Assert.Equal("Low", AppSettings.RecAudioQuality);
            Assert.Equal("Quality", AppSettings.RecPriority);
            Assert.Equal("Both", AppSettings.RecAudioInput);
            Assert.True(AppSettings.RecRecordOnStart);
            Assert.False(AppSettings.RecIncludeMouse);

            Assert.True(ArgumentHelper.UsingCmdArg("OutputVideoFileFormat"));
            Assert.True(ArgumentHelper.UsingCmdArg("RecVideoBitrate"));
            Assert.True(ArgumentHelper.UsingCmdArg("RecAudioInput"));
            Assert.False(ArgumentHelper.UsingCmdArg("RecShowCountdown"));
            Assert.False(ArgumentHelper.UsingCmdArg("Unknown"));

            Assert.Equal("dark", ArgumentHelper.GetExtArgValue("Theme"));
            Assert.Equal("", ArgumentHelper.GetExtArgValue("vformat"));
            Assert.Equal("", ArgumentHelper.GetExtArgValue(null));
        }

        [Fact]
        public void OutOfRangeValuesLeaveTheSettings()
        {
            AppSettings.RecVideoBitrate = 1500;
            ArgumentHelper.GetArgsFromStr(Args("{\"vbitrate\":\"-5\"}"), out _, out _, out _, out _);
            Assert.Equal(1500, AppSettings.RecVideoBitrate);
            // The argument was given, even though its value was refused.
            Assert.True(ArgumentHelper.UsingCmdArg("RecVideoBitrate"));
        }

        [Fact]
        public void HandshakedArgsAreReadFromVArgs()
        {
            ArgumentHelper.ParseHandshakedArgs("{\"V\":{\"Args\":\"{\\\"reccountdown\\\":\\\"1\\\",\\\"Source\\\":\\\"host\\\"}\"}}");
            Assert.True(AppSettings.RecShowCountdown);
            Assert.True(ArgumentHelper.UsingCmdArg("RecShowCountdown"));
            Assert.Equal("host", ArgumentHelper.GetExtArgValue("Source"));
        }

        [Fact]
        public void FixedArgumentNamesIgnoreCase()
        {
            Assert.True(ArgumentHelper.IsFixArg("VFormat"));
            Assert.False(ArgumentHelper.IsFixArg("theme"));
        }
    }
}
