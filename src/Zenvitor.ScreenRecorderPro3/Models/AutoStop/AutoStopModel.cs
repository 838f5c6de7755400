/*
 * Declares an empty model class whose constructor does nothing.
 */
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Models.AutoStop
{
    class AutoStopModel
    {
        public AutoStopModel()
        {
            
        }
    }
}
