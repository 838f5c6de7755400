/*
 * Saves a surface to the last-used save folder under a fresh generated name and the last-used
 * format. The full path is kept in SavedPath for callers to read after Export.
 */
using Zenvitor.Utils.ScreenshotLight.Drawing;
using Zenvitor.Utils.Imaging;

namespace Zenvitor.Utils.ScreenshotLight
{
    class LastSaveFileDestionation : IDestionation
    {
        /// <summary>
        /// Empty until the first Export, then replaced on every call with the path that Export
        /// tried to write.
        /// </summary>
        public string SavedPath { get; set; }

        public LastSaveFileDestionation() 
        {
            SavedPath = "";
        }

        #region IDestionation 成员

        public bool Export(ISurface surface, bool addWaterMark)
        {
            if (surface == null)
            {
                return false;
            }

            //set outputsettings
            OutputSettings settings = new OutputSettings();
            settings.Format = OutputSettings.GetFormatFromName(AppConfig.OutputLastSaveFormat);
            settings.JPGQuality = AppConfig.OutputJpegQuality;

            string dir = AppConfig.OutputLastSaveDir;
            // Falls back to the default output folder when the configured folder is unset or no
            // longer exists on disk.
            if (string.IsNullOrEmpty(dir)||(!System.IO.Directory.Exists(dir)))
            {
                dir = FileDirectoryProcessor.DefaultOutputDirectory;
            }
            // The extension is the format enum member's name, so it always matches the format
            // passed to the save.
            string fileName = string.Format("{0}.{1}", FileNameProcessor.GenerateFileName(),
                settings.Format.ToString());
            // SavedPath is assigned before saving, so it holds the intended path even when the
            // save returns false.
            SavedPath = System.IO.Path.Combine(dir, fileName);

            ISurface finalSurface = null;
            if (addWaterMark)
            {
                finalSurface = WaterMarkHelper.CreateSurfaceWithWaterMark(surface);
            }

            bool r = ImageOutput.Save(finalSurface != null ? finalSurface : surface, SavedPath, true, settings);

            if (finalSurface != null && finalSurface != surface)
            {
                finalSurface.Dispose();
            }

            return r;
        }

        public void Dispose()
        {
        }

        #endregion
    }
}
