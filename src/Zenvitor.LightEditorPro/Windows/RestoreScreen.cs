using System.Windows;

namespace Zenvitor.LightEditorPro.Windows
{
    /// <summary>
    /// 窗体恢复状态
    /// </summary>
    public class RestoreScreen
    {
        /// <summary>
        /// 窗体位置及大小
        /// </summary>
        private Rect restoreBounds;

        /// <summary>
        /// Protected, so only subclasses can read or set the saved position and size.
        /// </summary>
        protected Rect RestoreBounds
        {
            get => restoreBounds;

            set => restoreBounds = value;
        }

        /// <summary>
        /// 是否是全屏状态
        /// </summary>
        public bool IsFullScreen { get; set; }

        /// <summary>
        /// 窗口大小状态
        /// </summary>
        public WindowState WindowState { get; set; }
    }
}
