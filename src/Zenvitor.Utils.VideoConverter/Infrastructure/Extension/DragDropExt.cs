using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension
{
    /// <summary>
    /// Drag-image feedback while files are dragged over the converter. The shell drag image is a
    /// Windows COM service that this library does not host, so these calls show nothing.
    /// </summary>
    public static class DragDropExt
    {
        public static void DragEnter(Control control, IDataObject data, Point cursor, DragDropEffects effect)
        {
        }

        public static void DragOver(Point cursor, DragDropEffects effect)
        {
        }

        public static void DragLeave()
        {
        }

        /// <summary>
        /// Starts a drag of the given data formats; the image would be the shell drag image.
        /// </summary>
        public static DragDropEffects DoDragDrop(this Control control, Bitmap dragImage, Point cursorOffset, DragDropEffects allowedEffects, params KeyValuePair<string, object>[] data)
        {
            var dataObject = new DataObject();
            foreach (var pair in data) dataObject.SetData(pair.Key, pair.Value);
            return control.DoDragDrop(dataObject, allowedEffects);
        }

        public static void Drop(this IDataObject data, Point cursor, DragDropEffects effect)
        {
        }
    }
}
