/*
 * Backs the text watermark dialog by collecting the watermark text and letting the user pick a
 * font and colour through the Windows Forms font dialog. The last chosen font and colour live in
 * static fields, so each new dialog instance starts with the previous choice. Before any choice is
 * made, the defaults are a 24-point regular font and white.
 */
using System.Drawing;
using System.Drawing.Text;
using System.Windows;
using System.Windows.Media;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Helpers;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// TextWatermarkInputDialog的模型层。
    /// </summary>
    internal class TextWatermarkInputDialogViewModel : DialogViewModel
    {
        /// <summary>
        /// Loaded once by the static constructor and shared by all instances.
        /// </summary>
        private static readonly ImageSource logo;

        public override ImageSource Logo => logo;

        private static readonly Font defaultFont = new(DrawingFonts.DefaultFontFamily, 24, System.Drawing.FontStyle.Regular, GraphicsUnit.Point);

        /// <summary>
        /// Shared across instances and replaced only when the font dialog is confirmed.
        /// </summary>
        private static Font lastFont = defaultFont;
        private static System.Windows.Media.Color lastColor = System.Windows.Media.Color.FromRgb(255, 255, 255);

        public string WatermarkText { get; set; }

        public Font ChosenFont { get; set; } = lastFont;
        public System.Windows.Media.Color TextColor { get; set; } = lastColor;

        public ICommand SetWatermarkTextCommand { get; private set; }
        public ICommand SetFontCommand { get; private set; }

        public TextWatermarkInputDialogViewModel()
        {
            SetWatermarkTextCommand = new RelayCommand<object>((o) =>
            {
                SetWatermarkTextCommandImp(o as string);
            });

            SetFontCommand = new RelayCommand(SetFontCommandImp);
        }

        /// <summary>
        /// Null or empty text is ignored and leaves DialogResult untouched. Otherwise the text is
        /// stored and the result is set to true.
        /// </summary>
        private void SetWatermarkTextCommandImp(string str)
        {
            if (!string.IsNullOrEmpty(str))
            {
                WatermarkText = str;
                DialogResult = true;
            }
        }

        /// <summary>
        /// Colours pass between WPF and GDI+ as RGB only, so any alpha is dropped. Cancelling the
        /// dialog changes nothing, while confirming updates both this instance and the shared last
        /// values.
        /// </summary>
        private void SetFontCommandImp()
        {
            var dlg = new System.Windows.Forms.FontDialog()
            {
                ShowColor = true,
                ShowEffects = true,
                AllowScriptChange = false,
                Color = System.Drawing.Color.FromArgb(lastColor.R, lastColor.G, lastColor.B)
            };

            // The dialog opens on this instance's current font and colour.
            dlg.Font = ChosenFont ?? lastFont ?? defaultFont;
            dlg.Color = System.Drawing.Color.FromArgb(TextColor.R, TextColor.G, TextColor.B);

            if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                ChosenFont = dlg.Font;
                TextColor = System.Windows.Media.Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B);
                lastFont = ChosenFont;
                lastColor = TextColor;
            }
        }

        static TextWatermarkInputDialogViewModel()
        {
            logo = ImageResFileHelper.GetSvgImage("wartmark");
        }
    }
}
