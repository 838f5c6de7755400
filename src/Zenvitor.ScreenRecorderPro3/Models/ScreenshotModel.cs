/*
 * Connects the app to the ScreenshotLight library. Initialize copies the language, branding,
 * watermark, preset sizes and save directory and format into the library's static settings. It
 * also registers callbacks so the library can ask about registration, build a region-settings
 * window on the UI thread, and report saved or upload-requested files. Each saved file goes
 * through SaveScreenshotFile, which checks it, reads its pixel size and adds it to
 * RecordAVFileList; only then does ScreenshotFileSaved fire. Uninitialize detaches the settings
 * listener registered by Initialize.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models.Upload;
using Zenvitor.ScreenRecorderPro3.Properties;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using Zenvitor.Utils.ScreenshotLight;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using System.IO;
using System.Linq;
using System.Windows;
using WinDrawing = System.Drawing;
using Screenshot = Zenvitor.Utils.ScreenshotLight.Screenshot;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// 用于与截图库交互的类
    /// </summary>
    public static class ScreenshotModel
    {
        private static ILog log = LogManager.GetLogger(typeof(ScreenshotModel));

        public static string[] FileFormats
        {
            get { return _fileFormats; }
        }

        /// <summary>
        /// FileFormats returns this array instance itself, not a copy.
        /// </summary>
        private static string[] _fileFormats = new string[] { "PNG", "BMP", "JPG", "GIF", "TIFF" };

        /// <summary>
        /// The three events start with empty handlers, so raising them needs no null check even
        /// when nobody subscribes.
        /// </summary>
        public static event Action<string> ScreenshotFileSaved = (_) => { };

        public static event Action PreScreenshot = () => { };

        public static event Action PostScreenshot = () => { };

        public static void Initialize()
        {
            // The language is set before the library's own Initialize runs, and the settings
            // handler keeps the watermark in step with later language changes.
            Zenvitor.Utils.ScreenshotLight.AppConfig.AppLanguage = AppSettings.Language;
            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;

            Zenvitor.Utils.ScreenshotLight.Initialization.Initialize();

            Zenvitor.Utils.ScreenshotLight.Initialization.AppHomePage = "";
            Zenvitor.Utils.ScreenshotLight.Initialization.AppName = App.CommonName;
            Zenvitor.Utils.ScreenshotLight.Initialization.AppIdentifyName = App.CommonName;
            Zenvitor.Utils.ScreenshotLight.Initialization.FormIcon = Zenvitor.ScreenRecorderPro3.Properties.Resources.dormemexRecLight;
            Zenvitor.Utils.ScreenshotLight.Initialization.ScreenCaptureProHomePage = Urls.ScreenCapturePro;
            Zenvitor.Utils.ScreenshotLight.Initialization.WatermarkText = string.Format("{0} - {1}", App.Name, Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("RegisterTrialVersion"));
            Zenvitor.Utils.ScreenshotLight.Initialization.UseImageWatermark = true;
            // In a WPS build the image is always ZHlogoPrintWPS. Otherwise Simplified Chinese
            // picks ZHlogoPrint and any other language picks logoPrint.
            // OnAppSettingsPropertyChanged repeats this choice, so both places must change
            // together.
            if (App.IsWPS)
            {
                Zenvitor.Utils.ScreenshotLight.Initialization.WatermarkImage = Zenvitor.ScreenRecorderPro3.Properties.Resources.ZHlogoPrintWPS;
            }
            else
            {
                Zenvitor.Utils.ScreenshotLight.Initialization.WatermarkImage = AppSettings.Language == "ChineseSimplified" ? Zenvitor.ScreenRecorderPro3.Properties.Resources.ZHlogoPrint : Zenvitor.ScreenRecorderPro3.Properties.Resources.logoPrint;
            }

            Zenvitor.Utils.ScreenshotLight.Initialization.GetIfRegisteredCallback = OnGetIfRegisteredCallback;
            Zenvitor.Utils.ScreenshotLight.Initialization.GetRegisteredEmailCallback = OnGetRegisteredEmailCallback;
            Zenvitor.Utils.ScreenshotLight.Initialization.CreateSelectRegionSettingWindowCallback = OnCreateSelectRegionSettingWindowCallback;
            Screenshot.PresetSize = new string[] { "1920x1080 (1080P)", "1280x720 (720P)", "854x480 (480P)", "1024x768", "640x480" };

            Zenvitor.Utils.ScreenshotLight.Screenshot.OnScreenshotFileSavedCallback = OnScreenshotFileSavedCallback;
            Zenvitor.Utils.ScreenshotLight.Screenshot.OnScreenshotFileUploadCallback = OnScreenshotFileUploadCallback;
            // The save directory and format are copied here only; nothing in this class reapplies
            // them when settings change later.
            LoadScreenshotConfigs();
        }

        public static void Uninitialize()
        {
            AppSettings.PropertyChanged -= OnAppSettingsPropertyChanged;

            Zenvitor.Utils.ScreenshotLight.Initialization.UnInitialize();
        }

        public static void TakeScreenshot()
        {
            // During a game recording the screenshot is delegated to the recorder. Otherwise the
            // hotkey use is counted and the library captures the screen.
            if (RecordManager.RecordingType == RecordType.Game && RecordManager.IsRecording)
            {
                RecordManager.TakeRecordingScreenshot();
            }
            else
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "hotkey_of_screenshot", 1);
                DoScreenshot();
            }
        }

        public static void DoScreenshot()
        {
            PreScreenshot();

            // Any exception from the library is swallowed, so PostScreenshot still runs after
            // PreScreenshot.
            try
            {
                // Passes 30 when ScreenshotHideUI is set and 0 otherwise.
                Zenvitor.Utils.ScreenshotLight.Screenshot.DoScreenshot(AppSettings.ScreenshotHideUI ? 30 : 0);
            }
            catch {}

            PostScreenshot();
        }

        public static void AddWatermarkOnImage(WinDrawing.Image image)
        {
            Zenvitor.Utils.ScreenshotLight.Screenshot.AddWatermark(image);
        }

        public static WinDrawing.Image CaptureRectangle(WinDrawing.Rectangle rect)
        {
            return Zenvitor.Utils.ScreenshotLight.Screenshot.CaptureRectangle(rect);
        }

        public static void OnScreenshotFileSavedCallback(string filePath)
        {
            // The event fires only when SaveScreenshotFile accepted the file.
            if (SaveScreenshotFile(filePath))
            {
                ScreenshotFileSaved(filePath);
            }
        }

        private static void OnScreenshotFileUploadCallback(string filePath)
        {
            // Upload requests from the library go to the helper together with the main view model.
            ImageFileUploadHelper.UploadToScreenShot(ViewModelLocator.Instance.Main, filePath);
        }

        public static void OnRecScreenshotFileSavedCallback(string filePath)
        {
            if(System.IO.File.Exists(filePath))
            {
                // The clipboard is set inside the WPF dispatcher, which blocks until the data
                // object is placed.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    IDataObject dataObj = new DataObject(DataFormats.FileDrop, new string[] { filePath });
                    // Besides the file-drop list, a four-byte stream holding 5,0,0,0 is stored
                    // under the custom format name "ttt".
                    MemoryStream dropEffect = new MemoryStream(4);
                    byte[] moveEffect = new byte[] { 5, 0, 0, 0 };
                    dropEffect.Write(moveEffect, 0, moveEffect.Length);
                    dataObj.SetData("ttt", dropEffect);

                    Clipboard.SetDataObject(dataObj);
                });
            }

            // The clipboard step above runs before this duplicate check, so a repeated path still
            // updates the clipboard but is added and announced only once.
            if (screenFileNames.Contains(filePath)) return;
            screenFileNames.Add(filePath);
            if (SaveScreenshotFile(filePath))
            {
                RecordManager.CurRecord?.NotifyScreenshotSuccessHandler?.Invoke();
                ScreenshotFileSaved(filePath);
            }
        }

        /// <summary>
        /// Holds every path seen by OnRecScreenshotFileSavedCallback. Entries are never removed,
        /// and lookups scan the list in order.
        /// </summary>
        private static List<string> screenFileNames = new List<string>();

        // 返回值表示是否通知ScreenshotFileSaved事件的处理者
        private static bool SaveScreenshotFile(string filePath)
        {
            // Returns false for an empty path, a missing file or a path already in
            // RecordAVFileList, and true once the file has been added.
            if (string.IsNullOrEmpty(filePath)) return false;
            if (!File.Exists(filePath))
            {
                log.WarnFormat("Screenshot file not exist, {0}.", filePath);
                return false;
            }

            if (RecordAVFileList.AlreadyExist(filePath))
            {
                log.WarnFormat("Screenshot file already exists, {0}.", filePath);
                return false;
            }

            // The bitmap is opened only to read its size. GDI+ keeps the file locked while a
            // Bitmap built from it is alive, so it is disposed before the entry is built.
            using (WinDrawing.Bitmap img = new System.Drawing.Bitmap(filePath))
            {
                double width = img.Width;
                double height = img.Height;
                img.Dispose();
                GC.Collect();

                // Duration holds the pixel size, so a 1920 by 1080 image gives "1920*1080".
                RecordAVFile rafile = new RecordAVFile(filePath, false)
                {
                    Size = SizeHelper.GetFileSize(filePath),
                    Duration = width.ToString() + "*" + height.ToString(),
                    FileProperties = enumFilePropertity.ScreenShotFiles
                };

                // The entry is inserted at the position that GetFileIndex computes for it.
                RecordAVFileList.Add(rafile, true, RecordAVFileList.GetFileIndex(rafile));
            }
            return true;
        }

        private static void LoadScreenshotConfigs()
        {
            Zenvitor.Utils.ScreenshotLight.AppConfig.OutputAutoSaveDir = AppSettings.OutputSaveDir;
            Zenvitor.Utils.ScreenshotLight.AppConfig.OutputAutoSaveFormat = AppSettings.OutputScreenshotFormat;
        }

        private static bool OnGetIfRegisteredCallback()
        {
            return RegisterMgr.IsRegistered;
        }

        private static string OnGetRegisteredEmailCallback()
        {
            return RegisterMgr.GetRegisteredEmail();
        }

        private static ISelectRegionSettingWindow OnCreateSelectRegionSettingWindowCallback()
        {
            ISelectRegionSettingWindow retVal = null;

            // The window is built on the UI thread because the library may call this from another
            // thread. Invoke waits for the lambda to finish, so retVal is assigned before it is
            // returned.
            Application.Current.Dispatcher.Invoke(() =>
            {
                retVal = new SelectRegionSettingWindow();
            });

            return retVal;
        }

        private static void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only Language changes are handled. The watermark text is re-localized and the
            // watermark image re-chosen, and all other properties are ignored.
            if (e.PropertyName == "Language")
            {
                LanguageProcessor.ChangeLanguage(AppSettings.Language);
                Zenvitor.Utils.ScreenshotLight.Initialization.WatermarkText = string.Format("{0} - {1}", App.Name, Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("RegisterTrialVersion"));
                if (App.IsWPS)
                {
                    Zenvitor.Utils.ScreenshotLight.Initialization.WatermarkImage = Zenvitor.ScreenRecorderPro3.Properties.Resources.ZHlogoPrintWPS;
                }
                else
                {
                    Zenvitor.Utils.ScreenshotLight.Initialization.WatermarkImage = AppSettings.Language == "ChineseSimplified" ? Zenvitor.ScreenRecorderPro3.Properties.Resources.ZHlogoPrint : Zenvitor.ScreenRecorderPro3.Properties.Resources.logoPrint;
                }
            }
        }
    }
}
