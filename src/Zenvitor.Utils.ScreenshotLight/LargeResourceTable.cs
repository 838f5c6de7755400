/*
 * Maps each named image slot of the screenshot UI to a bitmap from the ResourceAdv or ResourceComm
 * resource classes. Callers reach these images through the IResourceTable interface, so forms can
 * fetch icons without naming a resource class directly. The class holds no fields and no setters,
 * and does no caching of its own; every read evaluates the resource property again. Most slots
 * come in Normal, Hover and Down triples, one image per pointer state of a button. Most
 * ResourceAdv names here end in _2x, and a few do not.
 */
using System.Drawing;
using Zenvitor.Utils.ScreenshotLight.ResourceMgr;

namespace Zenvitor.Utils.ScreenshotLight
{
	/// <summary>
	/// Being internal and implementing IResourceTable, this class must supply a getter for every
	/// interface member; adding a member to the interface will not compile until a matching
	/// property is added here. The right-hand identifiers are members of the resource classes, so
	/// renaming a resource entry breaks the build at the line that uses it.
	/// </summary>
	internal class LargeResourceTable : IResourceTable
    {
        #region quick edit form

		// toolbar
		public Image QuickEditToolbarRectNormal { get { return ResourceAdv.square_normal_2x; } }
		/// <summary>
		/// The Rect slots read from the square_* resources, so the interface name and the resource
		/// name differ; a search for "rect" among the resources will find nothing. Each toolbar
		/// button keeps the same triple order as its Normal getter above: Normal, then Hover, then
		/// Down.
		/// </summary>
		public Image QuickEditToolbarRectHover { get { return ResourceAdv.square_hover_2x; } }
		public Image QuickEditToolbarRectDown { get { return ResourceAdv.square_down_2x; } }
		public Image QuickEditToolbarEllipseNormal { get { return ResourceAdv.ellipse_normal_2x; } }
		public Image QuickEditToolbarEllipseHover { get { return ResourceAdv.ellipse_hover_2x; } }
		public Image QuickEditToolbarEllipseDown { get { return ResourceAdv.ellipse_down_2x; } }
		public Image QuickEditToolbarLineNormal { get { return ResourceAdv.line_normal_2x; } }
		public Image QuickEditToolbarLineHover { get { return ResourceAdv.line_hover_2x; } }
		public Image QuickEditToolbarLineDown { get { return ResourceAdv.line_down_2x; } }
		public Image QuickEditToolbarArrowNormal { get { return ResourceAdv.arrow_normal_2x; } }
		public Image QuickEditToolbarArrowHover { get { return ResourceAdv.arrow_hover_2x; } }
		public Image QuickEditToolbarArrowDown { get { return ResourceAdv.arrow_down_2x; } }
		public Image QuickEditToolbarBrushNormal { get { return ResourceAdv.brush_normal_2x; } }
		public Image QuickEditToolbarBrushHover { get { return ResourceAdv.brush_hover_2x; } }
		public Image QuickEditToolbarBrushDown { get { return ResourceAdv.brush_down_2x; } }
		/// <summary>
		/// The Highlighter slots are backed by markerPen_* images, not by a resource named after
		/// the interface member.
		/// </summary>
		public Image QuickEditToolbarHighlighterNormal { get { return ResourceAdv.markerPen_normal_2x; } }
		public Image QuickEditToolbarHighlighterHover { get { return ResourceAdv.markerPen_hover_2x; } }
		public Image QuickEditToolbarHighlighterDown { get { return ResourceAdv.markerPen_down_2x; } }
		/// <summary>
		/// The Text tool slots read the font_* resources; the Bold and Italic slots further down
		/// come from separate fontBold_* and italic_* images.
		/// </summary>
		public Image QuickEditToolbarTextNormal { get { return ResourceAdv.font_normal_2x; } }
		public Image QuickEditToolbarTextHover { get { return ResourceAdv.font_hover_2x; } }
		public Image QuickEditToolbarTextDown { get { return ResourceAdv.font_down_2x; } }
		public Image QuickEditToolbarBlurNormal { get { return ResourceAdv.blur_normal_2x; } }
		public Image QuickEditToolbarBlurHover { get { return ResourceAdv.blur_hover_2x; } }
		public Image QuickEditToolbarBlurDown { get { return ResourceAdv.blur_down_2x; } }
		/// <summary>
		/// Pixelate maps to the mosaic_* resources, while Blur above maps to blur_*, so the two
		/// effect buttons never share an image.
		/// </summary>
		public Image QuickEditToolbarPixelateNormal { get { return ResourceAdv.mosaic_normal_2x; } }
		public Image QuickEditToolbarPixelateHover { get { return ResourceAdv.mosaic_hover_2x; } }
		public Image QuickEditToolbarPixelateDown { get { return ResourceAdv.mosaic_down_2x; } }
		public Image QuickEditToolbarEraserNormal { get { return ResourceAdv.eraser_normal_2x; } }
		public Image QuickEditToolbarEraserHover { get { return ResourceAdv.eraser_hover_2x; } }
		public Image QuickEditToolbarEraserDown { get { return ResourceAdv.eraser_down_2x; } }
		public Image QuickEditToolbarUndoNormal { get { return ResourceAdv.undo_normal_2x; } }
		public Image QuickEditToolbarUndoHover { get { return ResourceAdv.undo_hover_2x; } }
		public Image QuickEditToolbarUndoDown { get { return ResourceAdv.undo_down_2x; } }

