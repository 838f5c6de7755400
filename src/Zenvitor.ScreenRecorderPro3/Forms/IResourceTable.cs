using System.Drawing;

namespace Zenvitor.ScreenRecorderPro3.Forms
{
    /// <summary>The overlay images for the current DPI (ResMgr.Table).</summary>
    public interface IResourceTable
    {
        Image RegionMoveBack { get; }
        Image CursorSizeAll { get; }
    }
}
