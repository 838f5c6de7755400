/*
 * Code-behind for the recording control panel. On load it takes its view model from
 * ViewModelLocator, subscribes to its property changes, wires a one-second timer that hides the
 * tip, sets fixed button margins, sizes the record menu, and listens for language changes. When
 * AlreadyTipVisibility becomes Visible, the timer restarts; after two ticks it collapses the tip
 * and stops. A language change rebuilds the record menu labels, keeps the selected index, and
 * measures the menu width again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Properties;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Cursors = System.Windows.Input.Cursors;
using Size = System.Windows.Size;
using System.Windows.Media;
using Zenvitor.WPS;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// MainRecControlView.xaml 的交互逻辑
    /// </summary>
    public partial class MainRecControlView
    {
        private MainRecControlViewModel vm;

        private int countTipTime;
        private DispatcherTimer timerTipHide = new DispatcherTimer();

        private readonly RotateTransform listArrowRenderTransform = new RotateTransform();

        public MainRecControlView()
        {
            InitializeComponent();

            FontFamily = MediaFonts.FontFamilyDefault;
            Loaded += OnLoaded;
            listArrowRenderTransform.Angle = -180;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // A null view model skips the tip wiring and the guide update, but the margins, menu
            // width and language handler are still set.
            vm = ViewModelLocator.Instance.Main.MainRecControl;

            // The tick handler hides the tip on its second tick, so a tip stays visible for about
            // two seconds.
            timerTipHide.Interval = TimeSpan.FromMilliseconds(1000);
            timerTipHide.Tick += OnTimerTipHideTick;

            if (vm != null)
            {
                vm.PropertyChanged += OnVMPropertyChanged;
                vm.UpdateRecGuideShow();
            }

            btnPause.Margin = new Thickness(20 + 9, 0, 0, 0);

            btnResume.Margin = new Thickness(20 + 9, 0, 0, 0);

            btnStop.Margin = new Thickness(105 + 24 + 5, 0, 0, 0);

            AdjustComboBoxDropDownListWidth();
            Localization.Localization.LanguageChanged += OnLanguageChanged;
        }

        private void AdjustComboBoxDropDownListWidth()
        {
            // The label with the most bytes in Encoding.Default is treated as the widest, and
            // OrderByDescending is stable, so a tie goes to the first label added. The collection
            // initializer calls Add, so two identical localized labels would throw
            // ArgumentException.
            string maxItem = (new Dictionary<string, int>()
            {
                {Localization.Localization.Get("RecordWindowScreen"), System.Text.Encoding.Default.GetByteCount(Localization.Localization.Get("RecordWindowScreen"))},
                {Localization.Localization.Get("RecordScreen"), System.Text.Encoding.Default.GetByteCount(Localization.Localization.Get("RecordScreen"))},
                {Localization.Localization.Get("RecordCamera"), System.Text.Encoding.Default.GetByteCount(Localization.Localization.Get("RecordCamera"))}
            }).OrderByDescending(i => i.Value).First().Key;
            Graphics g = Graphics.FromImage(new Bitmap(1, 1));
            SizeF autoSize;
            try
            {
                // Any failure to build the configured font falls back to a named 14-point font, so
                // measuring still gives a width.
                autoSize = g.MeasureString(maxItem, new Font(new System.Drawing.FontFamily(DrawingFonts.GetFontFamilyName()), 14));
            }
            catch
            {
                autoSize = g.MeasureString(maxItem, new Font("Microsoft YaHei", 14));
            }
            // The GDI width and an 11-unit pad are both divided by the DPI scale; for example, 120
            // measured at scale 1.5 gives 80 + 7.33 = 87.33.
            RecordMenu.Width = autoSize.Width/DpiHelper.DpiScaleFactorX + 11/DpiHelper.DpiScaleFactorX;
        }

        private void OnButtonShowingDropdown(MainCircleImageButton button, ContextMenu menu)
        {
            if (button != null && menu != null)
            {
                if (button.ShowingDropdown)
                {
                    // The menu anchors under the button's CheckElement when it has one, and
                    // otherwise under the button itself.
                    menu.PlacementTarget = button.CheckElement ?? button;
                    menu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                    menu.IsOpen = true;
                }
                else
                {
                    // Hiding closes the menu only if it is open, so an already closed menu is left
                    // alone.
                    if (menu.IsOpen) menu.IsOpen = false;
                }
            }
        }

        private void OnTimerTipHideTick(object sender, EventArgs e)
        {
            countTipTime++;
            // The count reaches 2 on the second one-second tick, and only then is the tip
            // collapsed and the count reset.
            if (countTipTime > 1)
            {
                if (vm.AlreadyTipVisibility == Visibility.Visible)
                {
                    vm.AlreadyTipVisibility = Visibility.Collapsed;
                }

                timerTipHide.Stop();

                countTipTime = 0;
            }
        }

        private void OnVMPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "AlreadyTipVisibility")
            {
                OnTipVisibilityChanged();
            }
        }

        private void OnTipVisibilityChanged()
        {
            if (vm.AlreadyTipVisibility == Visibility.Visible)
            {
                // Calling Stop before Start restarts the countdown, so a tip shown again while the
                // timer runs gets a full new interval.
                timerTipHide.Stop();
                timerTipHide.Start();
            }
        }

        private void OnLanguageChanged()
        {
            vm.IsChineseLang = Localization.Localization.Instance.IsCHS;
            
            // The index is read before the list is replaced and written back afterwards, so the
            // selection stays at the same position in the rebuilt menu.
            int index = vm.RecordMenuIndex;
            vm.RecordMenuItems = new List<string>(){
                Localization.Localization.Get("RecordScreen"),
                Localization.Localization.Get("RecordWindowScreen"),
                Localization.Localization.Get("RecordAudio"),
                Localization.Localization.Get("RecordCamera"),
                Localization.Localization.Get("RecordGame"),
            };
            // Index 1 is the window recording entry in the new list order, so that choice sets
            // IsNotLockWindow through the locator.
            if (index == 1)
            {
                ViewModelLocator.Instance.Main.MainRecControl.IsNotLockWindow = true;
            }
            vm.RecordMenuIndex = index;

            AdjustComboBoxDropDownListWidth();
        }
    }
}
