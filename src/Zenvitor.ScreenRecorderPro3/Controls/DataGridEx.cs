/*
 * A DataGrid base class that turns selection, key and mouse input into bindable flags, a
 * select-all command and plain events. Subclasses set ItemDataType, and every data count or flag
 * compares items against that exact type, so rows of other types, such as the new-row placeholder,
 * are left out. Mouse presses share timing and position fields: a press on a selected row either
 * reports a double click or, after one double-click interval, starts a file drag, while a press
 * elsewhere starts a rubber-band rectangle that mouse moves resize and mouse up hides. The
 * isEditing flag, set by BeginEdit and cleared when a cell edit ends, blocks Delete handling, the
 * drag and double-click path, and rectangle updates.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.Utils.WinAPI;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class DataGridEx : DataGrid, INotifyPropertyChanged
    {

        /// <summary>
        /// Receives the NewItems list of an Add change from OnItemsChanged.
        /// </summary>
        public delegate void ItemsAddedEventHandler(IList newItems);


        /// <summary>
        /// The system double-click interval in milliseconds, read once for all instances; it both
        /// separates single presses from double clicks and sets how long a drag waits before
        /// starting.
        /// </summary>
        private static readonly uint DoubleClickDiff;
        /// <summary>
        /// Must be true when the template is applied for rectSel to be looked up, and true during a
        /// press for the rectangle to be drawn.
        /// </summary>
        public static readonly DependencyProperty ShowSelectRectProperty = DependencyProperty.Register("ShowSelectRect", typeof(bool), typeof(DataGridEx), new PropertyMetadata(false), null);
        static DataGridEx()
        {
            DoubleClickDiff = User32.GetDoubleClickTime();
        }

        public DataGridEx()
        {
            CanUserAddRows = true;
            // The command can run only while HasDataItems is true, that is, while at least one row
            // has exactly the ItemDataType type.
            SelectAllCommandCommand = new RelayCommand(() => SelectAllCommandCommandImp(), () => HasDataItems, false);
        }

        public ICommand SelectAllCommandCommand { get; private set; }

        /// <summary>
        /// Every event starts with an empty handler, so the raising code calls them without a null
        /// check.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = new PropertyChangedEventHandler((s, e) => { });

        public event ItemsAddedEventHandler ItemsAdded = (items) => { };

        public event Action<DataGridEx, DataGridRow> LeftMouseDoubleClickEx = new Action<DataGridEx, DataGridRow>((s, e) => { });

        public event Action<DataGridEx> DelectAction = new Action<DataGridEx>((s) => { });

        public event Action ItemsChanged = new Action(() => { });

        public event Action SelectItemsChanged = new Action(() => { });

        public bool ShowSelectRect
        {
            get { return (bool)GetValue(ShowSelectRectProperty); }
            set { SetValue(ShowSelectRectProperty, value); }
        }

        /// <summary>
        /// This and the other flag properties below raise PropertyChanged only when the stored
        /// value actually changes.
        /// </summary>
        private bool hasDataItems;
        public bool HasDataItems
        {
            get
            {
                return hasDataItems;
            }
            set
            {
                if (hasDataItems != value)
                {
                    hasDataItems = value;
                    RaisePropertyChanged("HasDataItems");
                }
            }
        }

        private bool hasSelectedItems;
        public bool HasSelectedItems
        {
            get
            {
                return hasSelectedItems;
            }

            set
            {
                if (hasSelectedItems != value)
                {
                    hasSelectedItems = value;
                    RaisePropertyChanged("HasSelectedItems");
                }
            }
        }

        private bool isSingleItemSelected;
        public bool IsSingleItemSelected
        {
            get
            {
                return isSingleItemSelected;
            }

            set
            {
                if (isSingleItemSelected != value)
                {
                    isSingleItemSelected = value;
                    RaisePropertyChanged("IsSingleItemSelected");
                }
            }
        }

        private bool isSelectedAllDataItems;
        public bool IsSelectedAllDataItems
        {
            get
            {
                return isSelectedAllDataItems;
            }

            set
            {
                if (isSelectedAllDataItems != value)
                {
                    isSelectedAllDataItems = value;
                    RaisePropertyChanged("IsSelectedAllDataItems");
                }
            }
        }

        /// <summary>
        /// Set by subclass constructors; while it is null, both counts return 0 and HasDataItems
        /// stays false.
        /// </summary>
        protected Type ItemDataType { get; set; }

        protected int DataItemsCount
        {
            get
            {
                // Only exact type matches count, and null items are skipped; example: three
                // RecordAVFile rows plus the new-row placeholder give 3.
                int count = 0;
                if (ItemDataType != null)
                {
                    foreach (var item in this.Items)
                    {
                        if (item?.GetType() == ItemDataType)
                        {
                            count++;
                        }
                    }
                }
                return count;
            }
        }

        protected int SelectedDataItemsCount
        {
            get
            {
                int count = 0;
                if (ItemDataType != null)
                {
                    foreach (var item in this.SelectedItems)
                    {
                        if (item?.GetType() == ItemDataType)
                        {
                            count++;
                        }
                    }
                }
                // SelectItemsChanged is raised on every read of this property, so its subscribers
                // hear about a selection change only when CheckIsSelectedAllDataItems reaches this
                // operand, which requires a non-empty grid and selection.
                SelectItemsChanged();
                return count;
            }
        }

        public void BeginEdit(int columnIndex)
        {
            // Does nothing unless the index is in range and at least one row is selected; it then
            // edits that column on the first selected item.
            if (columnIndex >= 0 && columnIndex < Columns.Count && SelectedItems.Count > 0)
            {
                CurrentCell = new DataGridCellInfo(SelectedItems[0], Columns[columnIndex]);
                Columns[columnIndex].IsReadOnly = false;
                this.BeginEdit();
                // From here until OnCellEditEnding, Delete presses and the drag and double-click
                // path are ignored.
                isEditing = true;
            }
        }

        public void CommitEdit(int columnIndex)
        {
            // Only moves the current cell and locks the column again; ending the edit itself
            // happens elsewhere, such as on Return or through OnCellEditEnding.
            if (columnIndex >= 0 && columnIndex < Columns.Count && SelectedItems.Count > 0)
            {
                CurrentCell = new DataGridCellInfo(SelectedItems[0], Columns[columnIndex]);
                Columns[columnIndex].IsReadOnly = true;
            }
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            if (e.Key == Key.Delete && !isEditing)
            {
                DelectAction(this);
                e.Handled = true;
            }

            // Modifiers must be exactly Control, so Ctrl+Shift+A is not handled here; example:
            // with 5 items and 5 selected, the press clears the selection, and with 4 selected it
            // selects all.
            if (e.Key == Key.A && e.KeyboardDevice.Modifiers == ModifierKeys.Control && this.Items.Count > 0)
            {
                if (this.Items.Count > this.SelectedItems.Count)
                {
                    this.SelectAll();
                }
                else
                {
                    this.UnselectAll();
                }
                e.Handled = true;
            }

            if (e.Key == Key.Return)
            {
                this.CommitEdit();
                // Marking Return handled after committing stops the grid's default handling of
                // that key.
                e.Handled = true;
            }
        }

        public void RaisePropertyChanged(string propertyName)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        private Rectangle rectSel;
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (ShowSelectRect)
            {
                // The template child named rectSel is positioned with Canvas.SetLeft and
                // Canvas.SetTop, so it takes effect when that rectangle sits in a Canvas.
                rectSel = this.GetTemplateChild("rectSel") as Rectangle;
            }
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            // The flags are updated before base runs, so SelectionChanged handlers already see the
            // new values; only the first selected item's type is checked.
            HasSelectedItems = this.SelectedItems.Count > 0 && (ItemDataType == null || this.SelectedItems[0].GetType() == ItemDataType);
            IsSingleItemSelected = this.SelectedItems.Count == 1 && (ItemDataType == null || this.SelectedItems[0].GetType() == ItemDataType);
            IsSelectedAllDataItems = CheckIsSelectedAllDataItems();
            base.OnSelectionChanged(e);
            RaisePropertyChanged("SelectedItems");
        }

        private bool isEditing = false;
        protected override void OnCellEditEnding(DataGridCellEditEndingEventArgs e)
        {
            // Locks the column again after any edit, including one started by the grid itself
            // rather than by BeginEdit.
            e.Column.IsReadOnly = true;
            base.OnCellEditEnding(e);
            isEditing = false;
        }

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);
            if (e.Action == NotifyCollectionChangedAction.Add)
            {
                ItemsAdded(e.NewItems);
            }
            // The scan stops at the first item of exactly ItemDataType; ItemsChanged is raised
            // after every collection change, whatever its action.
            bool hasItems = false;
            if (ItemDataType != null)
            {
                foreach (var item in this.Items)
                {
                    if (item != null && item.GetType() == ItemDataType)
                    {
                        hasItems = true;
                        break;
                    }
                }
            }
            HasDataItems = hasItems;
            ItemsChanged();
        }

        private Point mouseDownPos;
        private bool mouseIsDown = false;
        private bool readyForDragMove;
        private uint lastMouseDownTime;
        private bool mouseDownInScroll;
        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonDown(e);
            mouseIsDown = false;
            readyForDragMove = false;
            uint curTick = Kernel32.GetTickCount();
            var row = this.GetRowFromPosition(e.GetPosition(this));
            if (row == null)
            {
                // No row under the pointer, such as a press on a header or empty space; rectangle
                // updates are then skipped until the next press.
                mouseDownInScroll = true;
            }
            else
            {
                mouseDownInScroll = false;
            }
            if (row != null && row.IsSelected && !isEditing)
            {
                // Unsigned subtraction stays correct when the tick count wraps; example: with a
                // 500 ms interval, presses at ticks 10000 and 10300 differ by 300 and count as a
                // double click.
                if (curTick - lastMouseDownTime <= DoubleClickDiff)
                {
                    readyForDragMove = false;
                    LeftMouseDoubleClickEx(this, row);
                }
                else
                {
                    if (!isEditing)
                    {
                        readyForDragMove = true;
                        // The row is still selected on the first of two quick presses, so the drag
                        // is only scheduled here, and a second press or a release within the
                        // interval clears readyForDragMove and cancels it.
                        DelayDragMove();
                    }
                }
            }
            else
            {
                mouseIsDown = true;
                this.mouseDownPos = e.GetPosition(this);
                if (rectSel != null && this.ShowSelectRect)
                {
                    Canvas.SetLeft(rectSel, mouseDownPos.X);
                    Canvas.SetTop(rectSel, mouseDownPos.Y);
                    rectSel.Width = rectSel.Height = 0;
                    rectSel.Visibility = Visibility.Visible;
                }
            }
            // The time is stored after every press, so a first press that selects a row and a
            // quick second press on that now-selected row also count as a double click.
            lastMouseDownTime = curTick;
        }

        private void DelayDragMove()
        {
            // A thread-pool task waits for the double-click interval, then starts the drag on the
            // UI thread only if no later press or release has cleared the flag.
            System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                System.Threading.Thread.Sleep((int)DoubleClickDiff);
                if (readyForDragMove)
                {
                    this.Dispatcher.Invoke(() =>
                    {
                        this.DragMoveItemFiles();
                    });
                }
            });
        }

        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            base.OnPreviewMouseMove(e);
            
            // The rectangle follows the pointer only for a press that began off a selected row,
            // inside a row, outside an edit, and while some data item is selected.
            if (e.LeftButton == MouseButtonState.Pressed
                && mouseIsDown && rectSel != null && this.ShowSelectRect 
                && !isEditing && this.HasSelectedItems && !mouseDownInScroll)
            {
                UpdateSelectRect(e.GetPosition(this));
            }
        }

        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonUp(e);
            // When the rectangle stayed hidden for such a press, the selection is reset to just
            // the row under the pointer, if there is one.
            if (rectSel != null && rectSel.Visibility == Visibility.Hidden && mouseIsDown)
            {
                this.UnselectAll();
                var row = this.GetRowFromPosition(e.GetPosition(this));
                if (row != null)
                {
                    row.IsSelected = true;
                }
            }
            mouseIsDown = false;
            readyForDragMove = false;
            if (rectSel != null)
            {
                rectSel.Visibility = Visibility.Hidden;
            }
        }

        protected void DragMoveItemFiles()
        {

            // Only items that implement IFileItem and report Exists contribute their FullPath;
            // with none left, no drag starts.
            var items = this.SelectedItems.Cast<object>()
                .Where(item => (item as IFileItem)?.Exists ?? false)
                .Select(item => (item as IFileItem).FullPath)
                .ToArray();
            if (items.Length > 0)
            {
                try
                {
                    // The paths go out as a file-drop copy; any exception from the drag is caught
                    // and dropped, so the grid stays as it was.
                    DragDrop.DoDragDrop(this,
                                new DataObject(DataFormats.FileDrop, items), DragDropEffects.Copy);
                }
                catch
                {
                    ;
                }
            }
        }

        private void SelectAllCommandCommandImp()
        {
            this.SelectAll();
        }

        private bool CheckIsSelectedAllDataItems()
        {
            // Example: three data rows plus the placeholder, with all three selected, give 3 == 3,
            // so the result is true.
            return this.Items.Count > 0 && this.SelectedItems.Count > 0
                && DataItemsCount == this.SelectedDataItemsCount;
        }

        private void UpdateSelectRect(Point curPos)
        {
            // Each axis is normalised so the width and height stay non-negative; example: a press
            // at (100,50) and a pointer at (60,80) give left 60, width 40, top 50 and height 30.
            if (curPos.X >= mouseDownPos.X)
            {
                Canvas.SetLeft(rectSel, mouseDownPos.X);
                rectSel.Width = curPos.X - mouseDownPos.X;
            }
            else
            {
                Canvas.SetLeft(rectSel, curPos.X);
                rectSel.Width = mouseDownPos.X - curPos.X;
            }
            if (curPos.Y >= mouseDownPos.Y)
            {
                Canvas.SetTop(rectSel, mouseDownPos.Y);
                rectSel.Height = curPos.Y - mouseDownPos.Y;
            }
            else
            {
                Canvas.SetTop(rectSel, curPos.Y);
                rectSel.Height = mouseDownPos.Y - curPos.Y;
            }
        }

        private DataGridRow GetRowFromPosition(Point pos)
        {
            var item = this.InputHitTest(pos) as DependencyObject;
            // Walks up the visual parents from the element that was hit and stops at the grid
            // itself, returning null when no DataGridRow lies in between.
            while (item != null && item != this)
            {
                if (item is DataGridRow)
                {
                    return item as DataGridRow;
                }
                item = VisualTreeHelper.GetParent(item);
            }
            return null;
        }
    }

    internal class DataGridRecFile : DataGridEx
    {
        public DataGridRecFile()
        {
            // The item type is RecordAVFile, so only those rows count for the base class's flags
            // and counts.
            this.ItemDataType = typeof(RecordAVFile);
        }

        private bool _isSingleVideoItemSelected;
        public bool IsSingleVideoItemSelected
        {
            get
            {
                return _isSingleVideoItemSelected;
            }
            set
            {
                if (_isSingleVideoItemSelected != value)
                {
                    _isSingleVideoItemSelected = value;
                    RaisePropertyChanged("IsSingleVideoItemSelected");
                }
            }
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            // Computed before base runs, so IsSingleVideoItemSelected is already current when the
            // base flags and SelectionChanged handlers run; it is true only for a single selected
            // RecordAVFile whose IsAudio is false.
            if (SelectedItems != null && SelectedItems.Count == 1)
            {
                var recordAVFile = SelectedItems[0] as RecordAVFile;
                IsSingleVideoItemSelected = recordAVFile != null && !recordAVFile.IsAudio;
            }
            else
            {
                IsSingleVideoItemSelected = false;
            }
            base.OnSelectionChanged(e);
        }

        public void BeginDeletedItems()
        {
            // Uses the MultiSelector batch-selection update, which has to be closed with
            // EndDeletedItems.
            this.BeginUpdateSelectedItems();
        }

        public void EndDeletedItems()
        {
            this.EndUpdateSelectedItems();
        }
    }

    internal class DataGridScreenshotFile : DataGridEx
    {
        public DataGridScreenshotFile()
        {
            // Counts RecordAVFile rows as its data items, like DataGridRecFile.
            this.ItemDataType = typeof(RecordAVFile);
        }
    }

    internal class DataGridScheduleTask : DataGridEx
    {
        public DataGridScheduleTask()
        {
            // Counts only ScheduleTask rows as data items.
            this.ItemDataType = typeof(ScheduleTask);
        }
    }
}
