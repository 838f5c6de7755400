/*
 * Code-behind for the trial reminder window. The constructor styles the window from
 * TrialReminder's static settings and gives the pages pgNone, pgFree and pgVip their starting tip
 * lists. TrialReminder then passes the host's extra tips through AddTrialTips. When loaded, the
 * window shows or hides the login panel and links the Free and VIP page buttons and the login
 * button to TrialReminder.RaiseActionEvent as Register, BuyNow and Login.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Collections.Generic;
using Zenvitor.UI.Prompts.Trial;
using System.Windows.Interop;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zenvitor.UI.Prompts.Views
{
    /// <summary>
    /// TrialReminderWindow.xaml 的交互逻辑
    /// </summary>
    public partial class TrialReminderWindow : Window
    {
        public TrialReminderWindow()
        {
            // The named elements used by SetStyles and SetDefaultTips exist only after
            // InitializeComponent.
            InitializeComponent();
            DataContext = this;
            SetStyles();
            // This must run before AddTrialTips, because AddTrialTip drops tips for a page whose
            // TrialTips list is null.
            SetDefaultTips();
            Loaded += OnLoaded;
        }

        /// <summary>
        /// Null or empty lists are skipped. Tips are added in list order, so each tip is placed
        /// relative to the ones added before it.
        /// </summary>
        public void AddTrialTips(List<TrialTip> nonTips, List<TrialTip> freeTips, List<TrialTip> vipTips)
        {
            if(nonTips!=null && nonTips.Count > 0)
            {
                nonTips.ForEach(tip => AddTrialTip(TrialTipType.None, tip));
            }

            if (freeTips != null && freeTips.Count > 0)
            {
                freeTips.ForEach(tip => AddTrialTip(TrialTipType.Free, tip));
            }

            if (vipTips != null && vipTips.Count > 0)
            {
                vipTips.ForEach(tip => AddTrialTip(TrialTipType.VIP, tip));
            }
        }

        public void AddTrialTip(TrialTipType type, TrialTip tip)
        {
            if (tip == null) return;

            List<TrialTip> tips = null;
            if (type == TrialTipType.None)
            {
                tips = pgNone.TrialTips;
            }
            else if (type == TrialTipType.Free)
            {
                tips = pgFree.TrialTips;
            }
            else if (type == TrialTipType.VIP)
            {
                tips = pgVip.TrialTips;
            }
            // Only the three known types pick a page list; any other type leaves it null and the
            // tip is dropped.
            if (tips == null) return;

            // An Index inside the current list inserts the tip there. Any other Index, such as -1
            // or one equal to Count, uses the default placement. For example, the default None
            // page holds two valid tips and a third with Valid = false: a valid tip with Index 9
            // lands at position 2, just before the invalid one, while an invalid tip is appended
            // at position 3.
            int idx = tip.Index;
            if (idx >= 0 && idx < tips.Count)
            {
                tips.Insert(idx, tip);
            }
            else
            {
                if (tip.Valid)
                {
                    // 将插入有效 tip 插入到第一个无效 tip 前，如果没有则添加到尾部
                    for (int i = 0; i < tips.Count; ++i)
                    {
                        if (!tips[i].Valid)
                        {
                            tips.Insert(i, tip);
                            return;
                        }
                    }
                }

                tips.Add(tip);
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            this.DisableAltF4();
            this.DisableMaxmizebox(true);
            // Hidden, unlike Collapsed, keeps the panel's layout space, so the window's layout is
            // the same whether or not login is offered.
            pnlLogin.Visibility = TrialReminder.ShowLogin ? Visibility.Visible : Visibility.Hidden;

            // The Free page's button reports Register and the VIP page's button reports BuyNow,
            // each passing this window.
            pgFree.OnFreeButtonAction += () =>
            {
                TrialReminder.RaiseActionEvent(TrialReminder.ActionType.Register, this);

            };

            pgVip.OnVIPButtonAction += () =>
            {
                TrialReminder.RaiseActionEvent(TrialReminder.ActionType.BuyNow, this);
            };
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);

            // DragMove only works while the left button is held, so the check comes first.
            // Pressing on any part of the window that does not handle the click itself lets the
            // user drag the window.
            if (e.ButtonState == MouseButtonState.Pressed)
                this.DragMove();
        }

        private void SetStyles()
        {
            FontFamily = MediaFonts.FontFamilyDefault;
            bdHeader.Background = new SolidColorBrush(TrialReminder.HeaderBackgroud);
            sepHeader.Fill = new SolidColorBrush(TrialReminder.HeaderBottomSeperator);
            rectBody.RadiusX = TrialReminder.CornerRadius;
            rectBody.RadiusY = TrialReminder.CornerRadius;
            rectBody.Fill = new SolidColorBrush(TrialReminder.BodyBackgroud);
            // Only the top corners are rounded, so the header follows the body's rounded top edge.
            bdHeader.CornerRadius = new CornerRadius(TrialReminder.CornerRadius, TrialReminder.CornerRadius, 0, 0);
            tbHeader.Foreground = new SolidColorBrush(TrialReminder.HeaderForegroud);
            tbHeader.Text = TrialReminder.HeaderText;
            // An empty or null TitleText collapses the title, and its text and color are then left
            // unset.
            tbTitle.Visibility = string.IsNullOrEmpty(TrialReminder.TitleText) ? Visibility.Collapsed : Visibility.Visible;
            if (tbTitle.Visibility == Visibility.Visible)
            {
                tbTitle.Text = TrialReminder.TitleText;
                tbTitle.Foreground = new SolidColorBrush(TrialReminder.TitleForegroud);
            }

            pgFree.IsFree = true;
            pgVip.IsVip = true;

            imgLogo.Source = TrialReminder.HeaderIcon;
            imgVip.Visibility = TrialReminder.ShowVIPIcon ? Visibility.Visible : Visibility.Collapsed;

            txtFoot.Foreground = new SolidColorBrush(TrialReminder.FootForeground);
            // The footer texts are read once here. If no language table is set yet, L10N returns
            // "#TrialLoginTip#" and "#TrialLogin#".
            txtFoot.Text = Localization.L10N.Get("TrialLoginTip");
            txtLogin.Foreground = new SolidColorBrush(TrialReminder.FootHighlightForeground);
            txtLogin.Text = Localization.L10N.Get("TrialLogin");
        }

        private void SetDefaultTips()
        {
            // Each page gets three localized default tips, and only the third None tip is marked
            // invalid, so valid host tips are placed before it.
            if (TrialReminder.ShowDefaltTips)
            {
                pgNone.TrialTips = new List<TrialTip>{
                    new TrialTip { Desc = Localization.L10N.Get("TrialTipNone1")},
                    new TrialTip { Desc = Localization.L10N.Get("TrialTipNone2")},
                    new TrialTip { Desc = Localization.L10N.Get("TrialTipNone3"), Valid = false},
                };
                pgFree.TrialTips = new List<TrialTip> {
                     new TrialTip { Desc = Localization.L10N.Get("TrialTipFree1")},
                     new TrialTip { Desc = Localization.L10N.Get("TrialTipFree2")},
                     new TrialTip { Desc = Localization.L10N.Get("TrialTipFree3")}
                };
                pgVip.TrialTips = new List<TrialTip>{
                    new TrialTip { Desc = Localization.L10N.Get("TrialTipVip1")},
                    new TrialTip { Desc = Localization.L10N.Get("TrialTipVip2")},
                    new TrialTip { Desc = Localization.L10N.Get("TrialTipVip3")}
                };
            }
            else
            {
                // With default tips off, each page still gets an empty list so AddTrialTip has a
                // list to insert into.
                pgNone.TrialTips = new List<TrialTip>();
                pgFree.TrialTips = new List<TrialTip>();
                pgVip.TrialTips = new List<TrialTip>();
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void btnLogin_Click(object sender, RoutedEventArgs e)
        {
            // Clicking the login link raises the Login event with this window.
            TrialReminder.RaiseActionEvent(TrialReminder.ActionType.Login, this);
        }
    }
}
