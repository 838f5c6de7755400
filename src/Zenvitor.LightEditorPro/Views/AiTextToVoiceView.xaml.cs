/*
 * Code-behind for the text-to-voice view: it takes its view model from DataContext once the
 * control has loaded, and forwards a few UI events to that view model. A "more" radio button
 * inside a list item selects that item by walking up the visual tree. Clicking the part border
 * closes the view model's more popup. When a popup closes, a delayed check on the UI thread tells
 * the view model only if the popup is still closed.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.ViewModels;
using AiTextToVoiceViewModel = Zenvitor.LightEditorPro.ViewModels.OldAiTextToVoiceViewModel;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// AiTextToVoiceView.xaml 的交互逻辑
    /// </summary>
    public partial class AiTextToVoiceView : UserControl
    {
        /// <summary>
        /// Set only in the Loaded handler. The handlers below use it without a null check, so they
        /// assume Loaded has run with a matching DataContext.
        /// </summary>
        private AiTextToVoiceViewModel vm;
        public AiTextToVoiceView()
        {
            InitializeComponent();
            this.Loaded += AiTextToVoiceView_Loaded;
        }

        private void AiTextToVoiceView_Loaded(object sender, RoutedEventArgs e)
        {
            // The "as" cast gives null if DataContext is unset or is another type.
            vm = this.DataContext as AiTextToVoiceViewModel;
        }

        private void fileListbox2_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
           
        }

        private void partBorder_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            vm.MoreItem.IsMorePopupOpen = false;
        }

        private void btnMore_Click(object sender, RoutedEventArgs e)
        {
            RadioButton a = sender as RadioButton;
            if (a != null)
            {
                // Selecting the enclosing ListBoxItem makes the clicked row the current selection,
                // so the view model acts on that row.
                ListBoxItem lbitem = GetParentOfType<ListBoxItem>(a);
                if (lbitem != null)
                {
                    lbitem.IsSelected = true;
                }
            }
        }

        /// <summary>
        /// Recurses one parent at a time, starting at the child's parent, so the child itself is
        /// never returned. It returns null once it reaches the root without finding a T.
        /// </summary>
        public static T GetParentOfType<T>(DependencyObject child) where T : DependencyObject
        {
            DependencyObject parentObject = System.Windows.Media.VisualTreeHelper.GetParent(child);

            if (parentObject == null) return null;

            T parent = parentObject as T;
            if (parent != null)
            {
                return parent;
            }
            else
            {
                return GetParentOfType<T>(parentObject);
            }
        }

        private void popbtnMore_Closed(object sender, EventArgs e)
        {
            // Waits 100 ms on a background thread before the check. A popup that reopens within
            // that window does not trigger PopupCloseChanged.
            Task.Factory.StartNew(() =>
            {
                System.Threading.Thread.Sleep(100);
                // Invoke marshals the check onto the UI thread, because the Popup and the view
                // model are read there.
                App.Current.Dispatcher.Invoke(() => {
                    Popup popup = sender as Popup;
                    if (!popup.IsOpen)
                    {
                        vm.PopupCloseChanged();
                    }
                });
            });
        }
    }
}
