/*
 * Lets the user pick a rectangle of the screen by drawing it over a frozen full-screen capture.
 * The screen is captured once, and the current window list is read once. Both go to a modal
 * selection form that covers every monitor. The form's result is returned, or Rectangle.Empty if
 * the dialog is cancelled or an exception occurs.
 */
using System;
using System.Collections.Generic;
using log4net;
using System.Drawing;
using Zenvitor.Utils.ScreenRecorder.Drawing;

namespace Zenvitor.Utils.ScreenRecorder
{
    /// <summary>
    /// selected screen capture area manual
    /// </summary>
    public static class CaptureRegionProcessor
    {
        static ILog log = LogManager.GetLogger(typeof(CaptureRegionProcessor));
       
        public static Rectangle SelectScreenRegion(ISelectRegionSettingForm settingForm, bool evenValueOnly = false)
        {
            Rectangle selectedRegion = Rectangle.Empty;
            try
            {
                // The capture is taken before the form opens, so the form shows a still image
                // rather than the live desktop, and the surface is disposed when the dialog
                // closes.
                using (CaptureSurface surface = CaptureHandler.CaptureFullScreen(null, false))
                {
                    if (surface != null)
                    {
                        List<WindowDetails> windows = WindowDetails.GetCurrentWindowDetails(0);
                        using (CaptureFormSelRegion captureForm = new CaptureFormSelRegion(surface, windows, settingForm))
                        {
                            // The form spans the combined bounds of all screens, so a region can
                            // be drawn across monitors.
                            captureForm.Bounds = ScreenProcessor.GetAllScreenBounds();
                            captureForm.EvenValueOnly = evenValueOnly;
                            // Only an OK result replaces the Empty default; a cancelled dialog
                            // returns Rectangle.Empty.
                            if (captureForm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                            {
                                selectedRegion = captureForm.SelectedRegion;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged, not thrown, so callers must treat Rectangle.Empty as "no
                // selection".
                log.ErrorFormat("Error while getting selected region, {0}.", ex.Message);
            }
        
            return selectedRegion;
        }

        public static Rectangle RegionFromStr(string rectStr)
        {
            return  Imaging.RectangleHelper.RectangleFromString(rectStr);
        }        
    }
}
