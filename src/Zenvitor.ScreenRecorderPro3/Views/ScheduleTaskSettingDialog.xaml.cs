/*
 * Settings dialog with its maximize box disabled and draggable by a left-button press. During
 * region selection SelectRegionHelper has it moved far above the screen and then restored to its
 * earlier Top, with keyboard focus returned on restore.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using System;
using System.Windows;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    public partial class ScheduleTaskSettingDialog : LightEditorPro.Windows.DialogOwnerWindow, IHideSelfOnSselectRegion
    {
        private double topBeforeHide = 0;

        public ScheduleTaskSettingDialog()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
        }

        public void HideSelfOnSselectRegion()
        {
            this.topBeforeHide = this.Top;
            // Moved off screen rather than hidden; the old Top is restored later.
            this.Top = -10000;
        }

        public void ShowSelfOnSselectRegion()
        {
            this.Top = this.topBeforeHide;
            // Focus is taken back after returning to the saved position.
            this.Focus();
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            WindowExt.DisableMaxmizebox(this, true);
            SelectRegionHelper.AttachObserver(this);
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            SelectRegionHelper.UnattachObserver(this);
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed) this.DragMove();
        }
    }
}
