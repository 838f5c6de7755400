/*
 * Hosts the conversion list, the profile and output-folder pickers and a preview player in one
 * control. Dropped or chosen paths go through AddFiles into a reactive pipeline that keeps only
 * existing files and skips empty batches. Each surviving batch is then handed to AddFilesImpl on a
 * scheduler built over this control. The constructor builds that pipeline before
 * InitializeComponent, then sizes, images, texts and the profile popup, then wires row-click
 * events and an application-wide mouse hook for drags. OnLoad connects the player controls to
 * PlayerService, and Dispose stops the pipeline and releases the hook.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reactive.Linq;
using System.Reactive.Subjects;
using System.Threading;
using System.Windows.Forms;
using Zenvitor.Utils.VideoConverter.Component;
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;
using Gma.System.MouseKeyHook;
using Images = Zenvitor.Utils.VideoConverter.Resources.Images.Images;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert
{
    public partial class UserControlConvert : UserControl
    {
        public static Func<bool> WarnTrialT;
        public static Func<bool> WarnTrialWithCommT;
        public static bool IsProduct;

        /// <summary>
        /// Custom data-format name, distinct from standard formats such as file drops, so a payload
        /// tagged with it cannot be mistaken for other dragged data.
        /// </summary>
        private const string DragDropIndexFormat = "Zenvitor.Utils.VideoConverter.UserControlConvert.UserControlConvert.conversionTaskBindingSource.Index";

        /// <summary>
        /// Its token is passed to Subscribe below, so cancelling it in Dispose ends the add-file
        /// subscription.
        /// </summary>
        private readonly CancellationTokenSource _cancelSubscribe;

        private Tuple<int, int> _lastInfoToolTipLocation = Tuple.Create<int, int>(-1, 0);

        /// <summary>
        /// Lets AddFiles return at once while filtering and list updates happen later in the
        /// pipeline set up by the constructor.
        /// </summary>
        private readonly ISubject<string[]> _addFileSubject;
        /// <summary>
        /// Application-wide hook, not limited to this control, so a drag anywhere in the
        /// application raises the handlers attached in the constructor.
        /// </summary>
        private readonly IKeyboardMouseEvents _mouseKeyHooker;


        private IContainer components;
        private TableLayoutPanelEx tablePanel;
        private FlowLayoutPanelEx pnlTop;
        private ImageButton btnAddFile;
        private ImageButton btnEdit;
        private TableLayoutPanelEx pnlControlPanelProfile;
        private TableLayoutPanelEx pnlOutputPath;
        private TextBoxEx textOutput;
        private ImageButton btnChooseDir;
        private LabelEx lblOutput;
        private LabelEx lblProfile;
        private TableLayoutPanelEx tableLayoutPanelEx6;
        private ImageButton btnOpenOutput;
        private ImageButton btnSettings;
        private ImageCheckBox chkConvert;
        private TableLayoutPanelEx pnlControlPanelRight;
        private ImageButton btnOpenSnapshot;
        private ImageButton btnSnapshot;
        private ImageButton btnShowFullscreen;
        private TableLayoutPanelEx pnlPlayer;
        private PictureBoxExFFMpeg picPlayer;
        private TableLayoutPanelEx pnlPlayerControler;
        private ImageVolumeButton drpbtnPlayerVolume;
        private ImageCheckBox chkPlayerStart;
        private ImageButton btnPlayerStop;
        private LabelEx lblPlayerProgress;
        private Controls.Custom.TrackBar trackPlayerProgress;
        private TableLayoutPanelEx pnlControlPanelLeft;
        private ImageButton btnRemove;
        private ImageButton btnClear;
        private ImageCheckBox chkMerge;
        private TableLayoutPanelEx tablePanelListArea;
        private TableLayoutPanelEx tablePanelListAreaCover;
        private ImageButton btnAddFileMiddle;
        private TableLayoutPanelEx tableLayoutPanelEx1;
        private LabelEx lblAddFileMiddle;
        private SyncBindingSource conversionTaskBindingSource;
        private TableLayoutPanelEx tableLayoutPanelEx8;
        private LabelEx labelEx2;
        private LabelEx labelEx1;
        private ImageCheckBox imageCheckBox1;
        private ImageDropDownButton drpbtnProfile;
        private PanelEx pnlHostConversions;
        private DataGridViewEx dgvConversions;
        private SyncBindingSource conversionParametersBindingSource;
        private ToolTip toolTip;
        private ContextMenuStrip menuConvertList;
        private ToolStripMenuItemEx tsmiConvertPlay;
        private ToolStripMenuItemEx tsmiConvertEdit;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripMenuItemEx tsmiConvertAdd;
        private ToolStripMenuItemEx tsmiConvertRemove;
        private ToolStripMenuItemEx tsmiConvertClear;
        private ToolStripSeparator toolStripSeparator2;
        private ToolStripMenuItemEx tsmiConvertOpen;
        private ToolStripMenuItemEx tsmiConvertInfo;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn1;

        /// <summary>
        /// All three drag indices start at -1, which lies outside every valid row index, since rows
        /// count from 0.
        /// </summary>
        private int _indexToDrag = -1;

        private int _indexDragged = -1;

        private int _indexHovering = -1;

        public UserControlConvert()
        {
            _cancelSubscribe = new CancellationTokenSource();
            _lastInfoToolTipLocation = Tuple.Create<int, int>(-1, 0);
            _indexToDrag = -1;
            _indexDragged = -1;
            _indexHovering = -1;
            _addFileSubject = new Subject<string[]>();
            // Example: a batch {"a.mp4", "gone.avi"} where only a.mp4 exists becomes {"a.mp4"}; if
            // neither exists the empty array fails the next filter and AddFilesImpl is not called
            // at all.
            _addFileSubject.Select(delegate(string[] files)
            {
                return files.Where(File.Exists).ToArray();
            }).Where(delegate(string[] files)
            {
                return files.IsNullOrEmpty() == false;
            })
                .ObserveOn(new ControlSchedulerEx(this))
                .Subscribe(AddFilesImpl, _cancelSubscribe.Token);
            // Must precede every step below, because they all touch designer-created fields that
            // are null until this call.
            InitializeComponent();
            BindingControlData();
            LoadImages();
            // Texts are re-read on each later language switch; the direct call below covers the
            // first load, which no event announces.
            Languages.CurrentLanguageChanged += delegate
            {
                LoadText();
            };
            LoadText();
            LoadDropDowns();
            // Each row handler casts the sender with "as", so a sender that is not a
            // ConversionTask reaches the task method as null.
            MouseClickOnPlay += delegate (object sender, EventArgs _)
            {
                PlayTask(sender as ConversionTask, 1, true);
            };
            MouseClickOnEdit += delegate (object sender, EventArgs _)
            {
                EditTask(sender as ConversionTask);
            };
            MouseClickOnSize += delegate (object sender, EventArgs _)
            {
                SetTaskSize(sender as ConversionTask);
            };
            MouseClickOnAudio += delegate (object sender, DataEventArgs<Rectangle> args)
            {
                SetTaskAudio(sender as ConversionTask, args.Data);
            };
            MouseClickOnSubtitle += delegate (object sender, DataEventArgs<Rectangle> args)
            {
                SetTaskSubtitle(sender as ConversionTask, args.Data);
            };
            // Drag start and finish are taken from the global hook rather than from control
            // events, so a drag that ends outside this control still reports its finish.
            _mouseKeyHooker = Hook.AppEvents();
            _mouseKeyHooker.MouseDragStarted += MouseKeyHookerOnMouseDragStarted;
            _mouseKeyHooker.MouseDragFinished += MouseKeyHookerOnMouseDragFinished;
        }

        /// <summary>
        /// DesignMode alone is false inside constructors and in nested controls, so the designer
        /// host service and LicenseManager.UsageMode are also checked.
        /// </summary>
        protected bool InDesigner => DesignMode || GetService(typeof(IDesignerHost)) != null || LicenseManager.UsageMode == LicenseUsageMode.Designtime;

        internal event EventHandler<DataEventArgs<Rectangle>> MouseClickOnAudio;

        internal event EventHandler<DataEventArgs<Rectangle>> MouseClickOnSubtitle;

        internal event EventHandler MouseClickOnSize;

        internal event EventHandler MouseClickOnEdit;

        internal event EventHandler MouseClickOnPlay;

        public event EventHandler<DataChangedEventArgs<int>> JobsCountChanged;

        /// <summary>
        /// Returns right after pushing the batch; missing paths are removed later and a batch with
        /// no existing file is ignored.
        /// </summary>
        public void AddFiles(string[] files)
        {
            _addFileSubject.OnNext(files);
        }

        /// <summary>
        /// Cancels the subscription before completing the subject, so completion is not delivered
        /// to AddFilesImpl; the hook is disposed to release the global mouse hook it installed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                _cancelSubscribe.Cancel();
                _addFileSubject.OnCompleted();
                if (components != null)
                {
                    components.Dispose();
                }

                if (_mouseKeyHooker != null)
                {
                    _mouseKeyHooker.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Player wiring happens here, not in the constructor, because DesignMode depends on the
        /// Site, which is only assigned after construction; in the designer the player controls
        /// stay unwired.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            if (!InDesigner)
            {
                PlayerService.Initialize(new PlayerService.PlayerComponents(picPlayer)
                {
                    ChkStart = chkPlayerStart,
                    BtnStop = btnPlayerStop,
                    TrackProgress = trackPlayerProgress,
                    LblProgress = lblPlayerProgress,
                    DrpbtnVolume = drpbtnPlayerVolume
                });
            }
        }

        /// <summary>
        /// Refresh invalidates this control and its children and repaints them at once, so the
        /// control is redrawn each time it becomes visible.
        /// </summary>
        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (Visible)
            {
                Refresh();
            }
        }
        private void LoadImages()
        {
            tablePanelListAreaCover.BackgroundImage = Images.ConvertButtonImageBg;
            btnAddFileMiddle.NormalImage = Images.ConvertButtonAddNormal;
            btnAddFileMiddle.HoverImage = Images.ConvertButtonAddHover;
            btnAddFile.NormalImage = Images.ConvertButtonAddNormal;
            btnAddFile.HoverImage = Images.ConvertButtonAddHover;
            btnEdit.NormalImage = Images.ConvertButtonEditNormal;
            btnEdit.HoverImage = Images.ConvertButtonEditHover;
            chkConvert.NormalImage = Images.ConvertButtonConvertDown;
            chkConvert.NormalImageChecked = Images.ConvertButtonConvertStop;
            btnClear.NormalImage = Images.ConvertMemuClearNormal;
            btnClear.HoverImage = Images.ConvertMemuClearHover;
            btnClear.DownImage = Images.ConvertMemuClearDown;
            btnRemove.NormalImage = Images.ConvertButtonRemoveSelectedNormal;
            btnRemove.HoverImage = Images.ConvertButtonRemoveSelectedHover;
            btnRemove.DownImage = Images.ConvertButtonRemoveSelectedDown;
            chkMerge.NormalImage = Images.ConvertButtonCheckNormal;
            chkMerge.HoverImage = Images.ConvertButtonCheckHover;
            chkMerge.NormalImageChecked = Images.ConvertButtonCheckDown;
            // Generated at run time instead of taken from resources; both the 14 by 14 size and
            // the value 2 go through the DPI helpers so the image matches the scaled resource
            // images.
            chkMerge.DisableImage = Color.White.CreateImage(14.GetScaledSize(14), Color.Gray, 2.GetScaledValue(DpiEx.ScaleXY.X));
            btnShowFullscreen.NormalImage = Images.ConvertButtonFullscreenNormal;
            btnShowFullscreen.HoverImage = Images.ConvertButtonFullscreenHover;
            btnShowFullscreen.DownImage = Images.ConvertButtonFullscreenDown;
            btnSnapshot.NormalImage = Images.ConvertButtonScreenshotNormal;
            btnSnapshot.HoverImage = Images.ConvertButtonScreenshotHover;
            btnSnapshot.DownImage = Images.ConvertButtonScreenshotDown;
            btnOpenSnapshot.NormalImage = Images.ConvertButtonOpenFoldNormal;
            btnOpenSnapshot.HoverImage = Images.ConvertButtonOpenFoldHover;
            btnOpenSnapshot.DownImage = Images.ConvertButtonOpenFoldDown;
            btnChooseDir.NormalImage = Images.ConvertButtonOutputNormal;
            btnChooseDir.HoverImage = Images.ConvertButtonOutputHover;
            btnChooseDir.DownImage = Images.ConvertButtonOutputDown;
            picPlayer.BackgroundImage = Images.ConvertButtonPlayerDefault;
            // Taken from a different resource class than the Images alias, hence the fully
            // qualified name.
            trackPlayerProgress.ThumbImage = global::Zenvitor.VideoConverter.Resources.Images.control_video_bar.GetScaledImage(true);
            chkPlayerStart.NormalImage = Images.ConvertButtonPlayerPlayNormal;
            chkPlayerStart.HoverImage = Images.ConvertButtonPlayerPlayHover;
            chkPlayerStart.DownImage = Images.ConvertButtonPlayerPlayDown;
            chkPlayerStart.NormalImageChecked = Images.ConvertButtonPlayerPauseNormal;
            chkPlayerStart.HoverImageChecked = Images.ConvertButtonPlayerPauseHover;
            chkPlayerStart.DownImageChecked = Images.ConvertButtonPlayerPauseDown;
            btnPlayerStop.NormalImage = Images.ConvertButtonPlayerStopNormal;
            btnPlayerStop.HoverImage = Images.ConvertButtonPlayerStopHover;
            btnPlayerStop.DownImage = Images.ConvertButtonPlayerStopDown;
            drpbtnPlayerVolume.NormalImage = Images.ConvertButtonPlayerSoundNormal;
            drpbtnPlayerVolume.HoverImage = Images.ConvertButtonPlayerSoundHover;
            drpbtnPlayerVolume.DownImage = Images.ConvertButtonPlayerSoundDown;
            drpbtnPlayerVolume.NormalImageMuted = Images.ConvertButtonPlayerSoundNoNormal;
            drpbtnPlayerVolume.HoverImageMuted = Images.ConvertButtonPlayerSoundNoHover;
            drpbtnPlayerVolume.DownImageMuted = Images.ConvertButtonPlayerSoundNoDown;
            drpbtnProfile.NormalImage = Images.ConvertButtonVideoFormatNormal;
            drpbtnProfile.HoverImage = Images.ConvertButtonVideoFormatHover;
            drpbtnProfile.DownImage = Images.ConvertButtonVideoFormatDown;
            drpbtnProfile.NormalDropDownButtonImage = Images.ConvertButtonFileFormatArrowNormal;
            drpbtnProfile.HoverDropDownButtonImage = Images.ConvertButtonFileFormatArrowHover;
            drpbtnProfile.DownDropDownButtonImage = Images.ConvertButtonFileFormatArrowDown;
            // Menu images are scaled here to suit the ImageScalingSize that BindingControlData
            // gives the context menu.
            tsmiConvertAdd.NormalImage = Images.ConvertMemuAddNormal.GetScaledImage(false);
            tsmiConvertAdd.HoverImage = Images.ConvertMemuAddHover.GetScaledImage(false);
            tsmiConvertEdit.NormalImage = Images.ConvertMemuRenameNormal.GetScaledImage(false);
            tsmiConvertEdit.HoverImage = Images.ConvertMemuRenameHover.GetScaledImage(false);
            tsmiConvertPlay.NormalImage = Images.ConvertMemuPlayNormal.GetScaledImage(false);
            tsmiConvertPlay.HoverImage = Images.ConvertMemuPlayHover.GetScaledImage(false);
            tsmiConvertRemove.NormalImage = Images.ConvertMemuRemoveNormal.GetScaledImage(false);
            tsmiConvertRemove.HoverImage = Images.ConvertMemuRemoveHover.GetScaledImage(false);
            tsmiConvertClear.NormalImage = Images.ConvertMemuClearNormal.GetScaledImage(false);
            tsmiConvertClear.HoverImage = Images.ConvertMemuClearHover.GetScaledImage(false);
            tsmiConvertOpen.NormalImage = Images.ConvertButtonOpenFoldNormal.GetScaledImage(false);
            tsmiConvertOpen.HoverImage = Images.ConvertButtonOpenFoldHover.GetScaledImage(false);
            tsmiConvertInfo.NormalImage = Images.ConvertMemuSourceInfoNormal.GetScaledImage(false);
            tsmiConvertInfo.HoverImage = Images.ConvertMemuSourceInfoHover.GetScaledImage(false);
        }

        private void LoadText()
        {
            // No grid text is assigned in this method, so repainting is the only update the grid
            // receives on a language change.
            dgvConversions.Refresh();
            btnAddFile.Text = Languages.Get("add_files", false);
            btnEdit.Text = Languages.Get("edit", false);
            lblAddFileMiddle.Text = Languages.Get("drag_files", false);
            btnAddFileMiddle.Text = Languages.Get("add_files", false);
            chkPlayerStart.TooltipText = Languages.Get("play", false);
            chkPlayerStart.TooltipTextChecked = Languages.Get("pause", false);
            btnPlayerStop.TooltipText = Languages.Get("stop", false);
            btnClear.Text = Languages.Get("clear_task", false);
            btnRemove.Text = Languages.Get("remove_selected", false);
            chkMerge.Text = Languages.Get("merger_files", false);
            btnShowFullscreen.TooltipText = Languages.Get("main_tip_play_max", false);
            btnSnapshot.TooltipText = Languages.Get("main_tip_snapshot", false);
            btnOpenSnapshot.TooltipText = Languages.Get("main_tip_open_snapshot_dir", false);
            lblProfile.Text = Languages.Get("convert_profile", false) + ":";
            lblOutput.Text = Languages.Get("output_folder", false) + ":";
            btnChooseDir.TooltipText = Languages.Get("select_output_folder", false);
            btnSettings.Text = Languages.Get("settings", false);
            btnOpenOutput.Text = Languages.Get("open", false);
            chkConvert.Text = Languages.Get("convert", false);
            chkConvert.TextChecked = Languages.Get("stop", false);
            // Re-read from app settings on every call, so a language switch replaces any text
            // typed into the box with the saved output folder.
            textOutput.Text = CallbackService.AppSettingsGet<string>("ConvertOutputDir");
            tsmiConvertAdd.Text = Languages.Get("add_files", false) + "...";
            tsmiConvertEdit.Text = Languages.Get("edit", false);
            tsmiConvertPlay.Text = Languages.Get("preview", false);
            tsmiConvertRemove.Text = Languages.Get("remove_selected", false);
            tsmiConvertClear.Text = Languages.Get("clear_task", false);
            tsmiConvertOpen.Text = Languages.Get("menu_open_select", false) + "...";
            tsmiConvertInfo.Text = Languages.Get("menu_infomation", false) + "...";
        }

        /// <summary>
        /// Hosts the profile selector in a popup attached to the profile drop-down button;
        /// DropDownOnOpening resizes and moves it each time it opens.
        /// </summary>
        private void LoadDropDowns()
        {
            var userControlProfileSelector = new Zenvitor.Utils.VideoConverter.UserControlConvert.UserControls.UserControlProfileSelector();
            userControlProfileSelector.Dock = DockStyle.Fill;
            userControlProfileSelector.Padding = new Padding(1);
            var popup = new Popup(userControlProfileSelector)
            {
                DropShadowEnabled = false,
                ShowingAnimation = PopupAnimations.BottomToTop | PopupAnimations.Slide,
                HidingAnimation = PopupAnimations.TopToBottom | PopupAnimations.Slide
            };
            popup.Host.BackColor = ColorTranslator.FromHtml("#1ca3e9");
            popup.Opening += DropDownOnOpening;
            drpbtnProfile.DropDownMenu = popup;
        }

        private void DropDownOnOpening(object sender, CancelEventArgs e)
        {
            var popup = sender as Popup;
            if (popup != null)
            {
                Point location = PointToScreen(Point.Empty);
                Point location2 = drpbtnProfile.PointToScreen(Point.Empty);
                int height = popup.Content.Height;
                // Height becomes the screen distance from this control's top to the button's top,
                // clamped between 525 (DPI-scaled) and int.MaxValue; e.g. control top 100 and
                // button top 760 give 660, while a distance of 400 is raised to 525 at 100%
                // scaling. The checked subtraction throws OverflowException rather than wrapping.
                popup.Content.Height = (checked(location2.Y - location.Y)).Clamp((525).GetScaledValue(DpiEx.ScaleXY.Y), int.MaxValue);
                // Positive when the popup shrank and negative when it grew; e.g. an old height of
                // 600 and a new height of 660 give -60.
                int value = checked(height - popup.Content.Height);
                Point location3 = popup.Location;
                // Shifting by the height change keeps the popup's bottom edge where it was, so
                // growth extends upward: -60 moves it up 60 pixels.
                location3.Offset(0, value);
                // Location and DisplayLocation both get the shifted point.
                popup.DisplayLocation = (popup.Location = location3);
            }
        }


        /// <summary>
        /// Applies DPI scaling to sizes that the designer sets in fixed pixels, and binds the
        /// parameter controls to the shared ConversionParameters singleton, so edits made here
        /// change the same object every other Singleton user reads.
        /// </summary>
        private void BindingControlData()
        {
            this.trackPlayerProgress.SliderSize = 10.GetScaledSize(10);
            this.trackPlayerProgress.SliderWidthHigh = 3.GetScaledValue(DpiEx.ScaleXY.X);
            this.trackPlayerProgress.SliderWidthLow = 3.GetScaledValue(DpiEx.ScaleXY.X);
            // The 142-pixel row height is scaled on the vertical DPI axis, while the slider widths
            // above use the horizontal one.
            this.dgvConversions.RowTemplate.Height = 142.GetScaledValue(DpiEx.ScaleXY.Y);
            this.menuConvertList.ImageScalingSize = 26.GetScaledSize(26);
            this.conversionParametersBindingSource.DataSource = Singleton<ConversionParameters>.Instance;
            // Added once per control instance here.
            CallbackService.AppSettingsChanged += this.AppSettingsServiceOnAppSettingsChanged;
        }
    }
}
