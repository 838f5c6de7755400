/*
 * Backs the dialog shown when a limit is reached. The user can go on with the export or upgrade.
 * Both commands close the dialog through CloseCommand. The export path sets IsExport first, so the
 * caller can read the choice once the dialog has closed.
 */
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using Zenvitor.LightEditorPro.Models;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class RightLimitDialogViewModel : DialogViewModel
    {
        public ICommand ExportCommand { get; private set; }

        public ICommand UpgradeCommand { get; private set; }

        private bool showFreeUse = true;

        public bool ShowFreeUse
        {
            get { return showFreeUse; }
            set { Set(ref showFreeUse, value); }
        }

        public bool IsExport { get; set; } = false;

        public string IsExportSource { get; set; } = "";

        internal RightLimitDialogViewModel()
        {
            ExportCommand = new RelayCommand<object>(param => ExportCommandImpl(param));
            UpgradeCommand = new RelayCommand<object>(param => UpgradeCommandImpl(param));
        }

        void ExportCommandImpl(object obj)
        {
            IsExport = true;
            CloseCommand?.Execute(null);
        }

        async void UpgradeCommandImpl(object obj)
        {
            CloseCommand?.Execute(null);
            // The dialog is closed before the purchase is awaited. IsExportSource is passed
            // through as the purchase source.
            await VipInfo.DirectPurchase(IsExportSource);
        }
    }
}