		/// <summary>
		/// The AdvEdit slots read the edit_* resources and keep the same three-state layout as the
		/// drawing tools.
		/// </summary>
		public Image QuickEditToolbarAdvEditNormal { get { return ResourceAdv.edit_normal_2x; } }
		public Image QuickEditToolbarAdvEditHover { get { return ResourceAdv.edit_hover_2x; } }
		public Image QuickEditToolbarAdvEditDown { get { return ResourceAdv.edit_down_2x; } }

		/// <summary>
		/// The scrollbar dot reads controlDot_* and is separate from the three stroke-width dots
		/// that follow.
		/// </summary>
		public Image QuickEditScrollbarDotNormal { get { return ResourceAdv.controlDot_normal_2x; } }
		public Image QuickEditScrollbarDotHover { get { return ResourceAdv.controlDot_hover_2x; } }
		public Image QuickEditScrollbarDotDown { get { return ResourceAdv.controlDot_down_2x; } }
		/// <summary>
		/// Stroke width slots map by name to dot sizes: Thin reads _4pxDot_*, Middle reads
		/// _6pxDot_*, Thick reads _10pxDot_*. The leading underscore in those resource names is
		/// part of the identifier and must be kept when it is referenced.
		/// </summary>
		public Image QuickEditToolbarThinNormal { get { return ResourceAdv._4pxDot_normal_2x; } }
		public Image QuickEditToolbarThinHover { get { return ResourceAdv._4pxDot_hover_2x; } }
		public Image QuickEditToolbarThinDown { get { return ResourceAdv._4pxDot_down_2x; } }
		public Image QuickEditToolbarMiddleNormal { get { return ResourceAdv._6pxDot_normal_2x; } }
		public Image QuickEditToolbarMiddleHover { get { return ResourceAdv._6pxDot_hover_2x; } }
		public Image QuickEditToolbarMiddleDown { get { return ResourceAdv._6pxDot_down_2x; } }
		public Image QuickEditToolbarThickNormal { get { return ResourceAdv._10pxDot_normal_2x; } }
		public Image QuickEditToolbarThickHover { get { return ResourceAdv._10pxDot_hover_2x; } }
		public Image QuickEditToolbarThickDown { get { return ResourceAdv._10pxDot_down_2x; } }

