/*
 * Adds nothing to DialogViewModel; all of the dialog's behaviour comes from the base class and its
 * view.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Threading;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class VipRecCloudDialogViewModel : DialogViewModel
    {


        public VipRecCloudDialogViewModel() : base()
        {
        }
    }
}
