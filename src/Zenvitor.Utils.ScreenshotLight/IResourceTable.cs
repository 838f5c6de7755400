/*
 * Defines the set of bitmap images the screenshot UI draws, so callers get every toolbar, frame,
 * menu, popup and sharing picture through one object. Most buttons come as a Normal, Hover and
 * Down triple, one image per pointer state, while a few groups carry only two states or a single
 * image. Every member is a read-only Image getter, and nothing here states who owns or disposes
 * the returned images.
 */
using System.Drawing;

namespace Zenvitor.Utils.ScreenshotLight {
	/// <summary>
	/// Image implements IDisposable, yet no member says whether a getter returns a shared or a new
	/// instance, so check the implementation before disposing a result.
	/// </summary>
	internal interface IResourceTable {
		/// <summary>
		/// Quick-edit toolbar images start here, one Normal, Hover and Down triple per shape or
		/// effect tool from rectangle to eraser; a new tool needs all three getters so every
		/// pointer state has a picture.
		/// </summary>
		Image QuickEditToolbarRectNormal {
			get;
		}

		Image QuickEditToolbarRectHover {
			get;
		}

		Image QuickEditToolbarRectDown {
			get;
		}

		Image QuickEditToolbarEllipseNormal {
			get;
		}

		Image QuickEditToolbarEllipseHover {
			get;
		}

		Image QuickEditToolbarEllipseDown {
			get;
		}

		Image QuickEditToolbarLineNormal {
			get;
		}

		Image QuickEditToolbarLineHover {
			get;
		}

		Image QuickEditToolbarLineDown {
			get;
		}

		Image QuickEditToolbarArrowNormal {
			get;
		}

		Image QuickEditToolbarArrowHover {
			get;
		}

		Image QuickEditToolbarArrowDown {
			get;
		}

		Image QuickEditToolbarBrushNormal {
			get;
		}

		Image QuickEditToolbarBrushHover {
			get;
		}

		Image QuickEditToolbarBrushDown {
			get;
		}

		Image QuickEditToolbarHighlighterNormal {
			get;
		}

		Image QuickEditToolbarHighlighterHover {
			get;
		}

		Image QuickEditToolbarHighlighterDown {
			get;
		}

		Image QuickEditToolbarTextNormal {
			get;
		}

		Image QuickEditToolbarTextHover {
			get;
		}

		Image QuickEditToolbarTextDown {
			get;
		}

		Image QuickEditToolbarBlurNormal {
			get;
		}

		Image QuickEditToolbarBlurHover {
			get;
		}

		Image QuickEditToolbarBlurDown {
			get;
		}

		Image QuickEditToolbarPixelateNormal {
			get;
		}

		Image QuickEditToolbarPixelateHover {
			get;
		}

		Image QuickEditToolbarPixelateDown {
			get;
		}

		Image QuickEditToolbarEraserNormal {
			get;
		}

		Image QuickEditToolbarEraserHover {
			get;
		}

		Image QuickEditToolbarEraserDown {
			get;
		}

		/// <summary>
		/// Undo and advanced-edit buttons use the same three-state triple as the tools above.
		/// </summary>
		Image QuickEditToolbarUndoNormal {
			get;
		}

		Image QuickEditToolbarUndoHover {
			get;
		}

		Image QuickEditToolbarUndoDown {
			get;
		}

		Image QuickEditToolbarAdvEditNormal {
			get;
		}

		Image QuickEditToolbarAdvEditHover {
			get;
		}

		Image QuickEditToolbarAdvEditDown {
			get;
		}

		/// <summary>
		/// Scrollbar dot images follow the triple naming but belong to a scrollbar rather than a
		/// toolbar button.
		/// </summary>
		Image QuickEditScrollbarDotNormal {
			get;
		}

		Image QuickEditScrollbarDotHover {
			get;
		}

		Image QuickEditScrollbarDotDown {
			get;
		}

		/// <summary>
		/// Thin, middle and thick form a graded set of three options, each again with three pointer
		/// states.
		/// </summary>
		Image QuickEditToolbarThinNormal {
			get;
		}

		Image QuickEditToolbarThinHover {
			get;
		}

		Image QuickEditToolbarThinDown {
			get;
		}

		Image QuickEditToolbarMiddleNormal {
			get;
		}

		Image QuickEditToolbarMiddleHover {
			get;
		}

		Image QuickEditToolbarMiddleDown {
			get;
		}

		Image QuickEditToolbarThickNormal {
			get;
		}

		Image QuickEditToolbarThickHover {
			get;
		}

		Image QuickEditToolbarThickDown {
			get;
		}

