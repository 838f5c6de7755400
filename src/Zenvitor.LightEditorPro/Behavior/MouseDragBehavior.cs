/*
 * Lets a window be dragged by pressing the left mouse button on it, and hosts one arbitrary Visual
 * inside a FrameworkElement so it can sit in the element tree. The behavior hooks
 * MouseLeftButtonDown when attached and unhooks it when detached. The wrapper registers its single
 * child as a visual child and reports it through the count and index overrides.
 */
using System;
using System.Windows;
using System.Windows.Interactivity;
using System.Windows.Markup;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Behavior
{
    public class MouseDragBehavior : System.Windows.Interactivity.Behavior<Window>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.MouseLeftButtonDown += AssociatedObject_MouseLeftButtonDown;
        }

        private void AssociatedObject_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Window.DragMove throws unless the left button is down, so the button state is
            // checked again before calling it.
            if (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
                AssociatedObject.DragMove();
        }

        protected override void OnDetaching()
        {
            AssociatedObject.MouseLeftButtonDown -= AssociatedObject_MouseLeftButtonDown;
            base.OnDetaching();
        }
    }
}

namespace Zenvitor.LightEditorPro.Components
{
    [ContentProperty("Child")]
    public class VisualWrapper<T> : FrameworkElement where T : Visual
    {
        private T child;
        public T Child
        {
            get { return child; }
            // The old child is released before the new one is added, so the wrapper never holds
            // more than one visual child; assigning null leaves it empty.
            set
            {
                if (child != null)
                    RemoveVisualChild(child);
                child = value;
                if (child != null)
                    AddVisualChild(child);
            }
        }
        protected override Visual GetVisualChild(int index)
        {
            if (child != null && index == 0)
            {
                return child;
            }
            // Not the most ideal exception, but has to work this way to emulate
            // the FrameworkElement's exception.
            else
            {
                throw new ArgumentOutOfRangeException("index");
            }
        }
        protected override int VisualChildrenCount
        {
            // Must agree with GetVisualChild: index 0 is valid only when a child is set.
            get { return child == null ? 0 : 1; }
        }
    }
    class VisualWrapper : VisualWrapper<Visual>
    {
    }
}
