/*
 * Backs a custom-chromed window's title bar: it holds the logo, title, subtitle, maximized flag
 * and resize border width as change-notifying properties, and exposes close, maximize, restore and
 * minimize commands. Each command acts on the window passed as its parameter and falls back to
 * BoundedWindow when the parameter is not a suitable window. Close and restore first call a
 * virtual hook through which a subclass can cancel the step, and restore calls a further hook once
 * the window is back to normal. IsMaximized is kept in step only by the maximize and restore
 * commands, not by minimize or by state changes made elsewhere.
 */
using System;
using System.Windows.Input;
using System.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    public class MaxableWindowViewModel : ViewModelBase
    {
        private ImageSource logo;
        private string title;
        private string subTitle;
        private bool isMaximized;
        /// <summary>
        /// Starting width of the resize border; like the other properties, its setter notifies
        /// bindings when the value changes.
        /// </summary>
        private int resizeBorder = 20;

        public ImageSource Logo
        {
            get
            {
                return this.logo;
            }
            set
            {
                // Set from the MvvmLight base stores the value and raises PropertyChanged for the
                // named property only when the value differs; every property in this class follows
                // the same pattern.
                this.Set("Logo", ref logo, value);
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
                this.Set("Title", ref title, value);
            }
        }

        public string SubTitle
        {
            get
            {
                return this.subTitle;
            }
            set
            {
                this.Set("SubTitle", ref subTitle, value);
            }
        }

        public bool IsMaximized
        {
            get
            {
                return this.isMaximized;
            }
            set
            {
                this.Set("IsMaximized", ref isMaximized, value);
            }
        }

        public int ResizeBorder
        {
            get
            {
                return this.resizeBorder;
            }
            set
            {
                this.Set("ResizeBorder", ref resizeBorder, value);
            }
        }

        /// <summary>
        /// Fallback target for every command when no usable window is passed as the parameter;
        /// nothing in this class assigns it, so the owner of the view model has to set it.
        /// </summary>
        public Window BoundedWindow { get; set; }
        public ICommand CloseCommand { get; private set; }
        public ICommand MaxCommand { get; private set; }
        public ICommand RestoreCommand { get; private set; }
        public ICommand MinCommand { get; private set; }

        /// <summary>
        /// The commands are created without a can-execute check, so they are always enabled; each
        /// handler decides for itself whether to act.
        /// </summary>
        public MaxableWindowViewModel()
        {
            this.CloseCommand = new RelayCommand<object>(this.CloseCommandImp);
            this.MaxCommand = new RelayCommand<object>(this.MaxCommandImp);
            this.RestoreCommand = new RelayCommand<object>(this.RestoreCommandImp);
            this.MinCommand = new RelayCommand<object>(this.MinCommandImp);
        }

        private void CloseCommandImp(Object param)
        {
            // Close accepts any Window, while the maximize, restore and minimize commands require
            // a MaxableWindow.
            Window window = (param as Window) ?? this.BoundedWindow;
            if (window != null)
            {
                bool canceled = false;
                // A subclass can set canceled to true in OnWindowClosing to keep the window open.
                this.OnWindowClosing(ref canceled);
                if (!canceled)
                    window.Close();
            }
        }

        private void MaxCommandImp(object param)
        {
            MaxableWindow window = (param as MaxableWindow) ?? (this.BoundedWindow as MaxableWindow);
            if (window != null)
            {
                window.WindowState = WindowState.Maximized;
                this.IsMaximized = true;
            }
        }

        private void RestoreCommandImp(object param)
        {
            MaxableWindow window = (param as MaxableWindow) ?? (this.BoundedWindow as MaxableWindow);

            // Only a maximized window is restored; for a normal or minimized window the command
            // does nothing and no hook runs.
            if (window != null && window.WindowState == WindowState.Maximized)
            {
                bool canceled = false;
                this.OnWindowRestoring(ref canceled);
                if (!canceled)
                {
                    // The flag is cleared before the state change, so bindings on IsMaximized
                    // update before the window resizes, and OnWindowRestore runs after both.
                    this.IsMaximized = false;
                    window.WindowState = WindowState.Normal;
                    this.OnWindowRestore();
                }
            } 
        }

        private void MinCommandImp(object param)
        {
            // The parameter window wins and BoundedWindow is tried only when the parameter is not
            // a MaxableWindow; IsMaximized is left as it is in either case.
            MaxableWindow window = param as MaxableWindow;

            if (window != null)
            {
                window.WindowState = WindowState.Minimized;
            }
            else
            {
                window = this.BoundedWindow as MaxableWindow;
                if (window != null)
                {
                    window.WindowState = WindowState.Minimized;
                    return;
                }
            }
        }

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
