/*
 * Holds the state of the full-screen watermark dialog: the chosen mode and text, an area
 * rectangle, the picture path and bitmap, and per-mode history area strings. Unlike the regular
 * watermark dialog model, its setters only store the value and raise change notification, and the
 * host is left to call UpdateArea or ClearWM, which default to empty actions. Its static lastFont
 * and lastColor are separate from the other class's statics and nothing here writes them, so every
 * instance starts with white text in the 24 point default font.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using GalaSoft.MvvmLight.Command;
using System;
using System.Drawing;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using O = System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// 全屏水印设置
    /// </summary>
    internal class WaterMarkFullScreenDialogViewModel : DialogViewModel
    {
        private static System.Windows.Media.Color lastColor = System.Windows.Media.Color.FromRgb(255, 255, 255);
        private static readonly O.Font defaultFont = new O.Font(DrawingFonts.DefaultFontFamily, 24f, O.FontStyle.Regular, O.GraphicsUnit.Point);
        private static O.Font lastFont = defaultFont;

        #region 水印属性
        public WaterMarkFonts WaterMarkFonts { get; set; } = new WaterMarkFonts()
        {
            ChosenFont = lastFont,
            TextColor = lastColor
        };

        public System.Drawing.Rectangle RECT;
        public System.Action<string> UpdateArea = (a) => { };
        public System.Action ClearWM = () => { };
        public string ChoosePicPath = "";
        public string TextWaterMarkHistoryArea = "";
        public string PicWaterMarkHistoryArea = "";
        public BitmapImage picWaterMark;

        /// <summary>
        /// The stored setting is cast to the enum as is, with no mapping to a known mode.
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
                Set(ref waterMarkRadio, value);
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
                Set(ref waterMarkText, value);
            }
        }

        /// <summary>
        /// Each instance loads the icon from an application resource pack URI when it is created.
        /// </summary>
        private System.Windows.Media.ImageSource notifyIconSource = new BitmapImage(new Uri("pack://application:,,,/Icons/dormemexRecLight.ico"));
        public System.Windows.Media.ImageSource NotifyIconSource
        {
            get
            {
                return notifyIconSource;
            }

            set
            {
                Set(ref notifyIconSource, value);
            }
        }
        #endregion
        public WaterMarkFullScreenDialogViewModel()
        {
        }
    }
}
