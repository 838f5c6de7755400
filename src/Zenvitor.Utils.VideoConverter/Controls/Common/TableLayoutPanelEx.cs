/*
 * Lays out child controls in a table and paints its own chrome. When CornerRadius is set it draws
 * a rounded rectangle with fill and border; otherwise it draws straight border lines on the chosen
 * sides. It can also draw grid lines around cells with CellBorderPen. Cell edges come from a
 * per-cell flag grid built on first use, in which each shared edge belongs to one cell and inner
 * edges under multi-cell controls are removed. With ExStyleTransparent set outside the designer,
 * the window gets the transparent extended style and answers hit tests as transparent, so mouse
 * input reaches what lies beneath.
 */
#region using directives

using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

#endregion

namespace Zenvitor.Utils.VideoConverter.Controls.Common
{
    public class TableLayoutPanelEx : TableLayoutPanel
    {
        private Borders[,] _cellBorders;
        /// <summary>
        /// Not created here. Dispose decides from the pen's color whether the panel disposes it.
        /// </summary>
        private Pen _cellBorderPen;
        public TableLayoutPanelEx()
        {
            base.BackColor = Color.Transparent;
            InitializeComponent();
            Font = Fonts.Font12;

            DoubleBuffered = ResizeRedraw = true;
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
        }

        public Pen CellBorderPen
        {
            get { return _cellBorderPen; }
            set
            {
                _cellBorderPen = value;
                // Invalidating makes the cell lines repaint with the new pen.
                Invalidate();
            }
        }

        #region protected properties overriden

        public bool ExStyleTransparent { get; set; }

        /// <summary>
        ///     Gets or sets which presentation parts should have a border. To set
        ///     the <see cref="BorderColor" />
        ///     and/or <see cref="BorderThickness" /> properties has also to be set
        ///     for the border to be shown at all.
        /// </summary>
        public AnchorStyles BorderSides { get; set; }

        /// <summary>
        ///     Gets or sets the color of the border.
        /// </summary>
        [Bindable(true), DefaultValue(typeof(Color), ""), Category("Appearance")]
        public Color BorderColor { get; set; }

        [Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")]
        public ArcRadiusF CornerRadius { get; set; }

        [Category("Appearance"), Bindable(true), DefaultValue(0)]
        public int BorderThickness { get; set; }

        [DefaultValue(typeof(Color), "Transparent"), Category("Appearance"), Bindable(true)]
        public new Color BackColor { get; set; }

        /// <summary>
        ///     Harmless if not set. If set it overrides the default cursor.
        /// </summary>
        public Cursor CursorDefault { get; set; }

        protected override Cursor DefaultCursor
        {
            get { return CursorDefault ?? base.DefaultCursor; }
        }


        protected override bool ShowFocusCues
        {
            // Returning false keeps focus rectangles from being drawn on this panel.
            get { return false; }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                // Same style bits are OR-ed into TextBoxEx; the transparent extended style is only applied
                // outside the designer and only when ExStyleTransparent is set.
                cp.Style |= (int)(CreateParamStyle.ClipSiblings | CreateParamStyle.ClipChildren);
                if (!DesignMode)
                    cp.ExStyle |= (int)(ExStyleTransparent ? CreateParamExStyle.Transparent : 0);
                return cp;
            }
        }

        #endregion

        /// <summary>
        /// The border grid is built the first time this indexer is used. Indices past the grid read
        /// as Borders.None and writes there are dropped, so spans that reach beyond the last row or
        /// column do no harm. The lock on the panel keeps building and access from interleaving.
        /// </summary>
        private Borders this[int row, int col]
        {
            get
            {
                lock (this)
                {
                    if (_cellBorders == null)
                        PrepareCellBorders();
                    return _cellBorders != null && row < _cellBorders.GetLength(0)
                        && col < _cellBorders.GetLength(1)
                        ? _cellBorders[row, col]
                        : Borders.None;
                }
            }
            set
            {
                lock (this)
                {
                    if (_cellBorders == null)
                        PrepareCellBorders();
                    if (_cellBorders != null && row < _cellBorders.GetLength(0)
                        && col < _cellBorders.GetLength(1))
                        _cellBorders[row, col] = value;
                }
            }
        }

