/*
 * Implements a small panel for editing a capture rectangle through width and height boxes, step
 * buttons, a size combo box and an aspect-ratio lock, and reports changes to its owner through
 * Action events. Every edit ends in the SelectedRegion setter, which refreshes the text boxes and
 * combo selection and then raises SelectedRegionChanged. Two flags stop the combo and the region
 * from re-driving each other: selectRegionUpdating is set while a region change propagates, and
 * selectIndexUpdating while a combo choice is applied. Sizes are clamped to the combined screen
 * bounds with a 100 minimum, and the combo items exist only after OnLoaded.
 */
using System;
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using Zenvitor.Utils.ScreenshotLight;
using System.Windows.Controls;
using Zenvitor.ScreenRecorderPro3.Localization;
using System.Drawing;
using Zenvitor.ScreenRecorderPro3.Helpers;
using System.Windows.Input;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;
using Rectangle = System.Drawing.Rectangle;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// SelectRegionSettingWindow.xaml 的交互逻辑
    /// </summary>
    public partial class SelectRegionSettingWindow : Window, ISelectRegionSettingWindow
    {
        public SelectRegionSettingWindow()
        {
            InitializeComponent();
            FontFamily = MediaFonts.FontFamilyDefault;
            // Lets keyboard input reach this WPF window while it is shown modelessly alongside a
            // Windows Forms owner.
            System.Windows.Forms.Integration.ElementHost.EnableModelessKeyboardInterop(this);

            Loaded += OnLoaded;
        }

        /// <summary>
        /// Preset rows added after the Custom and Fullscreen entries; empty strings become blank
        /// rows, and sizes larger than the screen bounds are dropped in OnLoaded.
        /// </summary>
        private static readonly string[] presetSizes = new string[] {
            "", "1920x1080 (1080P)", "1280x720 (720P)", "854x480 (480P)",
            "", "1024x768", "640x480"
        };

        /// <summary>
        /// Initialized with empty handlers so they can be invoked without a null check.
        /// </summary>
        public event Action SelectedRegionChanged = () => { };
        public event Action IsLockedRatioChanged = () => { };
        public event Action CloseButtonClicked = () => { };
        public event Action OkButtonClicked = () => { };

        public event Action CustomSelected = () => { };

        private Rectangle selectedRegion = Rectangle.Empty;
        public Rectangle SelectedRegion
        {
            get { return selectedRegion; }
            set
            {
                // Only a different rectangle triggers the refresh and the event; assigning the
                // same value is silent.
                if (selectedRegion != value)
                {
                    selectedRegion = value;
                    OnSelectedRegionChanged();
                }
            }
        }

        /// <summary>
        /// Bounds of all screens together, read once when the window is created; every clamp below
        /// uses it.
        /// </summary>
        private readonly Rectangle screenBounds = ScreenHelper.GetAllScreenBounds();
        private readonly int minRegionWidth = 100;
        private readonly int minRegionHeight = 100;
        /// <summary>
        /// When true the step buttons change a dimension by 2 instead of 1.
        /// </summary>
        public bool EvenValueOnly { get; set; }

        private System.Windows.Forms.Form ownerForm;
        public System.Windows.Forms.Form OwnerForm
        {
            get { return ownerForm; }
            set
            {
                if (ownerForm != value)
                {
                    ownerForm = value;
                    // The window follows the owner form's TopMost and is owned by its handle; null
                    // clears both.
                    this.Topmost = (ownerForm != null ? ownerForm.TopMost : false);
                    new System.Windows.Interop.WindowInteropHelper(this).Owner = (ownerForm != null ? ownerForm.Handle : IntPtr.Zero);
                }
            }
        }

        public bool Visible
        {
            get
            {
                return Visibility == Visibility.Visible;
            }
            set
            {
                Visibility = value ? Visibility.Visible : Visibility.Hidden;
            }
        }

        public int WindowWidth
        {
            // Reported in device pixels, converted from WPF's device-independent Width and Height.
            get { return (int)CoordinateHelper.ToDeviceDependent(this.Width); }
        }
        public int WindowHeight
        {
            get { return (int)CoordinateHelper.ToDeviceDependent(this.Height); }
        }

        public Point WindowLocation
        {
            // Location is exchanged in device pixels but stored in Left and Top as
            // device-independent units.
            get { return CoordinateHelper.ToDeviceDependent(new Point((int)Left, (int)Top)); }
            set
            {
                var point = CoordinateHelper.ToDeviceIndependent(value);
                Left = point.X;
                Top = point.Y;
            }
        }

        /// <summary>
        /// Starts from the saved setting; OnIsLockedRatioChanged writes every change back.
        /// </summary>
        private bool isLockedRatio = AppSettings.ScreenshotLockedRatio;

        public bool IsLockedRatio
        {
            get { return isLockedRatio; }
            set
            {
                if (isLockedRatio != value)
                {
                    isLockedRatio = value;
                    OnIsLockedRatioChanged();
                }
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Syncs the lock buttons with the loaded setting; this also raises
            // IsLockedRatioChanged once.
            OnIsLockedRatioChanged();

            // Index 0 is Custom and index 1 is Fullscreen; UpdateSizesItem and
            // CboSizes_DropDownClosed depend on these positions.
            cboSizes.Items.Add(Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("Custom"));
            cboSizes.Items.Add(Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("Fullscreen"));
            foreach (string str in presetSizes)
            {
                if (str == "")
                {
                    cboSizes.Items.Add(str);
                }
                else
                {
                    Size size = SizeHelper.GetSizeFromText(str);
                    // Example: on a single 1366x768 screen, 1920x1080 is skipped while 1280x720 is
                    // kept.
                    if (size.Width > 0 && size.Height > 0 &&
                        size.Width <= screenBounds.Width && size.Height <= screenBounds.Height)
                    {
                        cboSizes.Items.Add(str);
                    }
                }
            }
            // Handlers are attached after the items are added, so filling the list triggers none
            // of them.
            cboSizes.SelectionChanged += CboSizes_SelectionChanged;
            cboSizes.DropDownOpened += CboSizes_DropDownOpened;
            cboSizes.DropDownClosed += CboSizes_DropDownClosed;
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            btnClose.Visibility = Visibility.Visible;
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            btnClose.Visibility = Visibility.Hidden;
        }

        private void OnSelectedRegionChanged()
        {
            // Set while the change propagates so a DropDownClosed caused by the combo update is
            // ignored; finally clears it even if a subscriber throws.
            this.selectRegionUpdating = true;
            try
            {
                UpdateSizesText();
                UpdateSizesItem();
                SelectedRegionChanged();
            }
            finally
            {
                this.selectRegionUpdating = false;
            }
        }

        private void OnIsLockedRatioChanged()
        {
            // Each lock button is shown only in the opposite state: btnLock while unlocked,
            // btnUnLock while locked.
            btnLock.Visibility = IsLockedRatio ? Visibility.Collapsed : Visibility.Visible;
            btnUnLock.Visibility = IsLockedRatio ? Visibility.Visible : Visibility.Collapsed;
            AppSettings.ScreenshotLockedRatio = IsLockedRatio;
            IsLockedRatioChanged();
        }

        private void UpdateSizesText()
        {
            txtWidth.Text = SelectedRegion.Width.ToString();
            txtHeight.Text = SelectedRegion.Height.ToString();
        }

        bool selectRegionUpdating;
        bool selectIndexUpdating;

        private void UpdateSizesItem()
        {
            // Skipped while a combo choice is applied, so choosing Fullscreen keeps index 1
            // instead of being reset to Custom by the scan below.
            if (selectIndexUpdating)
            {
                return;
            }
            // Scans from index 2 for a preset equal to the region and falls back to 0 (Custom);
            // blank and unparsable rows are passed over. A 1280x720 region selects the 720P row, a
            // 1000x700 region selects Custom.
            int index = 0;
            for (int i = 2; i < cboSizes.Items.Count; i++)
            {
                string str = cboSizes.Items[i] as string;
                if (!string.IsNullOrEmpty(str))
                {
                    Size size = SizeHelper.GetSizeFromText(str);
                    if (!size.IsEmpty)
                    {
                        if (size.Width == SelectedRegion.Width && size.Height == SelectedRegion.Height)
                        {
                            index = i;
                            break;
                        }
                    }
                }
            }
            cboSizes.SelectedIndex = index;
        }

        private void SetRegionWidth(int width)
        {
            // Clamps to the screen's right edge first, then raises to the minimum, so the minimum
            // wins. With Left 1800 and screen Right 1920, 300 becomes 120 and 50 becomes 100.
            if (selectedRegion.Left + width > screenBounds.Right)
            {
                width = screenBounds.Right - selectedRegion.Left;
            }
            if (width < minRegionWidth)
            {
                width = minRegionWidth;
            }
            // An unchanged width assigns nothing and raises no event.
            if (width != selectedRegion.Width)
            {
                SelectedRegion = new Rectangle(selectedRegion.Left, selectedRegion.Top, width, selectedRegion.Height);
            }
        }

        private void SetRegionHeight(int height)
        {
            // Same clamping as SetRegionWidth, against the bottom edge and minRegionHeight.
            if (selectedRegion.Top + height > screenBounds.Bottom)
            {
                height = screenBounds.Bottom - selectedRegion.Top;
            }
            if (height < minRegionHeight)
            {
                height = minRegionHeight;
            }
            if (height != selectedRegion.Height)
            {
                SelectedRegion = new Rectangle(selectedRegion.Left, selectedRegion.Top, selectedRegion.Width, height);
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            CloseButtonClicked();
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            OkButtonClicked();
        }

        private void btnAddWidth_Click(object sender, RoutedEventArgs e)
        {
            // Step size depends on EvenValueOnly; the result still passes through the screen and
            // minimum clamps.
            SetRegionWidth(selectedRegion.Width + (EvenValueOnly ? 2 : 1));
        }

        private void btnReduceWidth_Click(object sender, RoutedEventArgs e)
        {
            SetRegionWidth(selectedRegion.Width - (EvenValueOnly ? 2 : 1));
        }

        private void btnAddHeight_Click(object sender, RoutedEventArgs e)
        {
            SetRegionHeight(selectedRegion.Height + (EvenValueOnly ? 2 : 1));
        }

        private void btnReduceHeight_Click(object sender, RoutedEventArgs e)
        {
            SetRegionHeight(selectedRegion.Height - (EvenValueOnly ? 2 : 1));
        }

        private void txtWidth_LostFocus(object sender, RoutedEventArgs e)
        {
            int width;
            // Empty, non-numeric or non-positive text changes nothing; either way the boxes are
            // rewritten from the actual region afterwards, replacing rejected or clamped input.
            if (!string.IsNullOrEmpty(txtWidth.Text) && int.TryParse(txtWidth.Text, out width))
            {
                if (width > 0)
                {
                    var oldRegion = this.SelectedRegion;
                    SetRegionWidth(width);
                    if (IsLockedRatio)
                    {
                        // With the ratio locked, height follows from the clamped width and the old
                        // proportions using integer division: 1280x720 widened to 1920 gives
                        // 1920*720/1280 = 1080.
                        SetRegionHeight(this.SelectedRegion.Width * oldRegion.Height / oldRegion.Width);
                    }
                }
            }
            UpdateSizesText();
        }

        private void txtHeight_LostFocus(object sender, RoutedEventArgs e)
        {
            int height;
            if (!string.IsNullOrEmpty(txtHeight.Text) && int.TryParse(txtHeight.Text, out height))
            {
                if (height > 0)
                {
                    var oldRegion = this.SelectedRegion;
                    SetRegionHeight(height);
                    if (IsLockedRatio)
                    {
                        // Width follows the clamped height the same way: 1280x720 raised to height
                        // 1080 gives 1080*1280/720 = 1920.
                        SetRegionWidth(this.SelectedRegion.Height * oldRegion.Width / oldRegion.Height);
                    }
                }
            }
            UpdateSizesText();
        }

        bool selectedChanged = false;
        private void CboSizes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Records that the selection changed while the dropdown was open; it is applied only
            // when the dropdown closes.
            selectedChanged = true;
        }

        private void CboSizes_DropDownOpened(object sender, EventArgs e)
        {
            // Reset on opening, so closing without a new pick does nothing.
            selectedChanged = false;
        }

        private void CboSizes_DropDownClosed(object sender, EventArgs e)
        {
            // Ignores closes caused by UpdateSizesItem changing SelectedIndex during a region
            // update.
            if (this.selectRegionUpdating)
            {
                return;
            }
            if (!selectedChanged)
            {
                return;
            }
            this.selectIndexUpdating = true;
            try
            {
                int index = cboSizes.SelectedIndex;
                // Custom hands control to the owner via CustomSelected and leaves the region
                // unchanged; finally still resets the flag.
                if (index == 0)
                {
                    CustomSelected();
                    return;
                }
                // Blank separator rows and out-of-range indices do nothing.
                if (index < 0 || index >= cboSizes.Items.Count || string.IsNullOrEmpty(cboSizes.Items[index] as string))
                {
                    return;
                }
                // Fullscreen takes the screen bounds ScreenHelper returns for this window's
                // handle, not the all-screens union in screenBounds.
                if (index == 1)
                {
                    //获取当前窗口应该显示在哪个屏幕上 【当鼠标位置超过整个屏幕范围的时候，默认录制到的桌面区域将出问题】
                    SelectedRegion = ScreenHelper.GetHandleInsideScreenBounds(WindowExt.GetHandle(this), false);
                    return;
                }
                Size size = SizeHelper.GetSizeFromText(cboSizes.Items[index] as string);
                if (size.Width <= 0 || size.Height <= 0)
                {
                    return;
                }
                // The new size is centred on the current region, then shifted to stay inside
                // screenBounds. Region (100,100,1920,1080) choosing 1280x720 gives x = 100 + 640/2
                // = 420 and y = 100 + 360/2 = 280; a region at (0,0,200,200) gives x = -540, moved
                // to screenBounds.Left.
                int x = selectedRegion.Left + (selectedRegion.Width - size.Width) / 2;
                int y = selectedRegion.Top + (selectedRegion.Height - size.Height) / 2;
                x = x < screenBounds.Left ? screenBounds.Left : (x + size.Width > screenBounds.Right ? screenBounds.Right - size.Width : x);
                y = y < screenBounds.Top ? screenBounds.Top : (y + size.Height > screenBounds.Bottom ? screenBounds.Bottom - size.Height : y);
                SelectedRegion = new Rectangle(x, y, size.Width, size.Height);
            }
            catch { }
            finally
            {
                // Cleared on every exit path, so later region changes update the combo selection
                // again.
                this.selectIndexUpdating = false;
            }
        }

        private void btnLock_Click(object sender, RoutedEventArgs e)
        {
            IsLockedRatio = true;
        }

        private void btnUnLock_Click(object sender, RoutedEventArgs e)
        {
            IsLockedRatio = false;
        }
    }
}
