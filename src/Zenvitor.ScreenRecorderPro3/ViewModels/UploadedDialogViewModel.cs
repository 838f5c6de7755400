/*
 * Backs the dialog shown after an upload. Both commands open a web page with the account's uid and
 * API token added to the URL, then close the dialog through the inherited OKCommand.
 */
using System.Windows.Media;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.CommUtilities.Native;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
	internal class UploadedDialogViewModel : DialogViewModel
	{
        public override ImageSource Logo { get { return logo; } }
        /// <summary>
        /// Static, so the SVG logo is loaded once and shared by every instance.
        /// </summary>
        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("uploadPopTop");
        
        public string VideoViewUrl { get; set; }
        public string LocalFilePath { get; set; }
        
        public ICommand ViewCommand { get; private set; }
        public ICommand ManageCommand { get; private set; }

        public UploadedDialogViewModel()
        {
            ViewCommand = new RelayCommand(ViewCommandImp);
            ManageCommand = new RelayCommand(ManageCommandImp);
        }
        
        private void ViewCommandImp()
        {
            // With no view URL, no page is opened, but the dialog still closes.
            if (!string.IsNullOrEmpty(VideoViewUrl))
            {
                FileManager.OpenWebUrl(CommProductInfo.GetUrlWithLoginInfo(VideoViewUrl, Account.Uid, Account.ApiToken));
            }
            OKCommand.Execute(null);
        }
        
        private void ManageCommandImp()
        {
            // Opens the manage page through a different opener than the view command uses, with
            // the same login info added to the URL.
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(CommProductInfo.GetUrlWithLoginInfo(Urls.ShowMoreManage, Account.Uid, Account.ApiToken));
            OKCommand.Execute(null);
        }
	}
}