        /// <summary>
        /// Here BackColor is this class's hiding property, so the rounded fill starts transparent.
        /// The constructor has already set the base color to transparent separately.
        /// </summary>
        private void InitializeComponent()
        {
            SuspendLayout();
            BackColor = Color.Transparent;
            BackgroundImageLayout = ImageLayout.Center;
            ForeColor = Color.Transparent;
            Margin = new Padding(0);
            ResumeLayout(false);
        }

        protected override void Dispose(bool disposing)
        {
            // Only pens whose color is not a system, known or named color are disposed. Stock pens
            // such as those from Pens or SystemPens have such colors and throw if disposed, so
            // they are left alone. A caller-made pen with one of those colors is not disposed here
            // either.
            if (disposing && CellBorderPen != null && !CellBorderPen.Color.IsSystemColor
                && !CellBorderPen.Color.IsKnownColor && !CellBorderPen.Color.IsNamedColor)
                CellBorderPen.Dispose();
            base.Dispose(disposing);
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            // After the base handling, a result of -1 (HTTRANSPARENT) reports the point as
            // transparent. Windows then sends the mouse message to the window underneath in the
            // same thread.
            if (m.Msg == (int)WindowsMessages.NCHITTEST && !DesignMode && ExStyleTransparent)
                m.Result = (IntPtr) (-1);
        }

        /// <summary>
        /// Raises Click as if the user had clicked, without any mouse input.
        /// </summary>
        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);

            // With no rows or columns the panel has no cell to place controls in. Adding one row
            // and one column at 100% gives a single cell that fills the panel.
            if (RowCount <= 0)
            {
                RowCount = 1;
                RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            }

            if (ColumnCount <= 0)
            {
                ColumnCount = 1;
                ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // The base back color follows BackColor only when there is no corner radius. With a
            // radius it is reset to Color.Empty, and the fill is left to the rounded rectangle
            // drawn below.
            base.BackColor = CornerRadius.IsEmpty ? BackColor : Color.Empty;

            var rect = ClientRectangle;
            var graphics = e.Graphics;
            if (!CornerRadius.IsEmpty)
            {
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                if (DpiEx.Scaled)
                    graphics.PixelOffsetMode = PixelOffsetMode.Half;
                // A thickness of zero or less draws a 1-pixel border. Border and fill are each
                // skipped when their color is empty. BorderSides plays no part in this branch.
                using (var borderPen = new Pen(BorderColor, BorderThickness > 0 ? BorderThickness : 1))
                using (var backgroundBrush = new SolidBrush(BackColor))
                {
                    graphics.DrawRoundRectangle(new RoundRectangleArgs
                    {
                        Rectangle = rect,
                        CornerRadius = CornerRadius,
                        DrawBackground = !backgroundBrush.Color.IsEmpty,
                        BackgroundBrush = backgroundBrush,
                        DrawBorder = !borderPen.Color.IsEmpty,
                        BorderPen = borderPen,
                        ScaleX = DpiEx.ScaleX,
                        ScaleY = DpiEx.ScaleY
                    });
                }
            }
            else if (!BorderColor.IsEmpty && BorderSides != AnchorStyles.None)
            {
                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                // The width is BorderThickness, or 1 when not positive, scaled by DpiEx with the
                // horizontal factor. The same width is used for every side.
                using (
                    var borderPen = new Pen(BorderColor,
                        DpiEx.GetScaledValue(BorderThickness > 0 ? BorderThickness : 1f, DpiEx.ScaleXY.X)))
                {
                    // Lines sit on the first and last pixel row or column (Right - 1, Bottom - 1),
                    // so each stays inside the client area.
                    if ((BorderSides & AnchorStyles.Left) == AnchorStyles.Left)
                        graphics.DrawLine(borderPen, new Point(0, 0), new Point(0, rect.Bottom - 1));

                    if ((BorderSides & AnchorStyles.Right) == AnchorStyles.Right)
                        graphics.DrawLine(borderPen, new Point(rect.Right - 1, 0), new Point(rect.Right - 1, rect.Bottom - 1));

                    if ((BorderSides & AnchorStyles.Top) == AnchorStyles.Top)
                        graphics.DrawLine(borderPen, new Point(0, 0), new Point(rect.Right - 1, 0));

                    if ((BorderSides & AnchorStyles.Bottom) == AnchorStyles.Bottom)
                        graphics.DrawLine(borderPen, new Point(0, rect.Bottom - 1), new Point(rect.Right - 1, rect.Bottom - 1));
                }
            }
            // Paint handlers run after the chrome is drawn, so whatever they draw lies over it.
            base.OnPaint(e);
        }

