/*
 * Drives a floating button that opens a context menu of preset recording region sizes placed
 * beside the selected region. On load the region view model from ViewModelLocator becomes the
 * DataContext and the menu is filled. Each time the button is clicked or the menu opens,
 * SetHistoryMenuItem rebuilds the items and checks the one matching
 * UIRecOptions.Instance.SelectedRegion. ShowingDropdown is the shared state: the button toggles
 * it, the menu's Closed handler clears it, and OnButtonShowingDropdown opens or closes the menu
 * from it. The dialog is also raised above other windows when the main window activates or the
 * recording region's visibility changes.
 */
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// SelectRegionFloatDialog.xaml 的交互逻辑
    /// </summary>
    public partial class SelectRegionFloatDialog : Window
    {
        /// <summary>
        /// Assigned in OnLoaded from the DataContext; the menu builders read its FixedRegionSizes
        /// and commands.
        /// </summary>
        SelectRegionFloatDialogViewModel vm;
        /// <summary>
        /// Points at the menu item whose SizeInfo has IsScreenSize set, and is reassigned on every
        /// rebuild, so OnLanguageChanged updates the item that is currently in the menu.
        /// </summary>
        MenuItemEx screenMenuItemEx;
        /// <summary>
        /// True while the dropdown is meant to be open; the button toggles it and meuRegions_Closed
        /// resets it.
        /// </summary>
        private bool ShowingDropdown = false;
        public SelectRegionFloatDialog()
        {
            InitializeComponent();
            // DataContext and menu items are set up in OnLoaded, once the XAML tree exists.
            Loaded += OnLoaded;

            var recRegion = ViewModelLocator.Instance.Main.RecRegin;
            recRegion.VisibleChanged += VisibleChanged;

            MainWindow.Instance.Activated += ActivateChanged;
        }

        private void ActivateChanged(object sender, System.EventArgs e)
        {
            if (Visibility == Visibility.Visible)
            {
                // Turning Topmost on and straight back off brings the window in front of others
                // without leaving it permanently topmost; done only while the dialog is visible.
                Topmost = true;
                Topmost = false;
            }
        }

        private void VisibleChanged(bool visible)
        {
            // The visible argument is not used; the dialog's own Visibility decides whether it is
            // raised.
            if (Visibility == Visibility.Visible)
            {
                Topmost = true;
                Topmost = false;
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            this.DataContext = ViewModelLocator.Instance.RegionFloat;
            // The as cast yields null if the locator returns another type, in which case no menu
            // items are created here.
            vm = this.DataContext as SelectRegionFloatDialogViewModel;
            if (vm != null)
            {
                InitPresetRegions();
            }
        }
        private void OnLanguageChanged()
        {
            // Rebuilds the shared full-screen SizeInfo from the bounds of all screens plus the
            // localized ScreenRegion label, then pushes the new text and tag into the existing
            // screen menu item.
            var bounds = ScreenHelper.GetAllScreenBounds();
            SizeInfo.FullScreenInfo = new SizeInfo($"{bounds.Size.Width}x{bounds.Size.Height} ({Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("ScreenRegion")})", bounds.Size);
            if (screenMenuItemEx != null)
            {
                screenMenuItemEx.Header = SizeInfo.FullScreenInfo.Desc;
                screenMenuItemEx.Tag = SizeInfo.FullScreenInfo;
            }
        }

        private void meuRegions_Closed(object sender, RoutedEventArgs e)
        {
            // Clearing the flag here lets the next button click open the menu again, however the
            // menu was closed.
            ShowingDropdown = false;
        }

        private void meuRegions_Opened(object sender, RoutedEventArgs e)
        {
            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_mainpanel, WpsSendKey.click, "area_drop");

            // Rebuilding on every open keeps the check mark in step with the current region.
            SetHistoryMenuItem();
        }

        private void btnButton_Click(object sender, RoutedEventArgs e)
        {
        }

        private void btnSelectRegion_Click(object sender, RoutedEventArgs e)
        {
            // First click opens, a second click while open closes; the items are rebuilt before
            // the menu is shown.
            this.ShowingDropdown = !this.ShowingDropdown;

            SetHistoryMenuItem();

            OnButtonShowingDropdown(btnSelectRegion, meuRegions);
        }

        private void InitPresetRegions()
        {
            // One item per fixed size, each passing its own SizeInfo to SetFixedSizeCommand.
            foreach (var item in vm.FixedRegionSizes)
            {
                MenuItemEx sizeItem = new MenuItemEx()
                {
                    ImageWidth = 10.45,
                    ImageHeight = 14.27,
                    Header = item.Desc,
                    Tag = item,
                    IconMargin = new Thickness(5, 1, 0, 1)
                };
                sizeItem.Command = vm.SetFixedSizeCommand;
                sizeItem.CommandParameter = sizeItem.Tag;
                sizeItem.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");

                if (item.IsScreenSize)
                {
                    screenMenuItemEx = sizeItem;
                }
                meuRegions.Items.Add(sizeItem);
            }

            MenuItemEx customItem = new MenuItemEx()
            {
                ImageWidth = 10.45,
                ImageHeight = 14.27,
                Command = vm.CustomRegionCommand,
                IconMargin = new Thickness(5, 1, 0, 1)
            };
            // The custom entry's header is bound to the localized CustomSize text, so it follows
            // language changes without a rebuild.
            customItem.SetBinding(HeaderedItemsControl.HeaderProperty, new LangTextExtension("CustomSize"));
            meuRegions.Items.Add(customItem);
        }

        private void SetHistoryMenuItem()
        {
            // Clears the whole list first, so items from InitPresetRegions or an earlier call are
            // replaced rather than duplicated.
            meuRegions.Items.Clear();
            foreach (var item in vm.FixedRegionSizes)
            {
                // An entry is checked only when both dimensions equal the selected region, e.g. a
                // 1280x720 entry only for a 1280x720 region; several entries with the same size
                // would all be checked.
                if (item.Size.Width == UIRecOptions.Instance.SelectedRegion.Width && item.Size.Height == UIRecOptions.Instance.SelectedRegion.Height)
                {
                    MenuItemEx sizeItem = new MenuItemEx()
                    {
                        ImageWidth = 10.45,
                        ImageHeight = 14.27,
                        Header = item.Desc,
                        Tag = item,
                        IconMargin = new Thickness(5, 1, 0, 1)
                    };
                    sizeItem.Command = vm.SetFixedSizeCommand;
                    sizeItem.CommandParameter = sizeItem.Tag;
                    sizeItem.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");

                    if (item.IsScreenSize)
                    {
                        screenMenuItemEx = sizeItem;
                    }
                    sizeItem.IsChecked = true;
                    meuRegions.Items.Add(sizeItem);
                }
                else
                {
                    MenuItemEx sizeItem = new MenuItemEx()
                    {
                        ImageWidth = 10.45,
                        ImageHeight = 14.27,
                        Header = item.Desc,
                        Tag = item,
                        IconMargin = new Thickness(5, 1, 0, 1)
                    };
                    sizeItem.Command = vm.SetFixedSizeCommand;
                    sizeItem.CommandParameter = sizeItem.Tag;
                    sizeItem.CheckedImage = ImageResFileHelper.GetSvgImage("selectedMenu");

                    if (item.IsScreenSize)
                    {
                        screenMenuItemEx = sizeItem;
                    }
                    meuRegions.Items.Add(sizeItem);
                }
                

            }

            // The custom entry is always appended last and never checked.
            MenuItemEx customItem = new MenuItemEx()
            {
                ImageWidth = 10.45,
                ImageHeight = 14.27,
                Command = vm.CustomRegionCommand,
                IconMargin = new Thickness(5, 1, 0, 1)
            };
            customItem.SetBinding(HeaderedItemsControl.HeaderProperty, new LangTextExtension("CustomSize"));
            meuRegions.Items.Add(customItem);
        }

        private void OnButtonShowingDropdown(ImageButton button, ContextMenu menu)
        {
            if (button != null && menu != null)
            {
                if (ShowingDropdown)
                {
                    // With Absolute placement the offsets below are screen coordinates in
                    // device-independent units.
                    menu.Placement = PlacementMode.Absolute;

                    var rect = UIRecOptions.Instance.SelectedRegion;
                    // SelectedRegion is in device pixels; after conversion the menu's left edge
                    // sits 162 units left of the region's right edge and 34 below its top. At 100%
                    // scaling, a region at X=100, Y=50 with width 800 gives x = 900 - 162 = 738
                    // and y = 84.
                    int x = CoordinateHelper.ToDeviceIndependent(rect.X + rect.Width) - 155 - 3 - 4;
                    int y = CoordinateHelper.ToDeviceIndependent(rect.Y) + 34;
                    menu.VerticalOffset = y;
                    menu.HorizontalOffset = x;
                    menu.IsOpen = true;
                }
                else
                {
                    // Closing is only requested when the menu is actually open.
                    if (menu.IsOpen)
                        menu.IsOpen = false;
                }
            }
        }
    }
}
