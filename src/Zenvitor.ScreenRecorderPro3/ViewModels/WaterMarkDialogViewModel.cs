/*
 * Backs the watermark settings dialog, where the user picks no watermark, a text watermark or a
 * picture watermark. The host view wires the public delegates: SaveArea runs before each mode or
 * text change and WaterMarkChange runs after it, SaveFile decides on OK whether the chosen
 * watermark could be stored, and SaveWaterMarkFile runs when OK succeeds. The constructor makes
 * sure the save folder exists, then loads the mode, text, paths and history areas from
 * AppSettings. The static lastFont and lastColor are shared by all instances of this class, so the
 * font dialog reopens with the last confirmed font and color.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Localization;
using GalaSoft.MvvmLight.Command;
using System;
using System.Windows.Input;
using System.Windows.Media;
using O = System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// 水印设置
    /// </summary>
    internal class WaterMarkDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Starts white and is overwritten only when the font dialog is confirmed; it seeds
        /// TextColor of each new instance.
        /// </summary>
        private static System.Windows.Media.Color lastColor = System.Windows.Media.Color.FromRgb(255, 255, 255);
        private static readonly O.Font defaultFont = new O.Font(DrawingFonts.DefaultFontFamily, 24f, O.FontStyle.Regular, O.GraphicsUnit.Point);
        /// <summary>
        /// Starts as the 24 point default font and is replaced by each font confirmed in
        /// ShapeCommandImp.
        /// </summary>
        private static O.Font lastFont = defaultFont;

        /// <summary>
        /// Has no default, so it must be assigned before OK is pressed with a watermark mode
        /// selected, because OnOK invokes it directly.
        /// </summary>
        public Func<bool> SaveFile;
        #region 水印属性
        public WaterMarkFonts WaterMarkFonts { get; set; } = new WaterMarkFonts()
        {
            ChosenFont = lastFont,
            TextColor = lastColor
        };

        /// <summary>
        /// These default to empty actions so the setters and commands can invoke them
        /// unconditionally; during construction they are still these no-ops, because a caller can
        /// assign them only after the constructor returns.
        /// </summary>
        public System.Action WaterMarkChange = () => { };
        public System.Action SaveWaterMarkFile = () => { };
        public System.Action SaveArea = () => { };
        public string WaterMarkPath = "";
        public string WaterMarkHistoryArea = "";
        public string WaterMarkTextPath = "";
        public string WaterMarkTextHistoryArea = "";
        /// <summary>
        /// Folder under the user app data path, ending in a separator; CreatPath creates it if
        /// absent.
        /// </summary>
        public string WaterMarkSavePath = System.IO.Path.Combine(AppSettings.UserAppDataPath, "watermark\\");

        /// <summary>
        /// The stored integer is cast without checks; InitWaterMarkSetting reassigns the mode from
        /// the same setting right after.
        /// </summary>
        private RadioEnum waterMarkRadio = (RadioEnum)AppSettings.WaterMarkDefaultRecord;
        public RadioEnum WaterMarkRadio
        {
            get
            {
                return waterMarkRadio;
            }

            set
            {
                // Runs while waterMarkRadio still holds the previous mode, before the new value is
                // stored.
                SaveArea.Invoke();
                Set(ref waterMarkRadio, value);
                // Switching to no watermark stores the mode but does not trigger WaterMarkChange.
                if (value == RadioEnum.NoWaterMark) return;
                WaterMarkChange.Invoke();
            }
        }

        private string waterMarkText = "";
        public string WaterMarkText
        {
            get
            {
                return waterMarkText;
            }

            set
            {
                SaveArea.Invoke();
                Set(ref waterMarkText, value);
                WaterMarkChange.Invoke();
            }
        }

        private bool fullScreenBtnEnabled;
        public bool FullScreenBtnEnabled
        {
            get { return fullScreenBtnEnabled; }
            set { Set(ref fullScreenBtnEnabled, value); }
        }

        public ICommand ShapeCommand { get; private set; }
        #endregion

        public WaterMarkDialogViewModel(ClickWaterMarkSource sourceEnum)
        {
            ShapeCommand = new RelayCommand(ShapeCommandImp);
            CreatPath();
            InitWaterMarkSetting();
        }

        protected override bool OnOK()
        {
            // The base handling runs first, even when the save below fails and OK is refused.
            base.OnOK();
            if (WaterMarkRadio != RadioEnum.NoWaterMark && !SaveFile.Invoke())
            {
                // The message is shown through the application dispatcher with Masked set for its
                // duration, then OK returns false instead of true.
                System.Windows.Application.Current.Dispatcher.Invoke(() =>
                {
                    Masked = true;
                    MessageBoxDialogHelper.Show(this, string.Format("{0}\n{1}", Localization.Localization.Get("WaterMarkCloseHint"), Localization.Localization.Get("WaterMarkCloseHint1")), "", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk);
                    Masked = false;
                });
                return false;
            }
            // Reached for no watermark as well, without consulting SaveFile.
            SaveWaterMarkFile();
            return true;
        }

        private void ShapeCommandImp()
        {
            SaveArea();
            var fontDialog = new System.Windows.Forms.FontDialog
            {
                ShowColor = true,
                ShowEffects = true,
                AllowScriptChange = false,
                Color = O.Color.FromArgb(lastColor.R, lastColor.G, lastColor.B),
                Font = WaterMarkFonts.ChosenFont ?? lastFont ?? defaultFont
            };
            // The dialog color set from lastColor is replaced here by the current text color, so
            // the instance's color wins.
            var textColor = WaterMarkFonts.TextColor;
            fontDialog.Color = O.Color.FromArgb(textColor.R, textColor.G, textColor.B);
            if (fontDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                WaterMarkFonts.ChosenFont = fontDialog.Font;
                // Only red, green and blue are copied, so the stored color is always opaque; for
                // example a picked (0, 128, 255) keeps those channels with alpha 255.
                WaterMarkFonts.TextColor = System.Windows.Media.Color.FromRgb(fontDialog.Color.R, fontDialog.Color.G, fontDialog.Color.B);
                // Copying into the statics makes the next dialog instance start from this choice.
                lastFont = WaterMarkFonts.ChosenFont;
                lastColor = WaterMarkFonts.TextColor;
                WaterMarkChange();
            }
        }

        #region 水印逻辑处理
        /// <summary>
        /// 初始化时加载配置文件
        /// </summary>
        private void InitWaterMarkSetting()
        {
            if (AppSettings.WaterMarkDefaultRecord == (int)RadioEnum.TextWaterMark)
            {
                WaterMarkRadio = RadioEnum.TextWaterMark;
                // In text mode the font settings are replaced by what JsonNewtonsoft.FromJson
                // returns for the text path setting, discarding the lastFont and lastColor
                // defaults.
                WaterMarkFonts = JsonNewtonsoft.FromJson<WaterMarkFonts>(AppSettings.WaterMarkTextPath);
            }
            else if(AppSettings.WaterMarkDefaultRecord == (int)RadioEnum.PicWaterMark)
            {
                WaterMarkRadio = RadioEnum.PicWaterMark;
            }
            else
            {
                // Any stored value other than the text or picture modes, including out-of-range
                // numbers, ends up as no watermark.
                WaterMarkRadio = RadioEnum.NoWaterMark;
            }
            if (WaterMarkRadio != RadioEnum.NoWaterMark)
            {
                FullScreenBtnEnabled = true;
            }
            // Goes through the setter, so SaveArea and WaterMarkChange fire again, still as the
            // no-op defaults here.
            WaterMarkText = AppSettings.WaterMarkText;
            WaterMarkPath = AppSettings.WaterMarkPath;
            WaterMarkTextPath = AppSettings.WaterMarkTextPath;
            WaterMarkHistoryArea = AppSettings.WaterMarkHistoryArea;
            WaterMarkTextHistoryArea = AppSettings.WaterMarkTextHistoryArea;
        }
        private void CreatPath()
        {
            if (!System.IO.Directory.Exists(WaterMarkSavePath))
            {
                System.IO.Directory.CreateDirectory(WaterMarkSavePath);
            }
        }

        #endregion
    }
}
