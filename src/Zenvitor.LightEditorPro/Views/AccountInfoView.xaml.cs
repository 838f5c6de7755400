/*
 * Account info panel with a submenu popup. The popup keeps an IsInPop flag that is true while the
 * pointer is over its border, and it closes as soon as the pointer leaves. Each time it opens, it
 * asks the main view model's account info to refresh its points.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.ViewModels;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// AccountInfoView.xaml 的交互逻辑
    /// </summary>
    public partial class AccountInfoView : UserControl
    {
        private AccountInfoViewModel vm;

        public AccountInfoView()
        {
            InitializeComponent();
            vm = DataContext as AccountInfoViewModel;
        }

        private void PopupBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            SubMenuPopup.IsInPop = true;
        }

        private void PopupBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            // Leaving the border clears the flag and also closes the popup straight away, with no
            // delay.
            SubMenuPopup.IsInPop = false;
            SubMenuPopup.IsOpen = false;
        }


        private void SubMenuPopup_Opened(object sender, EventArgs e)
        {
            if (SubMenuPopup.IsOpen)
            {
                // The refresh goes through the shared ViewModelLocator instance, not through this
                // control's own DataContext.
                ViewModels.ViewModelLocator.Instance.Main.AccountInfoVM.RefreshPoint(); 
            }
        }
    }
}
