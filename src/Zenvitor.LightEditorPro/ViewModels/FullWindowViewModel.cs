/*
 * Adds full-screen state on top of MaxableWindowViewModel for windows of type FullWindow. Three
 * commands and the SetFullScreen toggle each take the window from the command parameter or,
 * failing that, from BoundedWindow. They do nothing if neither is a FullWindow. Each command sets
 * the view model's IsFullscreen and the window's IsFullscreen to the same value, along with
 * MaxScreen.
 */
using Zenvitor.LightEditorPro.Models;
using log4net;
using Zenvitor.LightEditorPro.Windows;
using GalaSoft.MvvmLight.Command;
using System.Windows.Input;

namespace Zenvitor.LightEditorPro.ViewModels
{
    public class FullWindowViewModel : MaxableWindowViewModel
    {
        /// <summary>
        /// Starts true; entering full screen sets it to true, and leaving or exiting sets it to
        /// false.
        /// </summary>
        private bool maxScreen = true;
        public bool MaxScreen
        {
            get { return maxScreen; }
            set { Set(ref maxScreen, value, "MaxScreen"); }
        }

        private bool isFullscreen = false;

        public bool IsFullscreen
        {
            get { return this.isFullscreen; }
            set { this.Set("IsFullscreen", ref this.isFullscreen, value); }
        }

        public ICommand FullscreenCommand { get; private set; }
        public ICommand UnFullscreenCommand { get; private set; }
        public ICommand ExitFullscreenCommand { get; private set; }

        public FullWindowViewModel()
        {
            this.FullscreenCommand = new RelayCommand<object>(this.FullscreenCommandImp);
            this.UnFullscreenCommand = new RelayCommand<object>(this.UnFullscreenCommandImp);
            this.ExitFullscreenCommand = new RelayCommand<object>(this.ExitFullscreenCommandImp);
        }

        /// <summary>
        /// Toggles based on the view model's flag. Passing null makes the command use
        /// BoundedWindow, so nothing happens until a FullWindow is bound.
        /// </summary>
        public void SetFullScreen()
        {
            if (this.IsFullscreen)
            {
                this.UnFullscreenCommandImp(null);
            }
            else
            {
                this.FullscreenCommandImp(null);
            }
        }

        private void FullscreenCommandImp(object param)
        {
            // A FullWindow passed as the parameter takes priority over the bound window.
            FullWindow fw = (param as FullWindow) ?? (this.BoundedWindow as FullWindow);
            if (fw != null)
            {
                this.MaxScreen = true;
                this.IsFullscreen = fw.IsFullscreen = true;
            }
        }

        private void UnFullscreenCommandImp(object param)
        {
            FullWindow fw = (param as FullWindow) ?? (this.BoundedWindow as FullWindow);
            if (fw != null)
            {
                this.MaxScreen = false;
                fw.IsFullscreen = this.IsFullscreen = false;
            }
        }

        private void ExitFullscreenCommandImp(object param)
        {
            FullWindow fw = (param as FullWindow) ?? (this.BoundedWindow as FullWindow);
            if (fw != null)
            {
                // The window is closed first and the flags are reset afterwards, so the view model
                // is no longer marked full screen once the window is gone.
                fw.Close();
                this.MaxScreen = false;
                fw.IsFullscreen = this.IsFullscreen = false;
            }
        }
    }
}
