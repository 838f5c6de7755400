/*
 * Makes a tab item react to left clicks only on release when the tab is not selected or when the
 * click lands on the item itself.
 */
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Controls
{
    public class ColorPickerTabItem : TabItem
    {
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            if (e.Source == this || !IsSelected)
            {
                e.Handled = true;
            }
            else
                base.OnMouseLeftButtonDown(e);
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            if (e.Source == this||!IsSelected)
            {
                // Under the same condition, the base press handler runs at release time.
                base.OnMouseLeftButtonDown(e);
            }
            base.OnMouseLeftButtonUp(e);
        }
    }
}
