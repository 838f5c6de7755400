/*
 * Window that runs a multi-video upload. The view model is taken from the DataContext when the
 * window loads, uploading starts once the content is first rendered, and pressing the left mouse
 * button anywhere drags the window.
 */
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System;
using System.Windows;
using System.Windows.Input;


namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// MutiVideoUploadWindow.xaml 的交互逻辑
    /// </summary>
    public partial class MutiVideoUploadWindow : Window
    {
        MultiVideoUploadViewModel VM;
        public MutiVideoUploadWindow()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }

        protected override async void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            if (VM != null)
                await VM.UploadStart();
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Any other kind of DataContext leaves VM null, so no upload starts.
            VM = DataContext as MultiVideoUploadViewModel;
        }
    }
}
