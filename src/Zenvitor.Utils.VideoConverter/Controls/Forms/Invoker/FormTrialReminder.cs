/*
 * Shows the form built from the shared static InstanceType as a modal dialog centered on its
 * owner. When no type is set, or its instance is not a Form, it shows a fixed FormMessageBox
 * notice instead.
 */
using System;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Resources.Images;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms.Invoker
{


    internal class FormTrialReminder
    {
        public static Type InstanceType { get; set; }

        public static DialogResult ShowDialog(Form owner = null)
        {
            using (var t = InstanceType?.CreateInstance() as Form)
            {
                if (t == null)
                {
                    return FormMessageBox.Show(owner, "未注册，只能转换30%的长度（最长1分钟）", "提示", MessageBoxButtons.OK);
                }
                t.StartPosition = FormStartPosition.CenterParent;
                // The using block disposes the form once the modal dialog returns.
                return t.ShowDialog(owner);
            }
        }
    }
}
