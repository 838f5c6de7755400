/*
 * Starts a repair when the window's content is first shown, awaiting the view model's DoRepair on
 * the UI thread and passing its result to Complete. A left press anywhere on the window drags it.
 */
using System;
using System.Windows;
using System.Windows.Input;
using Zenvitor.ScreenRecorderPro3.ViewModels;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class VideoRepairWindow
    {
        private VideoRepairViewModel vm;

        public VideoRepairWindow()
        {
            InitializeComponent();
            ContentRendered += VideoRepairWindow_ContentRendered;
        }

        /// <summary>
        /// With no VideoRepairViewModel as data context, nothing runs.
        /// </summary>
        private async void VideoRepairWindow_ContentRendered(object sender, EventArgs e)
        {
            vm = this.DataContext as VideoRepairViewModel;
            if (vm != null)
            {
                var r = await vm.DoRepair();
                vm.Complete(r);
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove needs the left button to be pressed, so it is checked first.
            if (e.LeftButton == MouseButtonState.Pressed)
                DragMove();
        }
    }
}
