/*
 * Dialog window that takes its view model from DataContext once it has loaded and subscribes to
 * that model's property-change notifications. The handler matches the IsSelectSingle and
 * CurrentDoubleTranslate notifications.
 */
using Zenvitor.LightEditorPro.ViewModels;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// TranslateSelectDialog.xaml 的交互逻辑
    /// </summary>
    public partial class TranslateSelectDialog : Window
    {
        public TranslateSelectDialog()
        {
            InitializeComponent();
            this.Loaded += TranslateSelectDialog_Loaded;
        }

        /// <summary>
        /// Set in the Loaded handler, so it is null until the window has loaded.
        /// </summary>
        TranslateSelectDialogViewModel vm { get; set; }

        void TranslateSelectDialog_Loaded(object sender, RoutedEventArgs e)
        {
            // DataContext is expected to hold a TranslateSelectDialogViewModel by the time the
            // window loads.
            vm = this.DataContext as TranslateSelectDialogViewModel;
            vm.PropertyChanged += ViewModel_PropertyChanged;
        }

        void ViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case "IsSelectSingle":
                case "CurrentDoubleTranslate":
                    break;
            }
        }
    }
}