		Image QuickEditToolbarDropNormal {
			get;
		}

		Image QuickEditToolbarDropHover {
			get;
		}

		Image QuickEditToolbarDropDown {
			get;
		}

		Image QuickEditToolbarSelectNormal {
			get;
		}

		Image QuickEditToolbarSelectHover {
			get;
		}

		Image QuickEditToolbarSelectDown {
			get;
		}

		Image QuickEditToolbarCloseNormal {
			get;
		}

		Image QuickEditToolbarCloseHover {
			get;
		}

		Image QuickEditToolbarCloseDown {
			get;
		}

		/// <summary>
		/// Output actions such as share, email, upload, pin, save and copy each keep the
		/// three-state pattern.
		/// </summary>
		Image QuickEditToolbarShareNormal {
			get;
		}

		Image QuickEditToolbarShareHover {
			get;
		}

		Image QuickEditToolbarShareDown {
			get;
		}

		Image QuickEditToolbarEmailNormal {
			get;
		}

		Image QuickEditToolbarEmailHover {
			get;
		}

		Image QuickEditToolbarEmailDown {
			get;
		}

		Image QuickEditToolbarUploadNormal {
			get;
		}

		Image QuickEditToolbarUploadHover {
			get;
		}

		Image QuickEditToolbarUploadDown {
			get;
		}

		Image QuickEditToolbarPinNormal {
			get;
		}

		Image QuickEditToolbarPinHover {
			get;
		}

		Image QuickEditToolbarPinDown {
			get;
		}

		Image QuickEditToolbarSaveNormal {
			get;
		}

		Image QuickEditToolbarSaveHover {
			get;
		}

		Image QuickEditToolbarSaveDown {
			get;
		}

		Image QuickEditToolbarCopyNormal {
			get;
		}

		Image QuickEditToolbarCopyHover {
			get;
		}

		Image QuickEditToolbarCopyDown {
			get;
		}

		/// <summary>
		/// Social-network toolbar buttons, kept apart from the single-image share icons near the
		/// end of the interface.
		/// </summary>
		Image QuickEditToolbarFacebookNormal {
			get;
		}

		Image QuickEditToolbarFacebookHover {
			get;
		}

		Image QuickEditToolbarFacebookDown {
			get;
		}

		Image QuickEditToolbarTwitterNormal {
			get;
		}

		Image QuickEditToolbarTwitterHover {
			get;
		}

		Image QuickEditToolbarTwitterDown {
			get;
		}

		Image QuickEditToolbarGooglePlusNormal {
			get;
		}

		Image QuickEditToolbarGooglePlusHover {
			get;
		}

		Image QuickEditToolbarGooglePlusDown {
			get;
		}

		Image QuickEditToolbarPinterestNormal {
			get;
		}

		Image QuickEditToolbarPinterestHover {
			get;
		}

		Image QuickEditToolbarPinterestDown {
			get;
		}

		/// <summary>
		/// Curve arrow is separate from the straight arrow triple, so the two draw from distinct
		/// images.
		/// </summary>
		Image QuickEditToolbarCurveArrowNormal {
			get;
		}

		Image QuickEditToolbarCurveArrowHover {
			get;
		}

		Image QuickEditToolbarCurveArrowDown {
			get;
		}

		/// <summary>
		/// Fullscreen and unfullscreen come as two separate triples rather than one image set with
		/// a toggled state.
		/// </summary>
		Image QuickEditToolbarFullscreenNormal {
			get;
		}

		Image QuickEditToolbarFullscreenHover {
			get;
		}

		Image QuickEditToolbarFullscreenDown {
			get;
		}

		Image QuickEditToolbarUnfullscreenNormal {
			get;
		}

		Image QuickEditToolbarUnfullscreenHover {
			get;
		}

		Image QuickEditToolbarUnfullscreenDown {
			get;
		}

		/// <summary>
		/// Finish, then the bold and italic text-style buttons, close out the toolbar triples.
		/// </summary>
		Image QuickEditToolbarFinishNormal {
			get;
		}

		Image QuickEditToolbarFinishHover {
			get;
		}

		Image QuickEditToolbarFinishDown {
			get;
		}

		Image QuickEditToolbarBoldNormal {
			get;
		}

		Image QuickEditToolbarBoldHover {
			get;
		}

		Image QuickEditToolbarBoldDown {
			get;
		}

		Image QuickEditToolbarItalicNormal {
			get;
		}

		Image QuickEditToolbarItalicHover {
			get;
		}

		Image QuickEditToolbarItalicDown {
			get;
		}

