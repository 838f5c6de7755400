/*
 * Dialog window that, once its content has rendered, runs its MessageDialogViewModel's StartAction
 * with that view model.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Zenvitor.LightEditorPro.ViewModels;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// MessageDialog.xaml 的交互逻辑
    /// </summary>
    public partial class MessageDialog : Window
    {
        internal MessageDialogViewModel vm;
        public MessageDialog()
        {
            InitializeComponent();
        }

        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            vm = DataContext as MessageDialogViewModel;
            // Nothing runs when DataContext is not a MessageDialogViewModel or StartAction is
            // null.
            vm?.StartAction?.Invoke(vm);
        }
    }
}
