/*
 * Collects the description, password and visibility for uploading a screenshot file. When the
 * upload command passes its check, it packages them into an ImageInfo in MetaData and sets
 * DialogResult to true. A private upload without a password shows a message and leaves the dialog
 * open.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using MvvmDialogs;
using System.Windows;
using System.Windows.Input;
using Zenvitor.Utils.ScreenshotLight;
using System.Windows.Media;
using ImageInfo = Zenvitor.CommUtilities.Screenshot.ImageInfo;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ScreenShotUploadDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Loaded once when the type initializes. DescribeStr starts with it, and CheckDescribeStr
        /// treats an unchanged value as no description.
        /// </summary>
        private static readonly string DefaultDescribeStr = Localization.Localization.Get("SaySth");

        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("uploadPopTop");
        
        public override ImageSource Logo { get { return logo; } }

        /// <summary>
        /// 文件路径
        /// </summary>
        public string FilePath { get => filePath; set => Set(nameof(FilePath), ref this.filePath, value, false); }

        private string filePath = "";
        
        /// <summary>
        /// 描述文本
        /// </summary>
        public string DescribeStr { get => describeStr; set => Set(nameof(DescribeStr), ref this.describeStr, value, false); }

        private string describeStr = DefaultDescribeStr;

        /// <summary>
        /// 加密密码
        /// </summary>
        public string Password { get => password; set => Set(nameof(Password), ref this.password, value, false); }

        private string password = "";

        /// <summary>
        /// 是否公开
        /// </summary>
        public bool IsPublic { get => isPublic; set => Set(nameof(IsPublic), ref this.isPublic, value, false); }

        private bool isPublic = true;
        
        /// <summary>
        /// 元数据
        /// </summary>
        public ImageInfo MetaData { get; private set; }

        public ICommand UploadCommand { get; private set; }

        public ScreenShotUploadDialogViewModel()
        {
            this.UploadCommand = new RelayCommand(UploadCommandImp);
        }

        void UploadCommandImp()
        {
            if (!this.IsPublic && string.IsNullOrEmpty(this.Password))
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("PasswordNotBlank"), "", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }

            // The placeholder text becomes an empty Title, and a typed password is dropped for
            // public uploads. Author comes from the registered email.
            this.MetaData = new ImageInfo()
            {
                FileName = this.FilePath,
                Title = this.CheckDescribeStr() ? "" : this.DescribeStr,
                Password = this.IsPublic ? "" : this.Password,
                Language = AppSettings.Language,
                Author = Initialization.GetRegisteredEmail(),
            };
            
            this.DialogResult = true;
        }

        /// <summary>
        /// Compares against a fresh lookup of the same localized key, not the cached
        /// DefaultDescribeStr.
        /// </summary>
        public bool CheckDescribeStr()
        {
            return this.DescribeStr == Localization.Localization.Get("SaySth");
        }

        public string SetDefaultStr()
        {
            return ScreenShotUploadDialogViewModel.DefaultDescribeStr;
        }
    }
}
