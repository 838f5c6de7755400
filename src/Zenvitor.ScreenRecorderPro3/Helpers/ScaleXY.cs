namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    /// <summary>The axis DpiHelper scales a value on.</summary>
    public enum ScaleXY
    {
        X,
        Y,
    }

    /// <summary>A window that hides itself while a region is being selected (SelectRegionHelper).</summary>
    public interface IHideSelfOnSselectRegion
    {
        void HideSelfOnSselectRegion();
        void ShowSelfOnSselectRegion();
    }
}