		/// <summary>
		/// Zoomer images are a background plus a cross in down and up variants, named by state
		/// rather than Normal and Hover.
		/// </summary>
		Image ZoomerBackground {
			get;
		}

		Image ZoomerCrossDown {
			get;
		}

		Image ZoomerCrossUp {
			get;
		}

		/// <summary>
		/// A lone cross image, distinct from the zoomer's two cross variants.
		/// </summary>
		Image Cross {
			get;
		}

		/// <summary>
		/// Pinned-window close button triple, followed by a one-state ratio background for that
		/// window.
		/// </summary>
		Image PinWindowCloseNormal {
			get;
		}

		Image PinWindowCloseHover {
			get;
		}

		Image PinWindowCloseDown {
			get;
		}

		Image PinRatioBackground {
			get;
		}

		/// <summary>
		/// Window frame caption buttons; max and restore each have their own triple, so maximized
		/// and normal states use separate images.
		/// </summary>
		Image FrameCloseBtnNormal {
			get;
		}

		Image FrameCloseBtnHover {
			get;
		}

		Image FrameCloseBtnDown {
			get;
		}

		Image FrameMinBtnNormal {
			get;
		}

		Image FrameMinBtnHover {
			get;
		}

		Image FrameMinBtnDown {
			get;
		}

		Image FrameMaxBtnNormal {
			get;
		}

		Image FrameMaxBtnHover {
			get;
		}

		Image FrameMaxBtnDown {
			get;
		}

		Image FrameRestoreBtnNormal {
			get;
		}

		Image FrameRestoreBtnHover {
			get;
		}

		Image FrameRestoreBtnDown {
			get;
		}

		/// <summary>
		/// Menu items have only Normal and Hover images, with no Down state.
		/// </summary>
		Image MenuCloseNormal {
			get;
		}

		Image MenuCloseHover {
			get;
		}

		Image MenuUndoNormal {
			get;
		}

		Image MenuUndoHover {
			get;
		}

		Image MenuSaveNormal {
			get;
		}

		Image MenuSaveHover {
			get;
		}

		Image MenuCopyNormal {
			get;
		}

		Image MenuCopyHover {
			get;
		}

		/// <summary>
		/// Popup close and help buttons return to the full three-state pattern.
		/// </summary>
		Image PopupCloseNormal {
			get;
		}

		Image PopupCloseHover {
			get;
		}

		Image PopupCloseDown {
			get;
		}

		Image PopupHelpNormal {
			get;
		}

		Image PopupHelpHover {
			get;
		}

		Image PopupHelpDown {
			get;
		}

		/// <summary>
		/// Switch control images: two track backgrounds for yes and no, and a slider with two
		/// states.
		/// </summary>
		Image SwitchYesBack {
			get;
		}

		Image SwitchNoBack {
			get;
		}

		Image SwitchSliderNormal {
			get;
		}

		Image SwitchSliderHover {
			get;
		}

		/// <summary>
		/// Drop-down arrow triple, then a single checked mark.
		/// </summary>
		Image DropDownArrowNormal {
			get;
		}

		Image DropDownArrowHover {
			get;
		}

		Image DropDownArrowDown {
			get;
		}

		Image Checked {
			get;
		}

		/// <summary>
		/// One icon per message box kind: info, warn, error and question.
		/// </summary>
		Image MessageBoxInfo {
			get;
		}

		Image MessageBoxWarn {
			get;
		}

		Image MessageBoxError {
			get;
		}

		Image MessageBoxQuestion {
			get;
		}

		/// <summary>
		/// Single logo image for the frame form.
		/// </summary>
		Image FrameFormLogo {
			get;
		}

		/// <summary>
		/// Check box images follow the three-state pattern.
		/// </summary>
		Image CheckBoxNormal {
			get;
		}

		Image CheckBoxHover {
			get;
		}

		Image CheckBoxDown {
			get;
		}

		/// <summary>
		/// Share icons are single images with no hover or down variants, one per sharing target.
		/// </summary>
		Image ShareBebo {
			get;
		}

		Image ShareDigg {
			get;
		}

		Image ShareDouban {
			get;
		}

		Image ShareFacebook {
			get;
		}

		Image ShareGoogle {
			get;
		}

		Image ShareLinkedin {
			get;
		}

		Image ShareMyspace {
			get;
		}

		Image SharePinterest {
			get;
		}

		Image ShareQQ {
			get;
		}

		Image ShareQzone {
			get;
		}

		Image ShareTenecntWeibo {
			get;
		}

		Image ShareSinaWeibo {
			get;
		}

		Image ShareTwitter {
			get;
		}
	}
}
