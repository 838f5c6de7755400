namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    /// <summary>How FileNameHelper names a new file: a running number, the date and time, or Pattern.</summary>
    public enum FileNameRule
    {
        Datetime,
        Number,
        Pattern,
    }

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
