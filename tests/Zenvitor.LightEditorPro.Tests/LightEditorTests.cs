using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using GuiLabs.Undo;
using Xunit;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.LightEditorPro;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Undo;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.FFMpeg;

namespace Zenvitor.LightEditorPro.Tests
{
    public class ToolIdTests
    {
        // The tool Ids of MainWindowViewModel.MainFunctions.
        private static readonly string[] toolIds =
        {
            "home", "videoToGif", "videoMerge", "videoSplit", "videoClipping", "videoRemoveMark", "aiVoiceToText",
            "videoAISubtitle", "audioExtract", "videoConvert", "videoCompress", "aiTextToVoice", "aiTranslation", "chatVideo"
        };

        [Theory]
        [InlineData("VideoTrim", "videoSplit")]
        [InlineData("VideoCrop", "videoClipping")]
        [InlineData("VideoMerge", "videoMerge")]
        [InlineData("ExtractAudio", "audioExtract")]
        [InlineData("SpeetchToText", "aiVoiceToText")]
        [InlineData("Subtitles", "videoAISubtitle")]
        [InlineData("VideoCompress", "videoCompress")]
        [InlineData("None", "home")]
        public void HostToolNamesOpenTheirTool(string hostName, string toolId)
        {
            Assert.Equal(toolId, ((EditorFuncionID)Enum.Parse(typeof(EditorFuncionID), hostName)).ToFunctionId());
        }

        [Fact]
        public void EveryHostNameOpensAnExistingTool()
        {
            foreach (EditorFuncionID id in Enum.GetValues(typeof(EditorFuncionID)))
                Assert.Contains(id.ToFunctionId(), toolIds);
        }

        [Fact]
        public void RecorderEditTypeOpensItsTool()
        {
            Assert.Equal("videoSplit", EditorFuncionIDExt.FromEditType(EditType.TrimVideo).ToFunctionId());
            Assert.Equal("chatVideo", EditorFuncionIDExt.FromEditType(EditType.ChatVideo).ToFunctionId());
            Assert.Equal("home", EditorFuncionIDExt.FromEditType(EditType.None).ToFunctionId());
        }
    }

    public class SplitUndoTests
    {
        private class Step : AbstractAction
        {
            private readonly int[] pieces;
            private readonly int value;
            public Step(int[] pieces, int value) { this.pieces = pieces; this.value = value; }
            protected override void ExecuteCore() { pieces[0] += value; }
            protected override void UnExecuteCore() { pieces[0] -= value; }
        }

        [Fact]
        public void CancelUndoesEverythingSinceTheMarkAndKeepsWhatCameBefore()
        {
            var pieces = new int[1];
            var manager = new ActionManagerEx();
            manager.RecordActionEx(new Step(pieces, 1));
            manager.BeginCancel();
            manager.RecordActionEx(new Step(pieces, 10));
            manager.RecordActionEx(new Step(pieces, 100));
            Assert.Equal(111, pieces[0]);

            manager.Cancel();

            Assert.Equal(1, pieces[0]);
            Assert.Single(manager.EnumUndoableActions());
        }

        [Fact]
        public void WorkRunWithoutUndoIsNotRecorded()
        {
            var pieces = new int[1];
            var manager = new ActionManagerEx();
            manager.RunWithOutUndo(() => manager.RecordActionEx(new Step(pieces, 5)));

            Assert.Equal(0, pieces[0]);
            Assert.False(manager.CanUndo);
            Assert.True(manager.RecordAction);
        }

        [Fact]
        public void UndoAndRedoOfASplitRestoreThePieces()
        {
            var pieces = new int[1];
            var manager = new ActionManagerEx();
            manager.RecordActionEx(new Step(pieces, 1));
            manager.RecordActionEx(new Step(pieces, 1));

            manager.Undo();
            Assert.Equal(1, pieces[0]);
            Assert.True(manager.CanRedo);
            manager.Redo();
            Assert.Equal(2, pieces[0]);
            Assert.False(manager.CanRedo);
        }
    }

    public class SubtitleStyleTests
    {
        [Fact]
        public void OpacityOfAServiceColourIsReadTheSameUnderADecimalCommaCulture()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Assert.Equal(127.5, "255,255,255,0.5".ToAssOpacity());
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }

    public class JsonCopyTests
    {
        [Fact]
        public void ACopyReadsTheProgramsOwnTypesAndAReplyNamingAnotherTypeIsNotRead()
        {
            var task = new ConvertTask("clip.mp4");
            task.audioList.Add(new Stream_Info { stream_index = 1 });
            Assert.Equal(1, task.JsonToString().JsonFromString<ConvertTask>().audioList[0].stream_index);

            Assert.Null("{\"status\":200,\"data\":{\"$type\":\"System.Text.StringBuilder, mscorlib\"}}".JsonFromString<Zenvitor.CommUtilities.Native.Http.Response>());
        }
    }
}
