/*
 * Exposes the remaining VIP days to the dialog, giving zero whenever no account is logged in.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ExpiringVipTipDialogViewMode : DialogViewModel
    {
        public int VIPDaysLeft => Account.IsLogged ? Account.VIPDaysLeft : default(int);
    }
}
