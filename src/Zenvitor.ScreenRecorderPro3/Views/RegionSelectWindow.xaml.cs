/*
 * Window that uses the default media font, has its maximize box disabled once loaded, and can be
 * dragged by pressing the left button anywhere it receives the press.
 */
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class RegionSelectWindow : Window
    {
        public RegionSelectWindow()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            WindowExt.DisableMaxmizebox(this, true);
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove works only while the left button is down, hence the check.
            if (e.LeftButton == MouseButtonState.Pressed) this.DragMove();
        }
    }
}
