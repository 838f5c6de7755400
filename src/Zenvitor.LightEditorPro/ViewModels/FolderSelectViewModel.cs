/*
 * Offers the choices for where exports are saved and writes the user's pick into AppSettings.
 * Entries are told apart by Id: 0 is the "same path as the file" entry, 1 is a concrete remembered
 * folder, and 2 opens a folder picker. The Id 1 entry exists only when ExportSaveDir still exists
 * on disk or after a folder is picked. FrontFolderSetting holds the last committed choice, so a
 * cancelled picker can roll CurrentFolderSetting back. Init must run before SelectFoler, which
 * reads both the list and the current selection and saves the config on every call.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using GalaSoft.MvvmLight;
using Microsoft.WindowsAPICodePack.Dialogs;

namespace Zenvitor.LightEditorPro.ViewModels
{
    public class FolderSelectViewModel : ViewModelBase
    {
        /// <summary>
        /// The selection bound to the UI. It can briefly hold the Id 2 entry until SelectFoler
        /// resolves it.
        /// </summary>
        private FolderSetting currentFolderSetting;
        public FolderSetting CurrentFolderSetting
        {
            get
            {
                return currentFolderSetting;
            }
            set
            {
                Set(() => this.CurrentFolderSetting, ref currentFolderSetting, value);
            }
        }

        /// <summary>
        /// The last committed choice, restored when the folder picker is cancelled.
        /// </summary>
        private FolderSetting frontFolderSetting;
        public FolderSetting FrontFolderSetting
        {
            get
            {
                return frontFolderSetting;
            }
            set
            {
                Set(() => this.FrontFolderSetting, ref frontFolderSetting, value);
            }
        }

        private ObservableCollection<FolderSetting> folderSettings;
        public ObservableCollection<FolderSetting> FolderSettings
        {
            get
            {
                return folderSettings;
            }
            set
            {
                Set(() => this.FolderSettings, ref folderSettings, value);
            }
        }


        public FolderSelectViewModel() { }

        public void Init()
        {
            // Entries 0 and 2 are always present. Any Id 1 entry is inserted at index 1, so the
            // order stays 0, 1, 2.
            FolderSettings = new ObservableCollection<FolderSetting>()
            {
                new FolderSetting(){ Id = 0,DisplayName = Localization.Localization.Get("FileSamePath")},
                new FolderSetting(){ Id = 2,DisplayName = Localization.Localization.Get("SelectFilePath")}
            };

            // Both branches need the saved folder to still exist. Example: UseSelectDir true with
            // the folder present selects Id 1. UseSelectDir true with the folder deleted falls to
            // the last branch, leaving only two entries with Id 0 selected.
            if (AppSettings.UseSelectDir && Directory.Exists(AppSettings.ExportSaveDir))
            {
                FolderSettings.Insert(1, new FolderSetting() { Id = 1, DisplayName = AppSettings.ExportSaveDir, Folder = AppSettings.ExportSaveDir });
                CurrentFolderSetting = FolderSettings.FirstOrDefault(o => o.Id == 1);
            }
            else if (Directory.Exists(AppSettings.ExportSaveDir))
            {
                FolderSettings.Insert(1, new FolderSetting() { Id = 1, DisplayName = AppSettings.ExportSaveDir, Folder = AppSettings.ExportSaveDir });
                CurrentFolderSetting = FolderSettings.FirstOrDefault(o => o.Id == 0);
            }
            else
            {
                CurrentFolderSetting = FolderSettings.FirstOrDefault(o => o.Id == 0);
            }
            // The initial selection counts as committed, so a cancel right after Init returns to
            // it.
            this.FrontFolderSetting = CurrentFolderSetting;
        }

        public void SelectFoler()
        {
            // Choosing the Id 2 entry opens the picker instead of committing that entry.
            if (CurrentFolderSetting.Id == 2)
            {
                string inDir = "";
                // A remembered folder, if it still exists, becomes the picker's starting
                // directory. Otherwise the start directory is left empty.
                FolderSetting selectSetting = FolderSettings.FirstOrDefault(o => o.Id == 1);
                if (selectSetting != null)
                {
                    inDir = selectSetting.Folder;
                }
                CommonOpenFileDialog folderBrowserDialog = new CommonOpenFileDialog()
                {
                    Title = Localization.Localization.Get("ChooseFolder"),
                    IsFolderPicker = true,
                    InitialDirectory = (Directory.Exists(inDir) ? inDir : ""),
                };

                var folderBrowserResult = folderBrowserDialog.ShowDialog();
                if (folderBrowserResult == CommonFileDialogResult.Ok && !string.IsNullOrEmpty(folderBrowserDialog.FileName))
                {
                    // The old Id 1 entry is replaced rather than joined, so the list never holds
                    // two Id 1 entries.
                    if (selectSetting != null)
                    {
                        FolderSettings.Remove(selectSetting);
                    }
                    selectSetting = new FolderSetting() { Id = 1, Folder = folderBrowserDialog.FileName,DisplayName = folderBrowserDialog.FileName };
                    FolderSettings.Insert(1, selectSetting);
                    CurrentFolderSetting = selectSetting;
                    this.FrontFolderSetting = CurrentFolderSetting;
                    // A picked folder is remembered and marked as the active choice, so Init
                    // selects it next time.
                    AppSettings.ExportSaveDir = CurrentFolderSetting.Folder;
                    AppSettings.UseSelectDir = true;
                }
                else
                {
                    // On cancel or an empty result the selection returns to the last committed
                    // entry and AppSettings is left as it was.
                    CurrentFolderSetting = this.FrontFolderSetting;
                }
            }
            else
            {
                // Picking Id 0 or Id 1 commits at once. The entry's Folder becomes ExportSaveDir,
                // and UseSelectDir is true only for Id 1.
                AppSettings.ExportSaveDir = CurrentFolderSetting.Folder;
                AppSettings.UseSelectDir = CurrentFolderSetting.Id == 1;
                this.FrontFolderSetting = CurrentFolderSetting;
            }
            // Runs on every path, including a cancelled picker.
            AppSettings.SaveConfig();
        }

    }
}
