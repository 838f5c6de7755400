using System;
using System.Text.RegularExpressions;
using Xunit;
using Zenvitor.LightEditorPro;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>The names of recordings and screenshots (FileNameRule).</summary>
    public class FileNameHelperTests
    {
        [Fact]
        public void DatetimeRuleIsDateUnderscoreTime()
        {
            string name = FileNameHelper.GenerateFileName(FileNameRule.Datetime);
            Assert.Matches(new Regex(@"^\d{8}_\d{6}$"), name);
            Assert.StartsWith(DateTime.Now.ToString("yyyy"), name);
        }

        [Fact]
        public void NumberRuleCountsUp()
        {
            int first = int.Parse(FileNameHelper.GenerateFileName(FileNameRule.Number));
            int second = int.Parse(FileNameHelper.GenerateFileName(FileNameRule.Number));
            Assert.True(second > first);
        }

        [Fact]
        public void PatternRuleFillsTheFields()
        {
            FileNameHelper.Pattern = "Rec_%Y-%M-%D_%h%m%s_%x";
            string name = FileNameHelper.GenerateFileName(FileNameRule.Pattern);
            Assert.Matches(new Regex(@"^Rec_\d{4}-\d{2}-\d{2}_\d{6}_%x$"), name);
        }

        [Fact]
        public void EmptyPatternKeepsTheLastOne()
        {
            FileNameHelper.Pattern = "A%Y";
            FileNameHelper.Pattern = "";
            Assert.Equal("A%Y", FileNameHelper.Pattern);
        }

        [Fact]
        public void ErrorCharactersAreRemoved()
        {
            Assert.Equal("abcdef", FileNameHelper.RemoveErrorChars("a/b\\c:d*e?\"<>|,f"));
            Assert.Equal("", FileNameHelper.RemoveErrorChars(null));
        }
    }
}
