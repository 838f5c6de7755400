/*
 * Saves a surface as an image file at a path fixed when the object is built. The three-argument
 * constructors build "directory\fileName.format", fall back to the application startup folder for
 * an empty directory, and fix the format explicitly. The single-path constructor keeps the path as
 * given, and Export then infers the format from its file name. Export optionally watermarks a
 * temporary copy, saves it with the configured JPEG quality, and disposes that copy.
 */
using Zenvitor.Utils.Imaging;
using System.Windows.Forms;

namespace Zenvitor.Utils.ScreenshotLight
{
    class FileDestination : IDestionation
    {
        private string directory = "";
        private string fileName = "";
        private OutputFormat outputFormat = OutputFormat.png;
        private string fullPath = "";

        /// <summary>
        /// Stays true only for the single-path constructor; the three-argument constructor clears
        /// it because its format is already known.
        /// </summary>
        private bool autoFormat = true;

        public string FullPath
        {
            get { return fullPath; }
        }

        /// <summary>
        /// Uses the auto-save folder, a generated file name and the configured auto-save format
        /// name.
        /// </summary>
        public FileDestination()
            : this(FileDirectoryProcessor.AutoSaveDirectory, FileNameProcessor.GenerateFileName(),
            AppConfig.OutputAutoSaveFormat)
        {
        }

        public FileDestination(string directory, string fileName, string outputFormat)
            : this(directory, fileName, OutputSettings.GetFormatFromName(outputFormat))
        {
        }

        public FileDestination(string directory, string fileName, OutputFormat outputFormat)
        {
            this.directory = directory;
            this.fileName = fileName;
            this.outputFormat = outputFormat;
            autoFormat = false;

            if (string.IsNullOrEmpty(this.directory))
            {
                this.directory = Application.StartupPath;
            }
            // For example directory "C:\shots", fileName "a" and png give "C:\shots\a.png", since
            // the extension is the enum member's name.
            fullPath = System.IO.Path.Combine(this.directory, string.Format("{0}.{1}", this.fileName, this.outputFormat.ToString()));
        }

        public FileDestination(string dstFilePath)
        {
            this.fullPath = dstFilePath;
        }

        #region IDestionation 成员

        public bool Export(ISurface surface, bool addWaterMark)
        {
            // A null surface returns false before any settings are read or a file is touched.
            if (surface == null)
            {
                return false;
            }

            //set outputsettings
            OutputSettings settings = new OutputSettings();
            settings.Format = autoFormat ? OutputSettings.GetFormatFromFileName(fullPath) : outputFormat;
            settings.JPGQuality = AppConfig.OutputJpegQuality;

            ISurface finalSurface = null;
            if (addWaterMark)
            {
                finalSurface = WaterMarkHelper.CreateSurfaceWithWaterMark(surface);
            }

            // The result of the save is returned as is; the temporary copy is disposed whether or
            // not saving succeeded.
            bool r = ImageOutput.Save(finalSurface != null ? finalSurface : surface, fullPath, true, settings);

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
