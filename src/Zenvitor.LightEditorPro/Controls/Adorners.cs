/*
 * Shows a FrameworkElement set through the AdornerContent attached property as an adorner over the
 * element it is attached to. Setting the property hooks Loaded and Unloaded. On Loaded the content
 * is wrapped in a new UIElementAdorner and added to the element's adorner layer, and on Unloaded
 * every UIElementAdorner for the element is removed from that layer. Because each Loaded makes a
 * new adorner around the same content, the adorner constructor takes the content over from any
 * earlier adorner still holding it.
 */
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Controls
{
    public class UIElementAdorner : Adorner
    {
        private UIElement _child;

        public UIElementAdorner(UIElement adornedElement, UIElement child)
            : base(adornedElement)
        {
            _child = child;
            // A child left on an earlier adorner must be released before this one can take it.
            var previous = VisualTreeHelper.GetParent(_child) as UIElementAdorner;
            previous?.RemoveVisualChild(previous._child);
            AddVisualChild(_child);
        }

        /// <summary>
        /// Exactly one child: the content passed to the constructor.
        /// </summary>
        protected override int VisualChildrenCount => 1;

        protected override Visual GetVisualChild(int index)
        {
            if (index != 0)
                throw new System.ArgumentOutOfRangeException("index");
            return _child;
        }

        /// <summary>
        /// The adorner's size is the child's desired size, measured against the same constraint.
        /// </summary>
        protected override Size MeasureOverride(Size constraint)
        {
            _child.Measure(constraint);
            return _child.DesiredSize;
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            // The child fills the whole area given to the adorner, placed at its origin.
            _child.Arrange(new Rect(finalSize));
            return finalSize;
        }
    }

    public static class AdornerService
    {
        public static readonly DependencyProperty AdornerContentProperty =
            DependencyProperty.RegisterAttached("AdornerContent", typeof(FrameworkElement), typeof(AdornerService),
                new FrameworkPropertyMetadata(null, OnAdornerContentChanged));

        public static void SetAdornerContent(FrameworkElement element, FrameworkElement value)
        {
            element.SetValue(AdornerContentProperty, value);
        }

        public static FrameworkElement GetAdornerContent(FrameworkElement element)
        {
            return (FrameworkElement)element.GetValue(AdornerContentProperty);
        }

        private static void OnAdornerContentChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var element = d as FrameworkElement;
            if (element != null)
            {
                // Removing both handlers first keeps a repeated property change from subscribing
                // them twice; they are added back only when the new value is not null.
                element.Loaded -= ElementOnLoaded;
                element.Unloaded -= ElementOnUnloaded;

                if (e.NewValue != null)
                {
                    element.Loaded += ElementOnLoaded;
                    element.Unloaded += ElementOnUnloaded;
                }
            }
        }

        private static void ElementOnLoaded(object sender, RoutedEventArgs e)
        {
            var element = sender as FrameworkElement;
            if (element != null)
            {
                var layer = AdornerLayer.GetAdornerLayer(element);

                var adorner = new UIElementAdorner(element, GetAdornerContent(element));
                // GetAdornerLayer returns null when no adorner layer sits above the element, and
                // in that case nothing is shown.
                layer?.Add(adorner);
            }
        }

        private static void ElementOnUnloaded(object sender, RoutedEventArgs e)
        {
            var element = sender as FrameworkElement;
            if (element != null)
            {
                var layer = AdornerLayer.GetAdornerLayer(element);

                var adorners = layer?.GetAdorners(element);
                adorners?.OfType<UIElementAdorner>().ToList().ForEach(layer.Remove);
            }
        }
    }
}
