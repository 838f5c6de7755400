/*
 * Starts an image upload: asks the user to sign in if needed, shows the upload dialog, and on
 * confirmation opens the progress dialog with an ImageFileToScreenShotUpload. The two overloads
 * differ only in taking a RecordAVFile or a plain path.
 */
using Zenvitor.CommUtilities.Screenshot;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Models.Upload
{
    class ImageFileUploadHelper
    {
		public static void UploadToScreenShot(System.ComponentModel.INotifyPropertyChanged callervm, RecordAVFile file)
		{
			if (!Account.IsLogged)//没有登录,就先进行登录
			{
				Account.Display();
			}
			ImageInfo uploadInfo = null;
			// If the dialog confirms but gives back no info, a fresh ImageInfo holding just the
			// file path is used.
			if (ScreenShotUploadDialogHelper.Show(callervm, file.FullPath, out uploadInfo))
			{
				UploadingProgressDialogHelper.Show(ViewModelLocator.Instance.Main,
					new Models.Upload.ImageFileToScreenShotUpload(uploadInfo ?? new ImageInfo { FileName = file.FullPath }));
			}
		}

		public static void UploadToScreenShot(System.ComponentModel.INotifyPropertyChanged callervm, string filePath)
		{
			if (!Account.IsLogged)//没有登录，就先进行登录
			{
				Account.Display();
			}
			ImageInfo uploadInfo = null;
			if (ScreenShotUploadDialogHelper.Show(callervm, filePath, out uploadInfo))
			{
				UploadingProgressDialogHelper.Show(ViewModelLocator.Instance.Main, 
					new Models.Upload.ImageFileToScreenShotUpload(uploadInfo ?? new ImageInfo { FileName = filePath }));
			}
		}
	}
}
