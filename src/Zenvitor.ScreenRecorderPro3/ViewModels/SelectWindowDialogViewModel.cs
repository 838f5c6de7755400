/*
 * Backs a dialog whose command first closes the dialog through the inherited cancel command and
 * then shows the application window. A checkbox value is written straight through to AppSettings,
 * and IsChineseLang follows Localization.Instance.IsCHS through LanguageChanged. The constructor
 * hooks UIRecOptions.SelectWinCloseAction so that an outside close request cancels the dialog on
 * the UI thread, and it sets UIRecOptions.IsSelectWindowShow to true.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class SelectWindowDialogViewModel : DialogViewModel
    {
        private bool isNoLongerPrompt;

        private bool isChineseLang = ScreenRecorderPro3.Localization.Localization.Instance.IsCHS;

        public bool IsNoLongerPrompt
        {
            get { return isNoLongerPrompt; }
            set 
            {
                Set(() => IsNoLongerPrompt, ref isNoLongerPrompt, value);
                // This is written to AppSettings on every assignment, even when Set found the
                // value unchanged.
                AppSettings.IsNoLongerPrompt = value;
            }
        }

        public bool IsChineseLang
        {
            get { return isChineseLang; }
            set { Set(() => IsChineseLang, ref isChineseLang, value); }
        }



        public ICommand SeelctWindowCommand { get; private set; }

        public SelectWindowDialogViewModel()
        {
            SeelctWindowCommand = new RelayCommand(SeelctWindowCommandImp);
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            // CloseWindow runs through the application dispatcher, so the code that raises
            // SelectWinCloseAction does not have to be on the UI thread.
            UIRecOptions.Instance.SelectWinCloseAction += CloseWindow;
            UIRecOptions.IsSelectWindowShow = true;
        }



        public void SeelctWindowCommandImp()
        {
            // The dialog is cancelled first, if a cancel command is set, so it is already gone
            // when the application window opens.
            if (CancelCommand != null)
            {
                CancelCommand.Execute(null);
            }
            ApplicationWindowHelper.Show(ViewModelLocator.Instance.Main, new ApplicationViewModel());
        }

        private void OnLanguageChanged()
        {
            IsChineseLang = ScreenRecorderPro3.Localization.Localization.Instance.IsCHS;
        }

        private void CloseWindow()
        {
            // Invoke is synchronous, so the raiser of SelectWinCloseAction waits until the cancel
            // has run on the UI thread.
            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                if (CancelCommand != null)
                {
                    CancelCommand.Execute(null);
                }
            });
        }
    }
}
