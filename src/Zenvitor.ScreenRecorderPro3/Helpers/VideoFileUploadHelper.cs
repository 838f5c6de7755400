/*
 * Routes a recorded video to an upload destination chosen by a string key. UploadRecordAVFile is
 * the entry point: web-page destinations open the site and show the file path, FTP goes through a
 * settings dialog and then a progress dialog, and ShowMore depends on Account.UseNativeCommon. Any
 * other key is passed on by path to UploadCommonFile, which starts a per-service upload task and
 * shows the same path message. UploadToShowMore requires a signed-in account before it opens its
 * upload dialog. No state is kept between calls, and every dialog is shown for the caller view
 * model that is passed in.
 */
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.ComponentModel;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.RecCloud;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class VideoFileUploadHelper
    {
        /// <summary>
        /// 上传录制文件
        /// </summary>
        /// <param name="callervm"></param>
        /// <param name="file"></param>
        /// <param name="destination"></param>
        public static void UploadRecordAVFile(INotifyPropertyChanged callervm, RecordAVFile file, string destination)
        {
            // A null file ends the call quietly, with no message or dialog, whatever the
            // destination is.
            if (file == null)
            {
                return;
            }

            // Keys match only exactly and case-sensitively. For example, "youtube" does not match
            // "YouTube", so it falls to default, and UploadCommonFile then ignores it.
            switch (destination)
            {
                // These destinations only open the site's page and tell the user the local path;
                // the file itself is not sent.
                case "OneDrive":
                    FileManager.OpenWebUrl(Urls.OneDriveUrl);
                    // The prompt shows the localized "UploadInWebPage" text on the first line and
                    // the recording's full path on the second, so the user can find the file to
                    // pick in the browser.
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), file.FullPath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                case "BaiduPan":
                    FileManager.OpenWebUrl(Urls.BaiduPanUrl);
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), file.FullPath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                case "TencentWeiyun":
                    FileManager.OpenWebUrl(Urls.TencentWeiyunUrl);
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), file.FullPath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;

                case "AliyunDrive":
                    FileManager.OpenWebUrl(Urls.AliyunDriveUrl);
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), file.FullPath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;

                case "Xiaohongshu":
                    FileManager.OpenWebUrl(Urls.XiaohongshuUrl);
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), file.FullPath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;

                case "YouTube":
                    FileManager.OpenWebUrl(Urls.YoutubeToUploadUrl);
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), file.FullPath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;

                case "FTP":
                    // The FTP upload starts only if the user confirms the settings dialog.
                    if (FTPUploadDialogHelper.Show(callervm))
                    {
                        // Unlike the other routes, the upload object here is built from the whole
                        // RecordAVFile rather than from its path string.
                        UploadingProgressDialogHelper.Show(callervm, new VideoFileToFtpUpload(file));
                    }
                    break;
                case "ShowMore":
                    // Without the native account, ShowMore goes through UploadCommonFile, which
                    // has no ShowMore case and so does nothing.
                    if (!Account.UseNativeCommon)
                    {
                        UploadCommonFile(callervm, file.FullPath, destination);
                    }
                    else
                    {
                        // Only the full path goes on, so the ShowMore dialog works from the file
                        // location alone.
                        UploadToShowMore(callervm, file.FullPath);
                    }

                    break;
                default:
                    // Destinations unknown here also fall through to UploadCommonFile, which
                    // silently ignores names it does not handle.
                    UploadCommonFile(callervm, file.FullPath, destination);
                    break;
            }
        }

        /// <summary>
        /// Public and path-based, so a caller can upload any file without a RecordAVFile. A null or
        /// unlisted destination reaches default and nothing happens.
        /// </summary>
        public static void UploadCommonFile(INotifyPropertyChanged callervm, string filePath, string destination)
        {
            switch (destination)
            {
                case "GoogleDrive":
                    // These upload tasks are started with no file path, and the message then asks
                    // the user to upload the shown file in the web page.
                    var googleDriveTask = new VideoFileToGoogleDriveUpload();
                    // Each task object is created fresh for each call and is not stored, so
                    // nothing in this class can track or cancel it afterwards.
                    googleDriveTask.StartUploading();

                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), filePath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                case "Vimeo":
                    var vimeoFileTask = new VideoFileToVimeoUpload();
                    vimeoFileTask.StartUploading();

                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), filePath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                case "Dropbox":
                    var dropboxTask = new VideoFileToDropboxUpload();
                    dropboxTask.StartUploading();

                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), filePath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                // This key is all upper case, and callers must pass it exactly that way to match.
                case "YOUKU":
                    var youkuTask = new VideoFileToYOUKUUpload();
                    youkuTask.StartUploading();
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), filePath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                // This key is mixed case, "iQIYI", and callers must match it exactly.
                case "iQIYI":
                    var qiyiTask = new VideoFileToiQIYIUpload();
                    qiyiTask.StartUploading();
                    MessageBoxDialogHelper.Show(callervm, string.Format("{0}\n{1}", Localization.Localization.Get("UploadInWebPage"), filePath),
                        Localization.Localization.Get("Upload"), MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    break;
                // Unknown keys, including ShowMore when it is routed here, end without any
                // feedback to the user.
                default:
                    break;
            }
        }


        /// <summary>
        /// 上传到showmore
        /// </summary>
        /// <param name="callervm"></param>
        /// <param name="filePath"></param>
        private static void UploadToShowMore(INotifyPropertyChanged callervm, string filePath)
        {
            // Callers in this file reach this only when UseNativeCommon is true, so this branch
            // never runs from here.
            if (!Account.UseNativeCommon)
            {
                CommUtilities.Native.Utils.OpenPurcheUrl(Urls.ShowMoreUpload);
            }
            else
            {
                // Account.Display is expected to let the user sign in; login state is checked
                // again afterward because the user may have cancelled.
                if (!Account.IsLogged)
                {
                    Account.Display();
                }

                // If sign-in still failed, the method returns before any ShowMore view model is
                // built, so the upload dialog never opens without a logged-in account.
                if (!Account.IsLogged)
                {
                    // The message has an empty title, and only the localized login prompt is
                    // shown.
                    MessageBoxDialogHelper.Show(callervm,
                 Localization.Localization.Get("LoginToUploadShowMore"), "",
                 MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }

                // The view model is built from the path, and the dialog is shown for the caller's
                // view model, which owns it.
                var vm = new ShowMoreUploadDialogViewModel(filePath);
                ShowMoreUploadDialogHelper.Show(callervm, vm);
            }
        }




    }
}
