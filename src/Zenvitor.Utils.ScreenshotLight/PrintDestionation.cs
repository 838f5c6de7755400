/*
 * Prints a surface, optionally through a watermarked copy, and reports whether printing succeeded.
 * Print errors are shown to the user in a localized error box instead of being thrown. That case
 * returns false.
 */
using System;
using System.Drawing.Printing;
using System.Windows.Forms;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.Drawing;
using Zenvitor.CommUtilities.Native;

namespace Zenvitor.Utils.ScreenshotLight
{
    class PrintDestionation : IDestionation
    {
        #region IDestionation 成员

        public bool Export(ISurface surface, bool addWaterMark)
        {
            ISurface finalSurface = null;
            if (addWaterMark)
            {
                finalSurface = WaterMarkHelper.CreateSurfaceWithWaterMark(surface);
            }
            
            // The processor is built around whichever surface is exported, and the using block
            // disposes it when printing ends.
            using (PrintProcessor printProcessor = new PrintProcessor(finalSurface != null ? finalSurface : surface))
            {
                try
                {
                    return printProcessor.Print();
                }
                catch (Exception e)
                {
                    MessageBoxForm.Show(Lang.Get("CommFaildPrintImage") + "\n" + e.Message, Lang.Get("CommError"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                finally 
                {
                    // Runs on success and on error, before the using block disposes the processor,
                    // so the temporary watermarked copy is never left undisposed.
                    if (finalSurface != null && finalSurface != surface)
                    {
                        finalSurface.Dispose();
                    }
                }
            }
            return false;
        }

        public void Dispose()
        {
        }

        #endregion
    }
}