		/// <summary>
		/// The Drop triple reads dropDown_*, so QuickEditToolbarDropDown is the pressed image of
		/// that button, not a separate drop-down control.
		/// </summary>
		public Image QuickEditToolbarDropNormal { get { return ResourceAdv.dropDown_normal_2x; } }
		public Image QuickEditToolbarDropHover { get { return ResourceAdv.dropDown_hover_2x; } }
		public Image QuickEditToolbarDropDown { get { return ResourceAdv.dropDown_down_2x; } }

		/// <summary>
		/// The Select slots are backed by selection_* images.
		/// </summary>
		public Image QuickEditToolbarSelectNormal { get { return ResourceAdv.selection_normal_2x; } }
		public Image QuickEditToolbarSelectHover { get { return ResourceAdv.selection_hover_2x; } }
		public Image QuickEditToolbarSelectDown { get { return ResourceAdv.selection_down_2x; } }

		public Image QuickEditToolbarCloseNormal { get { return ResourceAdv.close_normal_2x; } }
		public Image QuickEditToolbarCloseHover { get { return ResourceAdv.close_hover_2x; } }
		public Image QuickEditToolbarCloseDown { get { return ResourceAdv.close_down_2x; } }

		/// <summary>
		/// Share, Email, Upload, Pin, Save and Copy are action buttons; each reads the same-named
		/// ResourceAdv triple.
		/// </summary>
		public Image QuickEditToolbarShareNormal { get { return ResourceAdv.share_normal_2x; } }
		public Image QuickEditToolbarShareHover { get { return ResourceAdv.share_hover_2x; } }
		public Image QuickEditToolbarShareDown { get { return ResourceAdv.share_down_2x; } }

		public Image QuickEditToolbarEmailNormal { get { return ResourceAdv.email_normal_2x; } }
		public Image QuickEditToolbarEmailHover { get { return ResourceAdv.email_hover_2x; } }
		public Image QuickEditToolbarEmailDown { get { return ResourceAdv.email_down_2x; } }

		public Image QuickEditToolbarUploadNormal { get { return ResourceAdv.upload_normal_2x; } }
		public Image QuickEditToolbarUploadHover { get { return ResourceAdv.upload_hover_2x; } }
		public Image QuickEditToolbarUploadDown { get { return ResourceAdv.upload_down_2x; } }

		public Image QuickEditToolbarPinNormal { get { return ResourceAdv.pin_normal_2x; } }
		public Image QuickEditToolbarPinHover { get { return ResourceAdv.pin_hover_2x; } }
		public Image QuickEditToolbarPinDown { get { return ResourceAdv.pin_down_2x; } }

		public Image QuickEditToolbarSaveNormal { get { return ResourceAdv.save_normal_2x; } }
		public Image QuickEditToolbarSaveHover { get { return ResourceAdv.save_hover_2x; } }
		public Image QuickEditToolbarSaveDown { get { return ResourceAdv.save_down_2x; } }

		public Image QuickEditToolbarCopyNormal { get { return ResourceAdv.copy_normal_2x; } }
		public Image QuickEditToolbarCopyHover { get { return ResourceAdv.copy_hover_2x; } }
		public Image QuickEditToolbarCopyDown { get { return ResourceAdv.copy_down_2x; } }

		/// <summary>
		/// The social-network slots each read a ResourceAdv triple named for the network; the
		/// Twitter and Pinterest slots below read resources whose names are spelled differently
		/// from the interface members, so the exact identifiers must be used when editing.
		/// </summary>
		public Image QuickEditToolbarFacebookNormal { get { return ResourceAdv.facebook_normal_2x; } }
		public Image QuickEditToolbarFacebookHover { get { return ResourceAdv.facebook_hover_2x; } }
		public Image QuickEditToolbarFacebookDown { get { return ResourceAdv.facebook_down_2x; } }

