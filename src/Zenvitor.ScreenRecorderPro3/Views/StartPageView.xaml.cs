using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// StartPageView.xaml 的交互逻辑
    /// </summary>
    public partial class StartPageView : Window
    {
        /// <summary>
        /// Settings file in the user's app-data folder; its Main/Language entry selects the text
        /// language.
        /// </summary>
        private Ini ini = new Ini(System.IO.Path.Combine(AppSettings.UserAppDataPath, "Config.ini"));
        /// <summary>
        /// Holds "English" only until the constructor replaces it with the value read from the ini
        /// file.
        /// </summary>
        private string SetLanguage = "English";
        public StartPageView()
        {
            InitializeComponent();
            SetLanguage = ini.Get("Main", "Language", "English");
            // The flags are checked in order DrateVan, Evviria, then the default. Any other
            // edition, VelreDex included, shows the default text blocks. DrateVan reuses txtNote
            // from the default set but recolours it.
            if (App.IsDrateVan)
            {
                txtDrateVanName.Visibility = System.Windows.Visibility.Visible;
                txtNote.Visibility = System.Windows.Visibility.Visible;
                txtDrateVanCopyRight.Visibility = System.Windows.Visibility.Visible;
                txtNote.Foreground = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#B9956F"));
            }
            else if (App.IsEvviria)
            {
                txtEvviriaName.Visibility = System.Windows.Visibility.Visible;
                txtEvviriaNote.Visibility = System.Windows.Visibility.Visible;
                txtEvviriaCopyRight.Visibility = System.Windows.Visibility.Visible;
            }
            else
            {
                txtName.Visibility = System.Windows.Visibility.Visible;
                txtNote.Visibility = System.Windows.Visibility.Visible;
                txtCopyRight.Visibility = System.Windows.Visibility.Visible;
            }
            
            // The window is its own DataContext, so markup bindings resolve to StartPageNote,
            // StartPageCopyRight and ProdectName.
            this.DataContext = this;
        }
        /// <summary>
        /// Tagline text. Only Simplified Chinese distinguishes the WPS flag, and every unmatched
        /// language falls back to English.
        /// </summary>
        public string StartPageNote
        {
            get
            {                
                // The VelreDex edition gets the same tagline in every language, so it is checked
                // before any language test.
                if (App.IsVelreDex)
                {
                    return "Screen Grabber Pro";
                }
                else if (SetLanguage.ToUpper() == "ChineseSimplified".ToUpper())
                {
                    if (App.IsWPS)
                    {
                        return "正在启动中,请耐心等待几秒钟";
                    }
                    else
                    {
                        return "美好记录者";
                    }
                }
                else if (SetLanguage.ToUpper() == "ChineseTraditional".ToUpper())
                {
                    return "美好記錄者";
                }
                else
                {
                    return "Ultimate Screen Recorder";
                }
            }
        }
        public string StartPageCopyRight
        {
            get
            {
                string company = App.Company;
                // A matching edition overrides the company name, except VelreDex, which returns
                // its own complete line and skips the language formatting.
                if (App.IsDrateVan)
                {
                    company = "CHENGDU ZALLEREL Tech Development Co.,";
                }
                else if (App.IsEvviria)
                {
                    company = "Evviria.";
                }
                else if (App.IsVelreDex)
                {
                    return "Copyright © 2025 VELREDEX. All Rights Reserved.";
                }

                if (SetLanguage.ToUpper() == "ChineseSimplified".ToUpper())
                {
                    return string.Format("Copyright ©\uFE0F 2025 {0} Ltd.  版权所有", company);
                }
                else if (SetLanguage.ToUpper() == "ChineseTraditional".ToUpper())
                {
                    return string.Format("Copyright ©\uFE0F 2025 {0} Ltd.  保留一切權利", company);
                }
                else
                {
                    return string.Format("Copyright ©\uFE0F 2025 {0} Ltd.  All rights reserved", company);
                }
            }
        }
        /// <summary>
        /// DrateVan and Evviria have a Chinese name only for Simplified Chinese, so Traditional
        /// Chinese gets their English names. VelreDex has one fixed name, and the default edition
        /// splits on the WPS flag.
        /// </summary>
        public string ProdectName
        {
            get
            {
                if (App.IsDrateVan)
                {                   
                    if (SetLanguage.ToUpper() == "ChineseSimplified".ToUpper())                    
                        return "锦程录屏助手";
                    else
                        return "DrateVan RecExperts";
                }
                else if (App.IsEvviria)
                {
                    if (SetLanguage.ToUpper() == "ChineseSimplified".ToUpper())
                        return "福昕录屏大师";
                    else
                        return "EvviriaREC";
                }
                else if (App.IsVelreDex)
                {
                    return "VelreDex";
                }
                else
                {
                    if (SetLanguage.ToUpper() == "ChineseSimplified".ToUpper())
                    {
                        if (App.IsWPS)
                        {
                            return "屏幕录制";
                        }
                        else
                        {
                            return "晨星录屏";
                        }
                    }                       
                    else
                        return "DormemexREC";
                }
                    
            }
	    }
    }
}
