using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary>
    /// A menu item with an image (normal, hover, pressed, and CheckedImage when checked) and, with
    /// HasBackIcon, a pin at its end (IsBackCheck) whose click runs TCommand (Themes/Generic.xaml).
    /// </summary>
    public class MenuItemEx : MenuItem
    {
        public static readonly DependencyProperty ImageWidthProperty = DependencyProperty.Register("ImageWidth", typeof(double), typeof(MenuItemEx), new FrameworkPropertyMetadata(16.0));
        public static readonly DependencyProperty ImageHeightProperty = DependencyProperty.Register("ImageHeight", typeof(double), typeof(MenuItemEx), new FrameworkPropertyMetadata(16.0));
        public static readonly DependencyProperty IconMarginProperty = DependencyProperty.Register("IconMargin", typeof(Thickness), typeof(MenuItemEx), new FrameworkPropertyMetadata(new Thickness(5, 0, 5, 0)));
        public static readonly DependencyProperty NormalImageProperty = DependencyProperty.Register("NormalImage", typeof(ImageSource), typeof(MenuItemEx));
        public static readonly DependencyProperty HoverImageProperty = DependencyProperty.Register("HoverImage", typeof(ImageSource), typeof(MenuItemEx));
        public static readonly DependencyProperty PressedImageProperty = DependencyProperty.Register("PressedImage", typeof(ImageSource), typeof(MenuItemEx));
        public static readonly DependencyProperty CheckedImageProperty = DependencyProperty.Register("CheckedImage", typeof(ImageSource), typeof(MenuItemEx));
        public static readonly DependencyProperty HasBackIconProperty = DependencyProperty.Register("HasBackIcon", typeof(bool), typeof(MenuItemEx));
        public static readonly DependencyProperty IsBackCheckProperty = DependencyProperty.Register("IsBackCheck", typeof(bool), typeof(MenuItemEx));
        public static readonly DependencyProperty BackToolTipProperty = DependencyProperty.Register("BackToolTip", typeof(object), typeof(MenuItemEx));
        public static readonly DependencyProperty TCommandProperty = DependencyProperty.Register("TCommand", typeof(ICommand), typeof(MenuItemEx));
        public static readonly DependencyProperty TCommandParameterProperty = DependencyProperty.Register("TCommandParameter", typeof(object), typeof(MenuItemEx));

        static MenuItemEx()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MenuItemEx), new FrameworkPropertyMetadata(typeof(MenuItemEx)));
        }

        public double ImageWidth { get { return (double)GetValue(ImageWidthProperty); } set { SetValue(ImageWidthProperty, value); } }
        public double ImageHeight { get { return (double)GetValue(ImageHeightProperty); } set { SetValue(ImageHeightProperty, value); } }
        public Thickness IconMargin { get { return (Thickness)GetValue(IconMarginProperty); } set { SetValue(IconMarginProperty, value); } }
        public ImageSource NormalImage { get { return (ImageSource)GetValue(NormalImageProperty); } set { SetValue(NormalImageProperty, value); } }
        public ImageSource HoverImage { get { return (ImageSource)GetValue(HoverImageProperty); } set { SetValue(HoverImageProperty, value); } }
        public ImageSource PressedImage { get { return (ImageSource)GetValue(PressedImageProperty); } set { SetValue(PressedImageProperty, value); } }
        public ImageSource CheckedImage { get { return (ImageSource)GetValue(CheckedImageProperty); } set { SetValue(CheckedImageProperty, value); } }
        public bool HasBackIcon { get { return (bool)GetValue(HasBackIconProperty); } set { SetValue(HasBackIconProperty, value); } }
        public bool IsBackCheck { get { return (bool)GetValue(IsBackCheckProperty); } set { SetValue(IsBackCheckProperty, value); } }
        /// <summary>Set while the pin is being toggled, so a click of the item does not toggle it too.</summary>
        public bool IsBackTempCheck { get; set; }
        public object BackToolTip { get { return GetValue(BackToolTipProperty); } set { SetValue(BackToolTipProperty, value); } }
        public ICommand TCommand { get { return (ICommand)GetValue(TCommandProperty); } set { SetValue(TCommandProperty, value); } }
        public object TCommandParameter { get { return GetValue(TCommandParameterProperty); } set { SetValue(TCommandParameterProperty, value); } }

        public void SetImages(ImageSource normal, ImageSource hover, ImageSource pressed)
        {
            NormalImage = normal;
            HoverImage = hover;
            PressedImage = pressed;
        }
    }
}
