/*
 * A WinForms list row that shows and edits one Watermark model. It has an enable check box, a text
 * box holding either the watermark text or, for image watermarks, the image file path, and a
 * button that opens a file or font dialog. The Watermark* setters write straight into the model
 * and raise ParameterChanged, while Selected and Checked raise PropertyChanged so bindings can
 * follow them. Child controls are built in OnCreateControl, so the setters, Editing and
 * SelectThis's focus step depend on that having run. Selection is exclusive among sibling rows
 * inside a FlowLayoutPanel parent.
 */
#region Using Directives

using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.VideoConverter.Resources;

#endregion

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle
{
    /// <summary>
    /// Implements INotifyPropertyChanged so its own Selected property can act as a binding source;
    /// the table panel's border colour is bound to it.
    /// </summary>
    internal class WUCItemWatermark : UserControl, INotifyPropertyChanged
    {
        #region Fields

        /// <summary>
        /// Owns the tooltip, so disposing this container in Dispose releases it.
        /// </summary>
        private readonly IContainer _components;
        /// <summary>
        /// ShowAlways lets the tooltip appear even when the owning form is not active; it shows the
        /// current text or path on the text box and a localized hint on the button.
        /// </summary>
        private readonly ToolTip _toolTip;

        /// <summary>
        /// Created in OnCreateControl and bound to WatermarkEnabled; OnParameterChanged also pushes
        /// the model value back into it.
        /// </summary>
        private WImageCheckBox _chkEnabled;
        /// <summary>
        /// The flags are volatile so a read always sees the latest write made from any thread
        /// without taking a lock.
        /// </summary>
        private volatile bool _selected;
        private volatile bool _lastSelected;
        private volatile bool _checked;
        /// <summary>
        /// Editable multiline text for Text watermarks; read-only path display for Image
        /// watermarks, filled by the file dialog.
        /// </summary>
        private TextBox _textBoxWatermarkText;

        #endregion

        #region Constructor

        /// <summary>
        /// Throws on a null watermark and only sets appearance here; child controls wait for
        /// OnCreateControl. The height starts from DefaultSize's 25 pixels scaled by the DPI
        /// vertical factor.
        /// </summary>
        public WUCItemWatermark(Watermark watermark)
        {
            if (watermark == null)
                throw new ArgumentNullException("watermark");
            Watermark = watermark;

            _components = new Container();
            _toolTip = new ToolTip(_components) {ShowAlways = true};

            AutoSize = false;
            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            // Selectable lets the row receive focus, which the Enter handlers rely on to mark it
            // selected.
            SetStyle(ControlStyles.Selectable | ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
            Margin = Padding = Padding.Empty;
            BackColor = Color.FromArgb(78, 90, 108);
            ForeColor = Color.FromArgb(48, 56, 66);
            Height = DefaultSize.Height.GetScaledValue(DpiEx.ScaleXY.Y);

            // A mouse press anywhere on the row's own surface makes it the selected row.
            MouseDown += (sender, args) =>
            {
                var ctrl = sender as WUCItemWatermark;
                if (ctrl != null)
                    ctrl.SelectThis();
            };
        }

        #endregion

        #region Property

        /// <summary>
        /// Unscaled base size; the constructor scales only the height.
        /// </summary>
        protected override Size DefaultSize
        {
            get { return new Size(200, 25); }
        }

        /// <summary>
        /// Always reports that focus cues should be drawn, whatever the keyboard or mouse state.
        /// </summary>
        protected override bool ShowFocusCues
        {
            get { return true; }
        }

        /// <summary>
        /// True only for Text watermarks while the text box has focus; image rows never report
        /// editing.
        /// </summary>
        public bool Editing
        {
            get { return Watermark.Type == Watermark.WatermarkType.Text && _textBoxWatermarkText.Focused; }
        }

        /// <summary>
        /// Output frame size; the font dialog copies it into Watermark.ReferenceSize and uses it to
        /// size a text rectangle.
        /// </summary>
        public Size OutSize { get; set; }

        /// <summary>
        /// PropertyChanged fires only on a real change, which is what updates the bound border
        /// colour.
        /// </summary>
        public bool Selected
        {
            get { return _selected; }
            set
            {
                if (_selected != value)
                {
                    _selected = value;
                    OnPropertyChanged<bool>(() => Selected);
                }
            }
        }

        /// <summary>
        /// Unlike Selected there is no equality check: each assignment of true raises
        /// LastSelectedEvent again, even if it was already true, and false raises nothing.
        /// </summary>
        public bool LastSelected
        {
            get { return _lastSelected; }
            set
            {
                _lastSelected = value;
                if (LastSelected)
                    LastSelectedEvent?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Raises PropertyChanged only when the value actually changes.
        /// </summary>
        public bool Checked
        {
            get { return _checked; }
            set
            {
                if (_checked != value)
                {
                    _checked = value;
                    OnPropertyChanged<bool>(() => Checked);
                }
            }
        }

        /// <summary>
        /// Set once by the constructor; every setter below edits this object in place.
        /// </summary>
        public Watermark Watermark { get; private set; }

        /// <summary>
        /// The check box writes here through a two-way binding; the setter then raises
        /// ParameterChanged and pushes the value back into the check box.
        /// </summary>
        public bool WatermarkEnabled
        {
            get { return Watermark.Enabled; }
            set
            {
                Watermark.Enabled = value;
                OnParameterChanged();
            }
        }

        /// <summary>
        /// The four position and size setters rebuild the whole RectangleF with one component
        /// replaced, because RectangleF is a struct returned by value and cannot be changed through
        /// the property.
        /// </summary>
        public float WatermarkX
        {
            get { return Watermark.Rectangle.X; }
            set
            {
                Watermark.Rectangle = new RectangleF(new PointF(value, Watermark.Rectangle.Y),
                    Watermark.Rectangle.Size);
                OnParameterChanged();
            }
        }

        public float WatermarkY
        {
            get { return Watermark.Rectangle.Y; }
            set
            {
                Watermark.Rectangle = new RectangleF(new PointF(Watermark.Rectangle.X, value),
                    Watermark.Rectangle.Size);
                OnParameterChanged();
            }
        }

        public float WatermarkWidth
        {
            get { return Watermark.Rectangle.Width; }
            set
            {
                Watermark.Rectangle = new RectangleF(Watermark.Rectangle.Location,
                    new SizeF(value, Watermark.Rectangle.Height));
                OnParameterChanged();
            }
        }

        public float WatermarkHeight
        {
            get { return Watermark.Rectangle.Height; }
            set
            {
                Watermark.Rectangle = new RectangleF(Watermark.Rectangle.Location,
                    new SizeF(Watermark.Rectangle.Width, value));
                OnParameterChanged();
            }
        }

        /// <summary>
        /// The value is passed through as given; any range limit is up to Watermark.
        /// </summary>
        public int WatermarkTransparency
        {
            get { return Watermark.Transparency; }
            set
            {
                Watermark.Transparency = value;
                OnParameterChanged();
            }
        }

        /// <summary>
        /// Also set by the font dialog, which then measures text with this font.
        /// </summary>
        public Font WatermarkTextFont
        {
            get { return Watermark.TextFont; }
            set
            {
                Watermark.TextFont = value;
                OnParameterChanged();
            }
        }

        public Color WatermarkTextColor
        {
            get { return Watermark.TextColor; }
            set
            {
                Watermark.TextColor = value;
                OnParameterChanged();
            }
        }

        /// <summary>
        /// Adds clip-siblings and clip-children window styles so painting the row does not draw
        /// over its child controls or overlapping siblings.
        /// </summary>
        protected override CreateParams CreateParams
        {
            get
            {
                var createParams = base.CreateParams;
                createParams.Style = createParams.Style | (int)(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);
                return createParams;
            }
        }

        /// <summary>
        /// Tracks only the forwarded enter and leave calls below, not native mouse events.
        /// </summary>
        internal bool MouseEntered { get; private set; }

        #endregion

        #region Event Delegate

        /// <summary>
        /// Raised each time LastSelected is set to true.
        /// </summary>
        public event EventHandler LastSelectedEvent;

        /// <summary>
        /// Raised after any Watermark* setter or any change of the text box text.
        /// </summary>
        public event EventHandler ParameterChanged;

        #endregion

        #region Protected Methods

        /// <summary>
        /// Builds a three-column table: check box at auto width, the text panel taking all
        /// remaining width, and the button at a fixed 28 pixels scaled by the DPI horizontal
        /// factor.
        /// </summary>
        protected override void OnCreateControl()
        {
            SuspendLayout();

            #region Components

            #region TableLayoutPanelEx

            // The initial border colour reflects Selected at creation time; the binding below
            // keeps it current afterwards.
            var tablePanel = new TableLayoutPanelEx
            {
                Dock = DockStyle.Fill,
                ColumnCount = 3,
                BorderColor = Selected ? Color.FromArgb(28, 163, 233) : Color.FromArgb(63, 73, 87),
                BorderSides = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right
            };

            tablePanel.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            tablePanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100)); // body
            tablePanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 28f.GetScaledValue(DpiEx.ScaleXY.X)));

            // One-way binding from Selected to BorderColor (the source is never updated). Format
            // turns true into blue (28,163,233) and false into grey (63,73,87), then asks the
            // panel to repaint through BeginInvokeIfRequired.
            tablePanel.AddDataBinding(control => control.BorderColor, this, control => control.Selected, false,
                DataSourceUpdateMode.Never).Format += (sender, args) =>
                {
                    args.Value = Convert.ToBoolean(args.Value)
                        ? Color.FromArgb(28, 163, 233)
                        : Color.FromArgb(63, 73, 87);

                    tablePanel.BeginInvokeIfRequired(new Action<Control>(control =>
                    {
                        control.Invalidate();
                    }), tablePanel);
                };

            Controls.Add(tablePanel);

            #endregion

            #region WImageCheckBox

            _chkEnabled = new WImageCheckBox
            {
                Dock = DockStyle.Fill,
                AutoSize = true,
                Margin = 4.GetScaledPadding(0, 0, 0),
                CheckBoxColor = Color.FromArgb(76, 83, 91),
                CheckBoxBackColor = Color.FromArgb(34, 43, 47)
            };

            // OnPropertyChanged update mode writes WatermarkEnabled as soon as the box is toggled;
            // since this control raises no PropertyChanged for WatermarkEnabled, model-to-box sync
            // happens in OnParameterChanged instead.
            _chkEnabled.AddDataBinding(control => control.Checked, this, control => control.WatermarkEnabled, false,
                DataSourceUpdateMode.OnPropertyChanged);

            #endregion

            #region TextBoxEx

            // Image watermarks get a read-only box so the path can only come from the file dialog.
            _textBoxWatermarkText = new TextBoxEx
            {
                Dock = DockStyle.Fill,
                BorderStyle = BorderStyle.None,
                BackColor = Color.FromArgb(78, 90, 108),
                ForeColor = Color.FromArgb(205, 207, 210),
                ReadOnly = Watermark.Type == Watermark.WatermarkType.Image,
                Multiline = Watermark.Type == Watermark.WatermarkType.Text
            };

            // Every text change, including the Load fill and a path chosen in the dialog, is
            // copied to the model, refreshes the tooltip and raises ParameterChanged.
            _textBoxWatermarkText.TextChanged += (sender, args) =>
            {
                Watermark.Text = ((Control) sender).Text;
                _toolTip.SetToolTip((Control) sender, Watermark.Text);
                OnParameterChanged();
            };

            #endregion

            #region PanelEx

            // A borderless text box cannot draw its own separators, so this panel supplies the
            // left and right borders and the padding around it.
            var panelTextBox = new PanelEx
            {
                Dock = DockStyle.Fill,
                AutoSize = true,
                Margin = 1.GetScaledPadding(1, 0, 1),
                Padding = 3.GetScaledPadding(3, 3, 1),
                BackColor = Color.FromArgb(78, 90, 108),
                BorderColor = Color.FromArgb(63, 73, 87),
                BorderSides = AnchorStyles.Left | AnchorStyles.Right
            };

            // Clicks on padding or on table gaps move focus to the text box, and its Enter handler
            // then selects the row.
            panelTextBox.Click += (sender, args) =>
            {
                _textBoxWatermarkText.Focus();
            };

            tablePanel.Click += (sender, args) =>
            {
                _textBoxWatermarkText.Focus();
            };

            panelTextBox.Controls.Add(_textBoxWatermarkText);

            #endregion

            #region ImageButton

            // Folder icons for image watermarks, font icons for text watermarks.
            var imgButton = new ImageButton
            {
                Dock = DockStyle.Fill,
                Margin = 0.GetScaledPadding(1, 1, 1),
                NormalBackColor = Color.FromArgb(78, 90, 108),
                HoverBackColor = Color.FromArgb(62, 72, 85),
                DownBackColor = Color.FromArgb(57, 66, 78),

                NormalBorderColor = Color.FromArgb(78, 90, 108),
                HoverBorderColor = Color.FromArgb(62, 72, 85),
                DownBorderColor = Color.FromArgb(57, 66, 78),

                NormalImage = Watermark.Type == Watermark.WatermarkType.Image
                    ? Images.edit_wartermark_fold
                    : Images.edit_wartermark_font,
                HoverImage = Watermark.Type == Watermark.WatermarkType.Image
                    ? Images.edit_wartermark_fold_hover
                    : Images.edit_wartermark_font_hover,
                DownImage = Watermark.Type == Watermark.WatermarkType.Image
                    ? Images.edit_wartermark_fold_down
                    : Images.edit_wartermark_font_down
            };

            _toolTip.SetToolTip(imgButton,
                Watermark.Type == Watermark.WatermarkType.Image
                    ? Languages.Get("watermark_select_image", false)
                    : Languages.Get("watermark_select_font", false));

            // The dialog shown depends on the watermark type fixed at construction.
            imgButton.Click += (sender, args) =>
            {
                switch (Watermark.Type)
                {
                    case Watermark.WatermarkType.Image:
                        // Allows one existing file matching the supported image filter; the path
                        // goes through the text box so TextChanged stores it. Cancel leaves
                        // everything unchanged.
                        using (var dialog = new OpenFileDialog
                        {
                            RestoreDirectory = true,
                            Multiselect = false,
                            CheckFileExists = true,
                            SupportMultiDottedExtensions = true,
                            Filter = SupportedFormats.GetImagesFilter(false),
                            AutoUpgradeEnabled = false
                        })
                        {
                            if (dialog.ShowDialog(this) == DialogResult.OK)
                                _textBoxWatermarkText.Text = dialog.FileName;
                        }
                        break;
                    case Watermark.WatermarkType.Text:
                        // Opens preloaded with the current font and colour so the user edits from
                        // the existing values.
                        using (var dialog = new FontDialog
                        {
                            FontMustExist = true,
                            ShowColor = true,
                            AllowScriptChange = false,
                            Font = WatermarkTextFont,
                            Color = WatermarkTextColor
                        })
                        {
                            if (dialog.ShowDialog(this) == DialogResult.OK)
                            {
                                // The font is stored first so the measurement below uses the new
                                // font; this setter already raises ParameterChanged once.
                                WatermarkTextFont = dialog.Font;
                                Watermark.ReferenceSize = OutSize;
                                Size refSize = Watermark.ReferenceSize;
                                // A default rectangle is computed only when none has been set, the
                                // reference size is not empty and there is text to measure.
                                if (!Watermark.IsSetRectangle && !refSize.IsEmpty && !string.IsNullOrEmpty(Watermark.Text))
                                {
                                    using (var graphics = CreateGraphics())
                                    {
                                        // Typographic format measures without GDI+ padding, counts
                                        // trailing spaces and measures vertically for vertical
                                        // fonts.
                                        using (var stringFormat = new StringFormat(StringFormat.GenericTypographic)
                                        {
                                            FormatFlags = StringFormatFlags.MeasureTrailingSpaces |
                                                          (Watermark.TextFont.GdiVerticalFont
                                                              ? StringFormatFlags.DirectionVertical
                                                              : 0)
                                        })
                                        {
                                            SizeF textSizeRef = graphics.MeasureString(Watermark.Text,
                                                WatermarkTextFont, PointF.Empty, stringFormat);
                                            SizeF rectangleRefSize = SizeF.Empty;
                                            // Picks the dominant axis by comparing the text's
                                            // share of frame width and height. Either branch ends
                                            // at the measured text size: for 300x50 text in a
                                            // 1920x1080 frame, 0.156 > 0.046, so width is 300 and
                                            // height 300*50/300 = 50.
                                            if (((decimal) textSizeRef.Width/(decimal) refSize.Width) >
                                                ((decimal) textSizeRef.Height/(decimal) refSize.Height))
                                            {
                                                rectangleRefSize.Width = textSizeRef.Width;
                                                rectangleRefSize.Height = rectangleRefSize.Width*textSizeRef.Height/
                                                                          textSizeRef.Width;
                                            }
                                            else
                                            {
                                                rectangleRefSize.Height = textSizeRef.Height;
                                                rectangleRefSize.Width = rectangleRefSize.Height*textSizeRef.Width/
                                                                         textSizeRef.Height;
                                            }
                                            // Converts to fractions of the frame, capped at 1:
                                            // 300/1920 = 0.15625 and 50/1080 ≈ 0.0463.
                                            rectangleRefSize = new SizeF(Math.Min(1f, rectangleRefSize.Width/refSize.Width),
                                                Math.Min(1f, rectangleRefSize.Height/refSize.Height));
                                            // Centres the rectangle: x = (1 - 0.15625)/2 =
                                            // 0.421875, y ≈ 0.4769.
                                            PointF rectangleRefPosition = new PointF((1f - rectangleRefSize.Width)/2f,
                                                (1f - rectangleRefSize.Height)/2f);
                                            // Caps the position so the position plus the size
                                            // stays within 1 on each axis.
                                            rectangleRefPosition = new PointF(
                                                Math.Min(1f - rectangleRefSize.Width, rectangleRefPosition.X),
                                                Math.Min(1f - rectangleRefSize.Height, rectangleRefPosition.Y));

                                            // Assigned straight to the model in normalized 0..1
                                            // coordinates, so no ParameterChanged fires at this
                                            // step.
                                            Watermark.Rectangle = new RectangleF(rectangleRefPosition,
                                                rectangleRefSize);
                                        }
                                    }
                                }
                                // The colour setter raises ParameterChanged after the rectangle
                                // has been updated, so listeners see the new rectangle.
                                WatermarkTextColor = dialog.Color;
                            }
                        }
                        break;
                }
            };

            #endregion

            // Order of the controls fixes their columns: check box, text panel, button.
            tablePanel.Controls.AddRange(new Control[] {_chkEnabled, panelTextBox, imgButton});

            #endregion

            // Focus entering any child selects this row, so keyboard navigation selects rows just
            // as clicks do.
            _chkEnabled.Enter += (sender, args) => { SelectThis(); };
            panelTextBox.Enter += (sender, args) => { SelectThis(); };
            _textBoxWatermarkText.Enter += (sender, args) => { SelectThis(); };
            imgButton.Enter += (sender, args) => { SelectThis(); };

            // For a UserControl, base.OnCreateControl raises Load, so this fill runs right after;
            // it passes through TextChanged and raises ParameterChanged once.
            Load += (sender, args) => { _textBoxWatermarkText.Text = Watermark.Text; };

            ResumeLayout();
            base.OnCreateControl();
        }

        #endregion

        #region Method

        /// <summary>
        /// Releases the component container, and with it the tooltip, only on explicit disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && _components != null)
                _components.Dispose();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Clears Selected and LastSelected on every other row in a FlowLayoutPanel parent,
        /// marshalling each change to that row's thread; with any other parent only this row
        /// changes. The non-short-circuit &amp; still skips focusing when the text box has not been
        /// created yet.
        /// </summary>
        public void SelectThis(bool focusTextBox = false)
        {
            var flowPanelEx = Parent as FlowLayoutPanel;
            if (flowPanelEx != null)
                flowPanelEx.Controls.OfType<WUCItemWatermark>()
                    .Where(item => item != this)
                    .ForEach(
                        item =>
                        {
                            item.InvokeAllways(new Action<WUCItemWatermark>(ctrl => { ctrl.LastSelected = ctrl.Selected = false; }), item);
                        });
            // Selected is assigned first, then LastSelected, which raises LastSelectedEvent.
            LastSelected = Selected = true;

            if (_textBoxWatermarkText != null & focusTextBox)
                _textBoxWatermarkText.Focus();
        }

        /// <summary>
        /// Notifies listeners, then brings the check box back in line with the model, since the
        /// binding has no change notification for WatermarkEnabled.
        /// </summary>
        private void OnParameterChanged()
        {
            ParameterChanged?.Invoke(this, EventArgs.Empty);
            _chkEnabled.Checked = WatermarkEnabled;
        }

        /// <summary>
        /// Lets outside code raise mouse events on this row; enter and leave also keep MouseEntered
        /// in step.
        /// </summary>
        internal void InvokeMouseEnter(EventArgs eventArgs)
        {
            MouseEntered = true;
            OnMouseEnter(eventArgs);
        }

        internal void InvokeMouseLeave(EventArgs eventArgs)
        {
            MouseEntered = false;
            OnMouseLeave(eventArgs);
        }

        /// <summary>
        /// Goes through OnMouseDown, so the constructor's MouseDown handler selects the row.
        /// </summary>
        internal void InvokeMouseDown(MouseEventArgs mouseEventArgs)
        {
            OnMouseDown(mouseEventArgs);
        }

        internal void InvokeMouseUp(MouseEventArgs mouseEventArgs)
        {
            OnMouseUp(mouseEventArgs);
        }

        #endregion

        #region Component Designer

        private void InitializeComponent()
        {
            SuspendLayout();
            // 
            // WUCItemWatermark
            // 
            Name = "WUCItemWatermark";
            ResumeLayout(false);
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Turns a lambda such as () =&gt; Selected into the name "Selected" so property names stay
        /// checked by the compiler.
        /// </summary>
        protected void OnPropertyChanged<T>(System.Linq.Expressions.Expression<Func<T>> propertyExpression)
        {
            OnPropertyChanged(propertyExpression.ExtractPropertyName());
        }

        protected void OnPropertyChanged(string propertyName)
        {
            // Copies the handler to a local so an unsubscription between the null check and the
            // call cannot cause a null invocation.
            var handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
