/*
 * A TextBox with three extra dependency properties: ChatTip, a string that defaults to empty;
 * CustomControl, an object slot that defaults to null; and MessageEnterButton, an ICommand that
 * defaults to null. Overriding the default style key makes it use a style keyed by this type. The
 * class itself never reads any of the three, so whatever they do comes from that style or from
 * bindings.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.Controls
{
    public class ChatTextBoxEx: TextBox
    {
        public static readonly DependencyProperty CustomControlProperty;
        public static readonly DependencyProperty MessageEnterButtonProperty;
        public static readonly DependencyProperty ChatTipProperty;
        static ChatTextBoxEx()
        {
            CustomControlProperty = DependencyProperty.Register("CustomControl", typeof(object), typeof(ChatTextBoxEx), new PropertyMetadata(null));
            // The command is only stored here; running it on Enter or on a button click is left to
            // the template or to the caller.
            MessageEnterButtonProperty = DependencyProperty.Register("MessageEnterButton", typeof(ICommand), typeof(ChatTextBoxEx), new PropertyMetadata(null));
            ChatTipProperty = DependencyProperty.Register("ChatTip", typeof(string), typeof(ChatTextBoxEx), new PropertyMetadata(""));
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ChatTextBoxEx), new FrameworkPropertyMetadata(typeof(ChatTextBoxEx)));
        }
        public string ChatTip
        {
            get
            {
                return (string)GetValue(ChatTipProperty);
            }
            set
            {
                SetValue(ChatTipProperty, value);
            }
        }
        public object CustomControl
        {
            get
            {
                return GetValue(CustomControlProperty);
            }
            set
            {
                SetValue(CustomControlProperty, value);
            }
        }

        public ICommand MessageEnterButton
        {
            get
            {
                return (ICommand)GetValue(MessageEnterButtonProperty);
            }
            set
            {
                SetValue(MessageEnterButtonProperty, value);
            }
        }
    }
}
