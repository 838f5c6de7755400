/*
 * Window-selection dialog that clears the shared UIRecOptions.IsSelectWindowShow flag when it
 * closes.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System.ComponentModel;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class SelectWindowDialog : DialogOwnerWindow
    {
        public SelectWindowDialog()
        {
            InitializeComponent();
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            // The flag is cleared after the base handler runs and regardless of e.Cancel, so even
            // a cancelled close marks the dialog as not shown.
            base.OnClosing(e);

            //标记已关闭
            UIRecOptions.IsSelectWindowShow = false;
        }
    }
}
