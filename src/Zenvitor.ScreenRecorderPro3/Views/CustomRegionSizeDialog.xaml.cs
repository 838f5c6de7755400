/*
 * Lets the user set a recording region's width and height, by typing or by mouse wheel, and stores
 * accepted values on the view model taken from DataContext on load. Typed text is committed when a
 * box loses focus, while wheel steps of 2 go through WidthChange and HeightChange. When
 * LockSizeRatio is set, changing one side recomputes the other from the ratio of UIRecOptions'
 * RegionWidth and RegionHeight, clamped to that side's limits. After each commit the boxes are
 * rewritten from the view model, so rejected input reverts. vm stays null until Loaded runs, and
 * the lost-focus handlers return early while it is null.
 */
using System.Windows;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// CustomRegionSizeDialog.xaml
    /// </summary>
    public partial class CustomRegionSizeDialog : Window
    {
        /// <summary>
        /// Set in OnLoaded; null when DataContext is not a CustomRegionSizeDialogViewModel.
        /// </summary>
        private CustomRegionSizeDialogViewModel vm;
        public CustomRegionSizeDialog()
        {
            InitializeComponent();
            // DataContext is read at load time rather than here, so a DataContext assigned after
            // construction is still picked up.
            Loaded += OnLoaded;
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            // Tab swaps focus between the two boxes and selects the new box's text; e.Handled is
            // not set, so the base call still sees the key.
            if (e.Key == Key.Tab)
            {
                if (txtWidth.IsFocused)
                {
                    txtHeight.Focus();
                    txtHeight.SelectAll();
                }
                else if (txtHeight.IsFocused)
                {
                    txtWidth.Focus();
                    txtWidth.SelectAll();
                }
            }
            base.OnKeyDown(e);
        }

        protected override void OnMouseWheel(MouseWheelEventArgs e)
        {
            base.OnMouseWheel(e);
            // Only the focused box reacts, and each wheel event steps by 2 whatever the size of
            // Delta; a Delta of 0 changes nothing.
            if (txtWidth.IsFocused)
            {
                if (e.Delta > 0)
                {
                    WidthChange(2);
                }
                else if(e.Delta<0)
                {
                    WidthChange(-2);
                }
            }
            else if(txtHeight.IsFocused)
            {
                if(e.Delta>0)
                {
                    HeightChange(2);
                }
                else if(e.Delta<0)
                {
                    HeightChange(-2);
                }
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove needs the left button held, so the window is dragged only while it is
            // pressed.
            if (e.ButtonState == MouseButtonState.Pressed)
            {
                DragMove();
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // If the cast yields null the boxes keep their XAML text, but the width box is still
            // focused and selected.
            vm = DataContext as CustomRegionSizeDialogViewModel;
            if (vm != null)
            {
                txtWidth.Text = vm.RegionWidth.ToString();
                txtHeight.Text = vm.RegionHeight.ToString();
            }
            txtWidth.Focus();
            txtWidth.SelectAll();
        }

        private void txtWidth_LostFocus(object sender, RoutedEventArgs e)
        {
            if (vm == null) return;
            int newWidth;
            // Text that is not an integer or lies outside the min/max range leaves the view model
            // untouched, and the box reverts to its current width below.
            if (int.TryParse(txtWidth.Text, out newWidth) && newWidth >= vm.UIRecOptions.MinRegionWidth && newWidth <= vm.UIRecOptions.MaxRegionWidth)
            {
                if (!vm.UIRecOptions.LockSizeRatio)
                {
                    vm.RegionWidth = newWidth;
                }
                else
                {
                    // The ratio comes from UIRecOptions' size: with 1280x720 it is 0.5625, so
                    // typing 1000 gives (int)562.5 = 562, and the cast truncates toward zero.
                    double ratio = vm.UIRecOptions.RegionHeight / (double)vm.UIRecOptions.RegionWidth;
                    int newHeight = (int)(newWidth * ratio);
                    // Only the derived height is clamped; when the clamp hits, the stored size no
                    // longer keeps the ratio.
                    if (newHeight > vm.UIRecOptions.MaxRegionHeight)
                    {
                        newHeight = vm.UIRecOptions.MaxRegionHeight;
                    }
                    else if (newHeight < vm.UIRecOptions.MinRegionHeight)
                    {
                        newHeight = vm.UIRecOptions.MinRegionHeight;
                    }

                    vm.RegionWidth = newWidth;
                    vm.RegionHeight = newHeight;
                }
            }
            // Both boxes are refreshed because a locked ratio may have changed the other side; the
            // caret is moved to the end of the width text.
            txtWidth.Text = vm.RegionWidth.ToString();
            txtWidth.SelectionStart = txtWidth.Text.Length;
            txtHeight.Text = vm.RegionHeight.ToString();
        }

        private void txtHeight_LostFocus(object sender, RoutedEventArgs e)
        {
            if (vm == null) return;
            int newHeight;
            if (int.TryParse(txtHeight.Text, out newHeight) && newHeight >= vm.UIRecOptions.MinRegionHeight && newHeight <= vm.UIRecOptions.MaxRegionHeight)
            {
                if (!vm.UIRecOptions.LockSizeRatio)
                {
                    vm.RegionHeight = newHeight;
                }
                else
                {
                    // Mirror of the width case: with 1280x720 a typed height of 360 gives a width
                    // of 640.
                    double ratio = vm.UIRecOptions.RegionWidth / (double)vm.UIRecOptions.RegionHeight;
                    int newWidth = (int)(newHeight * ratio);
                    if (newWidth > vm.UIRecOptions.MaxRegionWidth)
                    {
                        newWidth = vm.UIRecOptions.MaxRegionWidth;
                    }
                    else if (newWidth < vm.UIRecOptions.MinRegionWidth)
                    {
                        newWidth = vm.UIRecOptions.MinRegionWidth;
                    }

                    vm.RegionWidth = newWidth;
                    vm.RegionHeight = newHeight;
                }
            }
            txtHeight.Text = vm.RegionHeight.ToString();
            txtHeight.SelectionStart = txtHeight.Text.Length;
            txtWidth.Text = vm.RegionWidth.ToString();
        }

        /// <summary>
        /// Adds i to the typed width. In range, it follows the same rules as txtWidth_LostFocus;
        /// out of range, the width is clamped. For example, 1919 + 2 with a maximum of 1920 stores
        /// 1920. Unparsable text leaves the view model unchanged, but the boxes are still rewritten
        /// from it.
        /// </summary>
        private void WidthChange(int i)
        {
            int newWidth;
            if (int.TryParse(txtWidth.Text, out newWidth))
            {
                newWidth = newWidth + i;
                if (newWidth >= vm.UIRecOptions.MinRegionWidth && newWidth <= vm.UIRecOptions.MaxRegionWidth)
                {
                    if (!vm.UIRecOptions.LockSizeRatio)
                    {
                        vm.RegionWidth = newWidth;
                    }
                    else
                    {
                        double ratio = vm.UIRecOptions.RegionHeight / (double)vm.UIRecOptions.RegionWidth;
                        int newHeight = (int)(newWidth * ratio);
                        if (newHeight > vm.UIRecOptions.MaxRegionHeight)
                        {
                            newHeight = vm.UIRecOptions.MaxRegionHeight;
                        }
                        else if (newHeight < vm.UIRecOptions.MinRegionHeight)
                        {
                            newHeight = vm.UIRecOptions.MinRegionHeight;
                        }

                        vm.RegionWidth = newWidth;
                        vm.RegionHeight = newHeight;
                    }
                }
                else
                {
                    // The clamped width is stored alone, and the height is not recomputed even
                    // when the ratio is locked.
                    newWidth = (newWidth > vm.UIRecOptions.MaxRegionWidth) ? vm.UIRecOptions.MaxRegionWidth : newWidth;
                    newWidth = (newWidth < vm.UIRecOptions.MinRegionWidth) ? vm.UIRecOptions.MinRegionWidth : newWidth;
                    vm.RegionWidth = newWidth;
                }

            }
            txtWidth.Text = vm.RegionWidth.ToString();
            txtWidth.SelectionStart = txtWidth.Text.Length;
            txtHeight.Text = vm.RegionHeight.ToString();
        }

        /// <summary>
        /// Mirror of WidthChange for height, except that the boxes are refreshed only when the text
        /// parses, so unparsable text stays as typed.
        /// </summary>
        private void HeightChange(int i)
        {
            int newHeight;
            if (int.TryParse(txtHeight.Text, out newHeight))
            {
                newHeight = newHeight + i;
                if (newHeight >= vm.UIRecOptions.MinRegionHeight && newHeight <= vm.UIRecOptions.MaxRegionHeight)
                {
                    if (!vm.UIRecOptions.LockSizeRatio)
                    {
                        vm.RegionHeight = newHeight;
                    }
                    else
                    {
                        double ratio = vm.UIRecOptions.RegionWidth / (double)vm.UIRecOptions.RegionHeight;
                        int newWidth = (int)(newHeight * ratio);
                        if (newWidth > vm.UIRecOptions.MaxRegionWidth)
                        {
                            newWidth = vm.UIRecOptions.MaxRegionWidth;
                        }
                        else if (newWidth < vm.UIRecOptions.MinRegionWidth)
                        {
                            newWidth = vm.UIRecOptions.MinRegionWidth;
                        }

                        vm.RegionWidth = newWidth;
                        vm.RegionHeight = newHeight;
                    }
                }
                else
                {
                    newHeight = (newHeight > vm.UIRecOptions.MaxRegionHeight) ? vm.UIRecOptions.MaxRegionHeight : newHeight;
                    newHeight = (newHeight < vm.UIRecOptions.MinRegionHeight) ? vm.UIRecOptions.MinRegionHeight : newHeight;
                    vm.RegionHeight = newHeight;
                }
                // Both boxes are refreshed, since a locked ratio may also have changed the width.
                txtHeight.Text = vm.RegionHeight.ToString();
                txtHeight.SelectionStart = txtHeight.Text.Length;
                txtWidth.Text = vm.RegionWidth.ToString();
            }
        }
    }
}
