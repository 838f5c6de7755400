/*
 * Backs a dialog that edits the FTP upload settings. The constructor copies server, port, user
 * name, password and remote directory from AppSettings into bindable properties, and OnOK writes
 * them back. The port goes through CheckFtpPort both on load and on OK, so an invalid value is
 * replaced by "21". That default is also stored in AppSettings at once. An empty server shows an
 * error box and makes OnOK return false, and then none of the other fields are saved.
 */
using System.Windows;
using System.Windows.Media;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class FTPUploadDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Static, so the SVG is loaded once and shared by every instance of the dialog.
        /// </summary>
        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("ftpPopTop");

        public override ImageSource Logo
        {
            get { return logo; }
        }

        private string _server;

        private string _port;

        private string _userName;

        private string _password;

        private string _remoteDir;

        public string Server
        {
            get
            {
                return _server;
            }
            set
            {
                Set(ref _server, value);
            }
        }

        public string Port
        {
            get
            {
                return _port;
            }
            set
            {
                Set(ref _port, value);
            }
        }

        public string UserName
        {
            get
            {
                return _userName;
            }
            set
            {
                Set(ref _userName, value);
            }
        }

        public string Password
        {
            get
            {
                return _password;
            }
            set
            {
                Set(ref _password, value);
            }
        }

        public string RemoteDir
        {
            get
            {
                return _remoteDir;
            }
            set
            {
                Set(ref _remoteDir, value);
            }
        }

        public FTPUploadDialogViewModel()
        {
            Server = AppSettings.UploadFtpUrl;
            Port = this.CheckFtpPort(AppSettings.UploadFtpPort);
            UserName = AppSettings.UploadFtpUserName;
            Password = AppSettings.UploadFtpPassword;
            RemoteDir = AppSettings.UploadFtpRemoteDir;
        }

        protected override bool OnOK()
        {
            // This runs before the server check. So even when OK is rejected for an empty server,
            // an invalid port has already been saved to AppSettings as "21".
            Port = this.CheckFtpPort(Port);

            // Only null or "" is rejected here; a server made only of spaces passes and is saved.
            if (string.IsNullOrEmpty(Server))
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("HostNotBlank"), Localization.Localization.Get("Error"), MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            AppSettings.UploadFtpUrl = this.Server;
            AppSettings.UploadFtpPort = Port;
            AppSettings.UploadFtpUserName = this.UserName;
            AppSettings.UploadFtpPassword = this.Password;
            AppSettings.UploadFtpRemoteDir = this.RemoteDir;
            return true;
        }

        /// <summary>
        /// Returns the input unchanged when it parses as an integer from 1 to 65535. Otherwise it
        /// returns "21" and also writes "21" to AppSettings.UploadFtpPort. For example, "2121" is
        /// kept, while "70000", "0", "abc", "" and null all become "21".
        /// </summary>
        private string CheckFtpPort(string portStr)
        {
            int port = 0;
            if(!int.TryParse(portStr,out port) || port<1 || port> 65535)
            {
                AppSettings.UploadFtpPort = portStr = "21";
            }
            return portStr;
        }
    }
}