		public Image QuickEditToolbarTwitterNormal { get { return ResourceAdv.twinter_normal_2x; } }
		public Image QuickEditToolbarTwitterHover { get { return ResourceAdv.twinter_hover_2x; } }
		public Image QuickEditToolbarTwitterDown { get { return ResourceAdv.twinter_down_2x; } }

		public Image QuickEditToolbarGooglePlusNormal { get { return ResourceAdv.google_normal_2x; } }
		public Image QuickEditToolbarGooglePlusHover { get { return ResourceAdv.google_hover_2x; } }
		public Image QuickEditToolbarGooglePlusDown { get { return ResourceAdv.google_down_2x; } }

		public Image QuickEditToolbarPinterestNormal { get { return ResourceAdv.pinster_normal_2x; } }
		public Image QuickEditToolbarPinterestHover { get { return ResourceAdv.pinster_hover_2x; } }
		public Image QuickEditToolbarPinterestDown { get { return ResourceAdv.pinster_down_2x; } }

		/// <summary>
		/// CurveArrow reads freeArrow_*, distinct from the straight Arrow triple above.
		/// </summary>
		public Image QuickEditToolbarCurveArrowNormal { get { return ResourceAdv.freeArrow_normal_2x; } }
		public Image QuickEditToolbarCurveArrowHover { get { return ResourceAdv.freeArrow_hover_2x; } }
		public Image QuickEditToolbarCurveArrowDown { get { return ResourceAdv.freeArrow_down_2x; } }

		/// <summary>
		/// Fullscreen reads screen_all_* and Unfullscreen reads screen_in_*, giving a separate
		/// image triple for each direction of the toggle.
		/// </summary>
		public Image QuickEditToolbarFullscreenNormal { get { return ResourceAdv.screen_all_normal_2x; } }
		public Image QuickEditToolbarFullscreenHover { get { return ResourceAdv.screen_all_hover_2x; } }
		public Image QuickEditToolbarFullscreenDown { get { return ResourceAdv.screen_all_down_2x; } }

		public Image QuickEditToolbarUnfullscreenNormal { get { return ResourceAdv.screen_in_normal_2x; } }
		public Image QuickEditToolbarUnfullscreenHover { get { return ResourceAdv.screen_in_hover_2x; } }
		public Image QuickEditToolbarUnfullscreenDown { get { return ResourceAdv.screen_in_down_2x; } }

		/// <summary>
		/// Finish reads the ok_* resources.
		/// </summary>
		public Image QuickEditToolbarFinishNormal { get { return ResourceAdv.ok_normal_2x; } }
		public Image QuickEditToolbarFinishHover { get { return ResourceAdv.ok_hover_2x; } }
		public Image QuickEditToolbarFinishDown { get { return ResourceAdv.ok_down_2x; } }

		public Image QuickEditToolbarBoldNormal { get { return ResourceAdv.fontBold_normal_2x; } }
		public Image QuickEditToolbarBoldHover { get { return ResourceAdv.fontBold_hover_2x; } }
		public Image QuickEditToolbarBoldDown { get { return ResourceAdv.fontBold_down_2x; } }

		public Image QuickEditToolbarItalicNormal { get { return ResourceAdv.italic_normal_2x; } }
		public Image QuickEditToolbarItalicHover { get { return ResourceAdv.italic_hover_2x; } }
		public Image QuickEditToolbarItalicDown { get { return ResourceAdv.italic_down_2x; } }
		#endregion

		#region zoomer form

		/// <summary>
		/// This background reads cross_background_x2, whose suffix is x2 rather than the _2x used
		/// by most other entries.
		/// </summary>
		public Image ZoomerBackground { get { return ResourceAdv.cross_background_x2; } }
		/// <summary>
		/// The pressed state of the zoomer cross reads targetConvert_2x and the released state
		/// reads target_2x, so Down and Up here are two single images, not a three-state triple.
		/// </summary>
		public Image ZoomerCrossDown { get { return ResourceAdv.targetConvert_2x; } }
		public Image ZoomerCrossUp { get { return ResourceAdv.target_2x; } }

