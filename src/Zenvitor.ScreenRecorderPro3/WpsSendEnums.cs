namespace Zenvitor.ScreenRecorderPro3
{
    /// <summary>
    /// The WPS reporting events; their names go out as the event names, so they are spelled as
    /// the suite expects them.
    /// </summary>
    public enum WPSSendEvent
    {
        apowerrec_filelist,
        apowerrec_floatmenu,
        apowerrec_mainpanel,
        apowerrec_markpanel,
        apowerrec_purchase,
        privevel_filelist,
        privevel_floatmenu,
        privevel_mainpanel,
    }

    /// <summary>The keys of a WPS reporting event; sent by name.</summary>
    public enum WpsSendKey
    {
        adv_features,
        area_drop,
        auto_stop,
        auto_stop_status,
        avatar,
        bottom_bar,
        button_name,
        camera_status,
        click,
        file_duration,
        file_format,
        file_size,
        mode,
        rec_mode,
        res,
        rightclick_menu,
        screen_mode,
        show,
        size,
        sound,
        sound_drop,
        sound_status,
        time,
        video_quality,
    }

    /// <summary>Where a purchase was started, for the renewal statistics.</summary>
    public enum PurchaseSource
    {
        MainWindow,
        RenewAction,
    }
}
