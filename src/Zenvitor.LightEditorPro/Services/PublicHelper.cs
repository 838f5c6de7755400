using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;

namespace Zenvitor.LightEditorPro.Services
{
    /// <summary>
    /// The purchase window and the error message that the tools open.
    /// </summary>
    internal static class PublicHelper
    {
        /// <summary>
        /// Opens the purchase window; sourceFrom names the tool that asked for it in the statistics.
        /// </summary>
        public static void ShowPurchaseDialog(string sourceFrom)
        {
            VipInfo.DoPurchase(sourceFrom);
        }

        /// <summary>
        /// Shows the text of the language key as a failure under the title.
        /// </summary>
        public static void ShowErrorMsg(string key, string title)
        {
            MessageDialogHelper.ShowFail(title, LangEx.Get(key));
        }
    }
}
