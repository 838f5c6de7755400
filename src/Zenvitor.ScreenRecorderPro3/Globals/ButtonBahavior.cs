/*
 * Keeps an ImageButton tagged "Account" in step with the account's activation state, updating its
 * images, size, margin and tooltip. The Loaded handler stores the button, applies the current
 * state and subscribes to the static Account.AccountInfoChanged event. That event then calls
 * accountInfoChanged on each later change. OnDetaching removes both handlers, so the static event
 * no longer holds this behavior.
 */
using System.Windows.Interactivity;
using System.Windows.Controls;
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Models;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public class ButtonBahavior : Behavior<System.Windows.Controls.Button>
    {
        private ImageButton imageButton;
        protected override void OnAttached()
        {
            base.OnAttached();

            // 在这里绑定一些事件
            AssociatedObject.Loaded += AssociatedObject_Loaded;
        }

        /// <summary>
        /// An activated account gets a 20×20 button with the account icons at 16×16, a 5-pixel
        /// right margin and the "Account" tooltip. Otherwise the button is 28×28 with the
        /// activation icons at 25×25, a 15-pixel right margin and the "Activate" tooltip. Nothing
        /// happens if no ImageButton has been stored.
        /// </summary>
        void accountInfoChanged()
        {
            if (imageButton != null)
            {
                if (Account.IsActived)
                {
                    imageButton.HoverImage = Helpers.ImageResFileHelper.GetSvgImage("account-hover");
                    imageButton.NormalImage = Helpers.ImageResFileHelper.GetSvgImage("account-normal");
                    imageButton.PressedImage = Helpers.ImageResFileHelper.GetSvgImage("account-down");
                    imageButton.Width = 20;
                    imageButton.Height = 20;
                    imageButton.ImageWidth = 16;
                    imageButton.ImageHeight = 16;
                    imageButton.Margin = new Thickness(0, 0, 5, 1);
                    var ToolTipEx = new Localization.LangTextExtension("Account");
                    var toolTip = new ToolTip();
                    // The tooltip text is bound through the localization extension, and the
                    // tooltip takes the shared ToolTipStyleGray style from application resources.
                    toolTip.SetBinding(ToolTip.ContentProperty, ToolTipEx);
                    var style = (Style)Application.Current.Resources["ToolTipStyleGray"];
                    toolTip.Style = style;
                    imageButton.ToolTip = toolTip;
                }
                else
                {
                    imageButton.HoverImage = Helpers.ImageResFileHelper.GetSvgImage("activation1_hov");
                    imageButton.NormalImage = Helpers.ImageResFileHelper.GetSvgImage("activation1");
                    imageButton.PressedImage = Helpers.ImageResFileHelper.GetSvgImage("activation1_hov");
                    imageButton.Width = 28;
                    imageButton.Height = 28;
                    imageButton.ImageWidth = 25;
                    imageButton.ImageHeight = 25;
                    imageButton.Margin = new Thickness(0, 0, 15, 1);
                    var ToolTipEx = new Localization.LangTextExtension("Activate") ;
                    var toolTip = new ToolTip();
                    toolTip.SetBinding(ToolTip.ContentProperty, ToolTipEx);
                    var style = (Style)Application.Current.Resources["ToolTipStyleGray"];
                    toolTip.Style = style;
                    imageButton.ToolTip = toolTip;
                }
            }
        }

        private void AssociatedObject_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is Controls.ImageButton)
            {
                // The field is set for any ImageButton, but only the "Account" tag subscribes to
                // account changes; Tag must be non-null because ToString is called on it.
                imageButton = (sender as Controls.ImageButton);
                if (((ImageButton)sender).Tag.ToString() == "Account")
                {
                    ((ImageButton)sender).Width = 20;
                    ((ImageButton)sender).Height = 20;
                    accountInfoChanged();
                    Account.AccountInfoChanged += accountInfoChanged;
                }
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.Loaded -= AssociatedObject_Loaded;
            Account.AccountInfoChanged -= accountInfoChanged;
        }
    }
}
