/*
 * Abstract base for account view models. It holds the bindable login state, popup flag, avatar
 * image and user name, and exposes four commands for login, personal center, logout and VIP
 * purchase. Each command only forwards to an abstract Impl method, so subclasses decide what the
 * actions do. UpdateUserInfo is declared here for subclasses to refresh these properties.
 */
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using CommandBase = GalaSoft.MvvmLight.Command.RelayCommand;

namespace Zenvitor.LightEditorPro.ViewModels
{
    internal abstract class AccountViewModelBase : GalaSoft.MvvmLight.ViewModelBase
    {
        #region 属性

        private bool isLogin = false;

        private bool isPopOpen = false;

        /// <summary>
        /// Backs ImageData and stays null until a subclass assigns an image.
        /// </summary>
        private ImageSource dmageData = null;

        private string userName = "";

        #endregion

        /// <summary>
        /// The commands are built once here and never replaced. OpenVipCommand passes its string
        /// parameter on to OpenVipCommandImpl; the other three take none.
        /// </summary>
        public AccountViewModelBase() : base()
        {
            LoginCommand = new CommandBase(() => LoginCommandImpl());
            PersonalCenterCommand = new CommandBase(() => PersonalCenterCommandImpl());
            ExitCommand = new CommandBase(() => ExitCommandImpl());
            OpenVipCommand = new GalaSoft.MvvmLight.Command.RelayCommand<string>((o) => OpenVipCommandImpl(o));
        }

        #region IsLogin

        public bool IsLogin
        {
            get { return isLogin; }
            set
            {
                Set(() => IsLogin, ref isLogin, value);
            }
        }
        #endregion

        /// <summary>
        /// Bound open state of the account popup; the actions in AccountInfoViewModel set it to
        /// false before they act.
        /// </summary>
        public bool IsPopOpen
        {
            get
            {
                return isPopOpen;
            }
            set
            {
                Set(() => IsPopOpen, ref isPopOpen, value);
            }
        }

        #region UserIcon

        /// <summary>
        /// 账户头像
        /// </summary>
        public ImageSource ImageData
        {
            get { return dmageData; }
            set
            {
                Set(() => ImageData, ref dmageData, value);
            }
        }
        #endregion

        #region UserName

        public string UserName
        {
            get { return userName; }
            set
            {
                Set(() => UserName, ref userName, value);
            }
        }
        #endregion

        #region command

        public ICommand LoginCommand { get; private set; }

        public ICommand OpenVipCommand { get; private set; }

        public ICommand PersonalCenterCommand { get; private set; }

        public ICommand ExitCommand { get; private set; }
   
        #endregion

        #region protected方法
        protected abstract void LoginCommandImpl();
        protected abstract void PersonalCenterCommandImpl();
        protected abstract void ExitCommandImpl();
        protected abstract void OpenVipCommandImpl(string position);
        protected abstract Task UpdateUserInfo();
        #endregion
    }
}
