/*
 * A drop-down button that works as a combo box over a typed list of items, with the list shown in
 * a Popup that hosts an ImageListBox. SelectedIndex and SelectedItem keep each other in step,
 * raise their own change events, and update the button Text and the open list's selection. The
 * popup is rebuilt from a snapshot of the items each time Items is assigned, and it is also built
 * on the first mouse press if none exists yet. The non-generic ImageComboBox fixes the item type
 * to object.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoGrabber.Controls.Custom;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoGrabber.Controls.Common
{
    [DefaultProperty("SelectedItem"), DefaultEvent("SelectedItemChanged")]
    public class ImageComboBox<TItem> : ImageDropDownButton
    {
        /// <summary>
        /// Single owner of the items. Outside code only ever gets copies through Items.
        /// </summary>
        private readonly BindingList<TItem> _itemsCollection;
        private int _selectedIndex;
        private TItem _selectedItem;

        public ImageComboBox()
        {
            _itemsCollection = new BindingList<TItem>();
            InitializeComponent();
            MaxDropDownItems = 8;
        }

        /// <summary>
        /// The getter returns a new read-only copy on each call, so editing it does not touch the
        /// control. The setter replaces every item and rebuilds the drop-down, but it does not
        /// change the current selection.
        /// </summary>
        [Localizable(false), Browsable(false)]
        public ReadOnlyCollection<TItem> Items
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get { return _itemsCollection.ToList().AsReadOnly(); }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _itemsCollection.Clear();
                if (value != null)
                    value.ForEach(item => _itemsCollection.Add(item));

                CreateDropDownMenu();
            }
        }

        /// <summary>
        /// Values are clamped to the range from -1 to Count - 1; with 5 items, setting 9 gives 4,
        /// and an empty list always gives -1. A real change raises SelectedIndexChanged and then
        /// updates SelectedItem. At -1, the item is cleared only if it is one of the listed items.
        /// </summary>
        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                var original = SelectedIndex;
                if (this.SetProperty(ref _selectedIndex, value.Clamp(-1, _itemsCollection.Count - 1), () => SelectedIndex))
                {
                    SelectedIndexChanged.Raise(this, DataChangedEventArgs.Create(original, SelectedIndex));
                    if (_itemsCollection.Count > 0 && SelectedIndex.IsClamp(0, _itemsCollection.Count - 1))
                        SelectedItem = _itemsCollection[SelectedIndex];
                    else if (_itemsCollection.IndexOf(SelectedItem) != -1)
                        SelectedItem = default(TItem);
                }
            }
        }

        /// <summary>
        /// An item that is not in the list can still be selected. IndexOf gives -1, SelectedIndex
        /// becomes -1, and the item is kept and shown as Text. A null item becomes empty Text. When
        /// an open popup exists, its list box is moved to the same item.
        /// </summary>
        public TItem SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                var original = SelectedItem;
                if (this.SetProperty(ref _selectedItem, value, () => SelectedItem))
                {
                    SelectedItemChanged.Raise(this, DataChangedEventArgs.Create(original, SelectedItem));
                    SelectedIndex = _itemsCollection.IndexOf(SelectedItem);
                    Text = Convert.ToString(SelectedItem);
                    if (DropDownMenu == null) return;
                    var control = DropDownMenu as Popup;
                    if (control != null)
                    {
                        var list = control.Host.Control as ListBox;
                        if (list != null) list.SelectedItem = SelectedItem;
                    }
                }
            }
        }

        [DefaultValue(8)]
        public int MaxDropDownItems { get; set; }

        [Bindable(false), Browsable(false), DefaultValue(false), SettingsBindable(false)]
        public bool SplitMode { private get; set; }

        [Bindable(false), Browsable(false), DefaultValue(false), SettingsBindable(false)]
        public bool ShowAsForm { private get; set; }

        public event EventHandler<DataChangedEventArgs<int>> SelectedIndexChanged;
        public event EventHandler<DataChangedEventArgs<TItem>> SelectedItemChanged;

        protected override bool CanDrawBackgroundDesignMode()
        {
            return GetType() == typeof (ImageComboBox<TItem>);
        }

        /// <summary>
        /// The drop-down is built lazily here, before the base press handling runs.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            if (DropDownMenu == null)
                CreateDropDownMenu();
            base.OnMouseDown(mevent);
        }

        /// <summary>
        /// Disposes any previous popup first. With no items, it leaves DropDownMenu null. The width
        /// is the larger of the control width minus PaddingExtra.Horizontal and the widest measured
        /// item text plus 9 scaled pixels, with 20 more when there are more items than
        /// MaxDropDownItems. The height shows at most MaxDropDownItems rows; for example, 12 items
        /// with a limit of 8 and a row height of 20 gives 8 × 20 + 2 = 162 at 100% scale.
        /// </summary>
        protected virtual void CreateDropDownMenu()
        {
            if (DropDownMenu != null)
            {
                DropDownMenu.Dispose();
                DropDownMenu = null;
            }

            var items = Items;
            if (items.IsNullOrEmpty()) return;
            var listBox = new ImageListBox
            {
                Dock = DockStyle.Fill,
                ItemHeight = 20.GetScaledValue(DpiEx.ScaleXY.Y),
                ItemCornerRadius = new ArcRadiusF(3),
                NormalBackColor = Color.FromArgb(246, 247, 247),
                HoverBackColor = Color.FromArgb(231, 231, 232),
                DownBackColor = Color.FromArgb(216, 216, 217),
                NormalForeColor = Color.FromArgb(102, 102, 102),
                ClickToClose = true
            };
            listBox.Items.AddRange(items.OfType<object>().ToArray());
            double textMax;
            using (var graphics = CreateGraphics())
                textMax = listBox.Items.OfType<object>().Select(o => listBox.GetItemText(o)).
                                Max(s => Math.Ceiling(graphics.MeasureString(s, listBox.Font).Width));
            listBox.Size =
                new Size(
                    Convert.ToInt32(Math.Max(Width - PaddingExtra.Horizontal,
                                             textMax + 9.GetScaledValue(DpiEx.ScaleXY.X) +
                                             (listBox.Items.Count > MaxDropDownItems ? 20 : 0))),
                    Convert.ToInt32(Math.Max(0, Math.Min(listBox.Items.Count, MaxDropDownItems)) * listBox.ItemHeight +
                                    2.GetScaledValue(DpiEx.ScaleXY.Y)));
            // A valid index selects by position. With no index, the list tries SelectedItem, or
            // the button Text when no item is set.
            if (SelectedIndex != -1)
            {
                if (listBox.Items.Count > SelectedIndex)
                    listBox.SelectedIndex = SelectedIndex;
            }
            else
                listBox.SelectedItem = (object) SelectedItem ?? Text;
            // Picking a row writes back through SelectedItem, which then updates the index, Text
            // and events.
            listBox.SelectedIndexChanged += (sender, args) => SelectedItem = (TItem) ((ListBox) sender).SelectedItem;
            DropDownMenu = new Popup(listBox) {Host = {BackColor = Color.FromArgb(246, 247, 247)}};
        }

        private void InitializeComponent()
        {
            SuspendLayout();
            FlatAppearance.BorderColor = Color.FromArgb(0, 0, 0, 0);
            FlatAppearance.BorderSize = 0;
            FlatAppearance.CheckedBackColor = Color.Transparent;
            FlatAppearance.MouseDownBackColor = Color.Transparent;
            FlatAppearance.MouseOverBackColor = Color.Transparent;
            ResumeLayout(false);
        }
    }

    /// <summary>
    /// Non-generic form for items of any type.
    /// </summary>
    public class ImageComboBox : ImageComboBox<object>
    {
        protected override bool CanDrawBackgroundDesignMode()
        {
            return GetType() == typeof (ImageComboBox);
        }
    }
}