		#endregion

		/// <summary>
		/// Cross reads ResourceAdv.cross, which carries no size suffix.
		/// </summary>
		public Image Cross { get { return ResourceAdv.cross; } }

		/// <summary>
		/// The pin window close triple reads dinClose_*, and its Normal resource name is spelled
		/// differently from the Hover and Down names.
		/// </summary>
		public Image PinWindowCloseNormal { get { return ResourceAdv.dinClose_nomal_2x; } }
		public Image PinWindowCloseHover { get { return ResourceAdv.dinClose_hover_2x; } }
		public Image PinWindowCloseDown { get { return ResourceAdv.dinClose_down_2x; } }

		/// <summary>
		/// PinRatioBackground is a single image from pin_percent, with no size suffix and no
		/// pointer states.
		/// </summary>
		public Image PinRatioBackground { get { return ResourceAdv.pin_percent; } }

		/// <summary>
		/// Window frame buttons each have a full Normal, Hover and Down triple, read from the
		/// frame_btn_* resources; Max and Restore are separate triples.
		/// </summary>
		public Image FrameCloseBtnNormal { get { return ResourceAdv.frame_btn_close_normal_2x; } }
		public Image FrameCloseBtnHover { get { return ResourceAdv.frame_btn_close_hover_2x; } }
		public Image FrameCloseBtnDown { get { return ResourceAdv.frame_btn_close_down_2x; } }
		public Image FrameMinBtnNormal { get { return ResourceAdv.frame_btn_min_normal_2x; } }
		public Image FrameMinBtnHover { get { return ResourceAdv.frame_btn_min_hover_2x; } }
		public Image FrameMinBtnDown { get { return ResourceAdv.frame_btn_min_down_2x; } }
		public Image FrameMaxBtnNormal { get { return ResourceAdv.frame_btn_max_normal_2x; } }
		public Image FrameMaxBtnHover { get { return ResourceAdv.frame_btn_max_hover_2x; } }
		public Image FrameMaxBtnDown { get { return ResourceAdv.frame_btn_max_down_2x; } }
		public Image FrameRestoreBtnNormal { get { return ResourceAdv.frame_btn_restore_normal_2x; } }
		public Image FrameRestoreBtnHover { get { return ResourceAdv.frame_btn_restore_hover_2x; } }
		public Image FrameRestoreBtnDown { get { return ResourceAdv.frame_btn_restore_down_2x; } }
		/// <summary>
		/// Menu icons have only Normal and Hover images, read from the small_* resources; no Down
		/// slot exists for them in this table.
		/// </summary>
		public Image MenuCloseNormal { get { return ResourceAdv.small_close_normal_2x; } }
		public Image MenuCloseHover { get { return ResourceAdv.small_close_hover_2x; } }
		public Image MenuUndoNormal { get { return ResourceAdv.small_undo_normal_2x; } }
		public Image MenuUndoHover { get { return ResourceAdv.small_undo_hover_2x; } }
		public Image MenuSaveNormal { get { return ResourceAdv.small_save_normal_2x; } }
		public Image MenuSaveHover { get { return ResourceAdv.small_save_hover_2x; } }
		public Image MenuCopyNormal { get { return ResourceAdv.small_copy_normal_2x; } }
		public Image MenuCopyHover { get { return ResourceAdv.small_copy_hover_2x; } }
		/// <summary>
		/// The popup close and help buttons read the pop_upload_* triples.
		/// </summary>
		public Image PopupCloseNormal { get { return ResourceAdv.pop_upload_close_normal_2x; } }
		public Image PopupCloseHover { get { return ResourceAdv.pop_upload_close_hover_2x; } }
		public Image PopupCloseDown { get { return ResourceAdv.pop_upload_close_down_2x; } }
		public Image PopupHelpNormal { get { return ResourceAdv.pop_upload_help_normal_2x; } }
		public Image PopupHelpHover { get { return ResourceAdv.pop_upload_help_hover_2x; } }
		public Image PopupHelpDown { get { return ResourceAdv.pop_upload_help_down_2x; } }
		/// <summary>
		/// The switch uses one background for the Yes state and another for the No state, each a
		/// single image, while the slider on top has Normal and Hover images only.
		/// </summary>
		public Image SwitchYesBack { get { return ResourceAdv.pop_upload_bg_yes_2x; } }
		public Image SwitchNoBack { get { return ResourceAdv.pop_upload_bg_no_2x; } }
		public Image SwitchSliderNormal { get { return ResourceAdv.pop_upload_slid_normal_2x; } }
		public Image SwitchSliderHover { get { return ResourceAdv.pop_upload_slid_hover_2x; } }
		/// <summary>
		/// The drop-down arrow triple and the single Checked mark both read chk_* resources.
		/// </summary>
		public Image DropDownArrowNormal { get { return ResourceAdv.chk_arrow_normal_2x; } }
		public Image DropDownArrowHover { get { return ResourceAdv.chk_arrow_hover_2x; } }
		public Image DropDownArrowDown { get { return ResourceAdv.chk_arrow_down_2x; } }
		public Image Checked { get { return ResourceAdv.chk_checked_2x; } }
		/// <summary>
		/// One icon per message box kind: Info reads infoTips_2x, Warn reads infoAlert_2x, Error
		/// reads infoError_2x and Question reads infoQuestion_2x.
		/// </summary>
		public Image MessageBoxInfo { get { return ResourceAdv.infoTips_2x; } }
		public Image MessageBoxWarn { get { return ResourceAdv.infoAlert_2x; } }
		public Image MessageBoxError { get { return ResourceAdv.infoError_2x; } }
		public Image MessageBoxQuestion { get { return ResourceAdv.infoQuestion_2x; } }
		/// <summary>
		/// The frame logo reads logo40, which has no _2x suffix.
		/// </summary>
		public Image FrameFormLogo { get { return ResourceAdv.logo40; } }
		/// <summary>
		/// The check box reads the check_* triple, which is separate from the chk_* images above.
		/// </summary>
		public Image CheckBoxNormal { get { return ResourceAdv.check_normal_2x; } }
		public Image CheckBoxHover { get { return ResourceAdv.check_hover_2x; } }
		public Image CheckBoxDown { get { return ResourceAdv.check_down_2x; } }

