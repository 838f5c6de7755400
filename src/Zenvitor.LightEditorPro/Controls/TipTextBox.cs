/*
 * A TextBox subclass that adds bindable settings for hint text, an error prompt, a password mode
 * with its own text, a light-theme switch and a search command. The class only stores these values
 * as dependency properties; its appearance comes from the default style keyed to its type, which
 * the static constructor selects. Changing a display-related value re-renders the control, and
 * changing IsLight also makes the parent re-measure.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// All six properties are instance dependency properties without change callbacks, so they can
    /// be bound or styled, but nothing in this class reacts to them beyond the render and measure
    /// flags.
    /// </summary>
    public class TipTextBox : TextBox
    {
        /// <summary>
        /// 搜索框搜索触发的命令
        /// </summary>
        public static readonly DependencyProperty SearchCommandProperty = DependencyProperty.Register("SearchCommand", typeof(ICommand), typeof(TipTextBox),
                                                                         new PropertyMetadata((PropertyChangedCallback)null));

        /// <summary>
        /// 搜索框提示文字 
        /// </summary>
        public static readonly DependencyProperty HintTextProperty =
            DependencyProperty.Register("HintText", typeof(string), typeof(TipTextBox),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// 错误提示文字
        /// </summary>
        public static readonly DependencyProperty ErrorPromptProperty =
           DependencyProperty.Register("ErrorPrompt", typeof(string), typeof(TipTextBox),
               new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// 是否为输入密码类型
        /// </summary>
        public static readonly DependencyProperty PasswordModeProperty =
            DependencyProperty.Register("PasswordMode", typeof(bool), typeof(TipTextBox),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// 输入密码，只能为ascii码
        /// </summary>
        public static readonly DependencyProperty PasswordTextProperty =
            DependencyProperty.Register("PasswordText", typeof(string), typeof(TipTextBox),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        /// <summary>
        /// 文本框是否为亮色主题
        /// </summary>
        public static readonly DependencyProperty IsLightProperty =
            DependencyProperty.Register("IsLight", typeof(bool), typeof(TipTextBox),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsParentMeasure | FrameworkPropertyMetadataOptions.AffectsRender));


    
        static TipTextBox()
        {
            // Without this override the control would use the plain TextBox style; with it, WPF
            // looks up a style whose key is the TipTextBox type.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(TipTextBox), new FrameworkPropertyMetadata(typeof(TipTextBox)));
        }

        /// <summary>
        /// 主题
        /// </summary>
        public bool IsLight
        {
            get { return (bool)GetValue(IsLightProperty); }
            set { SetValue(IsLightProperty, value); }
        }

        /// <summary>
        /// 搜索框表面提示文字
        /// </summary>
        public string HintText
        {
            get { return (string)GetValue(HintTextProperty); }
            set { SetValue(HintTextProperty, value); }
        }

        /// <summary>
        /// 是否为密码输入类型
        /// </summary>
        public bool PasswordMode
        {
            get { return (bool)GetValue(PasswordModeProperty); }
            set { SetValue(PasswordModeProperty, value); }
        }

        /// <summary>
        /// 密码输入框输入密码
        /// </summary>
        public string PasswordText
        {
            get { return (string)GetValue(PasswordTextProperty); }
            // PasswordText is kept apart from Text; setting one does not change the other in this
            // class.
            set { SetValue(PasswordTextProperty, value); }
        }

        /// <summary>
        /// 错误提示
        /// </summary>
        public string ErrorPrompt
        {
            get { return (string)GetValue(ErrorPromptProperty); }
            set { SetValue(ErrorPromptProperty, value); }
        }

        /// <summary>
        /// 搜索框触发的命令
        /// </summary>
        public ICommand SearchCommand
        {
            get { return (ICommand)GetValue(SearchCommandProperty); }
            // The command is only stored; nothing in this class executes it.
            set { SetValue(SearchCommandProperty, value); }
        }
    }

}
