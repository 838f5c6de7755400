/*
 * Shows message boxes through the standard WinForms MessageBox or, once the shared static
 * InstanceType is set, by calling a public static Show method on that type through reflection. The
 * overloads without an owner pass a null owner to the owner overloads. The checkbox overloads also
 * pass a show flag, the current check value and its text, then read the value back from the
 * argument array. A failed reflective call or a non-DialogResult return yields Cancel.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms.Invoker
{
    internal class FormMessageBox
    {
         public static Type InstanceType { get; set; }

        public static DialogResult Show(string text, string caption = "", MessageBoxButtons buttons = MessageBoxButtons.OK, MessageBoxIcon icon = MessageBoxIcon.None)
        {
            return Show(null, text, caption, buttons, icon);
        }

        public static DialogResult Show(Form owner, string text, string caption = "", MessageBoxButtons buttons = MessageBoxButtons.OK, MessageBoxIcon icon = MessageBoxIcon.None)
        {
            if (InstanceType == null)
            {
                return MessageBox.Show(owner, text, caption, buttons, icon, MessageBoxDefaultButton.Button1);
            }

            // Cancel stays the result if InvokeMember throws, for example when no public static
            // Show accepts these five arguments, because the empty catch swallows the exception.
            var dialogResult = DialogResult.Cancel;
            try
            {
                object[] parameters = { owner, text, caption, buttons, icon };
                // Casting through DialogResult? turns a null or non-DialogResult return into
                // Cancel instead of throwing.
                dialogResult = InstanceType.InvokeMember("Show",
                                    BindingFlags.InvokeMethod | BindingFlags.Static |
                                    BindingFlags.Public, null, null, parameters) as DialogResult? ??
                               DialogResult.Cancel;
            }
            catch { }
            return dialogResult;
        }

        public static DialogResult Show(string text, ref bool checkerRet, string checkerText = "", string caption = "", MessageBoxButtons buttons = MessageBoxButtons.OK, MessageBoxIcon icon = MessageBoxIcon.None)
        {
            return Show(null, text, ref checkerRet, checkerText, caption, buttons, icon);
        }

        public static DialogResult Show(Form owner,string text, ref bool checkerRet, string checkerText = "", string caption = "", MessageBoxButtons buttons = MessageBoxButtons.OK, MessageBoxIcon icon = MessageBoxIcon.None)
        {
            if (InstanceType == null)
            {
                // Without InstanceType the checkbox text is ignored and checkerRet keeps its
                // incoming value.
                return MessageBox.Show(owner, text, caption, buttons, icon, MessageBoxDefaultButton.Button1);
            }

            var dialogResult = DialogResult.Cancel;
            try
            {
                // The checkbox is requested only when checkerText is non-empty.
                var showChecker = !string.IsNullOrEmpty(checkerText);
                object[] parameters = { owner, text, caption, buttons, icon, showChecker, checkerRet, checkerText };
                dialogResult = InstanceType.InvokeMember("Show",
                                    BindingFlags.InvokeMethod | BindingFlags.Static |
                                    BindingFlags.Public, null, null, parameters) as DialogResult? ??
                               DialogResult.Cancel;
                // Reflection writes a ref or out argument back into the array, so index 6 holds
                // the updated check value. Anything there that is not a bool keeps the old value.
                checkerRet = parameters[6] as bool? ?? checkerRet;
            }
            catch { }
            return dialogResult;
        }
    }
}
