/*
 * Holds the width and height typed into the custom region size dialog. Each value is rounded down
 * to an even number and clamped to the limits in UIRecOptions. The two visibility properties
 * follow UIRecOptions.LockSizeRatio, and this class subscribes to the singleton's PropertyChanged
 * to keep them current until Clear detaches it.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using System.ComponentModel;
using System.Windows;


namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class CustomRegionSizeDialogViewModel : DialogViewModel
    {
        #region Models
        public UIRecOptions UIRecOptions => UIRecOptions.Instance;

        /// <summary>
        /// This and UnLockSizeRatioVisibility are always opposite, so exactly one of the two
        /// elements bound to them is shown.
        /// </summary>
        public Visibility LockSizeRatioVisibility
        {
            get
            {
                if (UIRecOptions.LockSizeRatio)
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        public Visibility UnLockSizeRatioVisibility
        {
            get
            {
                if (UIRecOptions.LockSizeRatio)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }
        #endregion

        #region ViewModels

        /// <summary>
        /// Stays 0 unless the two-argument constructor or a binding sets it.
        /// </summary>
        private int regionWidth;
        public int RegionWidth
        {
            get { return regionWidth; }
            set
            {
                // Clamping happens before Set, so the stored value can differ from what was typed.
                value = CheckWidthHeightValue(value, UIRecOptions.MaxRegionWidth, UIRecOptions.MinRegionWidth);
                Set(ref regionWidth, value);
            }
        }

        private int regionHeight;
        public int RegionHeight
        {
            get { return regionHeight; }
            set
            {
                value = CheckWidthHeightValue(value, UIRecOptions.MaxRegionHeight, UIRecOptions.MinRegionHeight);
                Set(ref regionHeight, value);
            }
        }
        #endregion

        #region 构造函数
        public CustomRegionSizeDialogViewModel()
        {
            UIRecOptions.PropertyChanged += OnUIRecOptionsChanged;
        }

        /// <summary>
        /// Chains to this() first, so the event subscription exists before the sizes are set
        /// through the clamping setters.
        /// </summary>
        public CustomRegionSizeDialogViewModel(int width, int height) : this()
        {
            RegionWidth = width;
            RegionHeight = height;
        }

        #endregion

        #region 事件响应
        public override void Clear()
        {
            base.Clear();

            // The singleton outlives the dialog, so without this it would keep referencing the
            // view model.
            UIRecOptions.PropertyChanged -= OnUIRecOptionsChanged;
        }

        private int CheckWidthHeightValue(int value, int maxValue, int minValue)
        {
            // Integer division truncates toward zero: 1081 becomes 1080 and -3 becomes -2. Limits
            // are returned as given, so with a max of 1921 an input of 2000 returns the odd 1921.
            value = (value / 2) * 2;
            if (value > maxValue)
            {
                return maxValue;
            }
            else if (value < minValue)
            {
                return minValue;
            }
            else
            {
                return value;
            }
        }

        private void OnUIRecOptionsChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "LockSizeRatio")
            {
                // Both properties are computed, so they must be re-announced by name when the lock
                // flag changes.
                RaisePropertyChanged("LockSizeRatioVisibility");
                RaisePropertyChanged("UnLockSizeRatioVisibility");
            }
        }
        #endregion
    }
}
