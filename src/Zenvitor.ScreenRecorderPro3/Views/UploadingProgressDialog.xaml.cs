/*
 * Code-behind for upload progress windows that stack upward from the bottom-right corner of the
 * screen working area holding the main window. Each open instance is kept in a shared static list:
 * it joins on Loaded and leaves on Closed, and both calls run UpdateLayou to place all of them
 * again. Loading also passes the window to the view model's SetBoundedWindowCommand and calls
 * DisableAltF4 and DisableMaxmizebox.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// UploadingProgressDialog.xaml 的交互逻辑
    /// </summary>
    public partial class UploadingProgressDialog : Window
    {
        /// <summary>
        /// List order is stacking order, so the first window loaded sits lowest.
        /// </summary>
        static List<UploadingProgressDialog> dialogs = new List<UploadingProgressDialog>();

        public UploadingProgressDialog()
        {
            InitializeComponent();
            this.FontFamily = MediaFonts.FontFamilyDefault;
            this.Loaded += UploadingProgressDialog_Loaded;
            this.Closed += UploadingProgressDialog_Closed;
        }

        void UploadingProgressDialog_Loaded(object sender, RoutedEventArgs e)
        {
            (this.DataContext as DialogViewModel)?.SetBoundedWindowCommand.Execute(this);
            dialogs.Add(this);
            UpdateLayou();
            this.DisableAltF4();
            this.DisableMaxmizebox(true);
        }

        void UploadingProgressDialog_Closed(object sender, EventArgs e)
        {
            dialogs.Remove(this);
            UpdateLayou();
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }

        static void UpdateLayou()
        {
            var rect = CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenWorkingArea(MainWindow.Instance.Handle));

            double bottom = rect.Bottom - 1;
            for (int i = 0; i < dialogs.Count; ++i)
            {
                var item = dialogs[i];

                item.Left = (rect.Right - item.Width);
                item.Top = bottom - item.Height;
                // Each window sits 4 above the one before it. With the work area ending at 1040
                // and windows 100 high, the tops come out as 939, then 835.
                bottom = item.Top - 4;
            }
        }

    }
}
