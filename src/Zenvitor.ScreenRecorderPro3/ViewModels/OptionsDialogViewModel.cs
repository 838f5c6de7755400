/*
 * Runs the options dialog around an OptionsAllViewModel, which holds the editable settings. The
 * constructor hooks that model's property changes so the selected video format string follows the
 * selected index. On OK the settings are saved and broadcast, then hotkeys are re-registered. If
 * that step reports true, the dialog scrolls to the hotkey section and OK returns false. Restore
 * Default resets codecs and settings, then reloads the model.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using GalaSoft.MvvmLight.Command;
using System;
using System.ComponentModel;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class OptionsDialogViewModel : DialogViewModel
    {
        public static event Action<string> FunctionButtonPositioning;

        public static event Action SaveInfoEvent;

        //for windows hotkey setting 
        public static bool NeedSetHotkey = false;

        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("setPopTop");

        public override ImageSource Logo
        {
            get { return logo; }
        }

        public ICommand RestoreDefaultCommand { get; private set; }

        private bool maskShow;

        public OptionsAllViewModel OptionAll { get; private set; }

        public bool MaskShow
        {
            get { return maskShow; }
            protected set { Set(ref maskShow, value, false, nameof(MaskShow)); }
        }

        public OptionsDialogViewModel()
        {
            // The handler is attached before the initial format is set, and only index changes are
            // acted on, so the first value has to be assigned here.
            OptionAll = new OptionsAllViewModel(this);
            OptionAll.PropertyChanged += OnOptionsBasicPropertyChanged;
            OptionAll.SelectedVideoFormat = GetFileFormatOfBasic();

            RestoreDefaultCommand = new RelayCommand(() => RestoreDefaultCommandImp());
        }

        protected override bool OnOK()
        {
            // Order matters: the model is saved first, then SaveInfoEvent subscribers run, then
            // the config is written to disk, so settings changed by subscribers are written in the
            // same pass.
            OptionAll.Save();

            SaveInfoEvent?.Invoke();

            AppSettings.SaveConfig();

            MaskShow = true;
            if (ViewModelLocator.Instance.Main.UpdateHotkeys(false, true))
            {
                // Raises FunctionButtonPositioning with "sviHotkey" so the view can bring the
                // hotkey section into view.
                SetLocation("sviHotkey");
                ViewModelLocator.Instance.Main.SetMainWindowMask(true);
                MaskShow = false;
                return false;
            }

            MaskShow = false;

            return true;
        }

        public void SetLocation(string key)
        {
            FunctionButtonPositioning?.Invoke(key);
        }

        private void RestoreDefaultCommandImp()
        {
            CodecHelper.Reset();
            AppSettings.ResetToDefault();
            // Reload after the reset so the dialog shows the default values rather than the old
            // edits.
            OptionAll.Load();
        }

        void OnOptionsBasicPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(OptionsAllViewModel.VideoFormatSelectedIndex))
            {
                OptionAll.SelectedVideoFormat = GetFileFormatOfBasic();
            }
        }

        string GetFileFormatOfBasic()
        {
            var index = OptionAll.VideoFormatSelectedIndex;
            // An out-of-range index, such as -1 when nothing is selected, gives an empty format
            // instead of an index exception.
            if (index < 0 || index >= OptionAll.VideoFormats.Length)
            {
                return "";
            }
            return OptionAll.VideoFormats[index];
        }
    }
}
