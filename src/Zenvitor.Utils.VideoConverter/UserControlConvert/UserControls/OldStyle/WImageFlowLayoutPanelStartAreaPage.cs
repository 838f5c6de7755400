/*
 * A top-down, non-wrapping, auto-scrolling panel that accepts drops and keeps its children sized
 * to its width. A hiding BackColor property stores the wanted color. Handlers copy it, or
 * BackColorWhenEmpty when there are no children, into the painted base.BackColor on handle
 * creation and on each add or remove. Size and layout handlers sum the children's heights to set
 * the scroll range and the first child's width.
 */
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.OldStyle
{
    public class WImageFlowLayoutPanelStartAreaPage : WImageFlowLayoutPanel
    {
        public WImageFlowLayoutPanelStartAreaPage()
        {
            // These assign the hiding properties declared below, not Control.BackColor, so the
            // painted color keeps the base constructor's value until the handle exists.
            BackColor = Color.FromArgb(72, 84, 100);
            BackColorWhenEmpty = Color.Empty;

            AutoScroll = true;
            AllowDrop = true;
            FlowDirection = FlowDirection.TopDown;
            WrapContents = false;
            // Applies the stored colors once the handle exists, because the add and remove
            // handlers do nothing before that. With BackColorWhenEmpty left empty, both branches
            // give BackColor.
            HandleCreated += (sender, args) =>
            {
                base.BackColor = Controls.Count > 0 ? BackColor : (!BackColorWhenEmpty.IsEmpty ? BackColorWhenEmpty : BackColor);
            };
            // Count already includes the added control here and excludes the removed one in
            // ControlRemoved, so the choice reflects the new state.
            ControlAdded += (sender, args) =>
            {
                if (IsHandleCreated)
                    base.BackColor = Controls.Count > 0 ? BackColor : (!BackColorWhenEmpty.IsEmpty ? BackColorWhenEmpty : BackColor);
            };
            ControlRemoved += (sender, args) =>
            {
                if (IsHandleCreated)
                    base.BackColor = Controls.Count > 0 ? BackColor : (!BackColorWhenEmpty.IsEmpty ? BackColorWhenEmpty : BackColor);
            };

            // This runs alongside the base class's MouseEnter handler. Focus moves to the panel
            // only when its form is active and the form's active control is not a TextBox, so
            // hovering does not pull focus away from a text box.
            MouseEnter += (sender, args) =>
            {
                var c = sender as Control;
                if (c != null)
                {
                    var form = c.FindForm();
                    if (form != null)
                    {
                        var baseForm = form as FormBase;
                        // The form counts as active when FormBase reports it so or when keyboard
                        // focus is anywhere inside it.
                        if ((baseForm != null && baseForm.Active) || form.ContainsFocus)
                        {
                            if (!(form.ActiveControl is TextBox))
                                c.Focus();
                        }
                    }
                }
            };

            // Refresh invalidates the panel and its children and repaints them immediately on
            // every scroll event.
            Scroll += (sender, args) =>
            {
                ((Control)sender).Refresh();
            };
            SizeChanged += (sender, args) =>
            {
                var panel = sender as FlowLayoutPanel;
                if (panel == null || !panel.HasChildren) return;

                // FlowDirection is TopDown
                var height = panel.Padding.Top + panel.Padding.Bottom + panel.Controls.OfType<Control>().Sum(ctrl => ctrl.Height + ctrl.Margin.Top + ctrl.Margin.Bottom);
                // Example: width 300, no padding, first-child margins of 3 and 3, content 500 high
                // in a 400-high panel, and a 17-pixel scroll bar give 300 - 17 - 6 = 277.
                panel.Controls[0].Width = checked(panel.Width - panel.Padding.Left - panel.Padding.Right - (height > panel.Height ? SystemInformation.VerticalScrollBarWidth : 0) - panel.Controls[0].Margin.Left - panel.Controls[0].Margin.Right);

                // Another layout pass runs while a horizontal scroll bar is showing, so the
                // narrowed first child is flowed again.
                if (panel.HorizontalScroll.Visible) panel.PerformLayout();
            };
            Layout += (sender, args) =>
            {
                var panel = sender as FlowLayoutPanel;
                // Layout passes that name no affected control are ignored.
                if (args.AffectedControl == null || panel == null || !panel.HasChildren) return;

                // FlowDirection is TopDown
                var height = panel.Padding.Top + panel.Padding.Bottom + panel.Controls.OfType<Control>().Sum(ctrl => ctrl.Height + ctrl.Margin.Top + ctrl.Margin.Bottom);
                // Keeps the current minimum width and sets the minimum height to the content
                // height, which defines the vertical scroll range.
                panel.AutoScrollMinSize = new Size(panel.AutoScrollMinSize.Width, height);
                panel.Controls[0].Width = checked(panel.Width - panel.Padding.Left - panel.Padding.Right - (height > panel.Height ? SystemInformation.VerticalScrollBarWidth : 0) - panel.Controls[0].Margin.Left - panel.Controls[0].Margin.Right);

                // Re-anchors by current index, so whichever child is first after an add or remove
                // gets Left|Top and the rest get Left|Right.
                panel.Controls.OfType<Control>().ForEach((control, i) => control.Anchor = (AnchorStyles.Left | (i == 0 ? AnchorStyles.Top : AnchorStyles.Right)));
            };
        }

        /// <summary>
        /// Hides Control.BackColor and holds the color for a non-empty panel; only the handlers
        /// above write the painted base value.
        /// </summary>
        public Color BackColor { get; set; }

        /// <summary>
        /// Color used while the panel has no children; Color.Empty falls back to BackColor.
        /// </summary>
        public Color BackColorWhenEmpty { get; set; }
    }
}
