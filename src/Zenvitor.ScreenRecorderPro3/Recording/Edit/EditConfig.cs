/*
 * Holds the drawing settings for the edit tools as static properties and tells subscribers when
 * any of them changes. Each setter goes through SetValue, which stores the value and raises
 * ConfigChanged on one private instance only when the new value differs from the old. Handlers
 * join and leave only through the static register and unregister methods, so listeners are shared
 * by the whole program.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Recording.Edit
{
    public class EditConfig
    {
        /// <summary>
        /// The single instance exists only to own the ConfigChanged event for the static
        /// properties.
        /// </summary>
        private static EditConfig instance = new EditConfig();

        private static Color lineColor = Colors.Red;
        public static Color LineColor
        {
            get { return lineColor; }
            set { SetValue(ref lineColor, value, "LineColor"); }
        }

        private static Color highlightColor = Colors.Yellow;
        public static Color HighlightColor
        {
            get { return highlightColor; }
            set { SetValue(ref highlightColor, value, "HighlightColor"); }
        }

        private static int lineWidth = 8;
        public static int LineWidth
        {
            get { return lineWidth; }
            set { SetValue(ref lineWidth, value, "LineWidth"); }
        }

        private static bool fill = false;
        public static bool Fill
        {
            get { return fill; }
            set { SetValue(ref fill, value, "Fill"); }
        }

        private static int fontSize = 28;
        public static int FontSize
        {
            get { return fontSize; }
            set { SetValue(ref fontSize, value, "FontSize"); }
        }
        private static int indexTextSize = 20;
        public static int IndexTextSize
        {
            get { return indexTextSize; }
            set { SetValue(ref indexTextSize, value, "IndexTextSize"); }
        }

        /// <summary>
        /// Starting with a no-op handler means the event is never null; outside code cannot reach
        /// the instance to remove it, so SetValue can invoke it with no check.
        /// </summary>
        public event EditConfigEventHandler ConfigChanged = (EditConfigEventArgs a) =>
        {
        };

        public delegate void EditConfigEventHandler(EditConfigEventArgs e);

        /// <summary>
        /// A null handler is ignored rather than added.
        /// </summary>
        public static void RegisterPropertyChangedHanler(EditConfigEventHandler handler)
        {
            if (handler != null)
            {
                instance.ConfigChanged += handler;
            }
        }

        public static void UnregisterPropertyChangedHanler(EditConfigEventHandler handler)
        {
            if (handler != null)
            {
                instance.ConfigChanged -= handler;
            }
        }

        /// <summary>
        /// Example: with LineWidth at 8, setting 8 does nothing, while setting 10 stores 10 and
        /// raises ConfigChanged with Name "LineWidth" and Value 10 boxed as object.
        /// </summary>
        private static void SetValue<T>(ref T field, T value, string propertyName)
        {
            if (!EqualityComparer<T>.Default.Equals(field, value))
            {
                field = value;
                // Handlers run synchronously inside the property setter, after the field already
                // holds the new value.
                instance.ConfigChanged(new EditConfigEventArgs(propertyName, value));
            }
        }
    }

    public class EditConfigEventArgs : EventArgs
    {
        public string Name { get; private set; }
        public object Value { get; private set; }

        public EditConfigEventArgs(string name, object value)
        {
            Name = name;
            Value = value;
        }
    }
}
