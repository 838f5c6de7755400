/*
 * Extends the WPF DataGrid with selection flags that bindings can observe, keyboard shortcuts, a
 * rubber-band selection rectangle, and dragging selected file items out as a file drop. The mouse
 * handlers share a few fields. A press on an already selected row starts a delayed drag, unless it
 * comes within the system double-click interval of the previous press; then a double-click event
 * fires instead. A press elsewhere anchors the rectangle, which mouse moves resize and button
 * release hides. Selection and item changes recompute the flags against ItemDataType, and a
 * derived grid wraps batched selection updates for deletions.
 */
using System;
using System.Linq;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

using Zenvitor.Utils.WinAPI;
using GalaSoft.MvvmLight.Command;
using System.ComponentModel;
using Zenvitor.CommUtilities;
using User32 = Zenvitor.Utils.WinAPI.User32;
using System.Threading.Tasks;
using System.Threading;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// Raises PropertyChanged only when a flag's value actually changes, so bound commands and
    /// triggers are not re-evaluated for every selection event.
    /// </summary>
    public class DataGridEx : DataGrid, INotifyPropertyChanged
    {
        /// <summary>
        /// System double-click interval, read once per process. It is used both to tell a
        /// double-click from a drag press and as the drag start delay.
        /// </summary>
        private static readonly uint DoubleClickDiff;
        public static readonly DependencyProperty ShowSelectRectProperty;

        public event PropertyChangedEventHandler PropertyChanged = delegate { };
        public event ItemsAddedEventHandler ItemsAdded = delegate { };
        public event Action<DataGridEx, DataGridRow> LeftMouseDoubleClickEx = delegate { };
        public event Action<DataGridEx> DelectAction = delegate { };

        public event Action ItemsChanged = delegate { };
        public event Action SelectItemsChanged = delegate { };
        public delegate void ItemsAddedEventHandler(IList newItems);

        private bool hasDataItems = false;
        private bool hasSelectedItems = false;
        private bool isSingleItemSelected = false;
        private bool isSelectedAllDataItems = false;

        public ICommand SelectAllCommandCommand { get; private set; }


        static DataGridEx()
        {
            DoubleClickDiff = User32.GetDoubleClickTime();
            // Registered with default false, so the selection rectangle is opt-in per instance.
            ShowSelectRectProperty = DependencyProperty.Register("ShowSelectRect", typeof(Boolean), typeof(DataGridEx), new PropertyMetadata(false), null);
        }
        public DataGridEx()
        {
            this.CanUserAddRows = true;
            // Select all is only offered when the grid holds at least one item of ItemDataType.
            this.SelectAllCommandCommand = new RelayCommand(() => SelectAllCommandCommandImp(), () => HasDataItems);
        }


        /// <summary>
        /// Makes the column editable and puts the first selected item's cell in edit mode. Nothing
        /// happens for an out-of-range column index or an empty selection. OnCellEditEnding sets
        /// the column back to read-only and clears isEditing.
        /// </summary>
        public void BeginEdit(int columnIndex)
        {
            if (columnIndex >= 0 && columnIndex < this.Columns.Count)
                if (this.SelectedItems.Count > 0)
                {
                    this.CurrentCell = new DataGridCellInfo
                            (
                                this.SelectedItems[0],
                                this.Columns[columnIndex]
                            );
                    this.Columns[columnIndex].IsReadOnly = false;
                    base.BeginEdit();
                    isEditing = true;
                }
        }
        /// <summary>
        /// Only moves the current cell and locks the column again. It does not end the edit itself;
        /// the Return key path calls the base CommitEdit.
        /// </summary>
        public void CommitEdit(int columnIndex)
        {
            if (columnIndex >= 0 && columnIndex < this.Columns.Count)
                if (this.SelectedItems.Count > 0)
                {
                    this.CurrentCell = new DataGridCellInfo
                            (
                                this.SelectedItems[0],
                                this.Columns[columnIndex]
                            );
                    this.Columns[columnIndex].IsReadOnly = true;
                }
        }

        //input
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            // While a cell is being edited, Delete is left to the editor so it removes text
            // instead of raising DelectAction.
            if (e.Key == Key.Delete && !isEditing)
            {
                DelectAction(this);

                e.Handled = true;
            }
            // Ctrl+A toggles: if anything is still unselected, everything gets selected; if all
            // items are already selected, the selection is cleared. On an empty grid the key is
            // left unhandled.
            if (e.Key == Key.A && e.KeyboardDevice.Modifiers == ModifierKeys.Control)
            {
                if (this.Items.Count > 0)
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
            }
            if (e.Key == Key.Return)
            {
                this.CommitEdit();
                e.Handled = true;
            }
        }

        public void RaisePropertyChanged(string propertyName)
        {
            this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // The rectangle part is looked up only when ShowSelectRect is already true as the
            // template is applied. Otherwise rectSel stays null and every rectangle code path is
            // skipped.
            if (this.ShowSelectRect)
            {
                rectSel = GetTemplateChild("rectSel") as Rectangle;
            }
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            // Only the first selected item's exact runtime type is checked. With ItemDataType
            // null, any non-empty selection counts.
            this.HasSelectedItems = (this.SelectedItems.Count > 0) && (this.ItemDataType == null || this.SelectedItems[0].GetType() == this.ItemDataType);
            this.IsSingleItemSelected = (this.SelectedItems.Count == 1) && (this.ItemDataType == null || this.SelectedItems[0].GetType() == this.ItemDataType);
            // Must run after the two flags above, since it reads SelectedItems again and raises
            // SelectItemsChanged through SelectedDataItemsCount.
            this.IsSelectedAllDataItems = this.CheckIsSelectedAllDataItems();
            base.OnSelectionChanged(e);
            this.RaisePropertyChanged("SelectedItems");
        }

        protected override void OnCellEditEnding(DataGridCellEditEndingEventArgs e)
        {
            e.Column.IsReadOnly = true;
            base.OnCellEditEnding(e);
            isEditing = false;
        }

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);

            // ItemsAdded fires only for Add actions. Resets, removals and replacements still
            // update HasDataItems and raise ItemsChanged.
            if (e.Action == NotifyCollectionChangedAction.Add)
            {
                this.ItemsAdded(e.NewItems);
            }

            // Stays false when ItemDataType is null, and matches by exact type, so subclasses of
            // ItemDataType do not count.
            bool hasDataItem = false;
            if (this.ItemDataType != null)
            {
                foreach (var item in this.Items)
                {
                    if (item != null && item.GetType() == this.ItemDataType)
                    {
                        hasDataItem = true;
                        break;
                    }
                }
            }

            this.HasDataItems = hasDataItem;
            this.ItemsChanged();
        }

        #region drag move for explore
        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonDown(e);
            mouseIsDown = false;
            readyForDragMove = false;
            uint curMouseDownTime = Kernel32.GetTickCount();
            // A null row means the press landed outside any row, such as a header, a scrollbar or
            // empty space; that blocks rectangle dragging in OnPreviewMouseMove.
            DataGridRow row = GetRowFromPosition(e.GetPosition(this));
            if (row == null)
            {
                mouseDownInScroll = true;
            }
            else
            {
                mouseDownInScroll = false;
            }
            if (row != null && row.IsSelected && !isEditing)
            {
                // Unsigned subtraction keeps the interval correct across a tick count wraparound.
                // Example: with a 500 ms interval, presses 300 ms apart count as a double-click,
                // and 800 ms apart arm a drag.
                if (curMouseDownTime - lastMouseDownTime > DoubleClickDiff) //可以拖动
                {
                    readyForDragMove = true;
                    DelayDragMove();
                }
                else //双击
                {
                    readyForDragMove = false;
                    LeftMouseDoubleClickEx(this, row);
                }
            }
            else
            {
                // Presses on unselected rows, or while editing, anchor the selection rectangle at
                // the pointer with zero size.
                mouseIsDown = true;
                mouseDownPos = e.GetPosition(this);

                //显示选中框
                if (rectSel != null && ShowSelectRect)
                {
                    Canvas.SetLeft(rectSel, mouseDownPos.X);
                    Canvas.SetTop(rectSel, mouseDownPos.Y);
                    rectSel.Width = rectSel.Height = 0;
                    rectSel.Visibility = Visibility.Visible;
                }
            }
            // Recorded on every press, including presses outside rows, so the next press measures
            // its gap from this one.
            lastMouseDownTime = curMouseDownTime;
        }

        private void DelayDragMove()
        {
            // Waits one double-click interval on a worker thread, then starts the drag on the UI
            // thread only if readyForDragMove is still set. A button release or a second press in
            // the meantime clears it, so a quick click never starts a drag.
            Task.Factory.StartNew(() =>
            {
                Thread.Sleep((int)DoubleClickDiff);
                if (readyForDragMove)
                {
                    this.Dispatcher.Invoke(new Action(() => DragMoveItemFiles()));
                }
            });
        }

        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            base.OnPreviewMouseMove(e);
            // The rectangle only grows while the button stays down after a press that started
            // outside a selected row but on a row, outside edit mode, and only while the selection
            // is non-empty.
            if (e.LeftButton == MouseButtonState.Pressed && mouseIsDown && rectSel != null && ShowSelectRect && !isEditing && HasSelectedItems && !mouseDownInScroll)
            {
                UpdateSelectRect(e.GetPosition(this));
            }
        }
        protected override void OnPreviewMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonUp(e);

            // A Hidden rectangle at release means it was never shown for this press. The click
            // then acts as a plain single-row select: all is cleared and only the row under the
            // pointer is selected.
            if (rectSel != null && rectSel.Visibility == Visibility.Hidden && mouseIsDown)
            {
                this.UnselectAll();

                var newSelectRow = GetRowFromPosition(e.GetPosition(this));
                if (newSelectRow != null)
                {
                    newSelectRow.IsSelected = true;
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
            // Only items implementing IFileItem whose Exists is true contribute; their FullPath
            // values form the file drop. If none qualify, no drag starts. Any failure from the
            // drag operation is swallowed.
            var paths = this.SelectedItems.Cast<object>()
                .Where(item => (item as IFileItem)?.Exists ?? false)
                .Select(item => (item as IFileItem).FullPath);
            string[] paths_arr = paths.ToArray();
            if (paths_arr.Length != 0)
            {
                try
                {
                    var dataObject = new DataObject(DataFormats.FileDrop, paths_arr);
                    DragDrop.DoDragDrop(this, dataObject, DragDropEffects.Copy);
                }
                catch { }

            }
        }
        #endregion

        private void SelectAllCommandCommandImp()
        {
            SelectAll();
        }
        private bool CheckIsSelectedAllDataItems()
        {
            if(this.Items.Count>0 && this.SelectedItems.Count>0)
            {
                // With ItemDataType null, both counts are zero, so this returns true whenever
                // anything is selected.
                return this.DataItemsCount == this.SelectedDataItemsCount;
            }
            return false;
        }
        /// <summary>
        /// Normalises the rectangle so it always has a non-negative size. Example: anchor (100,50)
        /// and pointer (40,80) give left 40, top 50, width 60, height 30.
        /// </summary>
        private void UpdateSelectRect(Point curPos)
        {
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
            // Walks up the visual tree from the hit-tested element and stops at the first
            // DataGridRow. It returns null once it reaches the grid itself or runs out of parents.
            for (var elt = this.InputHitTest(pos) as DependencyObject;
                 elt != null && elt != this;
                 elt = VisualTreeHelper.GetParent(elt))
            {
                if (elt is DataGridRow)
                {
                    return elt as DataGridRow;
                }
            }
            return null;
        }
        public bool ShowSelectRect
        {
            get { return (Boolean)GetValue(ShowSelectRectProperty); }
            set { SetValue(ShowSelectRectProperty, value); }
        }
        public bool HasDataItems
        {
            get { return hasDataItems; }
            set
            {
                if (this.hasDataItems != value)
                {
                    this.hasDataItems = value;
                    this.RaisePropertyChanged("HasDataItems");
                }
            }
        }
        public bool HasSelectedItems
        {
            get { return hasSelectedItems; }
            set
            {
                if (this.hasSelectedItems != value)
                {
                    this.hasSelectedItems = value;
                    this.RaisePropertyChanged("HasSelectedItems");
                }
            }
        }
        public bool IsSingleItemSelected
        {
            get { return isSingleItemSelected; }
            set
            {
                if (this.isSingleItemSelected != value)
                {
                    this.isSingleItemSelected = value;
                    this.RaisePropertyChanged("IsSingleItemSelected");
                }
            }
        }
        public bool IsSelectedAllDataItems
        {
            get { return isSelectedAllDataItems; }
            set
            {
                if (isSelectedAllDataItems != value)
                {
                    this.isSelectedAllDataItems = value;
                    this.RaisePropertyChanged("IsSelectedAllDataItems");
                }
            }
        }
        /// <summary>
        /// When null, the item flags and counts treat every selection as matching, but no item as a
        /// data item.
        /// </summary>
        protected Type ItemDataType { get; set; }
        protected int DataItemsCount
        {
            get
            {
                int dataItemsCount = 0;
                if (this.ItemDataType != null)
                {
                    foreach (object item in this.Items)
                    {
                        if (item?.GetType() == this.ItemDataType)
                        {
                            dataItemsCount++;
                        }
                    }
                }
                return dataItemsCount;
            }
        }
        /// <summary>
        /// Reading this property also raises SelectItemsChanged, so every call to
        /// CheckIsSelectedAllDataItems notifies subscribers.
        /// </summary>
        protected int SelectedDataItemsCount
        {
            get
            {
                int selectedDataItemsCount = 0;
                if (this.ItemDataType != null)
                {
                    foreach (object item in this.SelectedItems)
                    {
                        if (item?.GetType() == this.ItemDataType)
                        {
                            selectedDataItemsCount++;
                        }
                    }
                }

                this.SelectItemsChanged();
                return selectedDataItemsCount;
            }
        }

        private Rectangle rectSel;
        private Point mouseDownPos;
        private bool mouseIsDown;
        private bool readyForDragMove;
        private uint lastMouseDownTime;
        private bool isEditing;
        private bool mouseDownInScroll;//鼠标点击在行上方
    }


    class DataGridRecFile : DataGridEx
    {
        public bool IsSingleVideoItemSelected
        {
            get { return this._isSingleVideoItemSelected; }
            set
            {
                if (this._isSingleVideoItemSelected != value)
                {
                    this._isSingleVideoItemSelected = value;
                    this.RaisePropertyChanged("IsSingleVideoItemSelected");
                }
            }
        }

        private bool _isSingleVideoItemSelected = false; 

        public DataGridRecFile(): base()
        { }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
        }

        /// <summary>
        /// Begin and End must be paired. In between, MultiSelector collects SelectedItems changes
        /// and applies them as one update when EndUpdateSelectedItems runs.
        /// </summary>
        public void BeginDeletedItems()
        {
            BeginUpdateSelectedItems();
        }
        public void EndDeletedItems()
        {
            EndUpdateSelectedItems();
        }
    }
}
