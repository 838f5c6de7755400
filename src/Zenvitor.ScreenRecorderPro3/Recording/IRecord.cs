using System;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.Record;

namespace Zenvitor.ScreenRecorderPro3.Recording
{
    /// <summary>
    /// One recording: its options for the engine, what the recording tools may do while it runs,
    /// and DoRecording, which shows its overlays and starts the engine.
    /// </summary>
    interface IRecord
    {
        Rec.Option RecOptions { get; }
        bool SupportEdit { get; }
        bool SupportScreenshot { get; }
        bool SupportZoom { get; }
        bool SupportSpotLight { get; }
        bool ToolbarVisible { get; }
        bool HasMovingGripper { get; set; }
        bool IntersectInterface { get; }
        bool NeedShowHotkeyReminder { get; }
        bool RunInBackground { get; set; }
        bool ResotoreInterface { get; set; }
        string FileFormat { get; set; }
        string ScreenDevice { get; set; }
        object Tag { get; set; }
        bool IsTrialLimited { get; set; }
        RecordCreateType CreateType { get; set; }
        string RecordGuid { get; set; }
        Action NotifyScreenshotSuccessHandler { get; set; }
        bool DoRecording();
        void ShowToolbar(bool show);
        void HideMovingGripper();
        void MoveRecRegionToLocation(int x, int y);
    }
}
