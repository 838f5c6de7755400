/*
 * Sets up MenuItemEx items when they load, according to their Tag. "Help" gets icons, a 16×16
 * image size and a localized tooltip, but only when the App flag tested there is set. "More" gets
 * a localized header binding. Other tags are left unchanged, and the Loaded handler is removed on
 * detaching.
 */
using System.Windows.Interactivity;
using System.Windows.Controls;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public class MenuItemBahavior : Behavior<System.Windows.Controls.MenuItem>
    {
        protected override void OnAttached()
        {
            base.OnAttached();

            // 在这里绑定一些事件
            AssociatedObject.Loaded += AssociatedObject_Loaded;
        }

        private void AssociatedObject_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is Controls.MenuItemEx)
            {
                var menuItem = (sender as Controls.MenuItemEx);
                // Tag must be set, because ToString is called on it directly.
                switch (menuItem.Tag.ToString())
                {
                    case "Help":
                        if (App.IsEaseUS)
                        {
                            menuItem.ImageWidth = 16;
                            menuItem.ImageHeight = 16;
                            menuItem.HoverImage = Helpers.ImageResFileHelper.GetSvgImage("menu-hover");
                            menuItem.NormalImage = Helpers.ImageResFileHelper.GetSvgImage("menu-normal");
                            menuItem.PressedImage = Helpers.ImageResFileHelper.GetSvgImage("menu-down");
                            var ToolTipEx = new Localization.LangTextExtension("Help");
                            var toolTip = new ToolTip();
                            toolTip.SetBinding(ToolTip.ContentProperty, ToolTipEx);
                            var style = (Style)Application.Current.Resources["ToolTipStyleGray"];
                            toolTip.Style = style;
                            menuItem.ToolTip = toolTip;
                        }
                        break;
                    case "More":
                        var LangMore = (new Localization.LangTextExtension("More"));
                        // The header text comes from the "More" localization key through a
                        // binding.
                        menuItem.SetBinding(MenuItem.HeaderProperty, LangMore);
                        break;
                }
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.Loaded -= AssociatedObject_Loaded;
        }
    }
}
