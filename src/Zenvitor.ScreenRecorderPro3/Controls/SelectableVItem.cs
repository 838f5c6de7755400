/*
 * A templated control that becomes selected when left-clicked and reports every change of
 * IsSelected through the IsSelectedChanged event. Its look comes from a default style keyed by its
 * own type. Changes to IsSelected or Text request a re-render.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class SelectableVItem : Control
    {
        public SelectableVItem()
        {
             
        }

        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public static readonly DependencyProperty IsSelectedProperty =
            DependencyProperty.Register(
                "IsSelected", 
                typeof(bool), 
                typeof(SelectableVItem),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender)); 

        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register(
                "Text", 
                typeof(string),
                typeof(SelectableVItem), 
                new FrameworkPropertyMetadata("",
                    FrameworkPropertyMetadataOptions.AffectsRender));

        static SelectableVItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(
                typeof(SelectableVItem),
                new FrameworkPropertyMetadata(typeof(SelectableVItem)));
        }

        /// <summary>
        /// Starts with an empty handler, so raising the event never needs a null check.
        /// </summary>
        public event EventHandler IsSelectedChanged = (a, c) => { };

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // Only ever sets true; clearing the selection is left to callers. Clicking an item
            // that is already selected raises no event, because the value doesn't change.
            IsSelected = true;
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            // Fires for changes both to true and to false.
            if (e.Property.Name == nameof(IsSelected))
            {
                IsSelectedChanged(this, EventArgs.Empty);
            }
        }
    }
}
