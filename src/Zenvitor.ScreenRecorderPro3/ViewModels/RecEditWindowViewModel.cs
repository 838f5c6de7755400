/*
 * Gives the recording edit window a binding source that returns the shared UIRecOptions.Instance
 * on every read.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using System.Runtime.CompilerServices;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class RecEditWindowViewModel
    {
        public UIRecOptions UIRecOptions
        {
            get
            {
                return UIRecOptions.Instance;
            }
        }

        public RecEditWindowViewModel()
        {

        }
    }
}
