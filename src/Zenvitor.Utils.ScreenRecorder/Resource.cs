/*
 * Supplies the colors and images that the recorder's UI draws with, picked once by display
 * scaling. IResourceTable names each entry, and NormalResourceTable and LargeResourceTable
 * implement it. Both return the same colors, cursors, form shadow and RegionMovingSizeAll image.
 * The large table swaps in _x2 images for the cross, countdown, cross background, zoomer cross and
 * volume trackbar entries. ResMgr's static constructor chooses one table from DpiProcessor.Scaled,
 * and callers reach it through ResMgr.Table.
 */
using System.Drawing;

namespace Zenvitor.Utils.ScreenRecorder
{
    /// <summary>
    /// A new entry must be added here and to both tables, because callers see only this interface
    /// through ResMgr.Table and never the concrete classes.
    /// </summary>
    interface IResourceTable
    {
        /// <summary>
        /// Both tables return the identical literal, so this color does not vary with scaling.
        /// </summary>
        Color RegionSelectionBorderBaseColor { get; }

        /// <summary>
        /// Normal and hover are both white in both tables, so the text color does not show hover;
        /// only the disabled color differs.
        /// </summary>
        Color MenuItemNormalForeColor { get; }
        Color MenuItemHoverForeColor { get; }
        Color MenuItemDisabledForeColor { get; }

        /// <summary>
        /// All seven cursor images map to the same resources in both tables; none has an _x2
        /// variant.
        /// </summary>
        Image CursorHighlighter { get; }
        Image CursorLarge { get; }
        Image CursorMiddle { get; }
        Image CursorPen { get; }
        Image CursorSmall { get; }
        Image CursorSzj { get; }
        Image CursorText { get; }

        /// <summary>
        /// FormShadow is shared by both tables, while Cross has a separate _x2 image in the large
        /// table.
        /// </summary>
        Image FormShadow { get; }
        Image Cross { get; }
        /// <summary>
        /// These four frames run from 3 down to 0, and each switches to its _x2 image in the large
        /// table.
        /// </summary>
        Image RecourdCountdown3 { get; }
        Image RecourdCountdown2 { get; }
        Image RecourdCountdown1 { get; }
        Image RecourdCountdown0 { get; }

        /// <summary>
        /// Both of these zoomer images and the cross background have _x2 variants in the large
        /// table.
        /// </summary>
        Image CrossBackground { get; }
        Image ZoomerCrossDown { get; }
        Image ZoomerCrossUp { get; }

        /// <summary>
        /// H and V pairs give a background and a thumb for horizontal and vertical volume
        /// trackbars; all four scale in the large table.
        /// </summary>
        Image HVolumeTrackbarBackground { get; }
        Image HVolumeTrackbarThumb { get; }
        Image VVolumeTrackbarBackground { get; }
        Image VVolumeTrackbarThumb { get; }

        /// <summary>
        /// Both tables return the mouse_middle resource here.
        /// </summary>
        Image RegionMovingSizeAll { get; }
    }

    /// <summary>
    /// Used when DpiProcessor.Scaled is false: every getter returns the base resource with no _x2
    /// suffix.
    /// </summary>
    class NormalResourceTable : IResourceTable
    {
        /// <summary>
        /// Both tables return the same literal from this getter.
        /// </summary>
        public Color RegionSelectionBorderBaseColor
        {
            get { return Color.FromArgb(0x39, 0x9b, 0xd4); }
        }

        public Color MenuItemNormalForeColor
        {
            get { return Color.White; }
        }
        public Color MenuItemHoverForeColor
        {
            get { return Color.White; }
        }
        public Color MenuItemDisabledForeColor
        {
            get { return Color.FromArgb(0xa3, 0xc8, 0xdd); }
        }

