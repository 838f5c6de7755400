/*
 * Supplies the images the forms draw through one resource table picked once by ResMgr's static
 * constructor: the table with the larger mouse-middle image when DpiHelper reports scaling,
 * otherwise the normal one. Both tables return the same size-all image.
 */
using Zenvitor.ScreenRecorderPro3.Forms.Resources;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using System.Drawing;
using System.Drawing.Imaging;

namespace Zenvitor.ScreenRecorderPro3.Forms
{
    public class LargeResourceTable : IResourceTable
    {
        public Image RegionMoveBack
        {
            get { return FormResources.mouse_middle_x2; }
        }

        public Image CursorSizeAll => FormResources.size_all;
    }

    class NormalResourceTable : IResourceTable
    {
        public Image RegionMoveBack
        {
            get { return FormResources.mouse_middle; }
        }

        public Image CursorSizeAll => FormResources.size_all;
    }

    static class ResMgr
    {
        private static IResourceTable table;

        public static IResourceTable Table
        {
            get { return ResMgr.table; }
        }

        static ResMgr()
        {
            // Runs once, on the first use of ResMgr, so a later change in DpiHelper.Scaled does
            // not swap the table.
            table = DpiHelper.Scaled ? new LargeResourceTable() as IResourceTable : new NormalResourceTable() as IResourceTable;
        }
    }
}
