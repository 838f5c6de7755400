/*
 * Provides a combo box for picking a subtitle style, where each item is a SubtitleStyleColors
 * combining a text shadow, background and border color. The constructor builds three style
 * variants for each of sixteen colors. When a non-empty style is selected, DrawBackground paints a
 * sample string in that style and DrawImage and DrawText are skipped; otherwise the base image and
 * text are drawn and GetText returns the localized "none". CreateDropDownMenu rebuilds a popup
 * table with a "none" cell on top and one sample cell per variant and color, and clicking any cell
 * sets SelectedItem and closes the popup.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls;
using Zenvitor.VideoConverter.Resources;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class ImageComboBoxSubtitleStyles : ImageComboBox<SubtitleStyleColors>
    {
        #region Constants

        /// <summary>
        /// Drawn in the selected preview and in every drop-down cell; its measured size also sets
        /// the size of each table cell.
        /// </summary>
        private const string SampleText = "Subtitle Style Sample";

        #endregion

        #region Fields

        /// <summary>
        /// Indexed as [variant][color]: three variants of sixteen entries each, shown in the
        /// drop-down as column i and row j + 1.
        /// </summary>
        private readonly SubtitleStyleColors[][] _styles;
        /// <summary>
        /// Sixteen colors, each turned into one style per variant; this order is the row order in
        /// the drop-down.
        /// </summary>
        private readonly Color[] _colors = { 
                                             Color.FromArgb(-16777216),
                                             Color.FromArgb(-1),
                                             Color.FromArgb(-15321072),
                                             Color.FromArgb(-16032610),
                                             Color.FromArgb(-15564154),
                                             Color.FromArgb(-10767558),
                                             Color.FromArgb(-6375644),
                                             Color.FromArgb(-2442711),
                                             Color.FromArgb(-2780382),
                                             Color.FromArgb(-3313380),
                                             Color.FromArgb(-3654365),
                                             Color.FromArgb(-1795420),
                                             Color.FromArgb(-7467677),
                                             Color.FromArgb(-11986571),
                                             Color.FromArgb(-13293958),
                                             Color.FromArgb(-15710580)
                                         };
        /// <summary>
        /// Base format shared by measuring and by every drop-down label: centered, no wrapping,
        /// ellipsis trimming. DrawBackground copies it with Near alignment instead.
        /// </summary>
        private readonly StringFormat _stringFormat = new StringFormat(StringFormat.GenericTypographic)
        {
            Alignment = StringAlignment.Center,
            LineAlignment = StringAlignment.Center,
            Trimming = StringTrimming.EllipsisCharacter,
            FormatFlags = StringFormatFlags.NoWrap
        };

        #endregion

        #region Constructors

        public ImageComboBoxSubtitleStyles()
        {
            // Variant 0 uses the color for shadow and border, variant 1 only for the background,
            // and variant 2 only for the border. For example _colors[3] yields three styles:
            // shadow plus border, background only, border only. Unset parts stay Color.Empty,
            // which the drawing code skips.
            _styles = Enumerable.Range(0, 3).Select(i => _colors.Select(color => new SubtitleStyleColors
            {
                TextShadowColor = i == 0 ? color : Color.Empty,
                TextBackColor = i == 1 ? color : Color.Empty,
                TextBorderColor = i != 1 ? color : Color.Empty
            }).ToArray()).ToArray();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Null falls back to Fonts.Font12. Only the family, style, charset and vertical flag are
        /// used, because the size is always fixed at 10.5 points.
        /// </summary>
        public Font SampleTextFont { get; set; }

        /// <summary>
        /// Color.Empty falls back to white.
        /// </summary>
        public Color SampleTextColor { get; set; }

        #endregion

        #region Methods

        protected override bool CanDrawBackgroundDesignMode()
        {
            // True only when the runtime type is exactly this class, so subclasses do not get this
            // design-mode background drawing.
            return GetType() == typeof(ImageComboBoxSubtitleStyles);
        }

        protected override void DrawBackground(Graphics g, RectangleF rect)
        {
            // The base background is painted first so the preview lies on top of it.
            base.DrawBackground(g, rect);

            // With no selection or an empty style nothing more is drawn here, and DrawImage and
            // DrawText show the base content instead.
            if (SelectedItem != null && !SelectedItem.IsEmpty)
            {
                var fontSample = SampleTextFont ?? Fonts.Font12;
                var colorSample = !SampleTextColor.IsEmpty ? SampleTextColor : Color.White;

                using (var font = new Font(fontSample.FontFamily, 10.5F, fontSample.Style, GraphicsUnit.Point, fontSample.GdiCharSet, fontSample.GdiVerticalFont))
                using (var stringFormat = new StringFormat(_stringFormat) { Alignment = StringAlignment.Near })
                using (var graphicsPath = new GraphicsPath())
                {
                    // The text area starts 10 scaled pixels in from the left edge and keeps the
                    // full height, so the sample is vertically centered.
                    var textRectangle = Rectangle.Round(RectangleF.FromLTRB(rect.Left + DpiEx.GetScaledValue(10, DpiEx.ScaleXY.X),
                        rect.Top, rect.Right, rect.Bottom));
                    // The font's point size is multiplied by the X factor from UnitToPixelFactors
                    // before it is passed to the path as the em size.
                    graphicsPath.AddString(SampleText, font.FontFamily, (int)font.Style, font.Size * font.Unit.UnitToPixelFactors().X,
                        textRectangle, stringFormat);

                    // The background box is filled first so that the shadow, border and glyph fill
                    // are all drawn over it.
                    if (!SelectedItem.TextBackColor.IsEmpty)
                    {
                        using (var textBackColor = new SolidBrush(SelectedItem.TextBackColor))
                        {
                            var measuredSize = g.MeasureString(SampleText, font, PointF.Empty, stringFormat);
                            // The size is measured at the origin, and the box is then placed at
                            // the text's left edge and centered vertically. For example, a height
                            // of 30 and a measured height of 16 put its top 7 pixels down. It is
                            // then inflated by 3 scaled pixels on each side and 1 scaled pixel
                            // above and below.
                            var fillRect = new RectangleF(new PointF(textRectangle.Left, textRectangle.Top + (textRectangle.Height - measuredSize.Height) / 2),
                                measuredSize);
                            fillRect.Inflate(DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X), DpiEx.GetScaledValue(1, DpiEx.ScaleXY.Y));
                            g.FillRectangle(textBackColor, fillRect);
                        }
                    }

                    if (!SelectedItem.TextShadowColor.IsEmpty)
                    {
                        // The same path is stroked three times, with each translation adding to
                        // the one before, so the copies land 0.5, 1.0 and 1.5 scaled pixels down
                        // and to the right.
                        using (var textShadowColor = new Pen(SelectedItem.TextShadowColor, DpiEx.GetScaledValue(2.5F, DpiEx.ScaleXY.X)))
                        {
                            g.TranslateTransform(DpiEx.GetScaledValue(0.5F, DpiEx.ScaleXY.X),
                                DpiEx.GetScaledValue(0.5F, DpiEx.ScaleXY.Y));
                            g.DrawPath(textShadowColor, graphicsPath);

                            g.TranslateTransform(DpiEx.GetScaledValue(0.5F, DpiEx.ScaleXY.X),
                                DpiEx.GetScaledValue(0.5F, DpiEx.ScaleXY.Y));
                            g.DrawPath(textShadowColor, graphicsPath);

                            g.TranslateTransform(DpiEx.GetScaledValue(0.5F, DpiEx.ScaleXY.X),
                                DpiEx.GetScaledValue(0.5F, DpiEx.ScaleXY.Y));
                            g.DrawPath(textShadowColor, graphicsPath);

                            // Clears the accumulated offset so the border and fill are drawn in
                            // place. This also clears any other transform set on g.
                            g.ResetTransform();
                        }
                    }

                    if (!SelectedItem.TextBorderColor.IsEmpty)
                    {
                        // The pen is centered on the glyph edges, so the fill drawn afterwards
                        // covers its inner half.
                        using (var textBorderColor = new Pen(SelectedItem.TextBorderColor, DpiEx.GetScaledValue(2.5F, DpiEx.ScaleXY.X)))
                        {
                            g.DrawPath(textBorderColor, graphicsPath);
                        }
                    }

                    using (var textColor = new SolidBrush(colorSample))
                    {
                        // Filled last so the glyphs cover the inner parts of the shadow and border
                        // strokes.
                        g.FillPath(textColor, graphicsPath);
                    }
                }
            }
        }

        protected override void DrawImage(Graphics g, RectangleF rect)
        {
            // The style preview replaces the image whenever a real style is selected.
            if (SelectedItem == null || SelectedItem.IsEmpty)
            {
                base.DrawImage(g, rect);
            }
        }

        protected override void DrawText(Graphics g, RectangleF rect, string text, StringFormat stringFormat)
        {
            // The base text is drawn only when there is no preview to stand in for it.
            if (SelectedItem == null || SelectedItem.IsEmpty)
            {
                base.DrawText(g, rect, text, stringFormat);
            }
        }

        protected override string GetText()
        {
            // Null and the empty style both display the localized "none".
            return SelectedItem == null || SelectedItem.IsEmpty ? Languages.Get("none", false) : base.GetText();
        }

        /// <summary>
        /// Builds a new popup on every call, disposing the previous one first.
        /// </summary>
        protected override void CreateDropDownMenu()
        {
            // Clean up
            if (DropDownMenu != null)
            {
                DropDownMenu.Dispose();
                DropDownMenu = null;
            }

            var fontSample = SampleTextFont ?? Fonts.Font12;
            var colorSample = !SampleTextColor.IsEmpty ? SampleTextColor : Color.White;
            // Not disposed here, because every sample label below is given this font.
            var font = new Font(fontSample.FontFamily, 10.5F, fontSample.Style, GraphicsUnit.Point, fontSample.GdiCharSet, fontSample.GdiVerticalFont);

            RectangleF rectText;

            using (var graphics = CreateGraphics())
            {
                var measuredSizeSample = graphics.MeasureString(SampleText, font, PointF.Empty, _stringFormat);
                rectText = new RectangleF(PointF.Empty, measuredSizeSample);
                // The cell size is the measured sample inflated by 12 scaled pixels horizontally
                // and 6 vertically on each side. For example, 150×16 becomes 174×28.
                rectText.Inflate(DpiEx.GetScaledSize(12, 6));
            }

            var panelStyles = new TableLayoutPanelEx
            {
                AutoScroll = true,
                BackColor = Color.FromArgb(63, 73, 87),
                Padding = DpiEx.GetScaledPadding(new Padding(4)),
            };
            panelStyles.Scroll += (sender, args) => ((Control)sender).Update();
            // One absolute column per variant, plus a trailing percent column.
            panelStyles.ColumnCount = _styles.Length + 1;
            Enumerable.Range(0, panelStyles.ColumnCount - 1).ForEach(i => panelStyles.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, rectText.Width)));
            panelStyles.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, DpiEx.GetScaledValue(8, DpiEx.ScaleXY.X)));
            // One row for "none", one for each color, and a trailing spacer row: 16 + 2 = 18 rows.
            // The first 17 rows get the cell height, and the last is 8 scaled pixels.
            panelStyles.RowCount = _styles.Max(colorses => colorses.Length) + 2;
            Enumerable.Range(0, panelStyles.RowCount - 1).ForEach(i => panelStyles.RowStyles.Add(new RowStyle(SizeType.Absolute, rectText.Height)));
            panelStyles.RowStyles.Add(new RowStyle(SizeType.Absolute, DpiEx.GetScaledValue(8, DpiEx.ScaleXY.X)));

            var rectValid = RectangleToScreen(ClientRectangle);
            var rectWorking = Screen.GetWorkingArea(this);
            // The natural height is the vertical padding plus all absolute rows, including the
            // spacer.
            var height = panelStyles.Padding.Vertical +
                (int)Math.Ceiling(panelStyles.RowStyles.OfType<RowStyle>().Where(style => style.SizeType == SizeType.Absolute).Sum(style => style.Height));
            // If that height does not fit between the control's bottom and the bottom of the
            // working area, a vertical scrollbar is expected and its width is added below.
            var switchVertical = height > rectWorking.Bottom - rectValid.Bottom;
            // Clamp is applied with 240 and the space below the control, and the result is reduced
            // by 20.
            height = height.Clamp(240, rectWorking.Bottom - rectValid.Bottom) - 20;
            var width = panelStyles.Padding.Horizontal + (switchVertical ? SystemInformation.VerticalScrollBarWidth : 0) +
                (int)Math.Ceiling(panelStyles.ColumnStyles.OfType<ColumnStyle>().Where(style => style.SizeType == SizeType.Absolute).Sum(style => style.Width));
            panelStyles.Size = new Size(width, height);

            // Adds back, one pixel at a time, the 20 subtracted above.
            Enumerable.Range(0, 20).ForEach(i => panelStyles.Height++);

            var dropDown = new Popup(panelStyles)
            {
                Padding = new Padding(1),
                ShowingAnimation = PopupAnimations.TopToBottom | PopupAnimations.Slide,
                HidingAnimation = PopupAnimations.BottomToTop | PopupAnimations.Slide
            };
            dropDown.Host.BackColor = Color.FromArgb(78, 90, 108);
            DropDownMenu = dropDown;
            // Layout is suspended while the 49 labels are added, and the finally block resumes it
            // even if adding one throws.
            panelStyles.SuspendLayout();
            try
            {
                panelStyles.Controls.Clear();
                // Shared by the click and double-click events of every cell: it copies the label's
                // StyleColors into SelectedItem and closes the popup.
                EventHandler handlerOnClick = (sender, args) =>
                {
                    SelectedItem = ((LabelExSubtitleStyle)sender).StyleColors;
                    dropDown.Close();
                };
                var styleNone = new LabelExSubtitleStyle
                {
                    Dock = DockStyle.Fill,
                    StyleColors = SubtitleStyleColors.Empty,
                    Selected = SubtitleStyleColors.Empty == SelectedItem,
                    TextColor = Color.White,
                    Text = Zenvitor.VideoConverter.Resources.Languages.Get("none", false),
                    StringFormat = _stringFormat
                };
                styleNone.Click += handlerOnClick;
                styleNone.DoubleClick += handlerOnClick;
                panelStyles.Controls.Add(styleNone, 0, 0);
                // Spans all three variant columns in row 0.
                panelStyles.SetColumnSpan(styleNone, 3);

                for (var i = 0; i < panelStyles.ColumnCount - 1; i++)
                {
                    // Column i is the variant and row j + 1 is the color index. The loop runs
                    // RowCount - 2 = 16 times, skipping the "none" row and the spacer.
                    for (var j = 0; j < panelStyles.RowCount - 2; j++)
                    {
                        var style = new LabelExSubtitleStyle
                        {
                            Dock = DockStyle.Fill,
                            StyleColors = _styles[i][j],
                            Selected = _styles[i][j] == SelectedItem,
                            TextColor = colorSample,
                            Text = SampleText,
                            Font = font,
                            StringFormat = _stringFormat
                        };
                        style.Click += handlerOnClick;
                        style.DoubleClick += handlerOnClick;
                        panelStyles.Controls.Add(style, i, j + 1);
                    }
                }
            }
            finally
            {
                panelStyles.ResumeLayout();
            }
        }

        #endregion

        #region Properties invisible

        /// <summary>
        /// Hides the items property of the base class.
        /// </summary>
        [Localizable(false), Browsable(false)]
        public new ReadOnlyCollection<SubtitleStyleColors> Items
        {
            // Items is hidden: the getter always returns null and the setter ignores its value,
            // and Browsable(false) keeps it out of the designer.
            get { return null; }
            set { }
        }

        #endregion
    }
}
