/*
 * Pins a capture on screen by first saving it as a PNG under a "ScreenPin" subfolder and then
 * opening a pin window on that file at ImageRect. The subfolder is placed under the auto-save
 * folder if it can be made there. Otherwise it goes under the default output folder. Export
 * returns true only when both the save and the pin window call complete. Failures are logged and
 * return false instead of throwing.
 */
using System;
using System.Drawing;
using Zenvitor.Utils.ScreenshotLight.Properties;
using Zenvitor.Utils.Imaging;
using System.IO;

namespace Zenvitor.Utils.ScreenshotLight
{
    class ScreenPasteDestionation: IDestionation
    {
        /// <summary>
        /// The screen rectangle handed to the pin window along with the saved file; callers set it
        /// before Export.
        /// </summary>
        public Rectangle ImageRect { get; set; }
        /// <summary>
        /// Set by SaveSurfaceImageToFile and read by Export right after, so the pin window opens
        /// the file just written.
        /// </summary>
        private string savedPath;

        #region IDestionation 成员

        public bool Export(ISurface surface, bool addWaterMark)
        {
            // A null surface skips all work and returns false.
            if (surface != null)
            {
                // Any exception from saving or from opening the pin window is logged, and the
                // method returns false.
                try
                {
                    if (SaveSurfaceImageToFile(surface, addWaterMark))
                    {
                        ScreenPinForm.ShowPin(savedPath, ImageRect);

                        return true;
                    }
                    else
                    {
                        Logger.Error("Failed to save image to file.");
                    }

                }
                catch (Exception e)
                {
                    Logger.ErrorFormat("Error in showing screen paste: {0}.", e.Message);
                }
            }

            return false;
        }

        public void Dispose()
        {
        }

        #endregion

        private bool SaveSurfaceImageToFile(ISurface surface, bool addWaterMark)
        {
            OutputSettings outputSettings = new OutputSettings();
            // Pin files are always PNG, whatever the user's output format settings are.
            outputSettings.Format = OutputFormat.png;

            string baseDir = "";
            // CreatePasteDir is tried per base folder in order; the first one whose ScreenPin
            // subfolder exists or can be created is used.
            if (CreatePasteDir(AppConfig.OutputAutoSaveDir))
            {
                baseDir = Path.Combine(AppConfig.OutputAutoSaveDir, "ScreenPin");
            }
            else if (CreatePasteDir(FileDirectoryProcessor.DefaultOutputDirectory))
            {
                baseDir = Path.Combine(FileDirectoryProcessor.DefaultOutputDirectory, "ScreenPin");
            }

            // Both candidates failed, so nothing is written and Export logs the save as failed.
            if(string.IsNullOrEmpty(baseDir))
            {
                Logger.Error("Error in creating dirs, will not show screen paste.");
                return false;
            }

            string fileName = string.Format("{0}.{1}", FileNameProcessor.GenerateFileName(),
                outputSettings.Format.ToString());
            savedPath = Path.Combine(baseDir, fileName);

            ISurface finalSurface = null;
            if (addWaterMark)
            {
                finalSurface = WaterMarkHelper.CreateSurfaceWithWaterMark(surface);
            }

            // savedPath is already set at this point, so it names the target even when the save
            // returns false.
            bool r = ImageOutput.Save(finalSurface != null ? finalSurface : surface, savedPath, true, outputSettings);

            if (finalSurface != null && finalSurface != surface)
            {
                finalSurface.Dispose();
            }

            return r;
        }

        /// <summary>
        /// Returns true when baseDir\ScreenPin exists or was created, for example "D:\Out" gives
        /// "D:\Out\ScreenPin". An empty base or a creation error returns false; the error is
        /// logged.
        /// </summary>
        private bool CreatePasteDir(string baseDir)
        {
            if (string.IsNullOrEmpty(baseDir))
            {
                return false;
            }
            string dir = Path.Combine(baseDir, "ScreenPin");
            if (Directory.Exists(dir))
            {
                return true;
            }
            else
            {
                try
                {
                    Directory.CreateDirectory(dir);
                    return true;
                }
                catch (Exception e)
                {
                    Logger.ErrorFormat("Failed to create dir: {0}, {1}.", dir, e.Message);
                }
            }
            return false;
        }
    }
}
