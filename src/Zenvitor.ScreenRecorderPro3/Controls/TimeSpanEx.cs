using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Xceed.Wpf.Toolkit;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class TimeSpanEx : TextBox
    {
        private ButtonBase _decreaseButton;
        private ButtonBase _increaseButton;
        public static readonly DependencyProperty IsShowCreaseButtonProperty =
            DependencyProperty.Register("IsShowCreaseButton", typeof(bool), typeof(TimeSpanEx), new PropertyMetadata(true));

        public bool IsShowCreaseButton
        {
            get { return (bool)GetValue(IsShowCreaseButtonProperty); }
            set { SetValue(IsShowCreaseButtonProperty, value); }
        }

        /// <summary>
        ///     Gets or sets the decrease button
        /// </summary>
        private ButtonBase DecreaseButton
        {
            get { return _decreaseButton; }
            set
            {
                // Unhook from the previous button first, so reapplying a template does not leave
                // the old part raising spins.
                if (_decreaseButton != null)
                {
                    _decreaseButton.Click -= OnButtonClick;
                }

                _decreaseButton = value;
                // A missing part, or one that is not a ButtonBase, arrives as null and gets no
                // handler.
                if (_decreaseButton == null)
                {
                    return;
                }

                _decreaseButton.Click += OnButtonClick;
            }
        }

        /// <summary>
        ///     Handles spinner button click event
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">Event arguments</param>
        private void OnButtonClick(object sender, RoutedEventArgs e)
        {
            // Any sender other than the increase button counts as a decrease.
            OnSpin(new SpinEventArgs(sender == IncreaseButton ? SpinDirection.Increase : SpinDirection.Decrease));
        }

        /// <summary>
        ///     Raises the <see cref="Spin" /> event.
        /// </summary>
        /// <param name="spinEventArgs">The <see cref="SpinEventArgs" /> instance containing the event data.</param>
        private void OnSpin(SpinEventArgs spinEventArgs)
        {
            // Copying the delegate first keeps the null check and the call on the same handler
            // list, even if a subscriber detaches in between.
            EventHandler<SpinEventArgs> spin = Spin;

            if (spin != null)
            {
                spin(this, spinEventArgs);
            }
        }

        /// <summary>
        ///     Gets or sets the increase button
        /// </summary>
        private ButtonBase IncreaseButton
        {
            get { return _increaseButton; }
            set
            {
                if (_increaseButton != null)
                {
                    _increaseButton.Click -= OnButtonClick;
                }

                _increaseButton = value;
                if (_increaseButton == null)
                {
                    return;
                }

                _increaseButton.Click += OnButtonClick;
            }
        }

        /// <summary>
        ///     Occurs when the Spinner is spun.
        /// </summary>
        public event EventHandler<SpinEventArgs> Spin;

        #region	Methods

        /// <summary>
        ///     When overridden in a derived class, is invoked whenever application code or internal processes (such as a rebuilding
        ///     layout pass) call <see cref="M:System.Windows.Controls.Control.ApplyTemplate" />. In simplest terms, this means the
        ///     method is called just before a UI element displays in an application.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // Both parts are looked up again on every template application. The property setters
            // move the Click handler over to the new buttons.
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
        #endregion

        public void SetSelectionStart()
        {
            // This places the caret and selects no text. With 11 or more characters it goes four
            // before the end (length 11 gives 7). With 1 to 10 characters it goes before the last
            // one (length 5 gives 4). Empty text gives 0.
            int count = Text.Length;

            if (count >= 11)
            {
                SelectionStart = count - 4;
                return;
            }

            if (count >= 1)
            {
                SelectionStart = count - 1;
                return;
            }

            SelectionStart = 0;
        }
    }
}
