/*
 * Code-behind for the translation view. On load it takes its AITranslateViewModel from the
 * DataContext, listens for the view model's property changes and sets a record column count from
 * the width of the record area. Mouse and key handlers either move focus to focusLabel or pass
 * actions to view-model commands. Scrolling near the bottom of the history list asks the view
 * model for more records. The history list's ScrollViewer is found once by walking the visual tree
 * and then kept in a field.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using GalaSoft.MvvmLight.Messaging;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// AiTranslateView.xaml 的交互逻辑
    /// </summary>
    public partial class AITranslateView : UserControl
    {
        /// <summary>
        /// Assigned in the Loaded handler, so it is null before the view has loaded or when the
        /// DataContext is another type.
        /// </summary>
        private AITranslateViewModel vm;
        public AITranslateView()
        {
            InitializeComponent();
            this.Loaded += AITranslateView_Loaded;
        }

        private void AITranslateView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = this.DataContext as AITranslateViewModel;
            vm.PropertyChanged += Vm_PropertyChanged;
            RefreshRecordColumns();

            // For any language setting other than ChineseSimplified, both tab buttons get the
            // English versions of their pressed images.
            if (!AppSettings.Language.Equals("ChineseSimplified"))
            {
                partVideoTranslation.PressedImage = ImageResFileHelper.GetSvgImage("videoTranslateIconEn");
                partRecordTranslation.PressedImage = ImageResFileHelper.GetSvgImage("recordTranslateIconEn");
            }
        }

        private void Vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(AITranslateViewModel.RecordSelectedCount):
                    try
                    {
                        // The localized SelectedCountTip3 text is split at its {0} placeholder.
                        // The part before the placeholder goes to partRun and the part after goes
                        // to partRun2. Only text with exactly one placeholder (two parts) is
                        // applied; any other text leaves both runs as they were.
                        var arr = LangEx.Get("SelectedCountTip3").Split(new string[] { "{0}" }, StringSplitOptions.None);
                        if (arr != null && arr.Length == 2)
                        {
                            partRun.Text = arr[0];
                            partRun2.Text = arr[1];
                        }
                    }
                    catch
                    {
                    }

                    break;
            }
        }

        private void historyPage_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            focusLabel.Focus();
        }

        private void Grid_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            focusLabel.Focus();
        }

        private void TipTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Return in the search box runs the view model's search command, and the
                // null-conditional calls make this do nothing before load.
                vm?.SearchCommand?.Execute(null);
            }
        }

        private void txtInputName_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Return moves keyboard focus off this box to focusLabel, the same as a click on
                // the history page or the grid.
                focusLabel.Focus();
            }
        }

        /// <summary>
        /// The ScrollViewer is cached on the first scroll event where one is found, so the visual
        /// tree stops being searched once it exists.
        /// </summary>
        ScrollViewer historyListScrollViewer;
        private void historyPageScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (historyListScrollViewer == null)
            {
                historyListScrollViewer = FindScrollViewer(historyListView);
            }

            // More records load once the list is scrolled to within 50 units of its end. The
            // offset > 0 test stops a list sitting at the top from triggering a load, for example
            // one too short to scroll, where 0 >= 0 - 50 would otherwise pass.
            if (historyListScrollViewer != null && historyListScrollViewer.VerticalOffset > 0 && historyListScrollViewer.VerticalOffset >= historyListScrollViewer.ScrollableHeight - 50)
            {
                vm?.LoadTranslateRecords(false);
            }
        }

        private void partCheckGrid_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var gd = sender as Grid;
            vm.RecordCheckCommand.Execute(gd.DataContext);
            // Marks the click as handled so the routed event does not bubble on to the record's
            // ancestors after the check command runs.
            e.Handled = true;
        }

        private void partRecordBorder_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            RefreshRecordColumns();
        }

        public void RefreshRecordColumns()
        {
            try
            {
                // -40 因为partRecordEnter有margin
                if (vm != null)
                {
                    // Worked example: ActualWidth 1140 gives w = 1100, floor(1100 / 448) = 2
                    // columns and 550 per column, which is over 500, so a third column is added.
                    // ActualWidth 1000 gives w = 960, 2 columns of 480 each, and the count stays
                    // at 2.
                    var w = partRecordBorder.ActualWidth - 40;
                    // For 0 < w < 448 this gives 0, so w / columns is positive infinity in double
                    // arithmetic and the count becomes 1.
                    var columns = Math.Floor(w / 448);
                    var mm = w / columns;
                    if (mm > 500)
                    {
                        vm.RecordColumns = (int)columns + 1;
                    }
                    else
                    {
                        vm.RecordColumns = (int)columns;
                    }
                }
            }
            catch (Exception ex)
            {
            }
        }

        // 遍历可视化树寻找ScrollViewer
        private ScrollViewer FindScrollViewer(DependencyObject d)
        {
            // Depth-first search that returns the node itself if it is a ScrollViewer, otherwise
            // the first ScrollViewer found among its descendants in child order, or null if there
            // is none.
            if (d is ScrollViewer)
            {
                return d as ScrollViewer;
            }
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(d); i++)
            {
                var child = VisualTreeHelper.GetChild(d, i);
                var sv = FindScrollViewer(child);
                if (sv != null)
                {
                    return sv;
                }
            }
            return null;
        }
    }
}
