/*
 * Code-behind for a trial countdown dialog: once laid out, it places the day number and its label
 * on a canvas, then picks the title colour and texts by the view model's DaysLeft, showing a
 * restricted-use message when zero or fewer days remain.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// TrialCountdownDialog.xaml 的交互逻辑
    /// </summary>
    public partial class TrialCountdownDialog : Window
    {
        public TrialCountdownDialog()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // ActualWidth and ActualHeight are only measured by Loaded. For example, a canvas 200
            // wide and a number 60 wide give x = 70, and the label starts at 128, overlapping the
            // number by 2.
            double x = (canvasDays.ActualWidth - tbNum.ActualWidth) / 2;
            Canvas.SetLeft(tbNum, x);
            Canvas.SetLeft(tbDays, x + tbNum.ActualWidth - 2);
            Canvas.SetTop(tbNum, 0);
            // The label's bottom ends 30 above the number's bottom: a number 100 high and a label
            // 20 high give a label top of 50.
            Canvas.SetTop(tbDays, Canvas.GetTop(tbNum) + tbNum.ActualHeight - tbDays.ActualHeight - 30);

            var vm = this.DataContext as TrialCountdownDialogViewModel;
            if (vm != null)
            {
                if (vm.DaysLeft > 0)
                {
                    tbTitle.Foreground = new SolidColorBrush(Color.FromRgb(0x33, 0x33, 0x33));
                    tbDetail.Text = Localization.Localization.Get("VIPLostTip");
                    tbSkip.Text = Localization.Localization.Get("Skip");
                }
                else
                {
                    tbTitle.Foreground = new SolidColorBrush(Color.FromRgb(0x63, 0xA8, 0xEB));
                    // The placeholders in the text are filled with the trial recording minutes and
                    // a line break.
                    tbDetail.Text = Localization.Localization.Get("RestrictedUseTip").Replace("[#TrialRecMin#]", RegisterMgr.TrialRecMinutes.ToString()).Replace("[#NewLine#]", "\n");
                    tbSkip.Text = Localization.Localization.Get("RestrictedUse");
                }
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.ButtonState == System.Windows.Input.MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }
    }
}
