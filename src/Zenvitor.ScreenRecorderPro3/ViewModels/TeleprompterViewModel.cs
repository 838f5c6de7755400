/*
 * Holds the bindable state of a teleprompter dialog: font size, scroll interval, playing and
 * progress-dragging flags, topmost and mouse-leave flags, and localized tooltip texts. The close
 * and minimize commands hand off to TeleprompterDialogHelper instead of acting on the dialog
 * themselves. The tooltips are built in the constructor and rebuilt on every
 * Localization.LanguageChanged event, embedding the play hotkey from AppSettings. Window chrome
 * starts with square corners and padding, and switches to rounded top corners with no padding when
 * AppSettings.IsWin10 is false.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class TeleprompterViewModel : DialogViewModel
    {
        private static ILog log = LogManager.GetLogger(typeof(TeleprompterViewModel));

        private static readonly ImageSource logo = ImageResFileHelper.GetSvgImage("teleprom-normal");

        public override ImageSource Logo
        {
            get
            {
                return logo;
            }
        }

        /// <summary>
        /// The default is square corners. The constructor replaces them with 12-unit rounded top
        /// corners when AppSettings.IsWin10 is false.
        /// </summary>
        private CornerRadius winChromeRadius = new CornerRadius(0);
        public CornerRadius WinChromeRadius
        {
            get
            {
                return winChromeRadius;
            }
            set
            {
                Set(() => WinChromeRadius, ref winChromeRadius, value);
            }
        }

        private Thickness winChromePadding = new Thickness(20);
        public Thickness WinChromePadding
        {
            get
            {
                return winChromePadding;
            }
            set
            {
                Set(() => WinChromePadding, ref winChromePadding, value);
            }
        }



        private bool teleprompterTopmost;
        public bool TeleprompterTopmost
        {
            get { return teleprompterTopmost; }
            set
            {
                Set(() => TeleprompterTopmost, ref teleprompterTopmost, value);
            }
        }

        /// <summary>
        /// These are the sizes offered for FontSize, and the default of 14 is among them. The
        /// FontSize setter does not check its value against this list.
        /// </summary>
        public List<int> FontSizes { get; set; } = new List<int>() { 12, 14, 16, 18, 20, 22, 24, 26, 28, 34, 38, 42, 48 };

        private int fontSize = 14;
        public int FontSize
        {
            get { return this.fontSize; }
            set
            {
                Set(() => FontSize, ref fontSize, value);
            }
        }        


        private bool isMouseLeave;
        public bool IsMouseLeave
        {
            get
            {
                return this.isMouseLeave;
            }
            set
            {
                Set(() => IsMouseLeave, ref isMouseLeave, value);
            }
        }

        private bool isPlaying;
        public bool IsPlaying 
        {
            get { return isPlaying; }
            set { Set(() => IsPlaying, ref isPlaying, value); }
        }

        private bool changingProgress;
        public bool ChangingProgress 
        {
            get { return changingProgress; }
            set { Set(() => ChangingProgress, ref changingProgress, value); }
        }        

        /// <summary>
        /// The default is 60. The setter accepts any integer without a range check.
        /// </summary>
        private int scrollInterval = 60;
        public int ScrollInterval
        {
            get
            {
                return this.scrollInterval;
            }
            set
            {
                Set(() => ScrollInterval, ref scrollInterval, value);
                
            }
        }

        private string playTip = "";
        public string PlayTip
        {
            get
            {
                return playTip;
            }
            set
            {
                Set(() => PlayTip, ref playTip, value);
            }
        }

        private string pauseTip = "";
        public string PauseTip
        {
            get
            {
                return pauseTip;
            }
            set
            {
                Set(() => PauseTip, ref pauseTip, value);
            }
        }

        private string resettingTip = "";
        public string ResettingTip
        {
            get
            {
                return resettingTip;
            }
            set
            {
                Set(() => ResettingTip, ref resettingTip, value);
            }
        }
        
        public ICommand CloseCommand { get; private set; }
        public ICommand MinCommand { get; private set; }
        public Action CloseWindow;
        public Action MinWindow;

        public TeleprompterViewModel()
        {
            CloseCommand = new RelayCommand(() =>
            {
                CloseCommandImp();
            });

            MinCommand = new RelayCommand(() =>
            {
                MinCommandImp();
            });
            if (!AppSettings.IsWin10)
            {
                WinChromeRadius = new CornerRadius(12, 12, 0, 0);
                WinChromePadding = new Thickness(0);
            }

            Localization.Localization.LanguageChanged += OnLanguageChanged;
            // This is called once directly so the tips have text before any language change
            // happens.
            OnLanguageChanged();
        }

        private void OnLanguageChanged()
        {
            // Play and pause show the same hotkey, so with hotkey text H the tips read "Play(H)"
            // and "Pause(H)" in the current language. A null lookup concatenates as empty, leaving
            // just "(H)"; ResettingTip instead falls back to an empty string explicitly.
            PlayTip = Localization.Localization.Get("Play") + "(" + AppSettings.HotkeyTeleprompterPlay + ")";
            PauseTip = Localization.Localization.Get("Pause") + "(" + AppSettings.HotkeyTeleprompterPlay + ")";
            ResettingTip = Localization.Localization.Get("Resetting") ?? "";
        }

        /// <summary>
        /// Closing and minimizing are carried out by TeleprompterDialogHelper, not by this view
        /// model.
        /// </summary>
        private void CloseCommandImp()
        {
            TeleprompterDialogHelper.Close();
        }

        private void MinCommandImp()
        {
            TeleprompterDialogHelper.Min();
        }
    }
}
