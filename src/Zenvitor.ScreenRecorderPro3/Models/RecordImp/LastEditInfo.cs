/*
 * Static, process-wide defaults for the recording editor: no edit mode, the configured line color
 * and a middle line thickness.
 */
using Zenvitor.ScreenRecorderPro3.Recording.Edit;
using System.Windows.Media;
namespace Zenvitor.ScreenRecorderPro3.Models.RecordImp
{
    static class LastEditInfo
    {
        public static EditMode RecEditMode = EditMode.None;
        public static Color SelectedColor = EditConfig.LineColor;
        public static string LineThickness = "Middle";
    }
}
