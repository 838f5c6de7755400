namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>The default watermark kind; the values are AppSettings.WaterMarkDefaultRecord's.</summary>
    public enum RadioEnum
    {
        NoWaterMark,
        TextWaterMark,
        PicWaterMark,
    }

    /// <summary>Where the watermark dialog was opened from.</summary>
    public enum ClickWaterMarkSource
    {
        MainPanel,
    }

    /// <summary>The compression levels of VideoCompressDialogViewModel.SelectedQuality.</summary>
    public enum VideoCompressQuality
    {
        High,
        Middle,
        Low,
    }

    /// <summary>The names MainWindowViewModel.RefreshState takes.</summary>
    static class ViewModelState
    {
        public const string SelectedRegion = "SelectedRegion";
        public const string RegionMode = "RegionMode";
    }
}
