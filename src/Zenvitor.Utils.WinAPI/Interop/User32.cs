namespace Zenvitor.Utils.WinAPI.Interop
{
    public static class User32
    {
        /// <summary>
        /// Values of SetWindowDisplayAffinity. ExcludeFromCapture needs Windows 10 2004 or later.
        /// </summary>
        public enum DisplayAffinity : uint
        {
            None = 0x00,
            Monitor = 0x01,
            ExcludeFromCapture = 0x11,
        }
    }
}
