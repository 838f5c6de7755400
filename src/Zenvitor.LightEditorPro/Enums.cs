namespace Zenvitor.LightEditorPro
{
    /// <summary>The crop frame's aspect ratio (the crop tool's list, whose names the list's text converter matches).</summary>
    public enum CropRatio
    {
        Free,
        Original,
        S16_9,
        S9_16,
        S1_1
    }

    /// <summary>How a new file name is told apart from an existing one.</summary>
    public enum FileNameRule
    {
        Datetime,
        Number,
        Pattern
    }

    public enum MessageTypeEnum
    {
        Info,
        Success,
        Warning,
        Error
    }

    /// <summary>A plain colour or a gradient (the colour picker's tabs).</summary>
    public enum ColorMode
    {
        Color,
        Gradient
    }

    public enum ScaleXY
    {
        X,
        Y
    }

    /// <summary>Which part of a time text box the caret goes to.</summary>
    public enum SelectionPoint
    {
        Start,
        End
    }

    /// <summary>The usage events reported to the WPS host.</summary>
    public enum WPSSendEvent
    {
        None,
        videotools_input,
        videotools_export,
        videotools_2gif_action,
        videotools_merge_action,
        videotools_cut_action,
        videotools_croprotate_action,
        videotools_watermark_action
    }

    /// <summary>The keys of a WPS usage event.</summary>
    public enum WpsSendKey
    {
        action,
        button,
        filename,
        format,
        func,
        if_2gif,
        if_cut,
        if_cutrotate,
        if_merge,
        if_watermark,
        input_sum,
        output_sum,
        page,
        plugin_version,
        role,
        size,
        speed,
        src,
        time
    }
}
