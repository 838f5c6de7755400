/*
 * Builds a two-row quick-edit toolbar over a drawing surface: the top panel holds the tool
 * buttons, and a second panel holds the options for the active tool (thickness, fill or area
 * variant, font, color, blur or mosaic strength). Tool clicks request a drawing mode from the base
 * class. When the current surface reports a mode change, OnSurfaceDrawingModeChanged re-checks the
 * tool buttons, shows the matching option controls and sets ShowCfg, which switches the control
 * between LowHeight and HighHeight and shows or hides the option panel. Option controls write
 * their values straight into surface fields through DirectlyChangeField, and the chosen color and
 * blur-or-mosaic preference are also stored in AppConfig. Inverse places the option panel above
 * the tool row, so the control grows upward instead of downward.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight.Controls
{
    internal class QuickEditDrawTool : QuickEditTool
    {
        #region Members

        /// <summary>
        /// Full height with both rows shown; at design scale it is two 36-pixel rows with a 6-pixel
        /// gap (pnlCfg sits at y 42), giving 78.
        /// </summary>
        public static readonly int HighHeight = DpiProcessor.GetScaledValue(78, ScaleXY.X);
        /// <summary>
        /// Height of the tool row alone, used while no drawing mode is active.
        /// </summary>
        public static readonly int LowHeight = DpiProcessor.GetScaledValue(36, ScaleXY.X);
        /// <summary>
        /// Changing it re-runs UpdateDrawingLayout, because the finish button adds its width to the
        /// tool row and so to the control's Width.
        /// </summary>
        public bool ShowFinish
        {
            get
            {
                return showFinish;
            }
            set
            {
                if (showFinish != value)
                {
                    showFinish = value;
                    UpdateDrawingLayout();
                }
            }
        }

        private bool showFinish = false;

        /// <summary>
        /// Chooses whether the blur tool means blur (true) or mosaic (false); only an actual change
        /// reaches OnSmoothPreferedChanged, so setting the current value neither swaps icons nor
        /// writes AppConfig.
        /// </summary>
        private bool SmoothPrefered
        {
            get
            {
                return smoothPrefered;
            }
            set
            {
                if (smoothPrefered != value)
                {
                    smoothPrefered = value;
                    OnSmoothPreferedChanged();
                }
            }
        }

        private bool smoothPrefered = false;

        /// <summary>
        /// Drives the control height, the option panel's visibility and the pointer triangle; only
        /// an actual change runs OnShowCfgChanged, which also shifts Top when Inverse is set.
        /// </summary>
        private bool ShowCfg
        {
            get
            {
                return showCfg;
            }
            set
            {
                if (showCfg != value)
                {
                    showCfg = value;
                    OnShowCfgChanged();
                }
            }
        }

        private bool showCfg = false;
        /// <summary>
        /// True only inside SwithSpecialDrawingModeToBrush; if the mode switch it makes comes back
        /// through OnSurfaceDrawingModeChanged, UpdateLineThicknessButtons returns early and does
        /// not re-check thickness buttons from the old field value while a thickness button's
        /// CheckedChanged handler is still running.
        /// </summary>
        private bool suspendThicknessUpdate = false;

        private IContainer components = null;
        private Panel pnlDrawing;
        private QuickEditToolbarSeperator seperator1;
        private QuickEditToolbarButton btnAdvEdit;
        private QuickEditToolbarButton btnUndo;
        private QuickEditToolbarButton btnEraser;
        private QuickEditToolbarButton btnBlur;
        private QuickEditToolbarButton btnText;
        private QuickEditToolbarButton btnHighlighter;
        private QuickEditToolbarButton btnBrush;
        private QuickEditToolbarButton btnArrow;
        private QuickEditToolbarButton btnLine;
        private QuickEditToolbarButton btnEllipse;
        private QuickEditToolbarButton btnRect;
        private Panel pnlCfg;
        private QuickEditToolbarButton btnSmoothOr;
        private QuickEditToolbarSeperator seperator2;
        private QuickEditToolbarButton btnSelectOr;
        private QuickEditToolbarButton btnThick;
        private QuickEditToolbarButton btnMiddle;
        private QuickEditToolbarButton btnThin;
        private QuickEditScrollbar scrollbar;
        private QuickEditColorBox colorBox;
        private QuickEditToolbarButton btnCurveArrow;
        private FlatComboBox cboFontSize;
        private QuickEditToolbarButton btnFinish;
        private QuickEditToolbarButton btnItalic;
        private QuickEditToolbarButton btnBold;

        #endregion

        #region Methods

        /// <summary>
        /// Order matters: controls must exist before handlers are bound and images set, the font
        /// list must be filled before any UpdateFontCtrls call matches against it, and
        /// UpdateDrawingLayout computes Width before the height is set to the single-row LowHeight.
        /// Tooltips are set only outside design mode.
        /// </summary>
        public QuickEditDrawTool()
            : base()
        {
            InitializeComponent();
            BindButtonEvents();
            LoadVisualStyles();
            LoadFontSizes();
            UpdateDrawingLayout();
            Height = LowHeight;

            if (!DesignMode)
            {
                OnLanguageChanged();
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Simulates a click on the thin button, so its Click handler clears the other
            // thickness buttons and btnSelectOr before the saved preferences are applied.
            btnThin.PerformClick();
            // With a saved false this is no change from the default, so the pixelate icons set by
            // LoadVisualStyles stay; a saved true swaps both icons to blur.
            SmoothPrefered = AppConfig.EditSmoothBlur;
            colorBox.SelectedColor = AppConfig.EditSelectedColor;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            // The triangle joins the option panel to the active tool button, so it is drawn only
            // while that panel is shown.
            if (ShowCfg)
            {
                DrawTriangle(e.Graphics);
            }
        }

        protected override void OnSurfaceChanged(Drawing.Surface oldSurf, Drawing.Surface curSurf)
        {
            base.OnSurfaceChanged(oldSurf, curSurf);

            // Unhook the previous surface so its mode changes no longer drive this toolbar.
            if (oldSurf != null)
            {
                oldSurf.DrawingModeChanged -= new Zenvitor.Utils.Imaging.SurfaceDrawingModeEventHandler(OnSurfaceDrawingModeChanged);
            }

            if (curSurf != null)
            {
                curSurf.DrawingModeChanged += new Zenvitor.Utils.Imaging.SurfaceDrawingModeEventHandler(OnSurfaceDrawingModeChanged);
                // Runs the handler at once with the new surface's current mode, so buttons and
                // options match it without waiting for its next change.
                OnSurfaceDrawingModeChanged(curSurf, new Utils.Imaging.SurfaceDrawingModeEventArgs() { DrawingMode = curSurf.DrawingMode });
            }
        }

        protected override void OnInverseChanged()
        {
            base.OnInverseChanged();
            // Inverse changes which panel is on top, so both panels are placed again.
            UpdateLayout();
        }

        private void OnSurfaceDrawingModeChanged(object sender, Utils.Imaging.SurfaceDrawingModeEventArgs eventArgs)
        {
            Drawing.Surface surf = sender as Drawing.Surface;

            // Events from any surface other than the current one are ignored.
            if (surf != null && surf == Surf)
            {
                // Any selection is dropped on every mode change, before the option controls are
                // re-read from the surface fields.
                Surf.DeselectAllElements();
                SuspendLayout();
                UpdateButtonShow();
                UpdateCfgToolShow();
                // ShowCfg is set after the option controls are updated, so when the panel becomes
                // visible its VisibleChanged handler lays out the final set of controls; Dismissed
                // hides the panel and shrinks the control to LowHeight.
                ShowCfg = Surf.DrawingMode != Utils.Imaging.DrawingModes.Dismissed;
                ResumeLayout();
                // Repaints so the triangle follows the newly checked tool button, or disappears.
                Invalidate();
            }
        }

        /// <summary>
        /// Hides every option control, then shows the subset for the current mode and loads each
        /// shown control's value from the surface. Rectangle and ellipse get thickness, fill toggle
        /// and color; line-type tools get thickness and color; highlighter gets thickness, area
        /// toggle and color; text gets font size, bold, italic and color; blur and mosaic get
        /// thickness, area toggle, blur-or-mosaic switch and strength slider; eraser gets only
        /// thickness and area toggle.
        /// </summary>
        private void UpdateCfgToolShow()
        {
            // Disable all
            {
                Control[] ctrls = new Control[] {
                    btnThin, btnMiddle, btnThick, btnSelectOr, btnBold, btnItalic,
                    cboFontSize, seperator2, btnSmoothOr, colorBox, scrollbar
                };

                foreach (Control ctrl in ctrls)
                {
                    ctrl.Visible = false;
                }
            }

            switch (Surf.DrawingMode)
            {
                case Utils.Imaging.DrawingModes.Rectangle:
                case Utils.Imaging.DrawingModes.Ellipse:
                    {
                        // For rectangle and ellipse, btnSelectOr acts as the fill toggle, read
                        // from the FILL field in UpdateSelectOrButton.
                        btnThin.Visible = btnMiddle.Visible = btnThick.Visible = btnSelectOr.Visible = true;
                        seperator2.Visible = true;
                        colorBox.Visible = true;

                        UpdateSelectOrButton();
                        UpdateLineThicknessButtons();
                        UpdateColorBox();
                    }
                    break;
                case Utils.Imaging.DrawingModes.Line:
                case Utils.Imaging.DrawingModes.Arrow:
                case Utils.Imaging.DrawingModes.Brush:
                case Utils.Imaging.DrawingModes.CurveArrow:
                    {
                        btnThin.Visible = btnMiddle.Visible = btnThick.Visible = true;
                        // btnSelectOr stays hidden here; clearing it lets
                        // UpdateLineThicknessButtons read the thickness instead of clearing all
                        // thickness buttons, and its CheckedChanged handler matches none of these
                        // modes, so no mode change follows.
                        btnSelectOr.Checked = false;
                        seperator2.Visible = true;
                        colorBox.Visible = true;

                        UpdateLineThicknessButtons();
                        UpdateColorBox();
                    }
                    break;
                case Utils.Imaging.DrawingModes.Highlight:
                case Utils.Imaging.DrawingModes.Freelight:
                    {
                        btnThin.Visible = btnMiddle.Visible = btnThick.Visible = btnSelectOr.Visible = true;
                        seperator2.Visible = true;
                        colorBox.Visible = true;

                        UpdateSelectOrButton();
                        UpdateLineThicknessButtons();
                        UpdateColorBox();
                    }
                    break;
                case Utils.Imaging.DrawingModes.Text:
                case Utils.Imaging.DrawingModes.Steganography:
                    {
                        seperator2.Visible = true;
                        colorBox.Visible = true;
                        cboFontSize.Visible = btnBold.Visible = btnItalic.Visible = true;

                        UpdateFontCtrls();
                        UpdateColorBox();
                    }
                    break;
                case Utils.Imaging.DrawingModes.SmoothBlur:
                case Utils.Imaging.DrawingModes.QuickBlur:
                case Utils.Imaging.DrawingModes.SmoothMosaic:
                case Utils.Imaging.DrawingModes.QuickMosaic:
                    {
                        btnThin.Visible = btnMiddle.Visible = btnThick.Visible = btnSelectOr.Visible = true;
                        seperator2.Visible = true;
                        btnSmoothOr.Visible = true;
                        scrollbar.Visible = true;

                        UpdateSelectOrButton();
                        UpdateLineThicknessButtons();
                        UpdateScrollbar();
                    }
                    break;
                case Utils.Imaging.DrawingModes.QuickEraser:
                case Utils.Imaging.DrawingModes.SmoothEraser:
                    {
                        btnThin.Visible = btnMiddle.Visible = btnThick.Visible = btnSelectOr.Visible = true;
                        UpdateSelectOrButton();
                        UpdateLineThicknessButtons();
                    }
                    break;
                default:
                    break;
            }

            // Remembers the last used family: for example, entering QuickMosaic sets
            // SmoothPrefered false, which swaps the blur button to pixelate icons and stores false
            // in AppConfig.
            if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothBlur || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur)
            {
                SmoothPrefered = true;
            }
            else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothMosaic || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
            {
                SmoothPrefered = false;
            }

            // Runs last because UpdateCfgLayout places only the controls that are visible.
            UpdateCfgLayout();
        }

        /// <summary>
        /// Loads bold, italic and font size from the surface fields into the font controls.
        /// </summary>
        private void UpdateFontCtrls()
        {
            btnBold.Checked = Surf.DirectlyGetFieldValueAsBool(FieldType.FONT_BOLD);
            btnItalic.Checked = Surf.DirectlyGetFieldValueAsBool(FieldType.FONT_ITALIC);

            // The combo holds strings, so the size is matched as text.
            string strFontSize = Surf.DirectlyGetFieldValueAsInt(FieldType.FONT_SIZE).ToString();

            for (int i = 0; i < cboFontSize.Items.Count; i++)
            {
                if (cboFontSize.Items[i].ToString() == strFontSize)
                {
                    cboFontSize.SelectedIndex = i;
                    break;
                }
            }

            // The fallback runs only when the combo has no selection at all; if the field holds a
            // size missing from the list while an earlier size is selected, that selection stays.
            // If the scaled default is not in the list either, the index stays -1.
            if (cboFontSize.SelectedIndex == -1)
            {
                string strDefFontSize = DpiProcessor.GetScaledValue(16, ScaleXY.Y).ToString();

                for (int i = 0; i < cboFontSize.Items.Count; i++)
                {
                    if (cboFontSize.Items[i].ToString() == strDefFontSize)
                    {
                        cboFontSize.SelectedIndex = i;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Highlighter modes keep their color in HIGHLIGHT_COLOR and all other modes in LINE_COLOR.
        /// Color.Empty means the field was never set, so a default (yellow or red) is written to
        /// the surface and shown, keeping the surface and the box in step.
        /// </summary>
        private void UpdateColorBox()
        {
            if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Highlight || Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight)
            {
                Color color = Surf.DirectlyGetFieldValueAsColor(FieldType.HIGHLIGHT_COLOR);

                if (color == Color.Empty)
                {
                    Surf.DirectlyChangeField(FieldType.HIGHLIGHT_COLOR, Color.Yellow);
                    colorBox.SelectedColor = Color.Yellow;
                }
                else
                {
                    colorBox.SelectedColor = color;
                }
            }
            else
            {
                Color color = Surf.DirectlyGetFieldValueAsColor(FieldType.LINE_COLOR);

                if (color == Color.Empty)
                {
                    Surf.DirectlyChangeField(FieldType.LINE_COLOR, Color.Red);
                    colorBox.SelectedColor = Color.Red;
                }
                else
                {
                    colorBox.SelectedColor = color;
                }
            }
        }

        /// <summary>
        /// Loads the slider from the field that matches the mode. The designer gives the slider a
        /// range of 2 to 16, so a stored value below 2, such as an unset 0, is replaced by a
        /// default (4 for pixel size, 6 for blur radius) and written back to the surface.
        /// </summary>
        private void UpdateScrollbar()
        {
            if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothMosaic
                || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
            {
                int value = Surf.DirectlyGetFieldValueAsInt(FieldType.PIXEL_SIZE);

                if (value < 2)
                {
                    value = 4;
                    Surf.DirectlyChangeField(FieldType.PIXEL_SIZE, value);
                }

                scrollbar.Value = value;
            }
            else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothBlur
                || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur)
            {
                int value = Surf.DirectlyGetFieldValueAsInt(FieldType.BLUR_RADIUS);

                if (value < 2)
                {
                    value = 6;
                    Surf.DirectlyChangeField(FieldType.BLUR_RADIUS, value);
                }

                scrollbar.Value = value;
            }
        }

        /// <summary>
        /// btnSelectOr has one meaning per tool: for highlighter, blur, mosaic and eraser it is the
        /// area (Smooth or Highlight) variant versus the freehand (Quick or Freelight) variant,
        /// taken from the mode itself; for other modes it reflects the FILL field. Because the
        /// value is derived from the current mode, its CheckedChanged handler asks for the mode
        /// that is already active.
        /// </summary>
        private void UpdateSelectOrButton()
        {
            switch (Surf.DrawingMode)
            {
                case Utils.Imaging.DrawingModes.Highlight:
                case Utils.Imaging.DrawingModes.SmoothBlur:
                case Utils.Imaging.DrawingModes.SmoothMosaic:
                case Utils.Imaging.DrawingModes.SmoothEraser:
                    btnSelectOr.Checked = true;
                    break;
                case Utils.Imaging.DrawingModes.Freelight:
                case Utils.Imaging.DrawingModes.QuickEraser:
                case Utils.Imaging.DrawingModes.QuickBlur:
                case Utils.Imaging.DrawingModes.QuickMosaic:
                    btnSelectOr.Checked = false;
                    break;
                default:
                    btnSelectOr.Checked = Surf.DirectlyGetFieldValueAsBool(FieldType.FILL);
                    break;
            }
        }

        /// <summary>
        /// Thin, middle, thick and btnSelectOr act as one radio group, so this checks the thickness
        /// button that matches LINE_THICKNESS.
        /// </summary>
        private void UpdateLineThicknessButtons()
        {
            if (suspendThicknessUpdate)
            {
                return;
            }

            // Freehand filter modes compare against the brush filter widths: at or above the thick
            // width checks thick, at or below the thin width checks thin, anything between checks
            // middle.
            if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur
                || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickEraser || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
            {
                int width = Surf.DirectlyGetFieldValueAsInt(FieldType.LINE_THICKNESS);

                if (width >= QuickEditableSurface.BrushFilterWidthThick)
                {
                    btnThin.Checked = btnMiddle.Checked = false;
                    btnThick.Checked = true;
                }
                else if (width <= QuickEditableSurface.BrushFilterWidthThin)
                {
                    btnThin.Checked = true;
                    btnMiddle.Checked = btnThick.Checked = false;
                }
                else
                {
                    btnThin.Checked = btnThick.Checked = false;
                    btnMiddle.Checked = true;
                }
            }
            else
            {
                // An area or filled variant uses no line width, so no thickness button stays
                // checked.
                if (btnSelectOr.Checked)
                {
                    btnThin.Checked = btnMiddle.Checked = btnThick.Checked = false;
                    return;
                }

                int width = Surf.DirectlyGetFieldValueAsInt(FieldType.LINE_THICKNESS);

                // For example, with EditThinLineWidth 2 and EditThickLineWidth 6, a width of 6 or
                // more checks thick, 3 to 5 checks middle, 1 or 2 checks thin, and 0 or less
                // leaves the buttons unchanged.
                if (width >= AppConfig.EditThickLineWidth)
                {
                    btnThin.Checked = btnMiddle.Checked = false;
                    btnThick.Checked = true;
                }
                else if (width > AppConfig.EditThinLineWidth)
                {
                    btnThin.Checked = btnThick.Checked = false;
                    btnMiddle.Checked = true;
                }
                else if (width > 0)
                {
                    btnMiddle.Checked = btnThick.Checked = false;
                    btnThin.Checked = true;
                }
            }
        }

        /// <summary>
        /// Paints a small tab in the option panel's color, in the gap between the two rows,
        /// pointing at the active tool button.
        /// </summary>
        private void DrawTriangle(Graphics graphics)
        {
            int triangleX = GetTriangleX();

            // No tool button is checked, so there is nothing to point at.
            if (triangleX == int.MinValue)
            {
                return;
            }

            // Without Inverse the option panel sits below the tool row, so the tip touches the
            // tool row's bottom and the base lies lower; with Inverse the base sits on the option
            // panel's bottom and the tip points down to the tool row. If triSize is 12x6 and the
            // tip x is 54, the upward triangle is (54,36), (60,42), (48,42), which fills the
            // 6-pixel gap between the rows.
            bool upward = pnlCfg.Top > pnlDrawing.Top;
            int middleY = upward ? pnlDrawing.Bottom : pnlCfg.Bottom;
            Size triSize = DpiProcessor.GetScaledSize(12, 6);

            using (GraphicsPath path = new GraphicsPath())
            {

                if (upward)
                {
                    path.AddLines(new Point[]
                    {
                    new Point(triangleX, middleY),
                    new Point(triangleX + triSize.Width / 2, middleY + triSize.Height),
                    new Point(triangleX - triSize.Width / 2, middleY + triSize.Height)
                    });
                }
                else
                {
                    path.AddLines(new Point[]{
                    new Point(triangleX, middleY + triSize.Height),
                    new Point(triangleX + triSize.Width / 2, middleY),
                    new Point(triangleX - triSize.Width / 2, middleY)
                    });
                }

                using (Region region = new Region(path))
                {
                    using (Brush brush = new SolidBrush(pnlCfg.BackColor))
                    {
                        graphics.FillRegion(brush, region);
                    }
                }

                // Also stroked in the same color so the outline pixels are covered as well as the
                // interior.
                using (Pen pen = new Pen(pnlCfg.BackColor))
                {
                    graphics.DrawPath(pen, path);
                }
            }
        }

        /// <summary>
        /// Returns the horizontal center of the first checked tool button. Button.Left is relative
        /// to pnlDrawing, which stays at Left 0, so the value also serves as an x in this control.
        /// For example, with 36-pixel buttons packed from 0, a checked btnEllipse gives 36 + 18 =
        /// 54. int.MinValue means no button is checked.
        /// </summary>
        private int GetTriangleX()
        {
            QuickEditToolbarButton[] btns = new QuickEditToolbarButton[]
            {
            btnRect, btnEllipse, btnLine, btnArrow, btnCurveArrow,
            btnBrush, btnHighlighter, btnText, btnBlur, btnEraser
            };

            foreach (QuickEditToolbarButton button in btns)
            {
                if (button.Checked)
                {
                    return button.Left + button.Width / 2;
                }
            }

            return int.MinValue;
        }

        private void OnShowCfgChanged()
        {
            // At design scale this switches between 78 and 36.
            Height = ShowCfg ? HighHeight : LowHeight;

            if (Inverse)
            {
                // In inverse layout the control grows upward: showing moves Top up by the
                // difference (42 at design scale) and hiding moves it back, so the tool row keeps
                // its place on screen.
                Top += ShowCfg ? (-1 * (HighHeight - LowHeight)) : HighHeight - LowHeight;
            }

            UpdateLayout();
            // Shown after the panels are placed; becoming visible triggers pnlCfg_VisibleChanged,
            // which lays out its contents.
            pnlCfg.Visible = ShowCfg;
            Invalidate();
        }

        /// <summary>
        /// Gives both the tool button and the option switch the icon of the current family, then
        /// stores the choice in AppConfig.
        /// </summary>
        private void OnSmoothPreferedChanged()
        {
            if (SmoothPrefered)
            {
                btnBlur.SetImages(ResMgr.Table.QuickEditToolbarBlurNormal, ResMgr.Table.QuickEditToolbarBlurHover, ResMgr.Table.QuickEditToolbarBlurDown);
                btnSmoothOr.SetImages(ResMgr.Table.QuickEditToolbarBlurNormal, ResMgr.Table.QuickEditToolbarBlurHover, ResMgr.Table.QuickEditToolbarBlurDown);
            }
            else
            {
                btnBlur.SetImages(ResMgr.Table.QuickEditToolbarPixelateNormal, ResMgr.Table.QuickEditToolbarPixelateHover, ResMgr.Table.QuickEditToolbarPixelateDown);
                btnSmoothOr.SetImages(ResMgr.Table.QuickEditToolbarPixelateNormal, ResMgr.Table.QuickEditToolbarPixelateHover, ResMgr.Table.QuickEditToolbarPixelateDown);
            }

            AppConfig.EditSmoothBlur = SmoothPrefered;
        }

        /// <summary>
        /// While the panel is hidden, its children report Visible as false, so UpdateCfgLayout
        /// would skip them all; the layout is therefore redone once the panel appears.
        /// </summary>
        private void pnlCfg_VisibleChanged(object sender, EventArgs e)
        {
            if (pnlCfg.Visible)
            {
                UpdateCfgLayout();
            }
        }

        /// <summary>
        /// Sends the picked color to the field that the current mode uses. Rectangle and ellipse
        /// also get FILL_COLOR so a filled shape matches its outline; with no active mode the color
        /// goes to LINE_COLOR. The color is stored in AppConfig each time.
        /// </summary>
        private void colorBox_SelectedColorChanged(object sender, EventArgs e)
        {
            if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Highlight
                || Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight)
            {
                Surf.DirectlyChangeField(FieldType.HIGHLIGHT_COLOR, colorBox.SelectedColor);
            }
            else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Rectangle
               || Surf.DrawingMode == Utils.Imaging.DrawingModes.Ellipse)
            {
                Surf.DirectlyChangeField(FieldType.LINE_COLOR, colorBox.SelectedColor);
                Surf.DirectlyChangeField(FieldType.FILL_COLOR, colorBox.SelectedColor);
            }
            else
            {
                Surf.DirectlyChangeField(FieldType.LINE_COLOR, colorBox.SelectedColor);
            }

            AppConfig.EditSelectedColor = colorBox.SelectedColor;
        }

        /// <summary>
        /// The slider means pixel size for mosaic modes and blur radius for blur modes; in any
        /// other mode its value is not written to the surface.
        /// </summary>
        private void scrollbar_ValueChanged(object sender, EventArgs e)
        {
            if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothMosaic
                || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
            {
                Surf.DirectlyChangeField(FieldType.PIXEL_SIZE, scrollbar.Value);
            }
            else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothBlur
                || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur)
            {
                Surf.DirectlyChangeField(FieldType.BLUR_RADIUS, scrollbar.Value);
            }
        }

        private void cboFontSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            // SelectedItem is null when nothing is selected, which leads to the empty-string path
            // and no change.
            string strFontSize = cboFontSize.SelectedItem != null ? cboFontSize.SelectedItem.ToString() : "";
            int fontSize = 0;

            // Items come from LoadFontSizes, so they parse, but an empty, non-numeric or
            // non-positive entry is skipped rather than written.
            if (!string.IsNullOrEmpty(strFontSize) && int.TryParse(strFontSize, out fontSize) && fontSize > 0)
            {
                Surf.DirectlyChangeField(FieldType.FONT_SIZE, fontSize);
            }
        }

        /// <summary>
        /// Forwards mouse-up from the control itself, both panels and each panel's direct children
        /// as one AnyControlMouseUp event; controls nested deeper than that are not hooked.
        /// </summary>
        protected override void BindAndControlMouseUpEvent()
        {
            MouseUp += (object o, MouseEventArgs e) => { RaiseEvent(EventType.AnyControlMouseUp); };

            Control[] ctrls = new Control[] { pnlDrawing, pnlCfg };

            foreach (Control ctrl in ctrls)
            {
                ctrl.MouseUp += (object o, MouseEventArgs e) => { RaiseEvent(EventType.AnyControlMouseUp); };

                foreach (object item in ctrl.Controls)
                {
                    Control subCtrl = item as Control;

                    if (subCtrl != null)
                    {
                        subCtrl.MouseUp += (object o, MouseEventArgs e) => { RaiseEvent(EventType.AnyControlMouseUp); };
                    }
                }
            }
        }

        private void BindButtonEvents()
        {
            //Drawing buttons
            {
                // Each tool handler reads Checked after the click, so clicking the active tool
                // again unchecks it and dismisses drawing.
                btnRect.Click += (object o, EventArgs e) =>
                {
                    ChangeSurfaceDrawingMode(btnRect.Checked ? Utils.Imaging.DrawingModes.Rectangle : Utils.Imaging.DrawingModes.Dismissed);
                };

                btnEllipse.Click += (object o, EventArgs e) =>
                {
                    ChangeSurfaceDrawingMode(btnEllipse.Checked ? Utils.Imaging.DrawingModes.Ellipse : Utils.Imaging.DrawingModes.Dismissed);
                };

                btnLine.Click += (object o, EventArgs e) =>
                {
                    ChangeSurfaceDrawingMode(btnLine.Checked ? Utils.Imaging.DrawingModes.Line : Utils.Imaging.DrawingModes.Dismissed);
                };

                btnArrow.Click += (object o, EventArgs e) =>
                {
                    ChangeSurfaceDrawingMode(btnArrow.Checked ? Utils.Imaging.DrawingModes.Arrow : Utils.Imaging.DrawingModes.Dismissed);
                };

                btnCurveArrow.Click += (object o, EventArgs e) =>
                {
                    ChangeSurfaceDrawingMode(btnCurveArrow.Checked ? Utils.Imaging.DrawingModes.CurveArrow : Utils.Imaging.DrawingModes.Dismissed);
                };

                btnBrush.Click += (object o, EventArgs e) =>
                {
                    ChangeSurfaceDrawingMode(btnBrush.Checked ? Utils.Imaging.DrawingModes.Brush : Utils.Imaging.DrawingModes.Dismissed);
                };

                btnText.Click += (object o, EventArgs e) =>
                {
                    ChangeSurfaceDrawingMode(btnText.Checked ? Utils.Imaging.DrawingModes.Text : Utils.Imaging.DrawingModes.Dismissed);
                };
            }

            //Undo button
            {
                btnUndo.Click += (object o, EventArgs e) =>
                {
                    UnDoSurface();
                };
            }

            //AdvEdit button
            {
                btnAdvEdit.Click += (object o, EventArgs e) =>
                {
                    RaiseEvent(EventType.AdvencedEdit);
                };
            }

            //Finish button
            {
                btnFinish.Click += (object o, EventArgs e) =>
                {
                    RaiseEvent(EventType.Finished);
                };
            }

            //Thickness buttons
            {
                // The four buttons form a manual radio group (the designer sets DisableAutoUncheck
                // on them); a click clears the other three, and their CheckedChanged handlers do
                // nothing when unchecked.
                btnThin.Click += (object o, EventArgs e) =>
                {
                    btnThick.Checked = btnSelectOr.Checked = btnMiddle.Checked = false;
                };

                btnMiddle.Click += (object o, EventArgs e) =>
                {
                    btnThick.Checked = btnSelectOr.Checked = btnThin.Checked = false;
                };

                btnThick.Click += (object o, EventArgs e) =>
                {
                    btnMiddle.Checked = btnSelectOr.Checked = btnThin.Checked = false;
                };

                btnSelectOr.Click += (object o, EventArgs e) =>
                {
                    btnMiddle.Checked = btnThin.Checked = btnThick.Checked = false;
                };
            }

            //Highlighter button
            {
                btnHighlighter.Click += (object o, EventArgs e) =>
                {
                    // The highlighter has two modes: btnSelectOr checked gives the area Highlight
                    // mode, otherwise the freehand Freelight mode.
                    ChangeSurfaceDrawingMode(!btnHighlighter.Checked
                        ? Utils.Imaging.DrawingModes.Dismissed
                        : (btnSelectOr.Checked ? Utils.Imaging.DrawingModes.Highlight : Utils.Imaging.DrawingModes.Freelight));
                };
            }

            //Blur Mosaic button
            {
                btnBlur.Click += (object o, EventArgs e) =>
                {
                    // Two flags pick among four modes: SmoothPrefered chooses blur or mosaic, and
                    // btnSelectOr chooses the Smooth or Quick variant. For example, SmoothPrefered
                    // false with btnSelectOr clear gives QuickMosaic.
                    if (btnBlur.Checked)
                    {
                        if (SmoothPrefered)
                        {
                            ChangeSurfaceDrawingMode(btnSelectOr.Checked
                            ? Utils.Imaging.DrawingModes.SmoothBlur
                            : Utils.Imaging.DrawingModes.QuickBlur);
                        }
                        else
                        {
                            ChangeSurfaceDrawingMode(btnSelectOr.Checked
                            ? Utils.Imaging.DrawingModes.SmoothMosaic
                            : Utils.Imaging.DrawingModes.QuickMosaic);
                        }
                    }
                    else
                    {
                        ChangeSurfaceDrawingMode(Utils.Imaging.DrawingModes.Dismissed);
                    }
                };
            }

            //Eraser button
            {
                btnEraser.Click += (object o, EventArgs e) =>
                {
                    // btnSelectOr chooses SmoothEraser when checked and QuickEraser otherwise.
                    ChangeSurfaceDrawingMode(!btnEraser.Checked
                        ? Utils.Imaging.DrawingModes.Dismissed
                        : (btnSelectOr.Checked ? Utils.Imaging.DrawingModes.SmoothEraser
                        : Utils.Imaging.DrawingModes.QuickEraser));
                };
            }

            //Radios
            {
                btnThin.CheckedChanged += (object o, EventArgs e) =>
                {
                    if (btnThin.Checked)
                    {
                        // Choosing a width means a freehand stroke, so an area variant is switched
                        // to its brush variant first; this runs first so the mode test below sees
                        // the Quick or Freelight mode and writes the filter width.
                        SwithSpecialDrawingModeToBrush();

                        // Freehand filter modes use the brush filter widths, and every other mode
                        // uses the configured line widths.
                        if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickEraser
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
                        {
                            Surf.DirectlyChangeField(FieldType.LINE_THICKNESS, QuickEditableSurface.BrushFilterWidthThin);
                        }
                        else
                        {
                            Surf.DirectlyChangeField(FieldType.LINE_THICKNESS, AppConfig.EditThinLineWidth);
                        }
                    }
                };

                btnMiddle.CheckedChanged += (object o, EventArgs e) =>
                {
                    if (btnMiddle.Checked)
                    {
                        SwithSpecialDrawingModeToBrush();

                        if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickEraser
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
                        {
                            Surf.DirectlyChangeField(FieldType.LINE_THICKNESS, QuickEditableSurface.BrushFilterWidthMiddle);
                        }
                        else
                        {
                            Surf.DirectlyChangeField(FieldType.LINE_THICKNESS, AppConfig.EditMiddleLineWidth);
                        }
                    }
                };

                btnThick.CheckedChanged += (object o, EventArgs e) =>
                {
                    if (btnThick.Checked)
                    {
                        SwithSpecialDrawingModeToBrush();

                        if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickEraser
                            || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
                        {
                            Surf.DirectlyChangeField(FieldType.LINE_THICKNESS, QuickEditableSurface.BrushFilterWidthThick);
                        }
                        else
                        {
                            Surf.DirectlyChangeField(FieldType.LINE_THICKNESS, AppConfig.EditThickLineWidth);
                        }
                    }
                };

                // Bold and italic write their state to the surface on each change, both when
                // checked and when cleared.
                btnBold.CheckedChanged += (object o, EventArgs e) =>
                {
                    Surf.DirectlyChangeField(FieldType.FONT_BOLD, btnBold.Checked);
                };

                btnItalic.CheckedChanged += (object o, EventArgs e) =>
                {
                    Surf.DirectlyChangeField(FieldType.FONT_ITALIC, btnItalic.Checked);
                };

                // Checking or clearing btnSelectOr switches the active tool between its area and
                // freehand variants; for rectangle and ellipse it turns fill on or off instead.
                // Line, arrow, brush and text modes are left unchanged.
                btnSelectOr.CheckedChanged += (object o, EventArgs e) =>
                {
                    if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Highlight || Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight)
                    {
                        ChangeSurfaceDrawingMode(btnSelectOr.Checked
                            ? Utils.Imaging.DrawingModes.Highlight : Utils.Imaging.DrawingModes.Freelight);
                    }
                    else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothBlur || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur)
                    {
                        ChangeSurfaceDrawingMode(btnSelectOr.Checked
                            ? Utils.Imaging.DrawingModes.SmoothBlur : Utils.Imaging.DrawingModes.QuickBlur);
                    }
                    else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothMosaic || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic)
                    {
                        ChangeSurfaceDrawingMode(btnSelectOr.Checked
                            ? Utils.Imaging.DrawingModes.SmoothMosaic : Utils.Imaging.DrawingModes.QuickMosaic);
                    }
                    else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothEraser || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickEraser)
                    {
                        ChangeSurfaceDrawingMode(btnSelectOr.Checked
                            ? Utils.Imaging.DrawingModes.SmoothEraser : Utils.Imaging.DrawingModes.QuickEraser);
                    }
                    else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Rectangle || Surf.DrawingMode == Utils.Imaging.DrawingModes.Ellipse)
                    {
                        Surf.DirectlyChangeField(FieldType.FILL, btnSelectOr.Checked);

                        // When fill is turned on, the current box color becomes the fill color so
                        // the shape fills with the color already chosen.
                        if (btnSelectOr.Checked)
                        {
                            Surf.DirectlyChangeField(FieldType.FILL_COLOR, colorBox.SelectedColor);
                        }
                    }
                };

                // Swaps blur for mosaic or mosaic for blur while keeping the Smooth or Quick
                // variant from btnSelectOr; SmoothPrefered then follows in UpdateCfgToolShow when
                // the new mode is reported.
                btnSmoothOr.Click += (object o, EventArgs e) =>
                {
                    if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothBlur || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur)
                    {
                        ChangeSurfaceDrawingMode(btnSelectOr.Checked
                         ? Utils.Imaging.DrawingModes.SmoothMosaic : Utils.Imaging.DrawingModes.QuickMosaic);
                    }
                    else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic || Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothMosaic)
                    {
                        ChangeSurfaceDrawingMode(btnSelectOr.Checked
                         ? Utils.Imaging.DrawingModes.SmoothBlur : Utils.Imaging.DrawingModes.QuickBlur);
                    }
                };
            }
        }

        /// <summary>
        /// Turns an area variant (Highlight, SmoothBlur, SmoothMosaic, SmoothEraser) into its
        /// freehand counterpart; other modes are left alone.
        /// </summary>
        private void SwithSpecialDrawingModeToBrush()
        {
            // finally clears the flag even if the mode change throws, so later thickness updates
            // are not blocked.
            try
            {
                suspendThicknessUpdate = true;

                if (Surf.DrawingMode == Utils.Imaging.DrawingModes.Highlight)
                {
                    ChangeSurfaceDrawingMode(Utils.Imaging.DrawingModes.Freelight);
                }
                else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothBlur)
                {
                    ChangeSurfaceDrawingMode(Utils.Imaging.DrawingModes.QuickBlur);
                }
                else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothMosaic)
                {
                    ChangeSurfaceDrawingMode(Utils.Imaging.DrawingModes.QuickMosaic);
                }
                else if (Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothEraser)
                {
                    ChangeSurfaceDrawingMode(Utils.Imaging.DrawingModes.QuickEraser);
                }
            }
            finally
            {
                suspendThicknessUpdate = false;
            }
        }

        /// <summary>
        /// Checks the tool button for the current mode; several modes share one button, and
        /// Dismissed clears them all, so GetTriangleX then finds none.
        /// </summary>
        private void UpdateButtonShow()
        {
            if (Surf != null)
            {
                btnRect.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.Rectangle;
                btnEllipse.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.Ellipse;
                btnLine.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.Line;
                btnArrow.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.Arrow;
                btnCurveArrow.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.CurveArrow;
                btnBrush.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.Brush;
                btnHighlighter.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.Highlight
                    || Surf.DrawingMode == Utils.Imaging.DrawingModes.Freelight;
                btnText.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.Text
                    || Surf.DrawingMode == Utils.Imaging.DrawingModes.Steganography;
                btnEraser.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickEraser
                    || Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothEraser;
                btnBlur.Checked = Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothBlur
                    || Surf.DrawingMode == Utils.Imaging.DrawingModes.SmoothMosaic
                    || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickBlur
                    || Surf.DrawingMode == Utils.Imaging.DrawingModes.QuickMosaic;
            }
        }

        private void LoadFontSizes()
        {
            // Kept as strings in the combo; UpdateFontCtrls and the selection handler match and
            // parse them as text.
            int[] fontSizes = new int[]
            {
            8, 9, 10, 11, 12, 14, 16, 18, 
            20, 22, 24, 28, 32, 36, 40, 44,
            48, 56, 64, 72, 96,
            };

            cboFontSize.Items.Clear();

            for (int i = 0; i < fontSizes.Length; i++)
            {
                cboFontSize.Items.Add(fontSizes[i].ToString());
            }
        }

        /// <summary>
        /// Sets the three state images and icon size of each button. The blur button starts with
        /// pixelate icons, matching the SmoothPrefered default of false. Bold and italic use one
        /// image for every state.
        /// </summary>
        private void LoadVisualStyles()
        {
            btnRect.SetImages(ResMgr.Table.QuickEditToolbarRectNormal, ResMgr.Table.QuickEditToolbarRectHover, ResMgr.Table.QuickEditToolbarRectDown);
            btnRect.SetImageSize(DpiHelper.GetScaledSize(18, 14));
            btnEllipse.SetImages(ResMgr.Table.QuickEditToolbarEllipseNormal, ResMgr.Table.QuickEditToolbarEllipseHover, ResMgr.Table.QuickEditToolbarEllipseDown);
            btnEllipse.SetImageSize(DpiHelper.GetScaledSize(21, 15));
            btnLine.SetImages(ResMgr.Table.QuickEditToolbarLineNormal, ResMgr.Table.QuickEditToolbarLineHover, ResMgr.Table.QuickEditToolbarLineDown);
            btnLine.SetImageSize(DpiHelper.GetScaledSize(15, 15));
            btnArrow.SetImages(ResMgr.Table.QuickEditToolbarArrowNormal, ResMgr.Table.QuickEditToolbarArrowHover, ResMgr.Table.QuickEditToolbarArrowDown);
            btnArrow.SetImageSize(DpiHelper.GetScaledSize(15, 15));
            btnCurveArrow.SetImages(ResMgr.Table.QuickEditToolbarCurveArrowNormal, ResMgr.Table.QuickEditToolbarCurveArrowHover, ResMgr.Table.QuickEditToolbarCurveArrowDown);
            btnCurveArrow.SetImageSize(DpiHelper.GetScaledSize(15, 16));
            btnBrush.SetImages(ResMgr.Table.QuickEditToolbarBrushNormal, ResMgr.Table.QuickEditToolbarBrushHover, ResMgr.Table.QuickEditToolbarBrushDown);
            btnBrush.SetImageSize(DpiHelper.GetScaledSize(16, 16));
            btnHighlighter.SetImages(ResMgr.Table.QuickEditToolbarHighlighterNormal, ResMgr.Table.QuickEditToolbarHighlighterHover, ResMgr.Table.QuickEditToolbarHighlighterDown);
            btnHighlighter.SetImageSize(DpiHelper.GetScaledSize(17, 16));
            btnText.SetImages(ResMgr.Table.QuickEditToolbarTextNormal, ResMgr.Table.QuickEditToolbarTextHover, ResMgr.Table.QuickEditToolbarTextDown);
            btnText.SetImageSize(DpiHelper.GetScaledSize(15, 16));
            btnBlur.SetImages(ResMgr.Table.QuickEditToolbarPixelateNormal, ResMgr.Table.QuickEditToolbarPixelateHover, ResMgr.Table.QuickEditToolbarPixelateDown);
            btnBlur.SetImageSize(DpiHelper.GetScaledSize(18, 18));
            btnEraser.SetImages(ResMgr.Table.QuickEditToolbarEraserNormal, ResMgr.Table.QuickEditToolbarEraserHover, ResMgr.Table.QuickEditToolbarEraserDown);
            btnEraser.SetImageSize(DpiHelper.GetScaledSize(18, 18));
            btnUndo.SetImages(ResMgr.Table.QuickEditToolbarUndoNormal, ResMgr.Table.QuickEditToolbarUndoHover, ResMgr.Table.QuickEditToolbarUndoDown);
            btnUndo.SetImageSize(DpiHelper.GetScaledSize(21, 16));
            btnAdvEdit.SetImages(ResMgr.Table.QuickEditToolbarAdvEditNormal, ResMgr.Table.QuickEditToolbarAdvEditHover, ResMgr.Table.QuickEditToolbarAdvEditDown);
            btnAdvEdit.SetImageSize(DpiHelper.GetScaledSize(18, 17));
            btnFinish.SetImages(ResMgr.Table.QuickEditToolbarFinishNormal, ResMgr.Table.QuickEditToolbarFinishHover, ResMgr.Table.QuickEditToolbarFinishDown);
            btnFinish.SetImageSize(DpiHelper.GetScaledSize(18, 18));
            btnThin.SetImages(ResMgr.Table.QuickEditToolbarThinNormal, ResMgr.Table.QuickEditToolbarThinHover, ResMgr.Table.QuickEditToolbarThinDown);
            btnMiddle.SetImages(ResMgr.Table.QuickEditToolbarMiddleNormal, ResMgr.Table.QuickEditToolbarMiddleHover, ResMgr.Table.QuickEditToolbarMiddleDown);
            btnThick.SetImages(ResMgr.Table.QuickEditToolbarThickNormal, ResMgr.Table.QuickEditToolbarThickHover, ResMgr.Table.QuickEditToolbarThickDown);
            btnBold.SetImages(ResMgr.Table.QuickEditToolbarBoldNormal, ResMgr.Table.QuickEditToolbarBoldNormal, ResMgr.Table.QuickEditToolbarBoldNormal);
            btnItalic.SetImages(ResMgr.Table.QuickEditToolbarItalicNormal, ResMgr.Table.QuickEditToolbarItalicNormal, ResMgr.Table.QuickEditToolbarItalicNormal);
            btnSelectOr.SetImages(ResMgr.Table.QuickEditToolbarSelectNormal, ResMgr.Table.QuickEditToolbarSelectHover, ResMgr.Table.QuickEditToolbarSelectDown);
            btnSmoothOr.SetImages(ResMgr.Table.QuickEditToolbarPixelateNormal, ResMgr.Table.QuickEditToolbarPixelateHover, ResMgr.Table.QuickEditToolbarPixelateDown);
        }

        /// <summary>
        /// Without Inverse, the tool row sits at the top and the option panel is bottom-aligned in
        /// the full height: 78 - 36 = 42 at design scale. With Inverse and options shown, the
        /// option panel is at the top and the tool row at 42; with Inverse and no options, the tool
        /// row is at the top and the hidden panel is not moved.
        /// </summary>
        private void UpdateLayout()
        {
            SuspendLayout();

            if (Inverse)
            {
                if (ShowCfg)
                {
                    pnlCfg.Top = ClientRectangle.Top;
                    pnlDrawing.Top = ClientRectangle.Top + (HighHeight - pnlDrawing.Height);
                }
                else
                {
                    pnlDrawing.Top = ClientRectangle.Top;
                }
            }
            else
            {
                pnlDrawing.Top = ClientRectangle.Top;
                pnlCfg.Top = ClientRectangle.Top + (HighHeight - pnlCfg.Height);
            }

            ResumeLayout();
        }

        /// <summary>
        /// Packs the tool row left to right, centering each control vertically, and sizes both the
        /// row and the whole control to the packed width. For example, at design sizes ten 36-pixel
        /// buttons, an 8-pixel separator and undo give 404, or 440 with the finish button.
        /// btnAdvEdit is not in the list, so it keeps its designer place and stays hidden.
        /// </summary>
        private void UpdateDrawingLayout()
        {
            pnlDrawing.SuspendLayout();
            int offset = pnlDrawing.ClientRectangle.Left;

            Control[] ctrls = new Control[]{
            //Buttons
            btnRect, btnEllipse, btnLine, btnArrow,btnCurveArrow, btnBrush, 
            btnHighlighter, btnText, btnBlur, btnEraser, 
            //Sepeator
            seperator1, 
            //Buttons
            btnUndo, 
        };

            foreach (Control ctrl in ctrls)
            {
                ctrl.Location = new Point(offset, pnlDrawing.ClientRectangle.Top + (pnlDrawing.ClientRectangle.Height - ctrl.Height) / 2);
                offset += ctrl.Width;
            }

            if (ShowFinish)
            {
                btnFinish.Visible = true;
                btnFinish.Location = new Point(offset, pnlDrawing.ClientRectangle.Top + (pnlDrawing.ClientRectangle.Height - btnFinish.Height) / 2);
                offset += btnFinish.Width;
            }
            else
            {
                btnFinish.Visible = false;
            }

            Width = pnlDrawing.Width = offset;
            pnlDrawing.ResumeLayout();
        }

        /// <summary>
        /// Packs the visible option controls left to right, adding 8 scaled pixels on each side of
        /// the font combo, and sizes the panel to fit; at design sizes the rectangle tool's set is
        /// 4 x 36 + 8 + 232 = 384. The panel is then aligned with the tool row's left edge if the
        /// active button's center is in the left half, or with its right edge otherwise.
        /// </summary>
        private void UpdateCfgLayout()
        {
            pnlCfg.SuspendLayout();
            int offset = pnlCfg.ClientRectangle.Left;

            Control[] ctrls = new Control[]{
            //Buttons
            btnThin, btnMiddle, btnThick, btnSelectOr, btnBold, btnItalic,
            //Combo
            cboFontSize, 
            //Sepeator
            seperator2,  
            //Buttons
            btnSmoothOr,  
            //Color box
            colorBox, 
            //ScrollBar
            scrollbar
        };


            foreach (Control ctrl in ctrls)
            {
                // Visible is false both for controls hidden by UpdateCfgToolShow and for all of
                // them while pnlCfg itself is hidden.
                if (!ctrl.Visible)
                {
                    continue;
                }

                if (ctrl == cboFontSize)
                {
                    offset += DpiProcessor.GetScaledValue(8, ScaleXY.X);
                }

                int y = pnlCfg.ClientRectangle.Top + (pnlCfg.ClientRectangle.Height - ctrl.Height) / 2;
                ctrl.Location = new Point(offset, y);
                offset += ctrl.Width;

                if (ctrl == cboFontSize)
                {
                    offset += DpiProcessor.GetScaledValue(8, ScaleXY.X);
                }
            }

            pnlCfg.Width = offset;
            int triangleX = GetTriangleX();

            // With no checked button, GetTriangleX returns int.MinValue, the range test fails and
            // the panel keeps its previous Left.
            if (triangleX >= pnlDrawing.ClientRectangle.Left && triangleX <= pnlDrawing.ClientRectangle.Right)
            {
                // For example, with a 404-wide tool row the middle is 202: a rectangle center of
                // 18 aligns left, while an eraser center of 342 puts the panel's right edge at
                // 404.
                pnlCfg.Left = triangleX < pnlDrawing.ClientRectangle.Left + pnlDrawing.ClientRectangle.Width / 2
                    ? pnlDrawing.Left : pnlDrawing.Right - pnlCfg.Width;
            }

            pnlCfg.ResumeLayout();
        }

        /// <summary>
        /// Change tooltips
        /// </summary>
        private void OnLanguageChanged()
        {
            btnRect.ToolTipText = Lang.Get("PaintEditRectangle");
            btnEllipse.ToolTipText = Lang.Get("PaintEditEllipse");
            btnLine.ToolTipText = Lang.Get("PaintEditLine");
            btnBrush.ToolTipText = Lang.Get("PaintEditPencil");
            btnArrow.ToolTipText = Lang.Get("PaintEditArrow");
            btnCurveArrow.ToolTipText = Lang.Get("PaintEditCurveArrow");
            btnText.ToolTipText = Lang.Get("PaintEditText");
            btnHighlighter.ToolTipText = Lang.Get("PaintEditHighLight");
            btnBlur.ToolTipText = Lang.Get("BlurOrPixelate");
            btnEraser.ToolTipText = Lang.Get("ImageEditorRibbonEraser");
            // The shortcut hint is added after the localized text and is not itself localized.
            btnUndo.ToolTipText = Lang.Get("PaintEditUndo") + "(Ctrl+Z)";
            btnAdvEdit.ToolTipText = Lang.Get("AdvancedCaptureAdvancedEdit");
            btnFinish.ToolTipText = Lang.Get("FinishEditing");
            btnThin.ToolTipText = Lang.Get("PaintEditThin");
            btnMiddle.ToolTipText = Lang.Get("PaintEditMedium");
            btnThick.ToolTipText = Lang.Get("PaintEditThick");
            btnBold.ToolTipText = Lang.Get("Bold");
            btnItalic.ToolTipText = Lang.Get("Italic");
            btnSelectOr.ToolTipText = Lang.Get("PaintEditRectangle");
        }

        protected override void Dispose(bool disposing)
        {
            // Only the designer container is disposed here; child controls are released by the
            // base class.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Positions set here are only starting values, because UpdateDrawingLayout and
        /// UpdateCfgLayout re-pack both rows. Sizes are at 96 DPI and scaled by AutoScaleMode.Dpi.
        /// The slider range of 2 to 16 is what UpdateScrollbar's minimum check relies on, and
        /// DisableAutoUncheck on the thickness and btnSelectOr buttons supports their manual radio
        /// handling.
        /// </summary>
        private void InitializeComponent()
        {
            pnlDrawing = new Panel();
            btnFinish = new QuickEditToolbarButton();
            btnCurveArrow = new QuickEditToolbarButton();
            seperator1 = new QuickEditToolbarSeperator();
            btnAdvEdit = new QuickEditToolbarButton();
            btnUndo = new QuickEditToolbarButton();
            btnEraser = new QuickEditToolbarButton();
            btnBlur = new QuickEditToolbarButton();
            btnText = new QuickEditToolbarButton();
            btnHighlighter = new QuickEditToolbarButton();
            btnBrush = new QuickEditToolbarButton();
            btnArrow = new QuickEditToolbarButton();
            btnLine = new QuickEditToolbarButton();
            btnEllipse = new QuickEditToolbarButton();
            btnRect = new QuickEditToolbarButton();
            pnlCfg = new Panel();
            btnItalic = new QuickEditToolbarButton();
            btnBold = new QuickEditToolbarButton();
            cboFontSize = new FlatComboBox();
            colorBox = new QuickEditColorBox();
            scrollbar = new QuickEditScrollbar();
            btnSmoothOr = new QuickEditToolbarButton();
            seperator2 = new QuickEditToolbarSeperator();
            btnSelectOr = new QuickEditToolbarButton();
            btnThick = new QuickEditToolbarButton();
            btnMiddle = new QuickEditToolbarButton();
            btnThin = new QuickEditToolbarButton();
            pnlDrawing.SuspendLayout();
            pnlCfg.SuspendLayout();
            SuspendLayout();
            // 
            // pnlDrawing
            // 
            pnlDrawing.BackColor = Color.FromArgb(((int)(((byte)(65)))), ((int)(((byte)(65)))), ((int)(((byte)(65)))));
            pnlDrawing.Controls.Add(btnFinish);
            pnlDrawing.Controls.Add(btnCurveArrow);
            pnlDrawing.Controls.Add(seperator1);
            pnlDrawing.Controls.Add(btnAdvEdit);
            pnlDrawing.Controls.Add(btnUndo);
            pnlDrawing.Controls.Add(btnEraser);
            pnlDrawing.Controls.Add(btnBlur);
            pnlDrawing.Controls.Add(btnText);
            pnlDrawing.Controls.Add(btnHighlighter);
            pnlDrawing.Controls.Add(btnBrush);
            pnlDrawing.Controls.Add(btnArrow);
            pnlDrawing.Controls.Add(btnLine);
            pnlDrawing.Controls.Add(btnEllipse);
            pnlDrawing.Controls.Add(btnRect);
            pnlDrawing.Location = new Point(0, 0);
            pnlDrawing.Name = "pnlDrawing";
            pnlDrawing.Size = new Size(472, 36);
            pnlDrawing.TabIndex = 0;
            // 
            // btnFinish
            // 
            btnFinish.BackColor = Color.Transparent;
            btnFinish.Location = new Point(421, 0);
            btnFinish.Name = "btnFinish";
            btnFinish.Size = new Size(36, 36);
            btnFinish.TabIndex = 25;
            btnFinish.ToolTipText = "";
            btnFinish.Visible = false;
            // 
            // btnCurveArrow
            // 
            btnCurveArrow.BackColor = Color.Transparent;
            btnCurveArrow.Checkable = true;
            btnCurveArrow.Location = new Point(245, 0);
            btnCurveArrow.Name = "btnCurveArrow";
            btnCurveArrow.Size = new Size(36, 36);
            btnCurveArrow.TabIndex = 24;
            btnCurveArrow.ToolTipText = "";
            // 
            // seperator1
            // 
            seperator1.Location = new Point(278, 0);
            seperator1.Name = "seperator1";
            seperator1.Size = new Size(8, 36);
            seperator1.TabIndex = 23;
            // 
            // btnAdvEdit
            // 
            btnAdvEdit.BackColor = Color.Transparent;
            btnAdvEdit.Location = new Point(354, 0);
            btnAdvEdit.Name = "btnAdvEdit";
            btnAdvEdit.Size = new Size(36, 36);
            btnAdvEdit.TabIndex = 22;
            btnAdvEdit.ToolTipText = "";
            btnAdvEdit.Visible = false;
            // 
            // btnUndo
            // 
            btnUndo.BackColor = Color.Transparent;
            btnUndo.Location = new Point(325, 0);
            btnUndo.Name = "btnUndo";
            btnUndo.Size = new Size(36, 36);
            btnUndo.TabIndex = 21;
            btnUndo.ToolTipText = "";
            // 
            // btnEraser
            // 
            btnEraser.BackColor = Color.Transparent;
            btnEraser.Checkable = true;
            btnEraser.Location = new Point(203, 0);
            btnEraser.Name = "btnEraser";
            btnEraser.Size = new Size(36, 36);
            btnEraser.TabIndex = 20;
            btnEraser.ToolTipText = "";
            // 
            // btnBlur
            // 
            btnBlur.BackColor = Color.Transparent;
            btnBlur.Checkable = true;
            btnBlur.Location = new Point(169, 0);
            btnBlur.Name = "btnBlur";
            btnBlur.Size = new Size(36, 36);
            btnBlur.TabIndex = 19;
            btnBlur.ToolTipText = "";
            // 
            // btnText
            // 
            btnText.BackColor = Color.Transparent;
            btnText.Checkable = true;
            btnText.Location = new Point(148, 0);
            btnText.Name = "btnText";
            btnText.Size = new Size(36, 36);
            btnText.TabIndex = 18;
            btnText.ToolTipText = "";
            // 
            // btnHighlighter
            // 
            btnHighlighter.BackColor = Color.Transparent;
            btnHighlighter.Checkable = true;
            btnHighlighter.Location = new Point(127, 0);
            btnHighlighter.Name = "btnHighlighter";
            btnHighlighter.Size = new Size(36, 36);
            btnHighlighter.TabIndex = 17;
            btnHighlighter.ToolTipText = "";
            // 
            // btnBrush
            // 
            btnBrush.BackColor = Color.Transparent;
            btnBrush.Checkable = true;
            btnBrush.Location = new Point(106, 0);
            btnBrush.Name = "btnBrush";
            btnBrush.Size = new Size(36, 36);
            btnBrush.TabIndex = 16;
            btnBrush.ToolTipText = "";
            // 
            // btnArrow
            // 
            btnArrow.BackColor = Color.Transparent;
            btnArrow.Checkable = true;
            btnArrow.Location = new Point(85, 0);
            btnArrow.Name = "btnArrow";
            btnArrow.Size = new Size(36, 36);
            btnArrow.TabIndex = 15;
            btnArrow.ToolTipText = "";
            // 
            // btnLine
            // 
            btnLine.BackColor = Color.Transparent;
            btnLine.Checkable = true;
            btnLine.Location = new Point(64, 0);
            btnLine.Name = "btnLine";
            btnLine.Size = new Size(36, 36);
            btnLine.TabIndex = 14;
            btnLine.ToolTipText = "";
            // 
            // btnEllipse
            // 
            btnEllipse.BackColor = Color.Transparent;
            btnEllipse.Checkable = true;
            btnEllipse.Location = new Point(43, 0);
            btnEllipse.Name = "btnEllipse";
            btnEllipse.Size = new Size(36, 36);
            btnEllipse.TabIndex = 13;
            btnEllipse.ToolTipText = "";
            // 
            // btnRect
            // 
            btnRect.BackColor = Color.Transparent;
            btnRect.Checkable = true;
            btnRect.Location = new Point(11, 0);
            btnRect.Name = "btnRect";
            btnRect.Size = new Size(36, 36);
            btnRect.TabIndex = 12;
            btnRect.ToolTipText = "";
            // 
            // pnlCfg
            // 
            pnlCfg.BackColor = Color.FromArgb(((int)(((byte)(65)))), ((int)(((byte)(65)))), ((int)(((byte)(65)))));
            pnlCfg.Controls.Add(btnItalic);
            pnlCfg.Controls.Add(btnBold);
            pnlCfg.Controls.Add(cboFontSize);
            pnlCfg.Controls.Add(colorBox);
            pnlCfg.Controls.Add(scrollbar);
            pnlCfg.Controls.Add(btnSmoothOr);
            pnlCfg.Controls.Add(seperator2);
            pnlCfg.Controls.Add(btnSelectOr);
            pnlCfg.Controls.Add(btnThick);
            pnlCfg.Controls.Add(btnMiddle);
            pnlCfg.Controls.Add(btnThin);
            pnlCfg.Location = new Point(0, 42);
            pnlCfg.Name = "pnlCfg";
            pnlCfg.Size = new Size(472, 36);
            pnlCfg.TabIndex = 1;
            pnlCfg.Visible = false;
            pnlCfg.VisibleChanged += pnlCfg_VisibleChanged;
            // 
            // btnItalic
            // 
            btnItalic.BackColor = Color.Transparent;
            btnItalic.Checkable = true;
            btnItalic.Location = new Point(292, 0);
            btnItalic.Name = "btnItalic";
            btnItalic.Size = new Size(36, 36);
            btnItalic.TabIndex = 30;
            btnItalic.ToolTipText = "";
            // 
            // btnBold
            // 
            btnBold.BackColor = Color.Transparent;
            btnBold.Checkable = true;
            btnBold.Location = new Point(266, 0);
            btnBold.Name = "btnBold";
            btnBold.Size = new Size(36, 36);
            btnBold.TabIndex = 29;
            btnBold.ToolTipText = "";
            // 
            // cboFontSize
            // 
            cboFontSize.DrawMode = DrawMode.OwnerDrawVariable;
            cboFontSize.DropDownStyle = ComboBoxStyle.DropDownList;
            cboFontSize.FlatStyle = FlatStyle.Flat;
            cboFontSize.FormattingEnabled = true;
            cboFontSize.Location = new Point(325, 9);
            cboFontSize.Name = "cboFontSize";
            cboFontSize.Size = new Size(48, 22);
            cboFontSize.TabIndex = 28;
            cboFontSize.SelectedIndexChanged += cboFontSize_SelectedIndexChanged;
            // 
            // colorBox
            // 
            colorBox.Location = new Point(43, 1);
            colorBox.Name = "colorBox";
            colorBox.Size = new Size(232, 32);
            colorBox.TabIndex = 27;
            colorBox.SelectedColorChanged += colorBox_SelectedColorChanged;
            // 
            // scrollbar
            // 
            scrollbar.BackColor = Color.Transparent;
            scrollbar.Location = new Point(393, 9);
            scrollbar.MaxValue = 16;
            scrollbar.MinValue = 2;
            scrollbar.Name = "scrollbar";
            scrollbar.Size = new Size(76, 16);
            scrollbar.TabIndex = 25;
            scrollbar.Value = 6;
            scrollbar.Visible = false;
            scrollbar.ValueChanged += scrollbar_ValueChanged;
            // 
            // btnSmoothOr
            // 
            btnSmoothOr.BackColor = Color.Transparent;
            btnSmoothOr.Location = new Point(367, 0);
            btnSmoothOr.Name = "btnSmoothOr";
            btnSmoothOr.ShowSubArrow = true;
            btnSmoothOr.Size = new Size(36, 36);
            btnSmoothOr.TabIndex = 24;
            btnSmoothOr.ToolTipText = "";
            btnSmoothOr.Visible = false;
            // 
            // seperator2
            // 
            seperator2.Location = new Point(113, 0);
            seperator2.Name = "seperator2";
            seperator2.Size = new Size(8, 36);
            seperator2.TabIndex = 24;
            // 
            // btnSelectOr
            // 
            btnSelectOr.BackColor = Color.Transparent;
            btnSelectOr.Checkable = true;
            btnSelectOr.DisableAutoUncheck = true;
            btnSelectOr.Location = new Point(71, 0);
            btnSelectOr.Name = "btnSelectOr";
            btnSelectOr.Size = new Size(36, 36);
            btnSelectOr.TabIndex = 16;
            btnSelectOr.ToolTipText = "";
            btnSelectOr.Visible = false;
            // 
            // btnThick
            // 
            btnThick.BackColor = Color.Transparent;
            btnThick.Checkable = true;
            btnThick.DisableAutoUncheck = true;
            btnThick.Location = new Point(55, 0);
            btnThick.Name = "btnThick";
            btnThick.Size = new Size(36, 36);
            btnThick.TabIndex = 15;
            btnThick.ToolTipText = "";
            // 
            // btnMiddle
            // 
            btnMiddle.BackColor = Color.Transparent;
            btnMiddle.Checkable = true;
            btnMiddle.DisableAutoUncheck = true;
            btnMiddle.Location = new Point(29, 0);
            btnMiddle.Name = "btnMiddle";
            btnMiddle.Size = new Size(36, 36);
            btnMiddle.TabIndex = 14;
            btnMiddle.ToolTipText = "";
            // 
            // btnThin
            // 
            btnThin.BackColor = Color.Transparent;
            btnThin.Checkable = true;
            btnThin.DisableAutoUncheck = true;
            btnThin.Location = new Point(11, 0);
            btnThin.Name = "btnThin";
            btnThin.Size = new Size(36, 36);
            btnThin.TabIndex = 13;
            btnThin.ToolTipText = "";
            // 
            // QuickEditDrawTool
            // 
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            BackColor = Color.Transparent;
            Controls.Add(pnlCfg);
            Controls.Add(pnlDrawing);
            Name = "QuickEditDrawTool";
            Size = new Size(472, 78);
            pnlDrawing.ResumeLayout(false);
            pnlCfg.ResumeLayout(false);
            ResumeLayout(false);
        }

        #endregion
    }
}
