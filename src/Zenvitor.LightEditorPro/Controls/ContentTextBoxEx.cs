/*
 * A TextBox whose template may hold a button grid with merge and add buttons. Commands, texts,
 * enabled flags and a command parameter are exposed as dependency properties for that template.
 * OnApplyTemplate looks up the named parts. The preview mouse handler uses those parts to swallow
 * left presses that land in the grid anywhere except on the merge or add button. Presses elsewhere
 * get normal TextBox handling.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using RecCloud.CustomControl.Controls;

namespace Zenvitor.LightEditorPro.Controls
{
    public class ContentTextBoxEx : TextBox
    {
        /// <summary>
        /// Defaults to true. Like the other properties below, this class only stores the value and
        /// never reads it.
        /// </summary>
        public static readonly DependencyProperty AddIsEnabledProperty =
        DependencyProperty.Register("AddIsEnabled", typeof(bool), typeof(ContentTextBoxEx),
            new PropertyMetadata(true,null));
        /// <summary>
        /// Defaults to false, while both enabled flags default to true.
        /// </summary>
        public static readonly DependencyProperty IsDeleteButtonVisibilityProperty =
        DependencyProperty.Register("IsDeleteButtonVisibility", typeof(bool), typeof(ContentTextBoxEx),
            new PropertyMetadata(false, null));

        public static readonly DependencyProperty MergeIsEnabledProperty =
            DependencyProperty.Register("MergeIsEnabled", typeof(bool), typeof(ContentTextBoxEx),
                new PropertyMetadata(true, null));

        public static readonly DependencyProperty CommandParameterProperty =
            DependencyProperty.Register("CommandParameter", typeof(object), typeof(ContentTextBoxEx),
                new PropertyMetadata(null, null));

        public static readonly DependencyProperty MergeTextProperty =
            DependencyProperty.Register("MergeText", typeof(string), typeof(ContentTextBoxEx),
                new PropertyMetadata(string.Empty, null));

        public static readonly DependencyProperty AddTextProperty =
            DependencyProperty.Register("AddText", typeof(string), typeof(ContentTextBoxEx),
                new PropertyMetadata(string.Empty, null));

        /// <summary>
        /// The three command properties default to null, and nothing in this class executes them.
        /// </summary>
        public static readonly DependencyProperty DeleteCommandProperty =
            DependencyProperty.Register("DeleteCommand", typeof(ICommand), typeof(ContentTextBoxEx),
                new PropertyMetadata(null, null));

        public static readonly DependencyProperty MergeCommandProperty =
            DependencyProperty.Register("MergeCommand", typeof(ICommand), typeof(ContentTextBoxEx),
                new PropertyMetadata(null, null));

        public static readonly DependencyProperty AddCommandProperty =
            DependencyProperty.Register("AddCommand", typeof(ICommand), typeof(ContentTextBoxEx),
                new PropertyMetadata(null));

        /// <summary>
        /// These template parts are cached by OnApplyTemplate. Each stays null until a template is
        /// applied, or when the template has no part of that name and type.
        /// </summary>
        private Grid btnGrid;
        private ImageButton btnMerge;
        private ImageButton btnAdd;
        
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            // The as casts give null instead of throwing when a part is missing or has another
            // type, and the mouse handler tolerates null.
            btnGrid = GetTemplateChild("btnGrid") as Grid;
            btnMerge = GetTemplateChild("btnMerge") as ImageButton;
            btnAdd = GetTemplateChild("btnAdd") as ImageButton;
        }

        //禁止右侧删除按钮导致获取焦点否则导致取消阅读模式
        protected override void OnPreviewMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            // With no grid, or with a grid that is Hidden or Collapsed, the press goes through
            // normal TextBox handling.
            if (btnGrid == null || btnGrid.Visibility != Visibility.Visible)
            {
                base.OnPreviewMouseLeftButtonDown(e);
            }
            else
            {
                DependencyObject dp = e.OriginalSource as DependencyObject;
                bool bl = false;
                // Climbs the visual tree from the clicked element. The loop stops at btnGrid, at
                // the root (dp null), or early on the merge or add button.
                for (; dp != null && dp != btnGrid; dp = VisualTreeHelper.GetParent(dp))
                {
                    if (dp == btnMerge || dp == btnAdd)
                    {
                        bl = true;
                        break;
                    }
                }

                // Only a press inside the grid that did not pass through either button is marked
                // handled. That keeps the tunnelling event, and the paired bubbling press, from
                // the TextBox's own handling. For example, a click on text ends with dp null and
                // passes through. A click on btnAdd sets bl and passes. A click on any other child
                // of btnGrid ends at btnGrid and is swallowed.
                if (!bl && dp == btnGrid)
                {
                    e.Handled = true;
                }
                else
                {
                    base.OnPreviewMouseLeftButtonDown(e);
                }
            }
        }
        /// <summary>
        /// These CLR wrappers only forward to GetValue and SetValue. Bindings and XAML set the
        /// dependency properties directly, so logic added here would be skipped.
        /// </summary>
        public ICommand AddCommand
        {
            get
            {
                return (ICommand)GetValue(AddCommandProperty);
            }

            set
            {
                SetValue(AddCommandProperty, value);
            }
        }

        public ICommand MergeCommand
        {
            get
            {
                return (ICommand)GetValue(MergeCommandProperty);
            }

            set
            {
                SetValue(MergeCommandProperty, value);
            }
        }

        public ICommand DeleteCommand
        {
            get
            {
                return (ICommand)GetValue(DeleteCommandProperty);
            }

            set
            {
                SetValue(DeleteCommandProperty, value);
            }
        }
        public string AddText
        {
            get
            {
                return (string)GetValue(AddTextProperty);
            }

            set
            {
                SetValue(AddTextProperty, value);
            }
        }

        public string MergeText
        {
            get
            {
                return (string)GetValue(MergeTextProperty);
            }

            set
            {
                SetValue(MergeTextProperty, value);
            }
        }

        public object CommandParameter
        {
            get
            {
                return GetValue(CommandParameterProperty);
            }

            set
            {
                SetValue(CommandParameterProperty, value);
            }
        }

        public bool MergeIsEnabled
        {
            get
            {
                return (bool)GetValue(MergeIsEnabledProperty);
            }

            set
            {
                SetValue(MergeIsEnabledProperty, value);
            }
        }

        public bool IsDeleteButtonVisibility
        {
            get
            {
                return (bool)GetValue(IsDeleteButtonVisibilityProperty);
            }

            set
            {
                SetValue(IsDeleteButtonVisibilityProperty, value);
            }
        }

        public bool AddIsEnabled
        {
            get
            {
                return (bool)GetValue(AddIsEnabledProperty);
            }

            set
            {
                SetValue(AddIsEnabledProperty, value);
            }
        }
    }
}
