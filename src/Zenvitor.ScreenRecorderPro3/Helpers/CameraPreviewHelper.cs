/*
 * Keeps a single camera preview window in the public field camPreviewDialogInst. The first Show
 * creates the window through the dialog service, and later calls reuse it. The CameraPreview view
 * model's IsVisible flag follows each show and hide.
 */
using log4net;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class CameraPreviewHelper
    {
        private static ILog log = LogManager.GetLogger(typeof(CameraPreviewHelper));

        public static MvvmDialogs.IWindow camPreviewDialogInst = null;
        public static void Show()
        {
            if (camPreviewDialogInst != null)
            {
                // Before a kept window is shown again, its preview control is resized through the
                // dialog's static Instance.
                CameraPreviewDialog.Instance.UpdatePreviewCtrlSize();
                camPreviewDialogInst?.Show();
            }
            else
            {
                camPreviewDialogInst = ViewModelLocator.DefaultDialogService.Show<CameraPreviewDialog>(ViewModelLocator.Instance.Main, ViewModelLocator.Instance.CameraPreview);
            }
            ViewModelLocator.Instance.CameraPreview.IsVisible = true;
        }

        public static void Hide()
        {
            ViewModelLocator.Instance.CameraPreview.IsVisible = false;
            camPreviewDialogInst?.Hide();
        }

        public static void Close()
        {
            // Hide runs first so IsVisible is cleared. Dropping the reference afterwards makes the
            // next Show build a new window.
            Hide();
            camPreviewDialogInst?.Close();
            camPreviewDialogInst = null;
        }
    }
}
