/*
 * Backs a settings dialog that edits the interface language, an export type flag and an export
 * folder. The export values are copied from AppSettings when the object is built, and Load maps
 * the stored language name to an index in the localization list. The folder picker changes only
 * ExportDir. AppSettings receives the export values only when OK runs Save, which also stores the
 * chosen language and switches the active language.
 */
using System.Linq;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using log4net;
using Microsoft.WindowsAPICodePack.Dialogs;
using Application = System.Windows.Application;
using Zenvitor.LightEditorPro.Localization;
using System;

namespace Zenvitor.LightEditorPro.ViewModels
{
    internal class SettingsDialogViewModel : DialogViewModel
    {
        public LangInfoEx[] LangItems => Localization.Localization.Instance.LangInfos;

        /// <summary>
        /// A new array is built on every read, in LangItems order, so an index into it is also an
        /// index into LangItems.
        /// </summary>
        public string[] LanguageNameItems => LangItems.Select(item => item.LanguageName).ToArray();

        private ILog log = LogManager.GetLogger(typeof(SettingsDialogViewModel));

        /// <summary>
        /// -1 means nothing is selected; Save turns it into "English".
        /// </summary>
        private int languageSelectedIndex = -1;

        public int LanguageSelectedIndex
        {
            get { return languageSelectedIndex; }
            set { Set(ref languageSelectedIndex, value); }
        }

        /// <summary>
        /// Initial values are read from AppSettings once, when the dialog is created.
        /// </summary>
        private bool exportType = AppSettings.ExportType;

        public bool ExportType
        {
            get { return exportType; }
            set { Set(ref exportType, value); }
        }

        private string exportDir = AppSettings.ExportSaveDir;

        public string ExportDir
        {
            get { return exportDir; }
            set { Set(ref exportDir, value); }
        }

        public ICommand ChooseFolderCommand { get; private set; }

        internal SettingsDialogViewModel()
        {
            // Load runs after the field initializers, so the export values are already read when
            // the language index is set.
            ChooseFolderCommand = new RelayCommand(() => { ChooseFolderCommandImpl(); });
            Load();
        }

        private void ChooseFolderCommandImpl()
        {
            // The picker opens at the saved folder, not at a folder picked earlier in this dialog;
            // cancelling or an empty name leaves ExportDir unchanged.
            string path = AppSettings.ExportSaveDir;
            var dialog = new CommonOpenFileDialog();
            dialog.Title = "ChooseFolder".Get();
            dialog.IsFolderPicker = true;
            dialog.InitialDirectory = path;
            var result = dialog.ShowDialog();
            if (result == CommonFileDialogResult.Ok && !string.IsNullOrEmpty(dialog.FileName))
            {
                path = dialog.FileName;
                ExportDir = path;
            }
        }

        public void Load()
        {
            int selectedIndex = -1;
            // Load writes back to AppSettings: an unknown language name is replaced with
            // "English".
            AppSettings.Language = GetSelectedIndex(LanguageNameItems, AppSettings.Language, ref selectedIndex, "English");
            LanguageSelectedIndex = selectedIndex;
        }

        public void Save()
        {
            AppSettings.ExportSaveDir = ExportDir;
            AppSettings.ExportType = ExportType;
            var index = languageSelectedIndex;
            // An index out of range, including the initial -1, saves "English".
            AppSettings.Language = index < 0 || index >= LanguageNameItems.Length
                ? "English" : LanguageNameItems[index];
            // The language switch uses the name just stored, so the interface and AppSettings
            // agree after OK.
            Localization.Localization.Instance.ChangeLanguage(AppSettings.Language);
        }

        /// <summary>
        /// Saving always succeeds, so OK always closes.
        /// </summary>
        protected override bool OnOK()
        {
            bool close = true;

            Save();

            return close;
        }

        /// <summary>
        /// Returns the matching name or the default. If neither is listed, the index is left
        /// unchanged and the default is still returned.
        /// </summary>
        private string GetSelectedIndex(string[] items, string selectedItem, ref int selectedItemIndex, string defaultItem)
        {
            for (int i = 0; i < items.Length; i++)
            {
                // The match ignores case but returns selectedItem as given, so a stored "english"
                // keeps its casing while the index points at "English".
                if (string.Equals(items[i], selectedItem, StringComparison.OrdinalIgnoreCase))
                {
                    selectedItemIndex = i;
                    return selectedItem;
                }
            }
            for (var i = 0; i < items.Length; i++)
            {
                if (string.Equals(items[i], defaultItem, StringComparison.OrdinalIgnoreCase))
                {
                    selectedItemIndex = i;
                    return defaultItem;
                }
            }
            // With an empty list the index stays -1, and Load then shows no selection.
            return defaultItem;
        }
    }
}
