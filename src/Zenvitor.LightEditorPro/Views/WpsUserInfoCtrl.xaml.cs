/*
 * User control implementing INotifyPropertyChanged through Notify, and keeping SubMenuPopup's
 * IsInPop flag in step with the pointer over the popup border: entering sets it, leaving clears it
 * and closes the popup.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Zenvitor.LightEditorPro.Helpers;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// WpsUserInfoCtrl.xaml 的交互逻辑
    /// </summary>
    public partial class WpsUserInfoCtrl : UserControl, System.ComponentModel.INotifyPropertyChanged
    {
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public void Notify(string propertyName)
        {
            // Copying the handler first means an unsubscribe between the check and the call cannot
            // cause a null invocation.
            var handle = PropertyChanged;
            if (handle != null) handle(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        public WpsUserInfoCtrl()
        {
            InitializeComponent();
        }

        private void PopupBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            SubMenuPopup.IsInPop = false;
            SubMenuPopup.IsOpen = false;
           
        }

        private void PopupBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            SubMenuPopup.IsInPop = true;
        }
    }
}
