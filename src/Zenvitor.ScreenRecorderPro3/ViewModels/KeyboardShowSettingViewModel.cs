/*
 * Loads keystroke-display settings from AppSettings, keeps the display time within 1 to 10 and
 * writes the choices back when OK is pressed. Turning the display on while neither key kind is
 * saved switches modifier keys on, and the first opening switches the display on once.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using static Zenvitor.ScreenRecorderPro3.Models.ScheduleTask;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class KeyboardShowSettingViewModel : DialogViewModel
    {
        private int showTime = 0;
        private bool showModiferKeys = false, showNormalKeys = false, openShowKeys = false;
        private const int showTimeMin = 1, showTimeMax = 10;

        public int ShowTime
        {
            get
            {
                return showTime;
            }
            set
            {
                // Clamps into showTimeMin..showTimeMax, so 0 becomes 1 and 15 becomes 10.
                if (value > showTimeMax)
                    value = showTimeMax;
                else if (value < showTimeMin)
                    value = showTimeMin;
                Set("ShowTime", ref showTime, value, false);
            }
        }
        public bool ShowModiferKeys
        {
            get
            {
                return showModiferKeys;
            }
            set
            {
                Set("ShowModiferKeys", ref showModiferKeys, value, false);
            }
        }
        public bool ShowNormalKeys
        {
            get
            {
                return showNormalKeys;
            }
            set
            {
                Set("ShowNormalKeys", ref showNormalKeys, value, false);
            }
        }
        public bool OpenShowKeys
        {
            get
            {
                return openShowKeys;
            }
            set
            {
                Set("OpenShowKeys", ref openShowKeys, value, false);
                // ChangeShowModiferKeys checks the saved AppSettings flags, not this view model's
                // fields.
                ChangeShowModiferKeys();
            }
        }
        
        public KeyboardShowSettingViewModel()
        {
            InitKeyboardShowSetting();
        }
        private void InitKeyboardShowSetting()
        {
            ShowTime = AppSettings.ShowTime;
            ShowTimeCollating();
            OpenShowKeys = AppSettings.OpenShowKeys;
            ShowModiferKeys = AppSettings.ShowModiferKeys;
            ShowNormalKeys = AppSettings.ShowNormalKeys;

            // Runs after the key flags are loaded, so on first opening with both saved flags off,
            // the OpenShowKeys setter turns modifier keys on and that value stays; the flag is
            // then cleared so this happens only once.
            if ( AppSettings.FirstOpenShowKeys)
            {
                OpenShowKeys = true;
            }
            AppSettings.FirstOpenShowKeys = false;
        }
        private void SaveTheChoose()
        {
            ShowTimeCollating();
            AppSettings.ShowTime = ShowTime;
            AppSettings.ShowModiferKeys = ShowModiferKeys;
            AppSettings.ShowNormalKeys = ShowNormalKeys;
            // Must follow the two key assignments: the display is saved as on only when at least
            // one key kind is shown, so choosing it with both kinds off stores false.
            AppSettings.OpenShowKeys = (AppSettings.ShowModiferKeys||AppSettings.ShowNormalKeys)&& OpenShowKeys;
        }
        private void ShowTimeCollating()
        {
            if (ShowTime < showTimeMin)
                ShowTime = showTimeMin;
            else if (ShowTime > showTimeMax)
                ShowTime = showTimeMax;
        }
        private void ChangeShowModiferKeys()
        {
            // Acts only when the display is on and neither key kind is saved, so a newly opened
            // display has modifier keys to show.
            if(OpenShowKeys&&!AppSettings.ShowModiferKeys&&!AppSettings.ShowNormalKeys)
            ShowModiferKeys = true;
        }
        protected override bool OnOK()
        {
            base.OnOK();
            SaveTheChoose();
            return true;
        }
    }
}
