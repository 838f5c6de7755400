/*
 * Text box that takes spin buttons from its template and turns their clicks into events.
 * OnApplyTemplate looks up the increase and decrease button parts. Each click raises the Spin
 * event with a direction, then the bubbling CreaseButtonClick routed event. On Loaded the caret is
 * placed near the end of the text.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Xceed.Wpf.Toolkit;

namespace Zenvitor.LightEditorPro.Controls
{
    public class TimeSpanEx : TextBox
    {
        /// <summary>
        /// Defaults to true.
        /// </summary>
        public static readonly DependencyProperty IsShowCreaseButtonProperty =
            DependencyProperty.Register("IsShowCreaseButton", typeof (bool), typeof (TimeSpanEx),
                new PropertyMetadata(true));

        public bool IsShowCreaseButton
        {
            get { return (bool) GetValue(IsShowCreaseButtonProperty); }
            set { SetValue(IsShowCreaseButtonProperty, value); }
        }

        /// <summary>
        /// Consulted by SetSelectionStart only when the text is empty; defaults to Start.
        /// </summary>
        public static readonly DependencyProperty DefultSelectionPointProperty =
            DependencyProperty.Register("DefultSelectionPoint", typeof (SelectionPoint), typeof (TimeSpanEx),
                new PropertyMetadata(SelectionPoint.Start));

        public SelectionPoint DefultSelectionPoint
        {
            get { return (SelectionPoint) GetValue(DefultSelectionPointProperty); }
            set { SetValue(DefultSelectionPointProperty, value); }
        }
        private ButtonBase _decreaseButton;
        private ButtonBase DecreaseButton
        {
            get { return _decreaseButton; }
            // Moves the click handler from the old button to the new one, so a reapplied template
            // leaves no handler on a discarded button, and null simply clears the part.
            set
            {
                if (_decreaseButton != null)
                    _decreaseButton.Click -= OnButtonClick;

                _decreaseButton = value;

                if (_decreaseButton == null)
                    return;

                _decreaseButton.Click += OnButtonClick;
            }
        }

        /// <summary>
        /// Raised before CreaseButtonClick on each button click.
        /// </summary>
        public event EventHandler<SpinEventArgs> Spin;

        public static readonly RoutedEvent CreaseButtonClickEvent = EventManager.RegisterRoutedEvent("CreaseButtonClick",
       RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(TimeSpanEx));

        public event RoutedEventHandler CreaseButtonClick
        {
            add { AddHandler(CreaseButtonClickEvent, value); }
            remove { RemoveHandler(CreaseButtonClickEvent, value); }
        }

        private void OnButtonClick(object sender, RoutedEventArgs e)
        {
            // Any sender other than the increase button counts as a decrease.
            OnSpin(new SpinEventArgs(sender == IncreaseButton ? SpinDirection.Increase : SpinDirection.Decrease));
            RaiseEvent(new RoutedEventArgs(CreaseButtonClickEvent, this));
        }

        private void OnSpin(SpinEventArgs spinEventArgs)
        {
            // Copying to a local means a handler removed between the check and the call cannot
            // leave a null delegate to invoke.
            var handler = Spin;
            if (handler != null)
                handler(this, spinEventArgs);
        }

        private ButtonBase _increaseButton;

        private ButtonBase IncreaseButton
        {
            get { return _increaseButton; }
            set
            {
                if (_increaseButton != null)
                    _increaseButton.Click -= OnButtonClick;

                _increaseButton = value;

                if (_increaseButton == null)
                    return;

                _increaseButton.Click += OnButtonClick;
            }
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The as cast yields null when the template lacks the part, which the setters accept.
            IncreaseButton = GetTemplateChild("PART_IncreaseButton") as ButtonBase;
            DecreaseButton = GetTemplateChild("PART_DecreaseButton") as ButtonBase;
            Loaded += TimeSpanEx_Loaded;
            Unloaded += TimeSpanEx_Unloaded;
        }

        private void TimeSpanEx_Unloaded(object sender, RoutedEventArgs e)
        {
            
        }

        private void TimeSpanEx_Loaded(object sender, RoutedEventArgs e)
        {
            SetSelectionStart();
        }

        /// <summary>
        /// With 11 or more characters the caret goes 4 from the end, so "00:00:00.000" (12
        /// characters) gives position 8, just before the dot. With 1 to 10 characters it goes
        /// before the last character. With empty text both remaining branches give 0.
        /// </summary>
        public void SetSelectionStart()
        {
            if (Text.Length >= 11)
            {
                SelectionStart = Text.Length - 4;
            }
            else if (Text.Length >= 1)
            {
                SelectionStart = Text.Length - 1;
            }
            else
            {
                if (DefultSelectionPoint == SelectionPoint.Start)
                {
                    SelectionStart = 0;
                }
                else
                {
                    SelectionStart = Text.Length;
                }
            }
        }
    }
}
