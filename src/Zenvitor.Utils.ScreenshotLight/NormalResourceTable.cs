/*
 * Supplies every image the ScreenshotLight UI asks for through IResourceTable by forwarding each
 * property to one member of ResourceMgr.ResourceAdv or, for the share icons at the end,
 * ResourceMgr.ResourceComm. The class keeps no state and caches nothing, because each
 * expression-bodied getter evaluates its ResourceMgr member again on every read. Whether repeated
 * reads return the same image object is therefore decided inside ResourceMgr, not here. Most
 * controls get a Normal/Hover/Down set with one image per state, while the menu items and the
 * switch slider supply only Normal and Hover.
 */
using System.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// Has no fields and only read-only properties, so any instance gives the same results; being
    /// internal, only code in this assembly can create it and pass it on as an IResourceTable.
    /// </summary>
    internal class NormalResourceTable : IResourceTable
    {
        #region IResourceTable 成员

        /// <summary>
        /// Property names and resource names often differ, as here where Rect reads the square
        /// images, so to change an icon, follow the property to its resource name rather than
        /// searching by the interface name.
        /// </summary>
        public Image QuickEditToolbarRectNormal => ResourceMgr.ResourceAdv.square_normal;
        public Image QuickEditToolbarRectHover => ResourceMgr.ResourceAdv.square_hover;
        public Image QuickEditToolbarRectDown => ResourceMgr.ResourceAdv.square_down;

        public Image QuickEditToolbarEllipseNormal => ResourceMgr.ResourceAdv.ellipse_normal;
        public Image QuickEditToolbarEllipseHover => ResourceMgr.ResourceAdv.ellipse_hover;
        public Image QuickEditToolbarEllipseDown => ResourceMgr.ResourceAdv.ellipse_down;

        public Image QuickEditToolbarLineNormal => ResourceMgr.ResourceAdv.line_normal;
        public Image QuickEditToolbarLineHover => ResourceMgr.ResourceAdv.line_hover;
        public Image QuickEditToolbarLineDown => ResourceMgr.ResourceAdv.line_down;

        /// <summary>
        /// Arrow reads the arrow resources; the separate CurveArrow set further down reads
        /// freeArrow, so the two buttons never share an image.
        /// </summary>
        public Image QuickEditToolbarArrowNormal => ResourceMgr.ResourceAdv.arrow_normal;
        public Image QuickEditToolbarArrowHover => ResourceMgr.ResourceAdv.arrow_hover;
        public Image QuickEditToolbarArrowDown => ResourceMgr.ResourceAdv.arrow_down;

        public Image QuickEditToolbarBrushNormal => ResourceMgr.ResourceAdv.brush_normal;
        public Image QuickEditToolbarBrushHover => ResourceMgr.ResourceAdv.brush_hover;
        public Image QuickEditToolbarBrushDown => ResourceMgr.ResourceAdv.brush_down;

        /// <summary>
        /// Highlighter reads the markerPen resources.
        /// </summary>
        public Image QuickEditToolbarHighlighterNormal => ResourceMgr.ResourceAdv.markerPen_normal;
        public Image QuickEditToolbarHighlighterHover => ResourceMgr.ResourceAdv.markerPen_hover;
        public Image QuickEditToolbarHighlighterDown => ResourceMgr.ResourceAdv.markerPen_down;

        /// <summary>
        /// Text reads the font resources, while the Bold and Italic sets near the end of the
        /// toolbar group read fontBold and italic.
        /// </summary>
        public Image QuickEditToolbarTextNormal => ResourceMgr.ResourceAdv.font_normal;
        public Image QuickEditToolbarTextHover => ResourceMgr.ResourceAdv.font_hover;
        public Image QuickEditToolbarTextDown => ResourceMgr.ResourceAdv.font_down;

        public Image QuickEditToolbarBlurNormal => ResourceMgr.ResourceAdv.blur_normal;
        public Image QuickEditToolbarBlurHover => ResourceMgr.ResourceAdv.blur_hover;
        public Image QuickEditToolbarBlurDown => ResourceMgr.ResourceAdv.blur_down;

        /// <summary>
        /// Pixelate reads the mosaic resources.
        /// </summary>
        public Image QuickEditToolbarPixelateNormal => ResourceMgr.ResourceAdv.mosaic_normal;
        public Image QuickEditToolbarPixelateHover => ResourceMgr.ResourceAdv.mosaic_hover;
        public Image QuickEditToolbarPixelateDown => ResourceMgr.ResourceAdv.mosaic_down;

        public Image QuickEditToolbarEraserNormal => ResourceMgr.ResourceAdv.eraser_normal;
        public Image QuickEditToolbarEraserHover => ResourceMgr.ResourceAdv.eraser_hover;
        public Image QuickEditToolbarEraserDown => ResourceMgr.ResourceAdv.eraser_down;

        public Image QuickEditToolbarUndoNormal => ResourceMgr.ResourceAdv.undo_normal;
        public Image QuickEditToolbarUndoHover => ResourceMgr.ResourceAdv.undo_hover;
        public Image QuickEditToolbarUndoDown => ResourceMgr.ResourceAdv.undo_down;

        /// <summary>
        /// AdvEdit reads the edit resources.
        /// </summary>
        public Image QuickEditToolbarAdvEditNormal => ResourceMgr.ResourceAdv.edit_normal;
        public Image QuickEditToolbarAdvEditHover => ResourceMgr.ResourceAdv.edit_hover;
        public Image QuickEditToolbarAdvEditDown => ResourceMgr.ResourceAdv.edit_down;

        /// <summary>
        /// Although its name says Scrollbar, this set sits in the quick-edit group and reads the
        /// controlDot resources.
        /// </summary>
        public Image QuickEditScrollbarDotNormal => ResourceMgr.ResourceAdv.controlDot_normal;
        public Image QuickEditScrollbarDotHover => ResourceMgr.ResourceAdv.controlDot_hover;
        public Image QuickEditScrollbarDotDown => ResourceMgr.ResourceAdv.controlDot_down;

        /// <summary>
        /// Thin, Middle and Thick map in that order to the 4px, 6px and 10px dot images, so
        /// reordering these properties or their resource names changes which dot each width shows.
        /// </summary>
        public Image QuickEditToolbarThinNormal => ResourceMgr.ResourceAdv._4pxDot_normal;
        public Image QuickEditToolbarThinHover => ResourceMgr.ResourceAdv._4pxDot_hover;
        public Image QuickEditToolbarThinDown => ResourceMgr.ResourceAdv._4pxDot_down;

        public Image QuickEditToolbarMiddleNormal => ResourceMgr.ResourceAdv._6pxDot_normal;
        public Image QuickEditToolbarMiddleHover => ResourceMgr.ResourceAdv._6pxDot_hover;
        public Image QuickEditToolbarMiddleDown => ResourceMgr.ResourceAdv._6pxDot_down;

        public Image QuickEditToolbarThickNormal => ResourceMgr.ResourceAdv._10pxDot_normal;
        public Image QuickEditToolbarThickHover => ResourceMgr.ResourceAdv._10pxDot_hover;
        public Image QuickEditToolbarThickDown => ResourceMgr.ResourceAdv._10pxDot_down;

        /// <summary>
        /// QuickEditToolbarDropDown is the Down state of the Drop button, not a separate drop-down
        /// image; all three Drop properties read dropDown resources.
        /// </summary>
        public Image QuickEditToolbarDropNormal => ResourceMgr.ResourceAdv.dropDown_normal;
        public Image QuickEditToolbarDropHover => ResourceMgr.ResourceAdv.dropDown_hover;
        public Image QuickEditToolbarDropDown => ResourceMgr.ResourceAdv.dropDown_down;

        /// <summary>
        /// Select reads the selection resources.
        /// </summary>
        public Image QuickEditToolbarSelectNormal => ResourceMgr.ResourceAdv.selection_normal;
        public Image QuickEditToolbarSelectHover => ResourceMgr.ResourceAdv.selection_hover;
        public Image QuickEditToolbarSelectDown => ResourceMgr.ResourceAdv.selection_down;

        public Image QuickEditToolbarCloseNormal => ResourceMgr.ResourceAdv.close_normal;
        public Image QuickEditToolbarCloseHover => ResourceMgr.ResourceAdv.close_hover;
        public Image QuickEditToolbarCloseDown => ResourceMgr.ResourceAdv.close_down;

        public Image QuickEditToolbarShareNormal => ResourceMgr.ResourceAdv.share_normal;
        public Image QuickEditToolbarShareHover => ResourceMgr.ResourceAdv.share_hover;
        public Image QuickEditToolbarShareDown => ResourceMgr.ResourceAdv.share_down;

        public Image QuickEditToolbarEmailNormal => ResourceMgr.ResourceAdv.email_normal;
        public Image QuickEditToolbarEmailHover => ResourceMgr.ResourceAdv.email_hover;
        public Image QuickEditToolbarEmailDown => ResourceMgr.ResourceAdv.email_down;

        public Image QuickEditToolbarUploadNormal => ResourceMgr.ResourceAdv.upload_normal;
        public Image QuickEditToolbarUploadHover => ResourceMgr.ResourceAdv.upload_hover;
        public Image QuickEditToolbarUploadDown => ResourceMgr.ResourceAdv.upload_down;

        public Image QuickEditToolbarPinNormal => ResourceMgr.ResourceAdv.pin_normal;
        public Image QuickEditToolbarPinHover => ResourceMgr.ResourceAdv.pin_hover;
        public Image QuickEditToolbarPinDown => ResourceMgr.ResourceAdv.pin_down;

        public Image QuickEditToolbarSaveNormal => ResourceMgr.ResourceAdv.save_normal;
        public Image QuickEditToolbarSaveHover => ResourceMgr.ResourceAdv.save_hover;
        public Image QuickEditToolbarSaveDown => ResourceMgr.ResourceAdv.save_down;

        public Image QuickEditToolbarCopyNormal => ResourceMgr.ResourceAdv.copy_normal;
        public Image QuickEditToolbarCopyHover => ResourceMgr.ResourceAdv.copy_hover;
        public Image QuickEditToolbarCopyDown => ResourceMgr.ResourceAdv.copy_down;

        /// <summary>
        /// These toolbar Facebook images come from ResourceAdv, a different resource from the
        /// ShareFacebook icon at the end, which reads ResourceComm.
        /// </summary>
        public Image QuickEditToolbarFacebookNormal => ResourceMgr.ResourceAdv.facebook_normal;
        public Image QuickEditToolbarFacebookHover => ResourceMgr.ResourceAdv.facebook_hover;
        public Image QuickEditToolbarFacebookDown => ResourceMgr.ResourceAdv.facebook_down;

        /// <summary>
        /// Twitter, GooglePlus and Pinterest read resources spelled twinter, google and pinster;
        /// these identifiers must match the ResourceAdv members exactly or the build fails.
        /// </summary>
        public Image QuickEditToolbarTwitterNormal => ResourceMgr.ResourceAdv.twinter_normal;
        public Image QuickEditToolbarTwitterHover => ResourceMgr.ResourceAdv.twinter_hover;
        public Image QuickEditToolbarTwitterDown => ResourceMgr.ResourceAdv.twinter_down;

        public Image QuickEditToolbarGooglePlusNormal => ResourceMgr.ResourceAdv.google_normal;
        public Image QuickEditToolbarGooglePlusHover => ResourceMgr.ResourceAdv.google_hover;
        public Image QuickEditToolbarGooglePlusDown => ResourceMgr.ResourceAdv.google_down;

        public Image QuickEditToolbarPinterestNormal => ResourceMgr.ResourceAdv.pinster_normal;
        public Image QuickEditToolbarPinterestHover => ResourceMgr.ResourceAdv.pinster_hover;
        public Image QuickEditToolbarPinterestDown => ResourceMgr.ResourceAdv.pinster_down;

        /// <summary>
        /// CurveArrow reads the freeArrow resources.
        /// </summary>
        public Image QuickEditToolbarCurveArrowNormal => ResourceMgr.ResourceAdv.freeArrow_normal;
        public Image QuickEditToolbarCurveArrowHover => ResourceMgr.ResourceAdv.freeArrow_hover;
        public Image QuickEditToolbarCurveArrowDown => ResourceMgr.ResourceAdv.freeArrow_down;

        /// <summary>
        /// Fullscreen reads screen_all and Unfullscreen below reads screen_in, so a button that
        /// toggles between the two needs both sets.
        /// </summary>
        public Image QuickEditToolbarFullscreenNormal => ResourceMgr.ResourceAdv.screen_all_normal;
        public Image QuickEditToolbarFullscreenHover => ResourceMgr.ResourceAdv.screen_all_hover;
        public Image QuickEditToolbarFullscreenDown => ResourceMgr.ResourceAdv.screen_all_down;

        public Image QuickEditToolbarUnfullscreenNormal => ResourceMgr.ResourceAdv.screen_in_normal;
        public Image QuickEditToolbarUnfullscreenHover => ResourceMgr.ResourceAdv.screen_in_hover;
        public Image QuickEditToolbarUnfullscreenDown => ResourceMgr.ResourceAdv.screen_in_down;

        /// <summary>
        /// Finish reads the ok resources.
        /// </summary>
        public Image QuickEditToolbarFinishNormal => ResourceMgr.ResourceAdv.ok_normal;
        public Image QuickEditToolbarFinishHover => ResourceMgr.ResourceAdv.ok_hover;
        public Image QuickEditToolbarFinishDown => ResourceMgr.ResourceAdv.ok_down;

        public Image QuickEditToolbarBoldNormal => ResourceMgr.ResourceAdv.fontBold_normal;
        public Image QuickEditToolbarBoldHover => ResourceMgr.ResourceAdv.fontBold_hover;
        public Image QuickEditToolbarBoldDown => ResourceMgr.ResourceAdv.fontBold_down;

        public Image QuickEditToolbarItalicNormal => ResourceMgr.ResourceAdv.italic_normal;
        public Image QuickEditToolbarItalicHover => ResourceMgr.ResourceAdv.italic_hover;
        public Image QuickEditToolbarItalicDown => ResourceMgr.ResourceAdv.italic_down;
        
        /// <summary>
        /// ZoomerCrossDown reads targetConvert and ZoomerCrossUp reads target, while Cross is a
        /// separate image from the cross resource; ZoomerBackground reads cross_background.
        /// </summary>
        public Image ZoomerBackground => ResourceMgr.ResourceAdv.cross_background;
        public Image ZoomerCrossDown => ResourceMgr.ResourceAdv.targetConvert;
        public Image ZoomerCrossUp => ResourceMgr.ResourceAdv.target;
        public Image Cross => ResourceMgr.ResourceAdv.cross;

        /// <summary>
        /// The Normal image reads dinClose_nomal with that spelling, while Hover and Down read
        /// dinClose_hover and dinClose_down.
        /// </summary>
        public Image PinWindowCloseNormal => ResourceMgr.ResourceAdv.dinClose_nomal;
        public Image PinWindowCloseHover => ResourceMgr.ResourceAdv.dinClose_hover;
        public Image PinWindowCloseDown => ResourceMgr.ResourceAdv.dinClose_down;
        /// <summary>
        /// A single image read from pin_percent, with no state variants.
        /// </summary>
        public Image PinRatioBackground => ResourceMgr.ResourceAdv.pin_percent;

        /// <summary>
        /// Four frame buttons, close, minimize, maximize and restore, each with a full
        /// Normal/Hover/Down set from the frame_btn resources.
        /// </summary>
        public Image FrameCloseBtnNormal => ResourceMgr.ResourceAdv.frame_btn_close_normal;
        public Image FrameCloseBtnHover => ResourceMgr.ResourceAdv.frame_btn_close_hover;
        public Image FrameCloseBtnDown => ResourceMgr.ResourceAdv.frame_btn_close_down;
        public Image FrameMinBtnNormal => ResourceMgr.ResourceAdv.frame_btn_min_normal;
        public Image FrameMinBtnHover => ResourceMgr.ResourceAdv.frame_btn_min_hover;
        public Image FrameMinBtnDown => ResourceMgr.ResourceAdv.frame_btn_min_down;
        public Image FrameMaxBtnNormal => ResourceMgr.ResourceAdv.frame_btn_max_normal;
        public Image FrameMaxBtnHover => ResourceMgr.ResourceAdv.frame_btn_max_hover;
        public Image FrameMaxBtnDown => ResourceMgr.ResourceAdv.frame_btn_max_down;
        public Image FrameRestoreBtnNormal => ResourceMgr.ResourceAdv.frame_btn_restore_normal;
        public Image FrameRestoreBtnHover => ResourceMgr.ResourceAdv.frame_btn_restore_hover;
        public Image FrameRestoreBtnDown => ResourceMgr.ResourceAdv.frame_btn_restore_down;

        /// <summary>
        /// The four menu entries provide only Normal and Hover, with no Down member, all from the
        /// small_ resources.
        /// </summary>
        public Image MenuCloseNormal => ResourceMgr.ResourceAdv.small_close_normal;
        public Image MenuCloseHover => ResourceMgr.ResourceAdv.small_close_hover;
        public Image MenuUndoNormal => ResourceMgr.ResourceAdv.small_undo_normal;
        public Image MenuUndoHover => ResourceMgr.ResourceAdv.small_undo_hover;
        public Image MenuSaveNormal => ResourceMgr.ResourceAdv.small_save_normal;
        public Image MenuSaveHover => ResourceMgr.ResourceAdv.small_save_hover;
        public Image MenuCopyNormal => ResourceMgr.ResourceAdv.small_copy_normal;
        public Image MenuCopyHover => ResourceMgr.ResourceAdv.small_copy_hover;

        /// <summary>
        /// The popup close and help buttons read the pop_upload resources, each with all three
        /// states.
        /// </summary>
        public Image PopupCloseNormal => ResourceMgr.ResourceAdv.pop_upload_close_normal;
        public Image PopupCloseHover => ResourceMgr.ResourceAdv.pop_upload_close_hover;
        public Image PopupCloseDown => ResourceMgr.ResourceAdv.pop_upload_close_down;
        public Image PopupHelpNormal => ResourceMgr.ResourceAdv.pop_upload_help_normal;
        public Image PopupHelpHover => ResourceMgr.ResourceAdv.pop_upload_help_hover;
        public Image PopupHelpDown => ResourceMgr.ResourceAdv.pop_upload_help_down;

        /// <summary>
        /// The switch has one background per yes and no state and a slider with only Normal and
        /// Hover, all from pop_upload resources.
        /// </summary>
        public Image SwitchYesBack => ResourceMgr.ResourceAdv.pop_upload_bg_yes;
        public Image SwitchNoBack => ResourceMgr.ResourceAdv.pop_upload_bg_no;
        public Image SwitchSliderNormal => ResourceMgr.ResourceAdv.pop_upload_slid_normal;
        public Image SwitchSliderHover => ResourceMgr.ResourceAdv.pop_upload_slid_hover;

        /// <summary>
        /// The drop-down arrow has three states, while Checked below is a single image read from
        /// chk_checked.
        /// </summary>
        public Image DropDownArrowNormal => ResourceMgr.ResourceAdv.chk_arrow_normal;
        public Image DropDownArrowHover => ResourceMgr.ResourceAdv.chk_arrow_hover;
        public Image DropDownArrowDown => ResourceMgr.ResourceAdv.chk_arrow_down;
        public Image Checked => ResourceMgr.ResourceAdv.chk_checked;

        /// <summary>
        /// Info reads infoTips and Warn reads infoAlert, while Error and Question read infoError
        /// and infoQuestion.
        /// </summary>
        public Image MessageBoxInfo => ResourceMgr.ResourceAdv.infoTips;
        public Image MessageBoxWarn => ResourceMgr.ResourceAdv.infoAlert;
        public Image MessageBoxError => ResourceMgr.ResourceAdv.infoError;
        public Image MessageBoxQuestion => ResourceMgr.ResourceAdv.infoQuestion;

        /// <summary>
        /// The frame logo is the single image logo20.
        /// </summary>
        public Image FrameFormLogo => ResourceMgr.ResourceAdv.logo20;

        /// <summary>
        /// The check box reads the check resources, a different set from the chk resources used by
        /// the drop-down arrow and Checked.
        /// </summary>
        public Image CheckBoxNormal => ResourceMgr.ResourceAdv.check_normal;
        public Image CheckBoxHover => ResourceMgr.ResourceAdv.check_hover;
        public Image CheckBoxDown => ResourceMgr.ResourceAdv.check_down;

        /// <summary>
        /// From here to the end, every share icon reads a sharemi resource from
        /// ResourceMgr.ResourceComm instead of ResourceAdv.
        /// </summary>
        public Image ShareBebo => ResourceMgr.ResourceComm.sharemi_bebo;

        public Image ShareDigg => ResourceMgr.ResourceComm.sharemi_digg;

        /// <summary>
        /// ShareDouban reads sharemi_dou.
        /// </summary>
        public Image ShareDouban => ResourceMgr.ResourceComm.sharemi_dou;

        public Image ShareFacebook => ResourceMgr.ResourceComm.sharemi_facebook;

        public Image ShareGoogle => ResourceMgr.ResourceComm.sharemi_google;

        public Image ShareLinkedin => ResourceMgr.ResourceComm.sharemi_linkedin;

        public Image ShareMyspace => ResourceMgr.ResourceComm.sharemi_myspace;

        public Image SharePinterest => ResourceMgr.ResourceComm.sharemi_pinterest;

        /// <summary>
        /// ShareQQ reads sharemi_qq, and the two QQ-related icons that follow read the different
        /// resources sharemi_qqkj and sharemi_qqwb.
        /// </summary>
        public Image ShareQQ => ResourceMgr.ResourceComm.sharemi_qq;

        /// <summary>
        /// ShareQzone reads sharemi_qqkj.
        /// </summary>
        public Image ShareQzone => ResourceMgr.ResourceComm.sharemi_qqkj;

        /// <summary>
        /// The property keeps the Tenecnt spelling, so callers must use ShareTenecntWeibo; it reads
        /// sharemi_qqwb.
        /// </summary>
        public Image ShareTenecntWeibo => ResourceMgr.ResourceComm.sharemi_qqwb;

        /// <summary>
        /// ShareSinaWeibo reads sharemi_sina.
        /// </summary>
        public Image ShareSinaWeibo => ResourceMgr.ResourceComm.sharemi_sina;

        /// <summary>
        /// ShareTwitter reads sharemi_twitter from ResourceComm, a different resource from the
        /// QuickEditToolbarTwitter set above, which reads twinter from ResourceAdv.
        /// </summary>
        public Image ShareTwitter => ResourceMgr.ResourceComm.sharemi_twitter;

        #endregion
    }
}