        public Image CursorHighlighter
        {
            // global:: starts name lookup at the root namespace, so the path to the generated
            // Resource class is spelled out in full from the top.
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_highlighterpen; }
        }
        public Image CursorLarge
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_large; }
        }
        public Image CursorMiddle
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_mid; }
        }
        public Image CursorPen
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_pen; }
        }
        public Image CursorSmall
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_small; }
        }
        public Image CursorSzj
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_szj; }
        }
        public Image CursorText
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_text; }
        }

        public Image FormShadow
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.form_shadow; }
        }
        public Image Cross
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cross; }
        }
        public Image RecourdCountdown3
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_3; }
        }
        public Image RecourdCountdown2
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_2; }
        }
        public Image RecourdCountdown1
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_1; }
        }
        public Image RecourdCountdown0
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_0; }
        }

        public Image CrossBackground
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cross_background; }
        }
        public Image ZoomerCrossDown
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.zoomer_cross_down; }
        }
        public Image ZoomerCrossUp
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.zoomer_cross_up; }
        }

        public Image HVolumeTrackbarBackground
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.hvolume_trackbar_bkg; }
        }
        public Image HVolumeTrackbarThumb
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.hvolume_trackbar_thumb; }
        }
        public Image VVolumeTrackbarBackground
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.vvolume_trackbar_bkg; }
        }
        public Image VVolumeTrackbarThumb
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.vvolume_trackbar_thumb; }
        }

        public Image RegionMovingSizeAll
        {
            // The name differs from the resource it returns: this getter yields mouse_middle, as
            // the large table also does.
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.mouse_middle; }
        }
    }

    /// <summary>
    /// Used when DpiProcessor.Scaled is true. Colors, cursors, FormShadow and RegionMovingSizeAll
    /// match the normal table, and every other image is the _x2 variant.
    /// </summary>
    class LargeResourceTable : IResourceTable
    {
        public Color RegionSelectionBorderBaseColor
        {
            get { return Color.FromArgb(0x39, 0x9b, 0xd4); }
        }

        public Color MenuItemNormalForeColor
        {
            get { return Color.White; }
        }
        public Color MenuItemHoverForeColor
        {
            get { return Color.White; }
        }
        public Color MenuItemDisabledForeColor
        {
            get { return Color.FromArgb(0xa3, 0xc8, 0xdd); }
        }

        public Image CursorHighlighter
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_highlighterpen; }
        }
        public Image CursorLarge
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_large; }
        }
        public Image CursorMiddle
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_mid; }
        }
        public Image CursorPen
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_pen; }
        }
        public Image CursorSmall
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_small; }
        }
        public Image CursorSzj
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_szj; }
        }
        public Image CursorText
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cursor_text; }
        }

        public Image FormShadow
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.form_shadow; }
        }
        public Image Cross
        {
            // This is the first entry whose image differs from the normal table; the _x2 swap
            // continues through the volume trackbar getters.
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cross_x2; }
        }
        public Image RecourdCountdown3
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_3_x2; }
        }
        public Image RecourdCountdown2
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_2_x2; }
        }
        public Image RecourdCountdown1
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_1_x2; }
        }
        public Image RecourdCountdown0
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.record_countdown_0_x2; }
        }

        public Image CrossBackground
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.cross_background_x2; }
        }
        public Image ZoomerCrossDown
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.zoomer_cross_down_x2; }
        }
        public Image ZoomerCrossUp
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.zoomer_cross_up_x2; }
        }


        public Image HVolumeTrackbarBackground
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.hvolume_trackbar_bkg_x2; }
        }
        public Image HVolumeTrackbarThumb
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.hvolume_trackbar_thumb_x2; }
        }
        public Image VVolumeTrackbarBackground
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.vvolume_trackbar_bkg_x2; }
        }
        public Image VVolumeTrackbarThumb
        {
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.vvolume_trackbar_thumb_x2; }
        }

        public Image RegionMovingSizeAll
        {
            // No _x2 variant exists here, so the move image stays the same size on scaled
            // displays.
            get { return global::Zenvitor.Utils.ScreenRecorder.Resource.Resource.mouse_middle; }
        }
    }

    /// <summary>
    /// Holds the one resource table the whole process uses; callers read ResMgr.Table rather than
    /// building a table themselves.
    /// </summary>
    class ResMgr
    {
        /// <summary>
        /// Assigned only in the static constructor; no other code here changes it.
        /// </summary>
        private static IResourceTable table;
        public static IResourceTable Table
        {
            get { return table; }
        }

        /// <summary>
        /// Runs once, before ResMgr is first used, so DpiProcessor.Scaled is read at that moment
        /// only. If Scaled is true then, every later read of Table returns the large table, even
        /// when scaling changes afterwards.
        /// </summary>
        static ResMgr()
        {
            if (DpiProcessor.Scaled)
            {
                table = new LargeResourceTable();
            }
            else
            {
                table = new NormalResourceTable();
            }
        }
    }
}
