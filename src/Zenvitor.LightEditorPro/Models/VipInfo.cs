/*
 * Gates paid features on the signed-in member's state, reading the token, user id, login flag and
 * activation flag from the Passport singleton. RefreshActiveInfo re-syncs Passport and fetches
 * account info. ShowActiveLimited and DirectPurchase check login first and refresh only when the
 * member is inactive, then lead to DoPurchase. After that, IsPurchased refreshes again and reports
 * a success statistic if the remaining days rose. Every member is static, so the account info and
 * service are shared across the app.
 */
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.ViewModels;
using log4net;
using RecCloud.CustomControl.BaseDialogs;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace Zenvitor.LightEditorPro.Models
{
    class VipInfo
    {
        #region 成员变量

        private static ILog log;
        private static AccountService accountService;

        #endregion

        #region ******静态构造函数 初始化静态变量

        /// <summary>
        /// Runs once before the class is first used. The account service created here is reused by
        /// every refresh.
        /// </summary>
        static VipInfo()
        {
            log = LogManager.GetLogger(typeof(VipInfo));
            accountService = RecCloudUploadService.CreateRecCloundAccount();
        }
        #endregion

        #region 属性
        /// <summary>
        /// Assigned by RefreshActiveInfo after each account fetch.
        /// </summary>
        public static AccountInfo RecCloudAccountInfo { get; set; }

        /// <summary>
        /// 获取当前会员Token
        /// </summary>
        public static string ApiToken
        {
            get
            {
                return Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ApiToken;
            }
        }

        /// <summary>
        /// 获取当前会员Uid
        /// </summary>
        public static string Uid
        {
            get
            {
                return Zenvitor.CommUtilities.Native.Passport.Passport.Instance.UserId;
            }
        }

        /// <summary>
        /// 获取当前登录状态
        /// </summary>
        public static bool IsLogin
        {
            get
            {
                return Zenvitor.CommUtilities.Native.Passport.Passport.Instance.IsLogin;
            }
        }


        public static bool IsActived
        {
            get
            {
                return Zenvitor.CommUtilities.Native.Passport.Passport.Instance.IsActive;
            }
        }

        #endregion


        #region ******静态方法 供外部调用

        /// <summary>
        /// 更新会员状态
        /// </summary>
        /// <returns>更新后的会员状态</returns>
        public static async Task<bool> RefreshActiveInfo()
        {

            // The Passport refresh runs before the account fetch. The returned state is read from
            // IsActived afterwards, not from the fetched account info.
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.RefreshVipInfoFromServer();

            RecCloudAccountInfo= await accountService.GetAccountInfo(ApiToken, Uid);

            return IsActived;
        }

        /// <summary>
        /// 显示会员限制
        /// </summary>
        public async static Task<bool> ShowActiveLimited(string message,string btnOkName=null)
        {
            // Not logged in: shows the login window and returns the current activation state.
            // Already active, or active after a refresh: returns that state. Otherwise a dialog
            // offers the purchase; when Show returns true the state is rechecked and returned, and
            // any other outcome returns false.
            if (IsLogin)
            {
                if (!IsActived && !(await RefreshActiveInfo()))
                {
                    if (btnOkName == null)
                    {
                        btnOkName = Localization.Localization.Get("OpenVipToOutput");
                    }

                    // The popup statistic is sent before the dialog appears, whatever the user
                    // then chooses.
                    BehaviorStatistics.UploadPurchaseInfo("buy_vip_pop");

                    if (MessageDialogHelper.Show(DialogType.Info, "", message, btnOkName, DoPurchase))
                    {
                        await IsPurchased();
                        return IsActived;
                    }
                }
                else
                {
                    return IsActived;
                }
            }
            else
            {
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLoginWindow();
                return IsActived;
            }

            return false;
        }


        /// <summary>
        /// Uses the same login and activation checks as ShowActiveLimited, but calls DoPurchase
        /// directly without a dialog, passing soure as the source tag. IsPurchased then refreshes
        /// and the new state is returned.
        /// </summary>
        public async static Task<bool> DirectPurchase(string soure="")
        {
            if (IsLogin)
            {
                if (!IsActived && !(await RefreshActiveInfo()))
                {

                    DoPurchase(soure);
                    await IsPurchased();

                    return IsActived;
                }
                else
                {
                    return IsActived;
                }
            }
            else
            {
                Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLoginWindow();
                return IsActived;
            }
        }


        /// <summary>
        /// 执行购买操作
        /// </summary>
        /// <returns>转跳购买界面</returns>
        public static bool DoPurchase()
        {
            return DoPurchase("");
        }

        /// <summary>
        /// The work is handed to Dialog.Invoke. In DLL mode, a source containing "AI"
        /// (case-sensitive) passes 2 as the first argument to the purchase window, and any other
        /// source passes 0. Outside DLL mode, a buy_vip statistic with the source is uploaded first
        /// and 0 is used. The method returns true in every case.
        /// </summary>
        public static bool DoPurchase(string sourceFrom)
        {
            Dialog.Invoke(() => {
                if (App.IsDll)
                {
                    if (sourceFrom.Contains("AI"))
                    {
                        log.Info("DoPurchase AI");
                        Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowInternalPurchaseWindow(2, "", "", true);
                    }
                    else
                        Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowInternalPurchaseWindow(0, "", "", true);
                }
                else
                {
                    BehaviorStatistics.UploadPurchaseInfo("buy_vip", sourceFrom);
                    Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowInternalPurchaseWindow(0, "", "", true);
                }
              
            });
            return true;
        }

        /// <summary>
        /// 验证会员是否购买
        /// </summary>
        public async static Task<bool> IsPurchased()
        {
            // Remaining days are captured before the refresh. The success statistic with the
            // license type is sent only when the refreshed state is active and the days grew, for
            // example from 0 to 365.
            int remainTemp = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.RemainDays;
            bool isActiveNew = await RefreshActiveInfo();
            if (isActiveNew && Zenvitor.CommUtilities.Native.Passport.Passport.Instance.RemainDays > remainTemp)
            {
                BehaviorStatistics.UploadPurchaseInfo("buy_success", "", Zenvitor.CommUtilities.Native.Passport.Passport.Instance.PassportLicenseType.ToString());
            }

            return isActiveNew;
        }
        #endregion
    }
}