        protected override void OnCellPaint(TableLayoutCellPaintEventArgs e)
        {
            base.OnCellPaint(e);

            // Cell lines are drawn only when a pen is set. Otherwise cells get only the base
            // painting.
            if (CellBorderPen != null)
            {
                var border = this[e.Row, e.Column];
                Rectangle r = e.CellBounds;
                // The right and bottom points lie on r.Right and r.Bottom, where the next cell
                // begins. A cell's right or bottom line therefore falls on its neighbour's left or
                // top edge.
                Point topLeft = new Point(r.Left, r.Top), topRight = new Point(r.Right, r.Top), bottomLeft = new Point(r.Left, r.Bottom), bottomRight = new Point(r.Right, r.Bottom);
                Pen pen = CellBorderPen;
                Graphics g = e.Graphics;
                g.PixelOffsetMode = PixelOffsetMode.Half;
                if ((border & Borders.Left) == Borders.Left)
                    g.DrawLine(pen, topLeft, bottomLeft);
                if ((border & Borders.Right) == Borders.Right)
                    g.DrawLine(pen, topRight, bottomRight);
                if ((border & Borders.Top) == Borders.Top)
                    g.DrawLine(pen, topLeft, topRight);
                if ((border & Borders.Bottom) == Borders.Bottom)
                    g.DrawLine(pen, bottomLeft, bottomRight);
            }
        }

        #region Private Methods

        /// <summary>
        /// Sized from RowCount and ColumnCount at the time of this call. Each cell starts with Left
        /// and Top, so every shared edge belongs to one cell. Only the last row adds Bottom and
        /// only the last column adds Right. For a 2x2 grid: (0,0) Left|Top, (0,1) Left|Top|Right,
        /// (1,0) Left|Top|Bottom, (1,1) All.
        /// </summary>
        private void PrepareCellBorders()
        {
            // Assigned before the loops below use the indexer, so the indexer finds the grid and
            // does not call this method again. The lock it takes is already held by this thread.
            _cellBorders = new Borders[RowCount,ColumnCount];

            // Set standard borders for all cells
            for (int i = 0; i < _cellBorders.GetLength(0); i++)
            {
                for (int j = 0; j < _cellBorders.GetLength(1); j++)
                {
                    _cellBorders[i, j] = Borders.Left | Borders.Top;
                    if (i == _cellBorders.GetLength(0) - 1)
                        _cellBorders[i, j] |= Borders.Bottom;
                    if (j == _cellBorders.GetLength(1) - 1)
                        _cellBorders[i, j] |= Borders.Right;
                }
            }

            // Iterate controls and remove middle borders if control spans multiple cells
            Control c;
            int rowspan, colspan;
            TableLayoutPanelCellPosition tcp;
            foreach (Control control in Controls)
            {
                c = control;
                rowspan = GetRowSpan(c);
                colspan = GetColumnSpan(c);
                tcp = GetPositionFromControl(c);
                // Controls without a cell position are skipped.
                if (tcp.Row < 0 || tcp.Column < 0)
                    continue;
                // Inside a control's span, cells after the first row lose Top and cells after the
                // first column lose Left, so no line crosses the control. Example: a control at
                // (0,0) spanning two columns turns (0,1) from Left|Top|Right into Top|Right.
                for (int i = 0; i < rowspan; i++)
                {
                    for (int j = 0; j < colspan; j++)
                    {
                        if (i > 0)
                            this[tcp.Row + i, tcp.Column + j] &= ~Borders.Top;
                        if (j > 0)
                            this[tcp.Row + i, tcp.Column + j] &= ~Borders.Left;
                    }
                }
            }
        }

        #endregion

        #region Nested type: Borders

        /// <summary>
        /// One flag per cell edge, combined per cell.
        /// </summary>
        [Flags]
        private enum Borders
        {
            None = 0x00,

            Left = 0x01,
            Right = 0x02,
            Top = 0x04,
            Bottom = 0x08,
            All = Left | Right | Top | Bottom
        }

        #endregion
    }
}
