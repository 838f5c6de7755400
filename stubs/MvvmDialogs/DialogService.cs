// Stand-in for the MvvmDialogs library (not served), in the modified form its callers (012 light
// editor, 005 recorder) use: Show<T> returns an IWindow and WindowWrapper exposes CurrentWindow.
// Views are created by type, given the view model as DataContext and owned by the window whose
// DataContext is the owner view model.
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using MvvmDialogs.DialogFactories;

namespace MvvmDialogs
{
    /// <summary>A view model shown modally; setting DialogResult closes its window with that result.</summary>
    public interface IModalDialogViewModel : INotifyPropertyChanged
    {
        bool? DialogResult { get; }
    }

    /// <summary>A window shown by the dialog service.</summary>
    public interface IWindow
    {
        object DataContext { get; set; }
        bool? DialogResult { get; set; }
        Window Owner { get; set; }
        void Show();
        bool? ShowDialog();
        void Close();
    }

    public interface IDialogService
    {
        IWindow Show<T>(INotifyPropertyChanged viewModel) where T : Window;
        IWindow Show<T>(INotifyPropertyChanged ownerViewModel, INotifyPropertyChanged viewModel) where T : Window;
        bool? ShowDialog<T>(INotifyPropertyChanged ownerViewModel, IModalDialogViewModel viewModel) where T : Window;
    }

    public class DialogService : IDialogService
    {
        public IWindow Show<T>(INotifyPropertyChanged viewModel) where T : Window
        {
            return Show<T>(null, viewModel);
        }

        public IWindow Show<T>(INotifyPropertyChanged ownerViewModel, INotifyPropertyChanged viewModel) where T : Window
        {
            var window = Create<T>(ownerViewModel, viewModel);
            window.Show();
            return window;
        }

        public bool? ShowDialog<T>(INotifyPropertyChanged ownerViewModel, IModalDialogViewModel viewModel) where T : Window
        {
            var window = Create<T>(ownerViewModel, viewModel);
            PropertyChangedEventHandler handler = (s, e) =>
            {
                // The view model closes its dialog by setting DialogResult.
                if (e.PropertyName == nameof(IModalDialogViewModel.DialogResult) && window.CurrentWindow.IsVisible && window.DialogResult != viewModel.DialogResult)
                    window.DialogResult = viewModel.DialogResult;
            };
            viewModel.PropertyChanged += handler;
            try
            {
                return window.ShowDialog();
            }
            finally
            {
                viewModel.PropertyChanged -= handler;
            }
        }

        private static WindowWrapper Create<T>(INotifyPropertyChanged ownerViewModel, INotifyPropertyChanged viewModel) where T : Window
        {
            var window = new WindowWrapper(Activator.CreateInstance<T>()) { DataContext = viewModel };
            var owner = FindOwner(ownerViewModel);
            if (owner != null && owner != window.CurrentWindow)
                window.Owner = owner;
            return window;
        }

        /// <summary>The open window bound to the owner view model, else the active or main window.</summary>
        private static Window FindOwner(INotifyPropertyChanged ownerViewModel)
        {
            var app = Application.Current;
            if (app == null) return null;
            var windows = app.Windows.OfType<Window>().Where(w => w.IsLoaded).ToList();
            return (ownerViewModel == null ? null : windows.FirstOrDefault(w => ReferenceEquals(w.DataContext, ownerViewModel)))
                ?? windows.FirstOrDefault(w => w.IsActive)
                ?? (app.MainWindow != null && app.MainWindow.IsLoaded ? app.MainWindow : null);
        }
    }
}

namespace MvvmDialogs.DialogFactories
{
    /// <summary>Wraps a WPF window as an IWindow.</summary>
    public class WindowWrapper : IWindow
    {
        public WindowWrapper(Window window)
        {
            CurrentWindow = window ?? throw new ArgumentNullException(nameof(window));
        }

        public Window CurrentWindow { get; }

        public object DataContext { get => CurrentWindow.DataContext; set => CurrentWindow.DataContext = value; }
        public bool? DialogResult { get => CurrentWindow.DialogResult; set => CurrentWindow.DialogResult = value; }
        public Window Owner { get => CurrentWindow.Owner; set => CurrentWindow.Owner = value; }
        public void Show() => CurrentWindow.Show();
        public bool? ShowDialog() => CurrentWindow.ShowDialog();
        public void Close() => CurrentWindow.Close();
    }
}
