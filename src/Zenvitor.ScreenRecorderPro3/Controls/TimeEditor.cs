/*
 * Keeps a minutes-and-seconds pair and a TimeSpan in step through three dependency properties.
 * Changing Minute or Second rebuilds TimeSpan from them. Changing TimeSpan splits it back into its
 * Minutes and Seconds components. A shared isUpdating flag stops each sync from echoing back
 * through the other property's change callback.
 */
using System.Windows.Controls;
using System.Windows;
using System;
using System.Windows.Threading;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary>
    /// 自定义时间调整轴
    /// </summary>
    internal class TimeEditor : System.Windows.Controls.Control
    {
        /// <summary>
        /// This is true while one side is writing the other, and both change callbacks check it so
        /// a sync does not recurse.
        /// </summary>
        private bool isUpdating;

        /// <summary>
        /// 注册依赖属性
        /// </summary>
        static TimeEditor()
        {
            SecondProperty = DependencyProperty.Register
                ("Second", typeof(int), typeof(TimeEditor),
                new PropertyMetadata(0, new PropertyChangedCallback(OnTimeChanged)));
            MinuteProperty = DependencyProperty.Register
                ("Minute", typeof(int), typeof(TimeEditor),
                new PropertyMetadata(0, new PropertyChangedCallback(OnTimeChanged)));

            // The default TimeSpan.Zero matches the default 0 minutes and 0 seconds, so a new
            // editor starts consistent.
            TimeSpanProperty = DependencyProperty.Register
                ("TimeSpan", typeof(TimeSpan), typeof(TimeEditor),
                new PropertyMetadata(TimeSpan.Zero, new PropertyChangedCallback(OnTimeSpanChanged)));

            DefaultStyleKeyProperty.OverrideMetadata(typeof(TimeEditor), new FrameworkPropertyMetadata(typeof(TimeEditor)));
        }
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
        }

        #region 属性

        public int Minute
        {
            get { return (int)GetValue(MinuteProperty); }
            set { SetValue(MinuteProperty, value); }
        }

        public int Second
        {
            get { return (int)GetValue(SecondProperty); }
            set { SetValue(SecondProperty, value); }
        }
        /// <summary>
        /// 改变绑定值
        /// </summary>
        private static void OnTimeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The callbacks are static, so the instance is recovered from d, and anything that is
            // not a TimeEditor is ignored.
            TimeEditor editor = d as TimeEditor;
            if (editor != null)
            {
                editor.TimeChanged();
            }
        }
        private void TimeChanged()
        {
            if (!isUpdating)
            {
                isUpdating = true;
                // With Minute 2 and Second 75 this gives 2:00 + 1:15 = 3:15. Because the flag is
                // set, OnTimeSpanChanged leaves Minute at 2 and Second at 75 instead of
                // normalising them.
                TimeSpan = TimeSpan.FromSeconds(Second) + TimeSpan.FromMinutes(Minute);
                isUpdating = false;
            }
        }

        public TimeSpan TimeSpan
        {
            get { return (TimeSpan)GetValue(TimeSpanProperty); }
            set { SetValue(TimeSpanProperty, value); }
        }
        /// <summary>
        /// 调整时间轴
        /// </summary>
        private static void OnTimeSpanChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            TimeEditor editor = d as TimeEditor;

            if (editor != null && !editor.isUpdating)
            {
                editor.isUpdating = true;
                // Seconds and Minutes are components from 0 to 59, not totals. A TimeSpan of 90
                // seconds gives Second 30 and Minute 1, and 1:02:03 gives Minute 2 while the hour
                // is dropped. Each assignment raises OnTimeChanged, which does nothing while the
                // flag is set.
                editor.Second = editor.TimeSpan.Seconds;
                editor.Minute = editor.TimeSpan.Minutes;
                editor.isUpdating = false;
            }
        }

        #endregion

        #region method

        private bool BeforeTextChanged(string newValue)
        {
            return false;
        }
        #endregion

        #region DependencyProperty
        public static readonly DependencyProperty SecondProperty;
        public static readonly DependencyProperty MinuteProperty;
        public static readonly DependencyProperty TimeSpanProperty;
        #endregion

    }
}