		/// <summary>
		/// Share menu icons read ResourceComm, not ResourceAdv, and their names carry no size
		/// suffix. The resource names are shortened forms that differ from the member names: Douban
		/// reads sharemi_dou, Qzone reads sharemi_qqkj, TenecntWeibo reads sharemi_qqwb and
		/// SinaWeibo reads sharemi_sina.
		/// </summary>
		public Image ShareBebo { get { return ResourceComm.sharemi_bebo; } }
		public Image ShareDigg { get { return ResourceComm.sharemi_digg; } }
		public Image ShareDouban { get { return ResourceComm.sharemi_dou; } }
		public Image ShareFacebook { get { return ResourceComm.sharemi_facebook; } }
		public Image ShareGoogle { get { return ResourceComm.sharemi_google; } }
		public Image ShareLinkedin { get { return ResourceComm.sharemi_linkedin; } }
		public Image ShareMyspace { get { return ResourceComm.sharemi_myspace; } }
		public Image SharePinterest { get { return ResourceComm.sharemi_pinterest; } }
		public Image ShareQQ { get { return ResourceComm.sharemi_qq; } }
		public Image ShareQzone { get { return ResourceComm.sharemi_qqkj; } }
		public Image ShareTenecntWeibo { get { return ResourceComm.sharemi_qqwb; } }
		public Image ShareSinaWeibo { get { return ResourceComm.sharemi_sina; } }
		public Image ShareTwitter { get { return ResourceComm.sharemi_twitter; } }
    }
}
