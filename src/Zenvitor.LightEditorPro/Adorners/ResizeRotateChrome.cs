using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Adorners
{
    /// <summary>
    /// Carries no logic of its own; its look and handles come from whatever template is applied to
    /// the control.
    /// </summary>
    public class ResizeRotateChrome : Control
    {
        #region constructor
        // static constructor
        static ResizeRotateChrome()
        {
        }
        // Initializes a new instance of the ResizeRotateChrome class.
        public ResizeRotateChrome()
        {
        }
        #endregion
    }
}
