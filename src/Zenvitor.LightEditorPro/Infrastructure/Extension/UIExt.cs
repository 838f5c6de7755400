using System;
using System.Threading;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;

namespace Zenvitor.LightEditorPro.Infrastructure.Extension
{
    /// <summary>Small helpers of the editor's UI code.</summary>
    public static class UIExt
    {
        /// <summary>The primary screen's size in device-independent units, once EnsureParameters has run.</summary>
        public static Point? ScreenSize { get; private set; }

        public static void EnsureParameters()
        {
            ScreenSize = new Point(SystemParameters.PrimaryScreenWidth, SystemParameters.PrimaryScreenHeight);
        }

        /// <summary>Runs func on the object's thread (at once when already on it, or when it has none, as a frozen image).</summary>
        public static T SafeInvoke<T>(this DispatcherObject obj, Func<T> func, CancellationToken token = default, DispatcherPriority priority = DispatcherPriority.Send)
        {
            var dispatcher = obj?.Dispatcher;
            if (dispatcher == null || dispatcher.CheckAccess()) return func();
            return dispatcher.Invoke(func, priority, token);
        }

        public static void SafeInvoke(this DispatcherObject obj, Action action, CancellationToken token = default, DispatcherPriority priority = DispatcherPriority.Send)
        {
            var dispatcher = obj?.Dispatcher;
            if (dispatcher == null || dispatcher.CheckAccess()) action();
            else dispatcher.Invoke(action, priority, token);
        }

        /// <summary>Freezes the bitmap where it can be, so other threads may read it.</summary>
        public static T TryFreeze<T>(this T freezable) where T : Freezable
        {
            if (freezable != null && freezable.CanFreeze && !freezable.IsFrozen) freezable.Freeze();
            return freezable;
        }

        /// <summary>The value passed through func (for ?. chains).</summary>
        public static R Let<T, R>(this T value, Func<T, R> func)
        {
            return func(value);
        }

        public static void Let<T>(this T value, Action<T> action)
        {
            action(value);
        }

        /// <summary>The nearest visual ancestor of type T, or null.</summary>
        public static T FindVisualAncestorByType<T>(this DependencyObject element) where T : DependencyObject
        {
            for (var parent = element == null ? null : VisualTreeHelper.GetParent(element); parent != null; parent = VisualTreeHelper.GetParent(parent))
            {
                if (parent is T found) return found;
            }
            return null;
        }
    }
}
