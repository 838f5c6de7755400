/*
 * Dialog showing schedule tasks in a selectable grid (listView) bound to a
 * ScheduleTaskDialogViewModel. It registers with SelectRegionHelper on load and unregisters on
 * close, so it can move off screen and come back while a region is selected. Right-click,
 * double-click, the context menu and F2 drive selection, editing and renaming through the view
 * model. It watches the view model's IsShowList from first render to close and clears the
 * selection when the list is hidden.
 */
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class ScheduleTaskDialog : DialogOwnerWindow, IHideSelfOnSselectRegion
    {
        /// <summary>
        /// Display index of the task-name column, used both to start renaming and to recognise a
        /// committed rename.
        /// </summary>
        private static readonly int taskNameColumn = 0;
        private double topBeforeHide = 0;

        /// <summary>
        /// Null when DataContext is not this view model type; most handlers check for that.
        /// </summary>
        private ScheduleTaskDialogViewModel VM { get { return this.DataContext as ScheduleTaskDialogViewModel; } }

        public void HideSelfOnSselectRegion()
        {
            this.topBeforeHide = this.Top;
            // Moves the window far above the screen instead of hiding it. The previous Top is kept
            // so ShowSelfOnSselectRegion can restore it.
            this.Top = -10000;
        }

        public void ShowSelfOnSselectRegion()
        {
            this.Top = this.topBeforeHide;
        }

        public ScheduleTaskDialog()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            WindowExt.DisableMaxmizebox(this, true);
            SelectRegionHelper.AttachObserver(this);
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);

            if (VM != null)
            {
                VM.PropertyChanged -= VM_PropertyChanged;
            }

            SelectRegionHelper.UnattachObserver(this);
        }

        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);

            if (VM != null)
            {
                // Subscribed after the first render and removed in OnClosed, so a view model
                // attached later is not watched.
                VM.PropertyChanged += VM_PropertyChanged;
            }
        }

        private void VM_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "IsShowList")
            {
                if (!VM.IsShowList)
                {
                    this.listView.SelectedItems.Clear();
                }
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed) this.DragMove();
        }

        private void listView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Tells bindings to TaskListStatus to refresh, then sets the menu header to Deselect
            // All when every data item is selected and to Select All otherwise.
            VM?.RaisePropertyChanged("TaskListStatus");

            this.miSelectAll.Header = listView.IsSelectedAllDataItems ? Localization.Localization.Get("DeselectAll") : Localization.Localization.Get("SelectAll");
        }

        private void DataGridRow_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            DataGridRow row = sender as DataGridRow;
            // Right-clicking an unselected row selects only that row, so the context menu applies
            // to it. Right-clicking an already selected row keeps a multi-row selection.
            if (row != null && !row.IsSelected)
            {
                listView.SelectedIndex = row.GetIndex();
            }
        }

        private void Row_DoubleClick(object sender, MouseButtonEventArgs e)
        {
            DataGridRow row = sender as DataGridRow;
            if (row != null && row.IsSelected)
            {
                // Edits just the double-clicked task, passed as a one-element list.
                VM.EditTaskCommand.Execute(new System.Collections.Generic.List<ScheduleTask>(){ row.DataContext as ScheduleTask });
            }
        }

        private void miSelectAll_Click(object sender, RoutedEventArgs e)
        {
            if (listView.IsSelectedAllDataItems)
            {
                listView.UnselectAll();
            }
            else
            {
                listView.SelectAll();
            }
        }

        private void miRename_Click(object sender, RoutedEventArgs e)
        {
            listView.BeginEdit(taskNameColumn);
        }

        private void listView_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            if (e.Column.DisplayIndex == taskNameColumn && e.EditAction == DataGridEditAction.Commit)
            {
                if (VM != null)
                {
                    // Only a committed edit in the name column renames. The text is null when the
                    // editing element is not a TextBox.
                    VM.RenameTask(e.Row.DataContext, (e.EditingElement as TextBox)?.Text);
                }
            }
        }

        private void listView_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F2)
            {
                // F2 starts renaming only when exactly one item is selected.
                if (listView.IsSingleItemSelected)
                {
                    listView.BeginEdit(taskNameColumn);
                }
            }
        }
    }
}
