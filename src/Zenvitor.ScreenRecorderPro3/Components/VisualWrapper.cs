using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.Components
{
    /// <summary>An element that lays out one Visual (a HostVisual of another thread's tree): 012's wrapper, for any Visual.</summary>
    public class VisualWrapper : Zenvitor.LightEditorPro.Components.VisualWrapper<Visual>
    {
    }
}
