/*
 * Uploads one image through ScreenshotUploader and reports progress and a result code through its
 * two events, with 0 for success and 1 for an error.
 */
using Zenvitor.CommUtilities.Screenshot;
using Zenvitor.ScreenRecorderPro3.Utilities;
using log4net;

namespace Zenvitor.ScreenRecorderPro3.Models.Upload
{
	class ImageFileToScreenShotUpload : IUpload
	{
		/// <summary>
		/// Both events start with an empty handler, so Invoke never meets a null delegate.
		/// </summary>
		public event UploadingProgressChangedHandler UploadingProgressChanged = new UploadingProgressChangedHandler((a) => { });
		public event UploadingResultGotHandler UploadingResultGot = new UploadingResultGotHandler((a) => { });

		public string FilePath { get; private set; }
		public bool CanUploadInWebpage { get; } = true;
		public string WebpageToUpload { get; } = "https://imageshare.example/";

		private bool canceled;
		private bool finished;
		private ImageInfo uploadInfo;

        private ILog log = LogManager.GetLogger(typeof(ImageFileToScreenShotUpload));

        private ScreenshotUploader screenshotUploader;

        public ImageFileToScreenShotUpload() { }

		public ImageFileToScreenShotUpload(ImageInfo meta)
		{
			uploadInfo = meta;
			// meta must not be null, since its FileName is read here.
			FilePath = meta.FileName;
		}

		public bool StartUploading()
		{
			// An instance built with the parameterless constructor has nothing to upload, so the
			// fixed upload page opens and success is reported at once.
			if(uploadInfo == null)
			{
				FileManager.OpenWebUrl("https://imageshare.example/");
				UploadingResultGot.Invoke(0);
				return true;
			}

			screenshotUploader = new ScreenshotUploader(uploadInfo);
			log.InfoFormat("Uploading: {0}.", uploadInfo.FileName.ToString());

			screenshotUploader.OnUploadProgressChanged += (ss, ee) =>
			{
				UploadingProgressChanged.Invoke(ee.ProgressPercentage);
			};

			screenshotUploader.OnUploadFileCompleted += (ss, ee) =>
			{
				// Marked finished first, so a later StopUploading call no longer cancels. The
				// resulting URL opens only when the setting allows it and no cancel came before.
				finished = true;
				if (ee.Error != null)
				{
					log.ErrorFormat("Uploading errored: {0}.", FilePath);
					log.Error(ee.Error.ToString());
					UploadingResultGot.Invoke(1);
				}
				else
				{
					log.ErrorFormat("Uploading finished: {0}, {1}.", FilePath, ee.Url);
					UploadingResultGot.Invoke(0);

					if (AppSettings.UploadOpenWeb && !canceled)
					{
						FileManager.OpenWebUrl(ee.Url);
					}
				}
			};
			screenshotUploader.StartUpload();
			return true;
		}

		public void StopUploading()
		{
			if (!finished)
			{
				log.InfoFormat("Cancel uploading: {0}.", FilePath);
				canceled = !finished;

				screenshotUploader?.CancelUpload();
			}
		}
	}
}
