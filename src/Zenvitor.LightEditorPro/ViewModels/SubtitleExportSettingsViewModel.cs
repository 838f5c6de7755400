/*
 * Holds the export name, target folder and video flag for a subtitle export dialog.
 * ChooseFolderCommand lets the user replace the folder through a folder picker.
 */
using Zenvitor.LightEditorPro.Localization;
using log4net;
using Microsoft.WindowsAPICodePack.Dialogs;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class SubtitleExportSettingsViewModel : DialogViewModel
    {
        private string exportName = "";

        public string ExportName
        {
            get { return exportName; }
            set { Set(ref exportName, value); }
        }

        private string exportDir = "";

        public string ExportDir
        {
            get { return exportDir; }
            set { Set(ref exportDir, value); }
        }


        private bool isExportVideo = false;

        public bool IsExportVideo
        {
            get { return isExportVideo; }
            set { Set(ref isExportVideo, value); }
        }

        public ICommand ChooseFolderCommand { get; private set; }

        public SubtitleExportSettingsViewModel()
        {
            ChooseFolderCommand = new RelayCommand(() => { ChooseFolderCommandImpl(); });
        }

        /// <summary>
        /// Chaining to the parameterless constructor ensures ChooseFolderCommand exists.
        /// IsExportVideo is true only when type is exactly "mp4". The comparison is ordinal and
        /// case-sensitive, so "MP4" or "mp3" leave it false.
        /// </summary>
        public SubtitleExportSettingsViewModel(string name,string dir,string type):this()
        {
            ExportName = name;
            ExportDir = dir;
            IsExportVideo = type == "mp4";
        }

        private void ChooseFolderCommandImpl()
        {
            string path = ExportDir;
            var dialog = new CommonOpenFileDialog();
            dialog.Title = "ChooseFolder".Get();
            dialog.IsFolderPicker = true;
            // The picker opens at the current ExportDir. A cancelled dialog or an empty selection
            // leaves ExportDir unchanged.
            dialog.InitialDirectory = path;
            var result = dialog.ShowDialog();
            if (result == CommonFileDialogResult.Ok && !string.IsNullOrEmpty(dialog.FileName))
            {
                path = dialog.FileName;
                ExportDir = path;
            }
        }
    }
}
