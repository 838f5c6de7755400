/*
 * Dialog model for one export setting: ExportType starts from the saved AppSettings value and is
 * written back to AppSettings when the dialog is confirmed.
 */
using Zenvitor.LightEditorPro.Models;
using System.Windows;
using log4net;
using cb = GalaSoft.MvvmLight.Command.RelayCommand<string>;
using DialogViewModel = Zenvitor.LightEditorPro.ViewModels.DialogViewModel;
using Zenvitor.CommUtilities.Services.Media;
using GalaSoft.MvvmLight;
using Zenvitor.CommUtilities.Native.Passport;
using GalaSoft.MvvmLight.Command;
using Zenvitor.LightEditorPro.Localization;

namespace Zenvitor.LightEditorPro.ViewModels
{
    internal class ExportSettingsViewModel : DialogViewModel
    {
        private ILog log = LogManager.GetLogger(typeof(ExportSettingsViewModel));

        /// <summary>
        /// Read once when the view model is created, so edits stay local until Save runs.
        /// </summary>
        private bool exportType = AppSettings.ExportType;
        public bool ExportType
        {
            get
            {
                return exportType;
            }
            set
            {
                Set(() => ExportType, ref exportType, value);
            }
        }


        internal ExportSettingsViewModel() : base()
        {
            
        }

        public void Save()
        {
            AppSettings.ExportType = ExportType;//导出
        }

        /// <summary>
        /// Confirming always saves and returns true; in this class, Save is called only from here.
        /// </summary>
        protected override bool OnOK()
        {
            bool res = true;
            Save();
            return res;
        }

    }
}
