using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Effects;
using Zenvitor.UI.Prompts.Converters;
using Zenvitor.UI.Prompts.Localization;
using Zenvitor.UI.Prompts.Trial;

namespace Zenvitor.UI.Prompts.Views
{
    /// <summary>
    /// One column of the trial reminder: the non-member, free or VIP rights, with the column's
    /// button (register on the free column, order on the VIP column).
    /// </summary>
    public partial class TrialReminderPage : UserControl
    {
        private static readonly EnableOpacityConverter opacityConverter = new EnableOpacityConverter();

        public List<TrialTip> TrialTips { get; set; } = new List<TrialTip>();

        public bool IsFree { get; set; }

        public bool IsVip { get; set; }

        public event Action OnFreeButtonAction;

        public event Action OnVIPButtonAction;

        public TrialReminderPage()
        {
            InitializeComponent();
            // Tips are added after construction, so the page is filled when it is shown.
            Loaded += (o, e) => Refresh();
        }

        private void Refresh()
        {
            bdPage.Background = new SolidColorBrush(TrialReminder.PageBackgroud);
            tbTitle.Foreground = IsFree || IsVip ? TrialReminder.PageForegroundValidBrush : new SolidColorBrush(TrialReminder.GuestTitleForeground);
            tbTitle.Text = L10N.Get(IsVip ? "TrialTitleVip" : IsFree ? "TrialTitleFree" : "TrialTitleNone");

            pnlTips.Children.Clear();
            foreach (var tip in TrialTips)
            {
                pnlTips.Children.Add(new TextBlock
                {
                    Text = tip.Desc,
                    TextWrapping = TextWrapping.Wrap,
                    Margin = new Thickness(0, 4, 0, 4),
                    Foreground = tip.Valid ? TrialReminder.PageForegroundValidBrush : TrialReminder.PageForegroundInvalidBrush,
                    Opacity = (double)opacityConverter.Convert(tip.Valid, typeof(double), "TrialTip", null),
                    Effect = new DropShadowEffect { ShadowDepth = 1, BlurRadius = 2, Opacity = TrialReminder.PageShadowFactor },
                });
            }

            if (IsVip)
            {
                btnAction.Visibility = TrialReminder.ShowOrder ? Visibility.Visible : Visibility.Collapsed;
                btnAction.Content = L10N.Get(TrialReminder.NeedRenew ? "TrialRenew" : TrialReminder.NeedGetVIP ? "TrialGetVip" : "TrialBuyNow");
                tbFoot.Visibility = TrialReminder.ShowOrder && TrialReminder.ShowOrderFoot ? Visibility.Visible : Visibility.Collapsed;
                tbFoot.Text = L10N.Get("TrialOrderFoot");
            }
            else if (IsFree)
            {
                btnAction.Visibility = TrialReminder.ShowRegister ? Visibility.Visible : Visibility.Collapsed;
                btnAction.Content = L10N.Get("TrialRegister");
                tbFoot.Visibility = TrialReminder.ShowFreeFoot ? Visibility.Visible : Visibility.Collapsed;
                tbFoot.Text = L10N.Get("TrialFreeFoot");
            }
            else
            {
                btnAction.Visibility = Visibility.Hidden;
                tbFoot.Visibility = Visibility.Collapsed;
            }
            tbFoot.Foreground = new SolidColorBrush(TrialReminder.FootForeground);
        }

        private void btnAction_Click(object sender, RoutedEventArgs e)
        {
            if (IsVip)
            {
                OnVIPButtonAction?.Invoke();
            }
            else if (IsFree)
            {
                OnFreeButtonAction?.Invoke();
            }
        }
    }
}
