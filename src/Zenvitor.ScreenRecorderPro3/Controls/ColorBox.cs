/*
 * A colour picker control whose template supplies up to 26 swatch borders, each wrapping a filled
 * rectangle, plus an optional main border. After the template is applied, the border, hit area and
 * colour of each swatch are held in three lists at the same index. A left press inside a swatch
 * sets SelectedColor to that swatch's colour, and a press on the main border opens the Windows
 * Forms colour dialog once the current input event has finished. Mouse moves keep at most one
 * swatch highlighted by swapping its border background.
 */
using Zenvitor.Utils.Imaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace Zenvitor.ScreenRecorderPro3.Controls
{
    public class ColorBox : Control
    {
        /// <summary>
        /// These are parallel lists: entry i of subBorders, subRects and subColors describes the
        /// same swatch, and OnApplyTemplate fills all three together.
        /// </summary>
        private List<Border> subBorders = new List<Border>();
        private List<Rect> subRects = new List<Rect>();
        private List<Color> subColors = new List<Color>();
        private static readonly System.Windows.Media.Brush normalBorderBrush = new SolidColorBrush
            (
                System.Windows.Media.Color.FromRgb(0x99, 0x99, 0x99)
            );

        private static readonly System.Windows.Media.Brush hoverBorderBrush = new SolidColorBrush
            (
                System.Windows.Media.Color.FromRgb(0xFF, 0xFF, 0xFF)
            );

        /// <summary>
        /// Index into subBorders of the swatch drawn with the hover brush, or -1 when no swatch is
        /// highlighted.
        /// </summary>
        private int hoveredBorderIndex = -1;

        /// <summary>
        /// Defaults to opaque red and binds two-way by default, so a plain binding gets picked
        /// colours written back to its source.
        /// </summary>
        public static readonly DependencyProperty SelectedColorProperty
            = DependencyProperty.Register("SelectedColor", typeof(Color), typeof(ColorBox),
                new FrameworkPropertyMetadata(System.Windows.Media.Color.FromRgb(0xFF, 0x00, 0x00), FrameworkPropertyMetadataOptions.AffectsMeasure | FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        /// <summary>
        /// True only while the colour dialog is open, so a template or binding can react to the
        /// modal session.
        /// </summary>
        public static readonly DependencyProperty IsChoosingColorProperty
            = DependencyProperty.Register("IsChoosingColor", typeof(bool), typeof(ColorBox),
                new FrameworkPropertyMetadata(false));

        public Color SelectedColor
        {
            get { return (Color)GetValue(SelectedColorProperty); }
            set { SetValue(SelectedColorProperty, value); }
        }

        public bool IsChoosingColor
        {
            get { return (bool)GetValue(IsChoosingColorProperty); }
            set { SetValue(IsChoosingColorProperty, value); }
        }

        static ColorBox()
        {
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(ColorBox),
                new FrameworkPropertyMetadata(typeof(ColorBox)));
        }

        private Border mainBorder;
        /// <summary>
        /// Hit area of the main border in the border's own coordinates, built from its Width and
        /// Height when the template is applied.
        /// </summary>
        private Rect mainRect;
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            // Positions are taken relative to each border, so a rectangle at 0,0 with the border's
            // size is enough to tell whether the press landed on it.
            if (mainBorder != null &&
                mainRect.Contains(e.GetPosition(mainBorder)))
            {
                // The modal dialog is queued on the dispatcher so the current mouse handler
                // returns first; the press is not passed on to the base handler.
                this.Dispatcher.BeginInvoke(new Action(SelectColorFromDialog));
                return;
            }
            else
            {
                for (int i = 0; i < subBorders.Count; i++)
                {
                    var v = subBorders[i];
                    // Swatches are tested in list order, and the first one hit decides the colour.
                    if (subRects[i].Contains(e.GetPosition(v)))
                    {
                        SelectedColor = subColors[i];
                        return;
                    }
                }
             }
            base.OnMouseLeftButtonDown(e);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
        
            var preborder = hoveredBorderIndex >= 0 && hoveredBorderIndex < subBorders.Count ? subBorders[hoveredBorderIndex] : null;
            // While the pointer stays inside the swatch that is already highlighted, nothing
            // changes and no other border is tested.
            if (preborder != null && subRects[hoveredBorderIndex].Contains(e.GetPosition(preborder)))
            {
                return;
            }

            var curBorder = (Border)null;
            // Example: the pointer moves from swatch 3 to swatch 4; swatch 3 no longer contains
            // it, so this loop paints swatch 4 with the hover brush and stores index 4, and swatch
            // 3 is then reset to the normal brush below.
            for (int i = 0; i < subBorders.Count; i++)
            {
                var v = subBorders[i];
                if (subRects[i].Contains(e.GetPosition(v)))
                {
                    this.hoveredBorderIndex = i;
                    v.Background = hoverBorderBrush;
                    curBorder = v;    
                    break;
                }
            }

            if (curBorder == null)
            {
                this.hoveredBorderIndex = -1;
            }
            // The previous border can never be the newly highlighted one, because that case
            // returned early above.
            if (preborder != null)
            {
                preborder.Background = normalBorderBrush;
            }
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            this.mainBorder = this.Template.FindName("Part_BorderMain", this) as Border;
            mainRect = this.mainBorder != null ? new Rect(0, 0, mainBorder.Width, mainBorder.Height) : Rect.Empty;
            // Parts are looked up by name from Part_Border0 to Part_Border25 and missing ones are
            // skipped, so a list index can differ from the number in the part's name.
            for (int i = 0; i < 26; i++)
            {
                var v = this.Template.FindName("Part_Border" + i.ToString(), this) as Border;
                if (v != null)
                {
                    v.Background = normalBorderBrush;
                    subBorders.Add(v);
                    subRects.Add(new Rect(0, 0, v.Width, v.Height));

                    var s = this.Template.FindName("Part_Rect" + i.ToString(), this) as Rectangle;
                    // A swatch whose Part_Rect is missing or not filled with a solid brush gets
                    // black.
                    subColors.Add(s != null && s.Fill is SolidColorBrush ? (s.Fill as SolidColorBrush).Color : Color.FromRgb(0, 0, 0));
                }
            }
        }

        private void SelectColorFromDialog()
        {
            // The flag is cleared in finally, so it returns to false even if the dialog throws.
            IsChoosingColor = true;
            try
            {
                var colorDlg = new System.Windows.Forms.ColorDialog()
                {
                    AllowFullOpen = true,
                    FullOpen = true,
                    ShowHelp = true
                };
                var curColor = SelectedColor;
                // The dialog opens on the current colour; alpha is carried in neither direction,
                // so a picked colour always comes back opaque.
                colorDlg.Color = System.Drawing.Color.FromArgb(curColor.R, curColor.G, curColor.B);
                if (colorDlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    var clr = colorDlg.Color;
                    SelectedColor = System.Windows.Media.Color.FromRgb(clr.R, clr.G, clr.B);
                }
            }
            finally
            {
                IsChoosingColor = false;
            }
        }
    }
}
