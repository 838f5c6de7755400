/*
 * Opens an editor window on a copy of one conversion task, so the user's trim, adjust, effect,
 * watermark and subtitle changes build up on that copy rather than on the task itself. The
 * constructor rejects a missing task, stores the original object and deep-clones its inner task
 * into EditTask. It also snapshots the task's watermarks and three crop and trim flags into
 * fields. Only after all of that does it build the controls and call BindingControlData, so both
 * run against state that is already filled in.
 */
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.VideoConverter.Resources;
using log4net;
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Reactive.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    internal partial class FormEditor : FormBase
    {
        #region Fields

        /// <summary>
        /// Being volatile, reads and writes of this flag go straight to memory rather than to a
        /// per-thread cached copy. It starts false, so change handlers are not suppressed until
        /// some code sets it.
        /// </summary>
        private volatile bool _suppressTrimUpDownValueChanged; // 防止 UpDown 事件相互关联

        /// <summary>
        /// Snapshot of the task's watermarks taken when the form opens. It is readonly, so the
        /// array reference is fixed after construction, though its elements can still be changed.
        /// </summary>
        private readonly Watermark[] _originWatermarks;

        private volatile bool _isCrop; // 是否已经存在截取规则
        /// <summary>
        /// Copied by value from editTask.IsCropOriginal, so later assignments here do not change
        /// the flag on editTask.
        /// </summary>
        private volatile bool _isCropOriginal;
        /// <summary>
        /// Like the two crop flags, this starts as a copy of editTask.IsTrimKeep and is independent
        /// of it afterwards.
        /// </summary>
        private volatile bool _isTrimKeep; // 片段选择功能 状态

        #endregion

        #region Controls

        /// <summary>
        /// None of these control fields is assigned in the constructor body; as reference-type
        /// fields they stay null until something assigns them, so nothing should use them before
        /// InitializeComponent returns.
        /// </summary>
        private TableLayoutPanelEx pnlBackground;
        private TableLayoutPanelEx pnlTitleBar;
        private LabelEx lblCaption;
        private BindingSource formBindingSource;
        private ImageButton btnClose;
        private PictureBoxEx picIcon;
        private ImageButton btnMin;
        private ImageCheckBox chkMax;
        private TableLayoutPanelEx tableLayoutPanelEx2;
        private TableLayoutPanelEx pnlPlayerControls;
        private ImageVolumeButton drpbtnPlayerVolume;
        private ImageRepeatButton btnNextVideo;
        private ImageRepeatButton btnNext;
        private ImageRepeatButton btnPrev;
        private ImageCheckBox chkPlayerStart;
        private LabelEx lblPlayerProgress;
        private Controls.Custom.TrackBar trackPlayerProgress;
        private ImageRepeatButton btnPrevVideo;
        private System.Windows.Forms.Label label1;
        private PictureBoxExFFMpeg picPlayer;
        private TableLayoutPanelEx pnlEditor;
        private TableLayoutPanelEx tableLayoutPanelEx1;
        private ImageButton btnCancel;
        private ImageButton btnOK;
        private TableLayoutPanelEx tableLayoutPanelEx4;
        private ImageRadioButton rdbtnSubtitle;
        private ImageRadioButton rdbtnWatermark;
        private ImageRadioButton rdbtnEffect;
        private ImageRadioButton rdbtnAdjust;
        private ImageRadioButton rdbtnTrim;
        private PanelEx panelEx1;
        private TabControl tabControl;
        private TabPage tpTrim;
        private TableLayoutPanelEx tableLayoutPanelEx5;
        private ImageButton btnTrimReset;
        private ImageButton btnTrimAddTrim;
        private TableLayoutPanelEx tableLayoutPanelEx6;
        private UpDownBoxTime udtimeTrimStop;
        private UpDownBoxTime udtimeTrimStart;
        private LabelEx lblTrimStart;
        private LabelEx lblTrimStop;
        private TableLayoutPanelEx tableLayoutPanelEx7;
        private LabelEx lblTrimPreferences;
        private ImageComboBox cmbTrimPreferences;
        private ImageCheckBox chkTrimPlayback;
        private TabPage tpAdjust;
        private TableLayoutPanelEx tableLayoutPanelEx3;
        private ImageRepeatButton rpbtnAdjustFlipV;
        private ImageRepeatButton rpbtnAdjustFlipH;
        private ImageRepeatButton rpbtnAdjustRotateR;
        private ImageButton btnAdjustReset;
        private TableLayoutPanelEx tableLayoutPanelEx9;
        private UpDownBoxTimeDelay udlongAdjustSynchronize;
        private LabelEx lblAdjustSynchronize;
        private TableLayoutPanelEx tableLayoutPanelEx8;
        private ImageComboBox cmbAdjustAspectRatio;
        private LabelEx lblAdjustAspectRatio;
        private ImageCheckBox chkAdjustCrop;
        private ImageRepeatButton rpbtnAdjustRotateL;
        private TabPage tpEffect;
        private TableLayoutPanelEx tableLayoutPanelEx10;
        private UpDownBoxLong udlongEffectSaturation;
        private UpDownBoxLong udlongEffectBrightness;
        private UpDownBoxLong udlongEffectContrast;
        private UpDownBoxLong udlongEffectVolume;
        private Controls.Custom.TrackBar trackEffectSaturation;
        private LabelEx lblEffectSaturation;
        private Controls.Custom.TrackBar trackEffectBrightness;
        private LabelEx lblEffectBrightness;
        private Controls.Custom.TrackBar trackEffectContrast;
        private LabelEx lblEffectContrast;
        private Controls.Custom.TrackBar trackEffectVolume;
        private LabelEx lblEffectVolume;
        private Controls.Custom.TrackBar trackEffectSpeed;
        private LabelEx lblEffectSpeed;
        private ImageButton btnEffectReset;
        private UpDownBoxDouble uddoubleEffectSpeed;
        private TabPage tpWatermark;
        private TableLayoutPanelEx tableLayoutPanelEx11;
        private ImageButton btnWatermarkReset;
        private TabPage tpSubtitle;
        private TableLayoutPanelEx tableLayoutPanelEx12;
        private ImageComboBoxSubtitleStyles cmbSubtitleStyle;
        private Controls.Custom.TrackBar trackSubtitlePosition;
        private Controls.Custom.TrackBar trackSubtitleTransparency;
        private LabelEx labelEx23;
        private LabelEx labelEx24;
        private LabelEx labelEx22;
        private LabelEx labelEx21;
        private TableLayoutPanelEx pnlHostSubtitlePosition;
        private ImageRadioButton rdbtnSubtitlePositionBottom;
        private ImageRadioButton rdbtnSubtitlePositionMiddle;
        private ImageRadioButton rdbtnSubtitlePositionTop;
        private ImageButton btnSubtitleSearch;
        private LabelEx lblSubtitle;
        private LabelEx lblSubtitleSearch;
        private LabelEx lblSubtitleStyle;
        private LabelEx lblSubtitleTransparency;
        private LabelEx lblSubtitlePosition;
        private ImageButton btnSubtitleReset;
        private TableLayoutPanelEx pnlHostAdjustCrop;
        private TableLayoutPanelEx tableLayoutPanelEx15;
        private UpDownBoxLong udAdjustTargetW;
        private UpDownBoxLong udAdjustTargetX;
        private LabelEx lblAdjustCropLocation;
        private LabelEx labelEx2;
        private ImageButton btnAdjustCropReset;
        private ImageButton btnAdjustCropOK;
        private UpDownBoxLong udAdjustTargetY;
        private UpDownBoxLong udAdjustTargetH;
        private LabelEx labelEx3;
        private LabelEx lblAdjustCropSize;
        private TableLayoutPanelEx tableLayoutPanelEx13;
        private TableLayoutPanelEx pnlHostSubtitleFile;
        private TextBoxEx txtSubtitleFile;
        private ImageDropDownButton cmbSubtitleCharset;
        private ImageButton btnSubtitleFontSelect;
        private ImageButton btnSubtitleFileSelect;
        private Controls.Custom.TrackBar trackWatermarkTransparency;
        private LabelEx labelEx7;
        private LabelEx labelEx8;
        private LabelEx lblWatermarkTransparency;
        private TableLayoutPanelEx tableLayoutPanelEx16;
        private UpDownBoxLong udWatermarkY;
        private UpDownBoxLong udWatermarkH;
        private LabelEx labelEx1;
        private LabelEx lblWatermarkSize;
        private UpDownBoxLong udWatermarkW;
        private UpDownBoxLong udWatermarkX;
        private LabelEx lblWatermarkLocation;
        private LabelEx labelEx6;
        private TableLayoutPanelEx tableLayoutPanelEx17;
        private ImageRepeatButton rpbtnWatermarkMoveDown;
        private ImageRepeatButton rpbtnWatermarkMoveUp;
        private ImageButton btnWatermarkAddText;
        private ImageButton btnWatermarkAddImage;
        private ImageButton btnWatermarkRemove;
        private SyncBindingSource formEditorWatermarkBindingSource;
        private UserControls.OldStyle.WImageFlowLayoutPanelStartAreaPage panelListWatermark;

        #endregion

        /// <summary>
        /// The precondition is that both editTask and editTask.Task are non-null; the original
        /// object is kept as is, while the inner task and the watermarks are copied.
        /// </summary>
        public FormEditor(ConversionTask editTask)
        {
            // The null-conditional folds two cases into one check: editTask == null gives null,
            // and so does editTask.Task == null. Either way the exception names editTask, so a
            // caller cannot tell from the parameter name which of the two was missing.
            if (editTask?.Task == null) { throw new ArgumentNullException(nameof(editTask)); }

            this.ConversionTask = editTask;
            // The form works on this DeepClone result instead of on editTask.Task, so the two are
            // separate objects from here on.
            this.EditTask = editTask.Task.DeepClone();
            // OfType keeps only elements that are Watermark instances and skips nulls and other
            // types. For example, a source holding two watermarks, one null and one other object
            // gives a two-element array. An empty source gives an empty array. A null
            // WatermarksSource makes OfType throw ArgumentNullException. The array is deep-cloned
            // after ToArray.
            this._originWatermarks = editTask.WatermarksSource.OfType<Watermark>().ToArray().DeepClone();
            // SetImageAttributes runs on each cloned watermark, not on the ones still held by
            // editTask.WatermarksSource.
            this._originWatermarks.ForEach(watermark => watermark.SetImageAttributes());
            // The three flags are read before InitializeComponent, so they already hold the task's
            // values when the controls are created and bound.
            this._isCrop = editTask.IsCrop;
            this._isCropOriginal = editTask.IsCropOriginal;
            this._isTrimKeep = editTask.IsTrimKeep;

            // This must come before BindingControlData, because the control fields are still null
            // until it has run.
            InitializeComponent();
            // This runs last, when EditTask, the watermark snapshot and the flags are all
            // assigned.
            BindingControlData();
        }

        #region Properties

        /// <summary>
        /// Get-only and assigned only in the constructor, so it always points to the clone made
        /// there, and outside code cannot reach it.
        /// </summary>
        private ConvertTask EditTask { get; }

        /// <summary>
        /// The same reference that was passed to the constructor, not a copy, so callers holding
        /// this form see the very object they supplied.
        /// </summary>
        public ConversionTask ConversionTask { get; }

        #endregion
    }
}
