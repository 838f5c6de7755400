/*
 * A radio button that becomes checked as soon as the left button is pressed rather than on
 * release. It carries its own Content, Menus and MenuTemplate properties for bindings.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    class RichRadioButton : RadioButton
    {
       

        public static readonly DependencyProperty MenuTemplateProperty = DependencyProperty.Register("MenuTemplate", typeof(DataTemplate), typeof(RichRadioButton), new PropertyMetadata(null));
        public static readonly DependencyProperty MenusProperty = DependencyProperty.Register("Menus", typeof(IEnumerable<object>), typeof(RichRadioButton), new PropertyMetadata(null));
        /// <summary>
        /// Registered on this class under the name Content, so it is a separate property from
        /// ContentControl.ContentProperty; values set through this class land here, not in the base
        /// content.
        /// </summary>
        public static readonly new DependencyProperty ContentProperty = DependencyProperty.Register("Content", typeof(object), typeof(RichRadioButton), new PropertyMetadata(null));
        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseLeftButtonDown(e);
            
            IsChecked = true;

        }
        public new object Content
        {
            get { return GetValue(ContentProperty); }
            set { SetValue(ContentProperty, value); }
        }
       

    }
}
