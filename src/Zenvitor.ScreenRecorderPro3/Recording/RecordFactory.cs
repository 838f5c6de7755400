using System.Drawing;
using Zenvitor.ScreenRecorderPro3.Forms;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.Record;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Recording
{
    /// <summary>Makes the record of a capture mode.</summary>
    static class RecordFactory
    {
        public static IRecord CreateRecord(enumRecType recType)
        {
            switch (recType)
            {
                case enumRecType.FullScreen:
                    return new FullScreenRecord();
                case enumRecType.Window:
                    return new WindowRecord();
                case enumRecType.Webcam:
                    return new WebcamRecord();
                case enumRecType.Audio:
                    return new AudioRecord();
                case enumRecType.Game:
                    return new GameRecord();
                case enumRecType.MouseArea:
                    return new MouseAreaRecord();
                default:
                    return new RegionRecord();
            }
        }
    }

    /// <summary>A whole screen (ScreenDevice); its border cannot be moved.</summary>
    class FullScreenRecord : AbstractRecord
    {
        private RecBackgroundForm recBkgWin;

        public FullScreenRecord() : base()
        {
            RecOptions.RecordType = enumRecType.FullScreen;
            NotifyScreenshotSuccessHandler = () => recBkgWin?.FlickerRecRegion();
        }

        public override bool SupportEdit { get { return true; } }
        public override bool SupportZoom { get { return true; } }
        public override bool SupportSpotLight { get { return true; } }
        public override bool SupportScreenshot { get { return true; } }
        public override bool IntersectInterface { get { return true; } }
        public override bool NeedShowHotkeyReminder { get { return true; } }

        public override bool DoRecording()
        {
            if (RecordManager.IsNewBegin)
                UpdateSelfRecOptions();
            else
                UpdateCutRecOptions();

            if (!CheckStatusBeforeDoRecording())
                return false;

            if (RecOptions.RecordRect.IsEmpty)
                RecOptions.RecordRect = ScreenHelper.GetScreenBounds(ScreenDevice);

            recBkgWin = new RecBackgroundForm();
            recBkgWin.CanMoveRegion = false;
            recBkgWin.ShowAnimatingBorder = false;
            recBkgWin.IsFullscreen = true;
            recBkgWin.SetRecRegion(RecOptions.RecordRect);

            if (RecordManager.IsNewBegin && AppSettings.RecShowCountdown && !RunInBackground)
            {
                RecCountdownWindow.ShowCountdown(ScreenHelper.GetHandleInsideScreenBounds(MainWindow.Instance.GetHandle(), false));
            }
            recBkgWin.Show();
            return StartRecording("fullscreen");
        }
    }

    /// <summary>A region of RecordRect's size that the engine keeps around the mouse.</summary>
    class MouseAreaRecord : RegionRecord
    {
        public MouseAreaRecord() : base()
        {
            RecOptions.RecordType = enumRecType.MouseArea;
            HasMovingGripper = false;
        }

        // The drawing board and the zoom work on the border's fixed region, which this has not.
        public override bool SupportEdit { get { return false; } }
        public override bool SupportZoom { get { return false; } }

        /// <summary>
        /// No border: nothing moves it with the mouse, and each of its redraws would set the
        /// engine's region back to RecordRect (Rec.ChangeRegionSynchronized), at 0,0.
        /// </summary>
        public override bool DoRecording()
        {
            if (RecordManager.IsNewBegin)
                UpdateSelfRecOptions();
            else
                UpdateCutRecOptions();

            if (!CheckStatusBeforeDoRecording())
                return false;

            if (RecordManager.IsNewBegin && AppSettings.RecShowCountdown && !RunInBackground)
            {
                RecCountdownWindow.ShowCountdown(ScreenHelper.GetHandleInsideScreenBounds(MainWindow.Instance.GetHandle(), false));
            }
            return StartRecording("mousearea");
        }
    }

    /// <summary>Sound only, in the audio format.</summary>
    class AudioRecord : AbstractRecord
    {
        public AudioRecord() : base()
        {
            RecOptions.RecordType = enumRecType.Audio;
        }

        public override bool DoRecording()
        {
            if (RecordManager.IsNewBegin)
                UpdateSelfRecOptions();
            else
                UpdateCutRecOptions();

            if (!CheckStatusBeforeDoRecording())
                return false;

            return StartRecording("audio");
        }
    }

    /// <summary>The game the engine has hooked (RecGame), at its own size.</summary>
    class GameRecord : AbstractRecord
    {
        public GameRecord() : base()
        {
            RecOptions.RecordType = enumRecType.Game;
        }

        public override bool SupportScreenshot { get { return true; } }

        public override bool DoRecording()
        {
            if (RecordManager.IsNewBegin)
                UpdateSelfRecOptions();
            else
                UpdateCutRecOptions();

            if (!CheckStatusBeforeDoRecording())
                return false;

            return StartRecording("game");
        }
    }
}
