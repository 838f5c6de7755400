/*
 * Attached properties for WPF elements. Setting RefreshWhenChanged to a new value makes a
 * UIElement redraw, and InvertOpacityMask converts a brush and binds the result to the element's
 * OpacityMask. Both act only through their change callbacks, so setting the value it already holds
 * does nothing.
 */
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.DependencyProperties
{
    /// <summary>
    /// UIElementExt
    /// </summary>
    internal static class UIElementExt
    {
        /// <summary>
        /// RefreshWhenChangedProperty
        /// </summary>
        public static readonly DependencyProperty RefreshWhenChangedProperty = DependencyProperty.RegisterAttached("RefreshWhenChanged", typeof(object), typeof(UIElementExt), new PropertyMetadata(null, OnRefreshWhenChanged));

        public static void SetRefreshWhenChanged(DependencyObject element, object value)
        {
            element.SetValue(RefreshWhenChangedProperty, value);
        }

        [AttachedPropertyBrowsableForType(typeof(UIElement))]
        public static object GetRefreshWhenChanged(DependencyObject element)
        {
            return element.GetValue(RefreshWhenChangedProperty);
        }

        /// <summary>
        /// InvalidateVisual schedules a new render pass, so binding this property to any changing
        /// value redraws the element. Targets that are not UIElements are ignored.
        /// </summary>
        private static void OnRefreshWhenChanged(DependencyObject element, DependencyPropertyChangedEventArgs args)
        {
            (element as UIElement)?.InvalidateVisual();
        }

        /// <summary>
        /// InvertOpacityMaskProperty
        /// </summary>
        private static readonly DependencyProperty InvertOpacityMaskProperty = DependencyProperty.RegisterAttached("InvertOpacityMask", typeof(Brush), typeof(UIElementExt), new PropertyMetadata(null, OnInvertOpacityMaskChanged));

        private static void SetInvertOpacityMask(DependencyObject element, Brush value)
        {
            element.SetValue(InvertOpacityMaskProperty, value);
        }

        [AttachedPropertyBrowsableForType(typeof(UIElement))]
        private static Brush GetInvertOpacityMask(DependencyObject element)
        {
            return (Brush)element.GetValue(InvertOpacityMaskProperty);
        }
        
        private static void OnInvertOpacityMaskChanged(DependencyObject element, DependencyPropertyChangedEventArgs args)
        {
            // A SolidColorBrush gets alpha 255 minus its own with RGB kept, so alpha 64 becomes
            // 191. An ImageBrush is replaced by a new ImageBrush over the same image. Any other
            // brush is used as it is.
            var opacityMask = args.NewValue as Brush;
            Brush invertOpacityMask = opacityMask;
            if (opacityMask is SolidColorBrush solidColorBrush)
            {
                var color = solidColorBrush.Color;
                var invertColor = Color.FromArgb((byte)(255 - color.A), color.R, color.G, color.B);
                invertOpacityMask = new SolidColorBrush(invertColor);
            }
            if (opacityMask is ImageBrush imageBrush)
            {
                var image = imageBrush.ImageSource;
                var mask = image;
                invertOpacityMask = new ImageBrush(mask);
            }
            // Any earlier OpacityMask binding is cleared first, so a null value leaves no
            // binding-supplied mask. A non-null brush is applied through a Binding whose Source is
            // that brush.
            BindingOperations.ClearBinding(element, UIElement.OpacityMaskProperty);
            if (invertOpacityMask != null)
            {
                BindingOperations.SetBinding(element, UIElement.OpacityMaskProperty, new Binding()
                {
                    Source = invertOpacityMask
                });
            }
        }
    }
}
