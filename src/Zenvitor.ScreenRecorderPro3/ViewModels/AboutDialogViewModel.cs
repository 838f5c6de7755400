using System;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class AboutDialogViewModel : DialogViewModel
    {
        public string VersionStr
        {
            get { return App.Version; }
        }

        public string ProductNameStr
        {
            // Resolves the main view model through the locator on each read, so the name follows
            // Main.AppName at read time.
            get { return ViewModelLocator.Instance.Main.AppName; }
        }

        public string CopyrightStr
        {
            get { return App.Copyright; }
        }

        /// <summary>
        /// Starts as Urls.WeiChatPage. The setter raises a change notification so a bound link can
        /// be pointed elsewhere.
        /// </summary>
        string weiChatUrl = Urls.WeiChatPage;
        public string WeiChatUrl
        {
            get { return weiChatUrl; }
            set
            {
                this.Set("WeiChatUrl", ref weiChatUrl, value);
            }
        }

        /// <summary>
        /// When App.IsDrateVan is set, the bound link points at the support page instead of the
        /// home page.
        /// </summary>
        public string HomePageUrl
        {
            get
            {
                var url = "";
                if (App.IsDrateVan)
                {
                    url = Urls.Support;
                }
                else
                {
                    url = Urls.HomePage;
                }
                return url;
            }
        }

        public bool Spanish
        {
            get
            {
                // Uses an exact, case-sensitive comparison. Any other value, including an empty
                // one, gives false.
                return AppSettings.Language == "Spanish" ? true : false;
            }
        }


        public ICommand OpenHomePageCommand
        {
            get;
            private set;
        }

        public ICommand OpenFacebookommand
        {
            get;
            private set;
        }

        public ICommand OpenWhatAppommand
        {
            get;
            private set;
        }

        public ICommand CopyCommand
        {
            get;
            private set;
        }


        public AboutDialogViewModel()
        {
            // Always opens Urls.HomePage and does not read HomePageUrl, so the App.IsDrateVan
            // choice does not affect this command.
            OpenHomePageCommand = new RelayCommand(() =>
                    {
                        Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.HomePage);
                    });

            OpenFacebookommand = new RelayCommand(() =>
            {
                Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.FaceBookPage);
            });

            OpenWhatAppommand = new RelayCommand(() =>
            {
                Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.WhatAppPage);
            });

            // Opens Urls.WeiChatPage through OpenPurcheUrl, which is the same call the link
            // commands use.
            CopyCommand = new RelayCommand(
                () =>
                {
                    Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.WeiChatPage);
                });
        }
    }
}
