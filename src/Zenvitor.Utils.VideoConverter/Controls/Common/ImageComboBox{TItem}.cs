/*
 * A drop-down button that works as a combo box. It keeps a list of typed items plus a selected
 * index and a selected item that are kept in step with each other, and shows the items in a popup
 * list box. Setting Items rebuilds the popup. If the popup has not been built, the first
 * mouse-down builds it. Picking a row in the list box sets SelectedItem, which then updates
 * SelectedIndex, Text and the list box's own selection, raising the matching change events.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    [DefaultProperty("SelectedItem")]
    [DefaultEvent("SelectedItemChanged")]
    public class ImageComboBox<TItem> : ImageDropDownButton
    {
        /// <summary>
        /// Backing store for Items. The Items getter returns a copy, so outside code can only
        /// change the list through the setter, which also rebuilds the popup.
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

        [Localizable(false)]
        [Browsable(false)]
        public ReadOnlyCollection<TItem> Items
        {
            // Synchronized locks on this instance, so a read cannot interleave with a replacement
            // of the list.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get => _itemsCollection.ToList().AsReadOnly();

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // A null value leaves the list empty, and CreateDropDownMenu then disposes any old
                // popup and leaves none.
                _itemsCollection.Clear();

                if (value != null)
                    value.ForEach(item => _itemsCollection.Add(item));

                CreateDropDownMenu();
            }
        }

        public int SelectedIndex
        {
            get => _selectedIndex;
            set
            {
                var prevVal = SelectedIndex;
                // The value is bounded to -1 and Count - 1. With 3 items, 7 becomes 2 and -5
                // becomes -1. With no items, any value becomes -1.
                if (SetProperty(ref _selectedIndex, value.Clamp(-1, _itemsCollection.Count - 1),
                    () => SelectedIndex))
                {
                    OnSelectedIndexChanged(DataChangedEventArgs.Create(prevVal, SelectedIndex));

                    // An index of -1 clears an item of the list, but keeps one that is not in it.
                    if (_itemsCollection.Count > 0 && SelectedIndex.IsClamp(0, _itemsCollection.Count - 1))
                        SelectedItem = _itemsCollection[SelectedIndex];
                    else if (_itemsCollection.IndexOf(SelectedItem) != -1)
                        SelectedItem = default(TItem);
                }
            }
        }

        public TItem SelectedItem
        {
            get => _selectedItem;
            set
            {
                var prevVal = SelectedItem;
                if (SetProperty(ref _selectedItem, value, () => SelectedItem))
                {
                    OnSelectedItemChanged(DataChangedEventArgs.Create(prevVal, SelectedItem));

                    // This assigns the index back, and the index setter may assign the same item
                    // here again. An item that is not in the list gets index -1, and the index
                    // setter keeps that item.
                    SelectedIndex = _itemsCollection.IndexOf(SelectedItem);
                    // Convert.ToString turns a null item into an empty string.
                    Text = Convert.ToString(SelectedItem);

                    // Keeps an already built list box highlighting the same item.
                    if (DropDownMenu is Popup popup)
                        if (popup.Host.Control is ListBox listBox)
                            listBox.SelectedItem = SelectedItem;
                }
            }
        }

        [DefaultValue(8)]
        public int MaxDropDownItems { get; set; }

        [Browsable(false)]
        [DefaultValue(false)]
        [Bindable(false)]
        [SettingsBindable(false)]
        public bool SplitMode { private get; set; }

        [DefaultValue(false)]
        [Browsable(false)]
        [Bindable(false)]
        [SettingsBindable(false)]
        public bool ShowAsForm { private get; set; }

        public event EventHandler<DataChangedEventArgs<int>> SelectedIndexChanged;
        public event EventHandler<DataChangedEventArgs<TItem>> SelectedItemChanged;
        /// <summary>
        /// Design-mode background drawing applies to this exact type only, not to subclasses.
        /// </summary>
        protected override bool CanDrawBackgroundDesignMode() => GetType() == typeof(ImageComboBox<TItem>);

        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            // Builds the popup on demand when Items was never assigned.
            if (DropDownMenu == null)
                CreateDropDownMenu();

            base.OnMouseDown(mevent);
        }

        /// <summary>
        /// Always disposes the old popup first. With no items, DropDownMenu stays null and there is
        /// nothing to drop down.
        /// </summary>
        protected virtual void CreateDropDownMenu()
        {
            if (DropDownMenu != null)
            {
                DropDownMenu.Dispose();
                DropDownMenu = null;
            }

            var items = Items;
            if (!items.IsNullOrEmpty())
            {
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

                using (var g = CreateGraphics())
                {
                    // Finds the pixel width of the widest item text, rounded up.
                    var listBoxItemWidth = listBox.Items.OfType<object>()
                        .Select(o => listBox.GetItemText(o))
                        .Max(s => Math.Ceiling(g.MeasureString(s, listBox.Font).Width));

                    // The width is the larger of the button width minus its extra horizontal
                    // padding and the widest text plus 9 scaled pixels, plus 20 when rows overflow
                    // and need scrolling. The height shows at most MaxDropDownItems rows. For
                    // example, 12 items, a limit of 8 and a row height of 20 give 8 * 20 + 2 =
                    // 162.
                    listBox.Size = new Size((int) Math.Max(Width - PaddingExtra.Horizontal,
                        listBoxItemWidth + 9.GetScaledValue(DpiEx.ScaleXY.X) +
                        (listBox.Items.Count > MaxDropDownItems ? 20 : 0)),
                        Convert.ToInt32(Math.Max(0, Math.Min(listBox.Items.Count, MaxDropDownItems)) *
                                        listBox.ItemHeight + 2.GetScaledValue(DpiEx.ScaleXY.Y)));
                }

                // The guard avoids setting an index past the end of the list box.
                if (SelectedIndex != -1)
                {
                    if (listBox.Items.Count > SelectedIndex)
                        listBox.SelectedIndex = SelectedIndex;
                }
                else
                    listBox.SelectedItem = (object) SelectedItem ?? Text;

                // The handler is attached after the initial selection, so setting that selection
                // does not feed back into SelectedItem.
                listBox.SelectedIndexChanged +=
                    (sender, args) => { SelectedItem = (TItem) ((ListBox) sender).SelectedItem; };

                var popup = new Popup(listBox);
                popup.Host.BackColor = Color.FromArgb(246, 247, 247);

                DropDownMenu = popup;
            }
        }

        /// <summary>
        /// Makes the flat border invisible and stops the button from changing colour on hover,
        /// press or check.
        /// </summary>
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


        public void OnSelectedIndexChanged(DataChangedEventArgs<int> e)
        {
            SelectedIndexChanged?.Invoke(this, e);
        }

        public void OnSelectedItemChanged(DataChangedEventArgs<TItem> e)
        {
            SelectedItemChanged?.Invoke(this, e);
        }
    }
}
