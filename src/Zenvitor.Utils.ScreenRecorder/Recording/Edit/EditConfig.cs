/*
 * Shared annotation settings for line color, highlight color, line width and font size, held as
 * static properties backed by static fields. Each setter stores a value only when it differs, then
 * raises ConfigChanged on a single private instance with the setting's name and new value.
 * Handlers attach and detach through the two static methods.
 */
using System.Drawing;
using System;

namespace Zenvitor.Utils.ScreenRecorder.Recording.Edit
{
    public class EditConfig
    {
        public delegate void EditConfigEventHandler(EditConfigEventArgs e);

        /// <summary>
        /// Starting with an empty delegate means Invoke never meets a null event, even when no
        /// handlers are registered.
        /// </summary>
        public event EditConfigEventHandler ConfigChanged = delegate { };

        public static Color LineColor
        {
            get
            {
                return lineColor;
            }
            set
            {
                if (lineColor != value)
                {
                    lineColor = value;
                    // Setting the same color again raises nothing.
                    instance.ConfigChanged.Invoke(new EditConfigEventArgs("LineColor", lineColor));
                }
            }
        }

        public static Color HighlightColor
        {
            get
            {
                return highlightColor;
            }
            set
            {
                if (highlightColor != value)
                {
                    highlightColor = value;
                    instance.ConfigChanged.Invoke(new EditConfigEventArgs("HighlightColor", highlightColor));
                }
            }
        }

        public static int LineWidth
        {
            get
            {
                return lineWidth;
            }
            set
            {
                if (lineWidth != value)
                {
                    lineWidth = value;
                    instance.ConfigChanged.Invoke(new EditConfigEventArgs("LineWidth", lineWidth));
                }
            }
        }

        public static int FontSize
        {
            get
            {
                return fontSize;
            }
            set
            {
                if (fontSize != value)
                {
                    fontSize = value;
                    instance.ConfigChanged.Invoke(new EditConfigEventArgs("FontSize", fontSize));
                }
            }
        }

        /// <summary>
        /// Static initializers run in textual order, so this instance exists before the setting
        /// fields are set; those initializers assign the backing fields directly and raise no
        /// events.
        /// </summary>
        private static EditConfig instance = new EditConfig();

        private static Color lineColor = Color.Red;
        private static Color highlightColor = Color.Yellow;
        private static int lineWidth = 2;
        /// <summary>
        /// Font size starts at 16 passed through DpiProcessor.GetScaledValue along the X axis.
        /// </summary>
        private static int fontSize = DpiProcessor.GetScaledValue(16, ScaleXY.X);

        /// <summary>
        /// A null handler is ignored; registering the same handler twice makes it run twice per
        /// change.
        /// </summary>
        public static void RegisterPropertyChangedHanler(EditConfigEventHandler handler)
        {
            if (handler != null)
                instance.ConfigChanged += handler;
        }

        public static void UnregisterPropertyChangedHanler(EditConfigEventHandler handler)
        {
            if (handler != null)
                instance.ConfigChanged -= handler;
        }
    }

    /// <summary>
    /// Name holds the property name as a string, where LineColor and LineWidth match the field
    /// names the edit elements use, and Value holds the new value boxed as object.
    /// </summary>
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
