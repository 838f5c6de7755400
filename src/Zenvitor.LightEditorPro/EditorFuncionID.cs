using System.Collections.Generic;
using Zenvitor.CommUtilities.Services.RecCloud;

namespace Zenvitor.LightEditorPro
{
    /// <summary>
    /// The tool a host opens the editor at. Several names stand for one tool (the host's buttons
    /// name them differently); ToFunctionId gives the tool Id of MainWindowViewModel.MainFunctions.
    /// </summary>
    public enum EditorFuncionID
    {
        None = 0,
        home,
        VideoEdit,
        Normal,
        VideoNormal,
        AISubtitle,
        VideoSubtitle,
        Subtitles,
        SpeechToText,
        VideoSpeetchToText,
        SpeetchToText,
        VideoTrim,
        VideoCrop,
        VideoMerge,
        ExtractAudio,
        AudioExtract,
        VideoCompress,
        ChatVideo,
    }

    public static class EditorFuncionIDExt
    {
        private static readonly Dictionary<EditorFuncionID, string> functionIds = new Dictionary<EditorFuncionID, string>
        {
            { EditorFuncionID.AISubtitle, "videoAISubtitle" },
            { EditorFuncionID.VideoSubtitle, "videoAISubtitle" },
            { EditorFuncionID.Subtitles, "videoAISubtitle" },
            { EditorFuncionID.SpeechToText, "aiVoiceToText" },
            { EditorFuncionID.VideoSpeetchToText, "aiVoiceToText" },
            { EditorFuncionID.SpeetchToText, "aiVoiceToText" },
            { EditorFuncionID.VideoTrim, "videoSplit" },
            { EditorFuncionID.VideoCrop, "videoClipping" },
            { EditorFuncionID.VideoMerge, "videoMerge" },
            { EditorFuncionID.ExtractAudio, "audioExtract" },
            { EditorFuncionID.AudioExtract, "audioExtract" },
            { EditorFuncionID.VideoCompress, "videoCompress" },
            { EditorFuncionID.ChatVideo, "chatVideo" },
        };

        /// <summary>The tool Id; "home" for the names that open no tool (None, home, VideoEdit, Normal, VideoNormal).</summary>
        public static string ToFunctionId(this EditorFuncionID id)
        {
            return functionIds.TryGetValue(id, out var functionId) ? functionId : "home";
        }

        /// <summary>The tool for the edit type that the recorder hands to RunApp.</summary>
        public static EditorFuncionID FromEditType(EditType editType)
        {
            switch (editType)
            {
                case EditType.Trim: return EditorFuncionID.VideoTrim;
                case EditType.Crop: return EditorFuncionID.VideoCrop;
                case EditType.Merge: return EditorFuncionID.VideoMerge;
                case EditType.SpeechToText: return EditorFuncionID.SpeechToText;
                case EditType.AiSubtitle: return EditorFuncionID.AISubtitle;
                case EditType.ChatVideo: return EditorFuncionID.ChatVideo;
                default: return EditorFuncionID.home;
            }
        }
    }
}
