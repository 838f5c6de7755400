/*
 * Backs a custom window's title bar. It exposes a logo, title, maximized flag and resize border
 * for binding, plus four commands that close, maximize, restore or minimize a window. Each command
 * acts on the window passed as its parameter and falls back to BoundedWindow. Close and restore
 * first call a virtual hook that a subclass can use to cancel the action, and restore also calls a
 * second hook once it is done.
 */
using Zenvitor.LightEditorPro.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.ViewModels
{
    public class MaxableWindowViewModel : ViewModelBase
    {
        private ImageSource logo;
        private string title;

        public ImageSource Logo
        {
            get
            {
                return logo;
            }
            set
            {
                // Set with broadcast false raises PropertyChanged only when the value differs, and
                // sends no Messenger message.
                this.Set<ImageSource>("Logo", ref this.logo, value, false);
            }
        }

        public string Title
        {
            get
            {
                return this.title;
            }
            set
            {
                this.Set<string>("Title", ref this.title, value, false);
            }
        }

        /// <summary>
        /// In this class only MaxCommand and RestoreCommand change this flag, so a maximize or
        /// restore done another way leaves it unchanged.
        /// </summary>
        bool isMaximized = false;
        public bool IsMaximized
        {
            get
            {
                return this.isMaximized;
            }
            set
            {
                this.Set<bool>("IsMaximized", ref this.isMaximized, value, false);
            }
        }
        /// <summary>
        /// Plain auto-property, so changing it raises no PropertyChanged.
        /// </summary>
        public bool IsMinWindow { get; set; }

        /// <summary>
        /// Starts at 14, and writes go through Set so bound views update.
        /// </summary>
        int resizeBorder = 14;
        public int ResizeBorder
        {
            get
            {
                return this.resizeBorder;
            }
            set
            {
                this.Set<int>("ResizeBorder", ref this.resizeBorder, value, false);
            }
        }


        /// <summary>
        /// Fallback target for every command when the command parameter is not a suitable window.
        /// </summary>
        public Window BoundedWindow { get; set; }
        public ICommand CloseCommand { get; private set; }
        public ICommand MaxCommand { get; private set; }

        public ICommand RestoreCommand { get; private set; }

        public ICommand MinCommand { get; private set; }

        public MaxableWindowViewModel()
        {
            // The commands take an object parameter so a view can pass its own window through
            // CommandParameter.
            this.CloseCommand = new RelayCommand<object>(new System.Action<object>(this.CloseCommandImp));
            this.MaxCommand = new RelayCommand<object>(new System.Action<object>(this.MaxCommandImp));
            this.RestoreCommand = new RelayCommand<object>(new System.Action<object>(this.RestoreCommandImp));
            this.MinCommand = new RelayCommand<object>(new System.Action<object>(this.MinCommandImp));

        }

        private void CloseCommandImp(object param)
        {
            // A null or non-Window parameter falls back to BoundedWindow, and if both are missing
            // the command does nothing.
            Window window = (param as Window) ?? this.BoundedWindow;
            if (window != null)
            {
                var canceled = false;
                // The hook runs before Close, and an override that sets canceled to true keeps the
                // window open.
                this.OnWindowClosing(ref canceled);
                if (!canceled)
                {
                    window.Close();
                }
            }
        }

        private void MaxCommandImp(object param)
        {
            // Only a MaxableWindow is handled, so a plain Window makes the command a no-op.
            MaxableWindow window = (param as MaxableWindow) ?? (this.BoundedWindow as MaxableWindow);
            // Only a Normal window is maximized, so a minimized window stays minimized.
            if (window != null && window.WindowState == WindowState.Normal)
            {
                window.WindowState = WindowState.Maximized;
                this.IsMaximized = true;
            }
        }

        private void RestoreCommandImp(object param)
        {
            MaxableWindow window = (param as MaxableWindow) ?? (this.BoundedWindow as MaxableWindow);
            if (window != null && window.WindowState == WindowState.Maximized)
            {
                var canceled = false;
                OnWindowRestoring(ref canceled);
                if (!canceled)
                {
                    // IsMaximized is cleared before WindowState changes, and OnWindowRestore runs
                    // after both, so an override sees the restored state.
                    this.IsMaximized = false;
                    window.WindowState = WindowState.Normal;
                    OnWindowRestore();
                }
            }
        }

        private void MinCommandImp(object param)
        {
            Window window = (param as Window) ?? this.BoundedWindow;
            if (window != null)
            {
                // This needs no hook and leaves IsMaximized unchanged, so a maximized window that
                // is minimized still reports IsMaximized true.
                window.WindowState = WindowState.Minimized;
            }
        }


        /// <summary>
        /// Empty by default. An override sets canceled to true to keep the window maximized.
        /// </summary>
        protected virtual void OnWindowRestoring(ref bool canceled)
        {

        }

        protected virtual void OnWindowClosing(ref bool canceled)
        {

        }

        protected virtual void OnWindowRestore()
        {

        }


    }
}
