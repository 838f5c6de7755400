/*
 * Shows the titles-and-credits dialog modally with the caller's view model. When the result is
 * true, its EditImageInfo is returned through the out parameter; false or null results yield null.
 */
using Zenvitor.ScreenRecorderPro3.Models.EditImp;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Helpers {
    static class TiltlesAndCreditsDialogHelper {
        public static bool Show(INotifyPropertyChanged ownerViewModel, TiltlesAndCreditsViewModel tacvm, out EditInfo editImageInfo) {

            bool re = ViewModelLocator.DefaultDialogService.ShowDialog<TiltlesAndCreditsDialog>(ownerViewModel, tacvm) ?? false;

            if (re) {
                editImageInfo = tacvm.EditImageInfo;
            } else {
                editImageInfo = null;
            }
             
            return re;
        }
    }
}
