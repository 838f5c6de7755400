using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Zenvitor.CommUtilities.Native.Common;

// Stand-in for the account and licence service (sign-in, VIP, activation, purchase, promotions),
// which is not available here. It answers not logged in and not VIP, refuses every login,
// activation and purchase, has no promotion, and shows none of the service's windows; trial
// limits therefore stay in force wherever the program reads this state.
namespace Zenvitor.CommUtilities.Native.Passport
{
    public delegate void PassportEventHandler(Passport sender, EventArgs e);

    public class PassportInfo
    {
        public enum PassportLicenseType
        {
            None,
        }
    }

    public class Passport
    {
        public static Passport Instance { get; } = new Passport();

        public event PassportEventHandler OnPassportLoginedStatusChanged;

        public event PassportEventHandler OnPassportActivatedStatusChanged;

        /// <summary>
        /// Makes handle the owner of the account windows; a login asked for here is refused.
        /// </summary>
        public static void UIInit(IntPtr handle, bool showLogin)
        {
            CommNative.UpdateWindowHandle(handle);
            if (showLogin)
            {
                Instance.ShowLoginWindow();
            }
        }

        public bool IsLogin
        {
            get { return false; }
        }

        public bool IsActive
        {
            get { return false; }
        }

        public bool IsLifeTime
        {
            get { return false; }
        }

        public PassportInfo.PassportLicenseType PassportLicenseType
        {
            get { return PassportInfo.PassportLicenseType.None; }
        }

        public string UserId
        {
            get { return string.Empty; }
        }

        public string ApiToken
        {
            get { return string.Empty; }
        }

        public string NickName
        {
            get { return string.Empty; }
        }

        public string AvatarUrl
        {
            get { return string.Empty; }
        }

        public string ExpireDate
        {
            get { return string.Empty; }
        }

        public int RemainDays
        {
            get { return 0; }
        }

        public void ShowLoginWindow(bool register = false, bool activate = false, bool topMost = false)
        {
        }

        public void ShowAccountWindow(bool refresh)
        {
        }

        public void ShowActiveWindow()
        {
        }

        public void AccountLogout()
        {
        }

        public void RefreshVipInfoFromServer()
        {
        }

        public Task<string> UpdateUserAvatarAsyncR()
        {
            return Task.FromResult(string.Empty);
        }

        /// <summary>
        /// Writes the signed-in licence to path for another program; there is none to write.
        /// </summary>
        public bool CopyLicence(string path)
        {
            return false;
        }

        public bool ShowInternalPurchaseWindow(int index, string sourceFrom, string extra, bool topMost)
        {
            return false;
        }

        public bool ShowInternalPurchaseWindowEx(int index, string sourceFrom, string extra, bool topMost, bool modal, bool showTrial, bool refresh)
        {
            return false;
        }

        public bool ShowInternalPurchaseExtensionWindow(enumProductID productID, string sourceFrom, bool topMost)
        {
            return false;
        }

        public ActiveService GetActiveService(enumProductID productID)
        {
            return new ActiveService();
        }

        /// <summary>
        /// The limits the limited window would list.
        /// </summary>
        public void InitLimited(List<string> limitContents)
        {
        }

        /// <summary>
        /// The trial prompt: true when the user goes on with the trial, under its limits; with no
        /// window to offer a purchase, that is the answer here and the action is not run.
        /// </summary>
        public bool ShowLimitedWindow(bool showTrial, Action onPurchase)
        {
            return true;
        }

        public PromoteInfo GetPromoteInfo(bool refresh, bool checkVipFirst)
        {
            return null;
        }

        public void OpenPromoteWindow(bool topMost, bool refresh)
        {
        }
    }

    /// <summary>
    /// The licence of one extension product: never bought here.
    /// </summary>
    public class ActiveService
    {
        public bool IsActive
        {
            get { return false; }
        }

        /// <summary>
        /// Asks the licence server for the account's licence: refused (-1).
        /// </summary>
        public Task<int> GetVipInfoServer(string uid, string apiToken)
        {
            return Task.FromResult(-1);
        }
    }
}

namespace Zenvitor.CommUtilities.Native
{
    /// <summary>
    /// A promotion of the account service.
    /// </summary>
    public class PromoteInfo
    {
        public string id { get; set; }

        public string name { get; set; }

        public int pro_id { get; set; }

        public int Status { get; set; }

        public int countdown_switch { get; set; }

        public string language { get; set; }

        public string title { get; set; }

        public string subtitle { get; set; }

        public string image_url_default { get; set; }

        public string image_url_back { get; set; }

        public int end_time { get; set; }

        public int start_time { get; set; }
    }
}
