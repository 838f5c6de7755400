/*
 * Extends a combo box with an optional extra content slot, a drop-down that can be centred under
 * the box, and a repeated SelectionChanged when the user picks the item that was already selected.
 * The template parts are fetched in OnApplyTemplate. The extension part's visibility follows
 * whether Extension is set, and it is re-synced there, on Loaded and on each Extension change.
 * Pressing the mouse records the clicked data item, opening the drop-down records the current
 * selection, and closing compares the two.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    /// <summary>
    /// Centring the drop-down needs PART_Popup with a FrameworkElement child.
    /// </summary>
    [TemplatePart(Name = "Part_Extension", Type = typeof(ContentControl))]
    [TemplatePart(Name = "PART_Popup", Type = typeof(Popup))]
    class RichComboBox : System.Windows.Controls.ComboBox
    {
       
        public static readonly DependencyProperty DropMinWidthProperty =DependencyProperty.Register("DropMinWidth", typeof(double), typeof(RichComboBox), new PropertyMetadata(0.0)); 

        public static readonly DependencyProperty DropVerticalContentAlignmentProperty = DependencyProperty.Register("DropVerticalContentAlignment", typeof(VerticalAlignment), typeof(RichComboBox), new PropertyMetadata(VerticalAlignment.Center));
        public static readonly DependencyProperty DropHorizontalContentAlignmentProperty = DependencyProperty.Register("DropHorizontalContentAlignment", typeof(HorizontalAlignment), typeof(RichComboBox), new PropertyMetadata(HorizontalAlignment.Left));
        public static readonly DependencyProperty IsPopupCenterProperty = DependencyProperty.Register("IsPopupCenter", typeof(bool), typeof(RichComboBox), new PropertyMetadata(false));
        public static readonly DependencyProperty CornerRadiusProperty = DependencyProperty.Register("CornerRadius", typeof(CornerRadius), typeof(RichComboBox), new PropertyMetadata(new CornerRadius(0)));
        /// <summary>
        /// Set from the template in OnApplyTemplate; it stays null until then, or when the template
        /// has no such part.
        /// </summary>
        private ContentControl contenControlExt;
        private Popup popup;
        public static readonly DependencyProperty ContentHoverForegroundProperty = DependencyProperty.Register("ContentHoverForeground", typeof(Brush), typeof(RichComboBox), new PropertyMetadata(null));
       

        public static readonly DependencyProperty ExtensionProperty =
        DependencyProperty.Register("Extension", typeof(object), typeof(RichComboBox),
            new PropertyMetadata(null, OnExtensionChanged));

       

        public static readonly DependencyProperty ContentTemplateProperty = DependencyProperty.Register("ContentTemplate", typeof(DataTemplate), typeof(RichComboBox), new PropertyMetadata(null));

        

        /// <summary>
        /// The selection captured when the drop-down opens, compared on close with the item the
        /// user pressed.
        /// </summary>
        private object lastSelectedItem;
        /// <summary>
        /// The data item under the last mouse press, cleared on every close.
        /// </summary>
        private object _clickedItem;
        public RichComboBox()
        {
            Loaded += RichComboBox_Loaded;
        }
       

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            var d = e.OriginalSource as FrameworkElement;
            if (d != null)
            {
                // Items are identified through the DataContext of the pressed element, which for a
                // drop-down row is its data item. Presses on elements whose DataContext is not in
                // Items leave the last recorded item in place.
                var item = d.DataContext;
                if (Items.Contains(item))
                {
                    _clickedItem = item;
                } 
            }
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            
        }

        protected override void OnDropDownOpened(EventArgs e)
        {
            base.OnDropDownOpened(e);
            lastSelectedItem = this.SelectedItem;
            // With IsPopupCenter false, the popup keeps the offset the template gives it.
            if (IsPopupCenter == false)
                return;
            var cotent= popup.Child as FrameworkElement;
           
            
            // A zero width means the child has not been measured yet, so it is measured with
            // unbounded space to get its natural width.
            if (cotent.DesiredSize.Width == 0)
            {
                cotent.Measure(new Size(double.MaxValue, double.MaxValue));
            }
            var popup_width = cotent.DesiredSize.Width;
            // Centres the popup on the box, e.g. a box 120 wide and a popup 200 wide give -40,
            // shifting the popup 40 left so both centres line up.
            var result= (ActualWidth - popup_width) / 2;
            popup.HorizontalOffset =result;
        }
        protected override void OnDropDownClosed(EventArgs e)
        {
            base.OnDropDownClosed(e);
            if (SelectedItem != null)
            {
                // When the pressed item is the one already selected, the selection does not change
                // and the base raises no SelectionChanged. One is raised here instead, with
                // nothing removed and the selected item as added, so handlers can react to a
                // reselect.
                if (_clickedItem == lastSelectedItem)
                {  
                    SelectionChangedEventArgs args = new SelectionChangedEventArgs(SelectionChangedEvent, new List<object>(), new List<object> { SelectedItem }); 
                    RaiseEvent(args); 
                }
            }
            // Cleared so that a press from an earlier opening can't match on the next close.
            _clickedItem = null;  
        }


        private void RichComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            // OnApplyTemplate may run after Loaded when the box starts collapsed, and then sets
            // the part's visibility itself. Template and hover
            // brush fall back to ItemTemplate and Foreground only when left unset.
            if (contenControlExt != null)
                contenControlExt.Visibility = Extension != null ? Visibility.Visible : Visibility.Collapsed;
            if (ContentTemplate == null)
                ContentTemplate = ItemTemplate;
            if (ContentHoverForeground == null)
                ContentHoverForeground = Foreground; 
        }

        public DataTemplate ContentTemplate
        {
            get { return (DataTemplate)base.GetValue(ContentTemplateProperty); }
            set { base.SetValue(ContentTemplateProperty, value); }
        }
        public double DropMinWidth
        {
            get { return (double)this.GetValue(DropMinWidthProperty); }
            set { this.SetValue(DropMinWidthProperty, value); }
        }
        public object Extension
        {
            get { return this.GetValue(ExtensionProperty); }
            set { this.SetValue(ExtensionProperty, value); }
        }
        public Brush ContentHoverForeground
        {
            get { return (Brush)this.GetValue(ContentHoverForegroundProperty); }
            set { this.SetValue(ContentHoverForegroundProperty, value); }
        }
        public CornerRadius CornerRadius
        {
            get { return (CornerRadius)this.GetValue(CornerRadiusProperty); }
            set { this.SetValue(CornerRadiusProperty, value); }
        }
        public HorizontalAlignment DropHorizontalContentAlignment
        {
            get { return (HorizontalAlignment)this.GetValue(DropHorizontalContentAlignmentProperty); }
            set { this.SetValue(DropHorizontalContentAlignmentProperty, value); }
        }
        public VerticalAlignment DropVerticalContentAlignment
        {
            get { return (VerticalAlignment)this.GetValue(DropVerticalContentAlignmentProperty); }
            set { this.SetValue(DropVerticalContentAlignmentProperty, value); }
        }
        public bool IsPopupCenter
        {
            get { return (bool)this.GetValue(IsPopupCenterProperty); }
            set { this.SetValue(IsPopupCenterProperty, value); }
        }

        private static void OnExtensionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var cc = d as RichComboBox;
            // Before the template is applied the part is null and nothing is done; OnApplyTemplate
            // sets the visibility at that point.
            if (cc != null && cc.contenControlExt != null)
            {
                cc.contenControlExt.Visibility = e.NewValue != null ? Visibility.Visible : Visibility.Collapsed;
            }
        }
        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonDown(e);
        }
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The part names are compared exactly, including the mixed-case Part_Extension.
            contenControlExt = GetTemplateChild("Part_Extension") as ContentControl;
            if (contenControlExt != null)
                contenControlExt.Visibility = Extension != null ? Visibility.Visible : Visibility.Collapsed;
            popup = GetTemplateChild("PART_Popup") as Popup; 
             
        }
    }
}
