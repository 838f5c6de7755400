/*
 * Binds this control to the shared FullRecControl view model, runs its load command when the view
 * loads, and hides the first entry of the combo box once its item containers exist.
 */
using System.Windows;
using System.Windows.Controls;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.ViewModels.UserControls;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// FullRecControlView.xaml 的交互逻辑
    /// </summary>
    public partial class FullRecControlView : UserControl
    {
        public FullRecControlView()
        {
            InitializeComponent();
        }
        
        /// <summary>
        /// init viewmodel & load data
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            var vm = ViewModelLocator.Instance.Main.MainRecControl.FullRecControl;
            DataContext = vm;
            // Loading runs after the DataContext is set, on every Loaded event.
            vm.LoadCommand.Execute(null);
            cbox.ItemContainerGenerator.StatusChanged += ItemContainerGenerator_StatusChanged;
        }

        private void ItemContainerGenerator_StatusChanged(object sender, System.EventArgs e)
        {
            // StatusChanged fires for several generator states, and containers can only be fetched
            // once they have been generated.
            if (cbox.ItemContainerGenerator.Status == System.Windows.Controls.Primitives.GeneratorStatus.ContainersGenerated)
            {
                // The container is null when the first item has none yet; Collapsed hides the item
                // from the dropdown while it stays in the item list.
                var item = cbox.ItemContainerGenerator.ContainerFromIndex(0) as ComboBoxItem;
                if (item != null)
                    item.Visibility = Visibility.Collapsed;
            }
        }
    }
}
