/*
 * Collects a title and privacy choice before a video upload to YouTube. The constructor proposes
 * the file name without extension as the title, and UploadCommand checks that the title is not
 * empty, fills a VideoMeta, publishes it through Meta and sets DialogResult to true.
 */
using Zenvitor.Net.Upload;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using MvvmDialogs;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.UI.Prompts;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class YouTubeUploadDialogViewModel : DialogViewModel
    {
        private static readonly ImageSource logo = Zenvitor.ScreenRecorderPro3.Helpers.ImageResFileHelper.GetSvgImage("uploadPopTop");
        private string _fileTitle = "";

        public override ImageSource Logo
        {
            get
            {
                return logo;
            }
        }

        public ICommand UploadCommand { get; private set; }

        /// <summary>
        /// the YouTube video's meta data.
        /// </summary>
        public VideoMeta Meta { get; private set; }

        public string FileTitle
        {
            get { return _fileTitle; }
            set { Set(() => FileTitle, ref _fileTitle, value); }
        }

        public string[] Privacy
        {
            get
            {
                // A new localized array is built on each read; index 0 is public and index 1
                // private.
                return new string[] { Localization.Localization.Get("Public"), Localization.Localization.Get("Private") };
            }
        }

        public int PrivacyIndex { get; set; }

        private string _filePath;
        public YouTubeUploadDialogViewModel(string filePath)
        {
            _filePath = filePath;
            // For example "C:\rec\demo.mp4" gives the title "demo"; a null or empty path gives an
            // empty title.
            FileTitle = string.IsNullOrEmpty(_filePath) ? "" : System.IO.Path.GetFileNameWithoutExtension(_filePath);
            UploadCommand = new RelayCommand<object>(param => UploadCommandImp(param));
        }

        private void UploadCommandImp(object param)
        {
            if (string.IsNullOrEmpty(FileTitle))
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("PleaseInputTitle"), "", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return;
            }
            // A VideoMeta passed as the command parameter is reused and overwritten; anything else
            // yields a new one.
            var meta = param as VideoMeta ?? new VideoMeta();
            meta.Title = FileTitle;
            // Any index other than 0, including -1 for no selection, marks the video private.
            meta.IsPublic = PrivacyIndex == 0;
            // The category always comes from the default metadata, replacing any value carried by
            // the parameter.
            meta.Category = Models.VideoFileToYouTubeUpload.DefaultMeta.Category;
            Meta = meta;
            DialogResult = true;
        }
    }
}
