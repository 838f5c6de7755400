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
                var temp = (sender as Controls.MenuItemEx);
                switch (temp.Tag.ToString())
                {
                    case "Help":
                        if (App.IsEaseUS)
                        {
                            temp.ImageWidth = 16;
                            temp.ImageHeight = 16;
                            temp.HoverImage = Helpers.ImageResFileHelper.GetSvgImage("menu-hover");
                            temp.NormalImage = Helpers.ImageResFileHelper.GetSvgImage("menu-normal");
                            temp.PressedImage = Helpers.ImageResFileHelper.GetSvgImage("menu-down");
                            var ToolTipEx = new Localization.LangTextExtension("Help");
                            var toolTip = new ToolTip();
                            toolTip.SetBinding(ToolTip.ContentProperty, ToolTipEx);
                            var style = (Style)Application.Current.Resources["ToolTipStyleGray"];
                            toolTip.Style = style;
                            temp.ToolTip = toolTip;
                        }
                        break;
                    case "More":
                        var LangMore = (new Localization.LangTextExtension("More"));
                        temp.SetBinding(MenuItem.HeaderProperty, LangMore);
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
