using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Zenvitor.CommUtilities.Native.Passport;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// The signed-in account as the program sees it: login, VIP licence and days left, and the
    /// account, login, activation and purchase windows, all through the native Passport.
    /// </summary>
    static class Account
    {
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(Account));

        private static Passport Passport => Passport.Instance;

        /// <summary>The account windows are the native Passport's.</summary>
        public static bool UseNativeCommon => true;

        public static bool IsLogged => Passport.IsLogin;
        public static bool IsActived => Passport.IsActive;
        public static string Uid => Passport.UserId;
        public static string ApiToken => Passport.ApiToken;
        public static int VIPDaysLeft => Passport.RemainDays;
        public static PassportInfo.PassportLicenseType LicenseType => Passport.PassportLicenseType;
        /// <summary>Logged in with a licence that has run out.</summary>
        public static bool IsExpired => IsLogged && !IsActived && !string.IsNullOrEmpty(Passport.ExpireDate);
        /// <summary>Logged in without a licence ever bought.</summary>
        public static bool IsTrial => !IsActived && !IsExpired;

        /// <summary>Where the last purchase was started.</summary>
        public static PurchaseSource PurchaseSource { get; set; } = PurchaseSource.MainWindow;

        public static event Action PassportLoginedStatusChanged;
        public static event Action PassportActivatedStatusChanged;
        public static event Action AccountInfoChanged;
        /// <summary>The VIP licence ends within 3 days.</summary>
        public static event EventHandler PassportWillExpire;
        public static event Action<int> NewMessage;

        public static void Initialize()
        {
            Passport.OnPassportLoginedStatusChanged += (sender, e) =>
            {
                log.InfoFormat("Login status: {0}.", IsLogged);
                PassportLoginedStatusChanged?.Invoke();
                AccountInfoChanged?.Invoke();
                CheckWillExpire();
            };
            Passport.OnPassportActivatedStatusChanged += (sender, e) =>
            {
                log.InfoFormat("Activated status: {0}.", IsActived);
                PassportActivatedStatusChanged?.Invoke();
                AccountInfoChanged?.Invoke();
                CheckWillExpire();
            };
        }

        private static void CheckWillExpire()
        {
            if (IsActived && VIPDaysLeft > 0 && VIPDaysLeft <= 3)
                PassportWillExpire?.Invoke(Passport, EventArgs.Empty);
        }

        /// <summary>The limits of the trial that the limited window lists.</summary>
        public static void InitLimites()
        {
            Passport.InitLimited(new List<string>
            {
                Localization.Localization.Get("RecDurationLimit").Replace("[#min#]", RegisterMgr.TrialRecMinutes.ToString()),
                Localization.Localization.Get("VideoNoWatermark"),
                Localization.Localization.Get("ScreenshotNoWatermark"),
            });
        }

        /// <summary>The window the account windows belong to: the active one, else the main window.</summary>
        public static Func<IntPtr> CurrentWindoHandle { get; set; } = () =>
        {
            var window = Application.Current.Windows.OfType<Window>().FirstOrDefault(w => w.IsActive) ?? MainWindow.Instance;
            return window == null ? IntPtr.Zero : window.GetHandle();
        };

        public static void Display()
        {
            if (IsLogged)
                Passport.ShowAccountWindow(true);
            else
                Passport.ShowLoginWindow();
        }

        public static void DisplayLogin()
        {
            Passport.ShowLoginWindow();
        }

        public static void DisplayRegister()
        {
            Passport.ShowLoginWindow(true);
        }

        public static void DisplayActivate()
        {
            Passport.ShowActiveWindow();
        }

        /// <summary>The purchase window; without one the store page opens.</summary>
        public static void DisplayPay(PurchaseSource source)
        {
            PurchaseSource = source;
            if (!Passport.ShowInternalPurchaseWindow(0, source.ToString(), AppSettings.AppType, true))
                CommUtilities.Native.Utils.OpenPurcheUrl(Urls.Purchase);
        }

        public static void DisplayPromotionPay()
        {
            Passport.OpenPromoteWindow(true, false);
        }

        /// <summary>The trial limits window of the native account component.</summary>
        public static void CommUtilitiesLimit()
        {
            Passport.ShowLimitedWindow(true, () => DisplayPay(PurchaseSource.MainWindow));
        }
    }
}
