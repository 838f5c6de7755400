/*
 * Extends the WPF TabItem with size, pressed-state and image properties that its template can bind
 * to. Image width and height default to 16 and share a validator that rejects negative values.
 * Changing either size makes the parent re-measure and the item re-render, while IsPressed and the
 * normal, hover and pressed images only trigger a re-render. The code here never sets IsPressed or
 * the images, so a style or caller has to supply them. The static constructor makes WPF look up
 * this type's own default style instead of the TabItem one.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary> 
    /// TabItem
    /// </summary>
    internal class TabItemEx : TabItem
    {
        #region  DependencyProperty

        /// <summary> 
        /// ImageWidth 
        /// </summary>
        public static readonly DependencyProperty ImageWidthProperty = DependencyProperty.Register("ImageWidth", typeof(int), typeof(TabItemEx), new FrameworkPropertyMetadata(16, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender), NonNegativeIntValueValidate);

        /// <summary> 
        /// ImageWidth 属性 
        /// </summary> 
        public int ImageWidth
        {
            // The value lives in the dependency property system, so a style, binding or animation
            // can supply it instead of a local value.
            get { return (int)GetValue(ImageWidthProperty); }
            // A negative value fails NonNegativeIntValueValidate, SetValue throws an
            // ArgumentException and the previous value stays in place.
            set { SetValue(ImageWidthProperty, value); }
        }

        /// <summary> 
        /// ImageHeight 
        /// </summary> 
        public static readonly DependencyProperty ImageHeightProperty = DependencyProperty.Register("ImageHeight", typeof(int), typeof(TabItemEx), new FrameworkPropertyMetadata(16, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender), NonNegativeIntValueValidate);

        /// <summary> 
        /// ImageHeight 属性 
        /// </summary> 
        public int ImageHeight
        {
            get { return (int)GetValue(ImageHeightProperty); }
            // This uses the same validation as ImageWidth, so 0 is accepted and -1 is rejected.
            set { SetValue(ImageHeightProperty, value); }
        }

        /// <summary> 
        /// IsPressed 
        /// </summary> 
        public static readonly DependencyProperty IsPressedProperty = DependencyProperty.Register("IsPressed", typeof(bool), typeof(TabItemEx), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary> 
        /// IsPressed 属性
        /// </summary> 
        public bool IsPressed
        {
            get { return (bool)GetValue(IsPressedProperty); }
            // Changing IsPressed only forces a re-render, so any visual difference has to come
            // from template triggers bound to it.
            set { SetValue(IsPressedProperty, value); }
        }

        /// <summary> 
        /// NormalImage 
        /// </summary> 
        public static readonly DependencyProperty NormalImageProperty = DependencyProperty.Register("NormalImage", typeof(ImageSource), typeof(TabItemEx), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary> 
        /// NormalImage 属性 
        /// </summary> 
        public ImageSource NormalImage
        {
            get { return (ImageSource)GetValue(NormalImageProperty); }
            // The default is null, so no image appears until one is assigned.
            set { SetValue(NormalImageProperty, value); }
        }

        /// <summary> 
        /// HoverImage 
        /// </summary> 
        public static readonly DependencyProperty HoverImageProperty = DependencyProperty.Register("HoverImage", typeof(ImageSource), typeof(TabItemEx), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary> 
        /// HoverImage 属性 
        /// </summary> 
        public ImageSource HoverImage
        {
            get { return (ImageSource)GetValue(HoverImageProperty); }
            set { SetValue(HoverImageProperty, value); }
        }

        /// <summary> 
        /// PressedImage
        /// </summary> 
        public static readonly DependencyProperty PressedImageProperty = DependencyProperty.Register("PressedImage", typeof(ImageSource), typeof(TabItemEx), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary> 
        /// PressedImage 属性 
        /// </summary> 
        public ImageSource PressedImage
        {
            get { return (ImageSource)GetValue(PressedImageProperty); }
            set { SetValue(PressedImageProperty, value); }
        }
        #endregion

        /// <summary>
        /// 静态构造函数
        /// </summary>
        static TabItemEx()
        {
            // WPF now looks in theme resources for a style keyed by typeof(TabItemEx) instead of
            // inheriting the TabItem style.
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(TabItemEx), new FrameworkPropertyMetadata(typeof(TabItemEx)));
        }

        #region  重写事件

        /// <summary>
        /// 鼠标左键按下时调用。
        /// </summary>
        /// <param name="e">MouseButtonEventArgs</param>
        protected override void OnMouseLeftButtonDown(System.Windows.Input.MouseButtonEventArgs e)
        {
            // TabItem's own handling of the press still runs, and it selects the tab. IsPressed is
            // not changed here.
            base.OnMouseLeftButtonDown(e);
        }

        /// <summary>
        /// ImageWidth  ImageHeight 值验证,不能小于0
        /// </summary>
        private static bool NonNegativeIntValueValidate(object value)
        {
            // This is the ValidateValueCallback for both size properties. The unboxing cast holds
            // because both are registered as int. The default 16 returns true, 0 returns true and
            // -1 returns false.
            return (int)value >= 0;
        }
        #endregion
    }
}
