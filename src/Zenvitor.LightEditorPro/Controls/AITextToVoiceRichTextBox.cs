/*
 * Counts how often a marker string (InvalidText, default "***") occurs in the box's text, exposes
 * that count as InvalidCount, and lets callers step the selection from one occurrence to the next.
 * Each text change copies the text and marker on the UI thread, counts them on a thread-pool task,
 * and dispatches the result back to the UI thread, which also scrolls the template's
 * PART_ContentHost to the end. WatermarkText, RichTextBoxCornerRadius and CustomControl are only
 * stored for the control's style to bind; this class never reads them.
 */
using System;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Controls
{
    public class AITextToVoiceRichTextBox : TextBox
    {
        public static readonly DependencyProperty InvalidCountProperty;

        public static readonly DependencyProperty InvalidTextProperty;

        public static readonly DependencyProperty WatermarkTextProperty;

        public static readonly DependencyProperty CustomControlProperty;
        public static readonly DependencyProperty RichTextBoxCornerRadiusProperty;

        static AITextToVoiceRichTextBox()
        {
            InvalidCountProperty = DependencyProperty.Register("InvalidCount", typeof(int), typeof(AITextToVoiceRichTextBox), new PropertyMetadata(0));

            InvalidTextProperty = DependencyProperty.Register("InvalidText", typeof(string), typeof(AITextToVoiceRichTextBox), new PropertyMetadata("***"));

            WatermarkTextProperty = DependencyProperty.Register("WatermarkText", typeof(string), typeof(AITextToVoiceRichTextBox), new PropertyMetadata(""));

            CustomControlProperty = DependencyProperty.Register("CustomControl", typeof(object), typeof(AITextToVoiceRichTextBox), new PropertyMetadata(null));

            RichTextBoxCornerRadiusProperty = DependencyProperty.Register("RichTextBoxCornerRadius", typeof(double), typeof(AITextToVoiceRichTextBox), new PropertyMetadata(0.0));

            // Overriding the default style key makes WPF apply the style keyed by this type
            // instead of the plain TextBox style, so PART_ContentHost must come from that
            // template.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(AITextToVoiceRichTextBox), new FrameworkPropertyMetadata(typeof(AITextToVoiceRichTextBox)));
        }

        private ScrollViewer scrollViewer;
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // The as-cast leaves scrollViewer null if the template has no ScrollViewer named
            // PART_ContentHost; the null-conditional call in OnTextChanged then just skips
            // scrolling.
            scrollViewer = GetTemplateChild("PART_ContentHost") as ScrollViewer;
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);

            // Text and InvalidText are dependency properties that may only be read on the UI
            // thread, so they are copied into locals before the work moves to the thread pool.
            var text = Text;
            var invalidText = InvalidText;
            Task.Run(() =>
            {
                // textBuilder is one field shared by every task; each run clears it and refills it
                // with its own captured text.
                textBuilder.Clear();
                textBuilder.Append(text);
                var buf = CountOccurrences(textBuilder.ToString(), invalidText);

                try
                {
                    // InvalidCount and the scroll must be set on the UI thread, so they go through
                    // Dispatcher.Invoke; any exception from that call is caught and dropped,
                    // leaving the previous count in place.
                    Dispatcher.Invoke(() =>
                    {
                        InvalidCount = buf;
                        scrollViewer?.ScrollToEnd();
                    });
                }
                catch (Exception)
                {
                }
            });
        }

        /// <summary>
        /// Counts non-overlapping matches using string.IndexOf's default culture-sensitive
        /// comparison, returning 0 when either string is null or empty. With the marker "***",
        /// "******" gives 2 and "****" gives 1, because after the match at 0 the search resumes at
        /// index 3.
        /// </summary>
        private int CountOccurrences(string text, string searchText)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(searchText))
            {
                return 0;
            }

            int count = 0;
            int startIndex = 0;

            while ((startIndex = text.IndexOf(searchText, startIndex)) != -1)
            {
                count++;
                startIndex += searchText.Length;
            }

            return count;
        }

        /// <summary>
        /// Selects the next marker occurrence, wrapping around to the first. If the selection
        /// already equals InvalidText the search starts just past it, otherwise at 0; a failed
        /// search is retried from 0, so a single occurrence is reselected on every call and no
        /// occurrence leaves the selection unchanged.
        /// </summary>
        public void FindNextInvalidText()
        {
            int startIndex = 0;

            if (this.SelectedText == InvalidText)
            {
                startIndex = this.SelectionStart + InvalidText.Length;
            }
            int index = Text.IndexOf(InvalidText, startIndex);
            if (index == -1)
            {
                index = Text.IndexOf(InvalidText, 0);
            }
            if (index != -1)
            {
                this.Focus();
                this.Select(index, InvalidText.Length);
            }
        }

        public double RichTextBoxCornerRadius
        {
            get
            {
                return (double)GetValue(RichTextBoxCornerRadiusProperty);
            }
            set
            {
                SetValue(RichTextBoxCornerRadiusProperty, value);
            }
        }

        public object CustomControl
        {
            get
            {
                return GetValue(CustomControlProperty);
            }
            set
            {
                SetValue(CustomControlProperty, value);
            }
        }

        public string WatermarkText
        {
            get
            {
                return (string)GetValue(WatermarkTextProperty);
            }
            set
            {
                SetValue(WatermarkTextProperty, value);
            }
        }

        public string InvalidText
        {
            get
            {
                return (string)GetValue(InvalidTextProperty);
            }
            set
            {
                SetValue(InvalidTextProperty, value);
            }
        }

        public int InvalidCount
        {
            get
            {
                return (int)GetValue(InvalidCountProperty);
            }
            private set
            {
                SetValue(InvalidCountProperty, value);
            }
        }

        private StringBuilder textBuilder = new StringBuilder();
    }
}
