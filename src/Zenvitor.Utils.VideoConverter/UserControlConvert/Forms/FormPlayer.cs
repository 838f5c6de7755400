/*
 * Shows one conversion task's video or audio in a borderless player window, with playback driven
 * by a shared PlayerService that addresses this window's controls through picPlayer. The
 * constructor builds the controls, rescales the progress slider for DPI, and keeps the maximize
 * and fullscreen toggles in step with the window state. OnLoad sets the minimum size, sizes the
 * window either to a default or by clicking one of the size radio buttons, then registers the
 * control set with PlayerService and hands it the task. OnShown maximizes or starts playback as
 * configured, and OnFormClosed sets play state to null before closing. Assigning PlayTask after
 * load retitles the window and swaps the task in PlayerService.
 */
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Media.FFMpeg;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack;
using Zenvitor.Utils.VideoConverter.Utilities;
using Zenvitor.VideoConverter.Resources;
using System;
using System.IO;
using System.Windows.Forms;
using System.Linq.Expressions;
using Point = System.Drawing.Point;
using Image = System.Drawing.Image;
using Size = System.Drawing.Size;
using SizeF = System.Drawing.SizeF;
using Rectangle = System.Drawing.Rectangle;
using RectangleF = System.Drawing.RectangleF;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar;
using Zenvitor.Utils.VideoConverter.Model;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    /// <summary>
    /// 视频播放窗口类
    /// </summary>
    public class FormPlayer : FormBase
    {
        /// <summary>
        /// Backing field for PlayTask; null means nothing to play, and LoadText, LoadImages,
        /// OnLoad, OnShown and the size handler all check for it.
        /// </summary>
        private ConversionTask _playTask = null;

        public FormPlayer()
        {
            InitializeComponent();
            // Runs after InitializeComponent so these DPI-scaled values replace the designer's
            // fixed 20x20 slider size and 1F widths; moving it earlier would let the designer
            // values win.
            trackPlayerProgress.SliderSize = DpiEx.GetScaledSize(10, 10);
            trackPlayerProgress.SliderWidthHigh = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);
            trackPlayerProgress.SliderWidthLow = DpiEx.GetScaledValue(3, DpiEx.ScaleXY.X);

            // Subscribes only after InitializeComponent, because the handler touches chkMax and
            // chkFullscreen.
            BindingControlData();
        }

        /// <summary>
        /// Can be set before the form is shown; the value is then only stored, and OnLoad, LoadText
        /// and LoadImages pick it up.
        /// </summary>
        public ConversionTask PlayTask
        {
            get { return _playTask; }
            set
            {
                // The body runs only when SetProperty returns true and OnLoaded is true, so a task
                // assigned before load does not reach PlayerService here.
                if (this.SetProperty(ref _playTask, value, () => PlayTask) && OnLoaded)
                {
                    // Builds the same title as LoadText, for example caption plus " - a.mp4" for
                    // an in_file ending in a.mp4; lblCaption is bound to Text, so the title bar
                    // label follows.
                    this.Text = Languages.Get("player_caption") + (PlayTask == null || PlayTask.Task == null ? string.Empty : " - " + Path.GetFileName(PlayTask.Task.in_file));
                    // Passes OnLoaded as the third argument, where OnLoad passes false for the
                    // first task.
                    PlayerService.SetTask(picPlayer, PlayTask == null ? null : PlayTask, OnLoaded);
                    // Audio tasks show a music picture over the player area; for video or no task
                    // the image is cleared and only the background image remains.
                    picPlayer.Image = PlayTask != null && PlayTask.IsAudio ? Zenvitor.VideoConverter.Resources.Images.music_pic.GetScaledImage(true) : null;
                }
            }
        }

        #region Properties

        /// <summary>
        /// 加载后播放
        /// </summary>
        public bool InitialPlay { get; set; }

        /// <summary>
        /// 窗口大小模式 0: 1/2 视频画面大小，1: 1 倍视频画面大小，2: 2 倍视频画面大小，负数: 窗口最大化
        /// </summary>
        public int InitialSizeMode { get; set; }

        /// <summary>
        /// 播放完毕后关闭窗口
        /// </summary>
        public bool CloseOnStop { get; set; }

        /// <summary>
        /// 力度关闭窗口
        /// </summary>
        public bool CloseOnForceStop { get; set; }
        #endregion

        #region Methods

        protected override void LoadImages()
        {
            // The window icon comes from the entry assembly's icon at a 16x16 request scaled for
            // DPI, converted to a bitmap for the picture box.
            picIcon.Image = new System.Drawing.Icon(IconHelper.EntryAssemblyIcon, 16.GetScaledSize(16)).ToBitmap();
            btnMin.NormalImage = Resources.Images.Images.FormButtonMinimizeNormal;
            btnMin.HoverImage = Resources.Images.Images.FormButtonMinimizeHover;
            btnMin.DownImage = Resources.Images.Images.FormButtonMinimizeDown;
            chkMax.NormalImage = Resources.Images.Images.FormButtonMaximizeNormal;
            chkMax.HoverImage = Resources.Images.Images.FormButtonMaximizeHover;
            chkMax.DownImage = Resources.Images.Images.FormButtonMaximizeDown;
            chkMax.NormalImageChecked = Resources.Images.Images.FormButtonRestoreNormal;
            chkMax.HoverImageChecked = Resources.Images.Images.FormButtonRestoreHover;
            chkMax.DownImageChecked = Resources.Images.Images.FormButtonRestoreDown;
            btnClose.NormalImage = Resources.Images.Images.FormButtonCloseNormal;
            btnClose.HoverImage = Resources.Images.Images.FormButtonCloseHover;
            btnClose.DownImage = Resources.Images.Images.FormButtonCloseDown;
            
            // Default backdrop for the player area; the foreground image on the next line follows
            // the same audio rule as the PlayTask setter.
            picPlayer.BackgroundImage = Resources.Images.Images.ConvertButtonPlayerDefault;
            picPlayer.Image = PlayTask != null && PlayTask.IsAudio ? Zenvitor.VideoConverter.Resources.Images.music_pic.GetScaledImage(true) : null;

            trackPlayerProgress.ThumbImage = Zenvitor.VideoConverter.Resources.Images.control_video_bar.GetScaledImage(true);
            btnPrevVideo.NormalImage = Zenvitor.VideoConverter.Resources.Images.edit_play_pre_file.GetScaledImage(true);
            btnPrevVideo.HoverImage = Zenvitor.VideoConverter.Resources.Images.edit_play_pre_file_hover.GetScaledImage(true);
            btnPrevVideo.DownImage = Zenvitor.VideoConverter.Resources.Images.edit_play_pre_file_down.GetScaledImage(true);
            btnPrev.NormalImage = Zenvitor.VideoConverter.Resources.Images.edit_play_pre_video.GetScaledImage(true);
            btnPrev.HoverImage = Zenvitor.VideoConverter.Resources.Images.edit_play_pre_video_hover.GetScaledImage(true);
            btnPrev.DownImage = Zenvitor.VideoConverter.Resources.Images.edit_play_pre_video_down.GetScaledImage(true);
            btnNext.NormalImage = Zenvitor.VideoConverter.Resources.Images.edit_play_next_video.GetScaledImage(true);
            btnNext.HoverImage = Zenvitor.VideoConverter.Resources.Images.edit_play_next_video_hover.GetScaledImage(true);
            btnNext.DownImage = Zenvitor.VideoConverter.Resources.Images.edit_play_next_video_down.GetScaledImage(true);
            btnNextVideo.NormalImage = Zenvitor.VideoConverter.Resources.Images.edit_play_next_file.GetScaledImage(true);
            btnNextVideo.HoverImage = Zenvitor.VideoConverter.Resources.Images.edit_play_next_file_hover.GetScaledImage(true);
            btnNextVideo.DownImage = Zenvitor.VideoConverter.Resources.Images.edit_play_next_file_down.GetScaledImage(true);

            chkPlayerStart.NormalImage = Zenvitor.VideoConverter.Resources.Images.play_normal.GetScaledImage(true);
            chkPlayerStart.HoverImage = Zenvitor.VideoConverter.Resources.Images.play_hover.GetScaledImage(true);
            chkPlayerStart.DownImage = Zenvitor.VideoConverter.Resources.Images.play_down.GetScaledImage(true);
            chkPlayerStart.NormalImageChecked = Zenvitor.VideoConverter.Resources.Images.edit_play_stop_down.GetScaledImage(true);
            chkPlayerStart.HoverImageChecked = Zenvitor.VideoConverter.Resources.Images.edit_play_stop_hover.GetScaledImage(true);
            chkPlayerStart.DownImageChecked = Zenvitor.VideoConverter.Resources.Images.edit_play_stop_down.GetScaledImage(true);

            drpbtnPlayerVolume.NormalImage = Zenvitor.VideoConverter.Resources.Images.volume_normal.GetScaledImage(true);
            drpbtnPlayerVolume.HoverImage = Zenvitor.VideoConverter.Resources.Images.volume_hover.GetScaledImage(true);
            drpbtnPlayerVolume.DownImage = Zenvitor.VideoConverter.Resources.Images.volume_down.GetScaledImage(true);
            drpbtnPlayerVolume.NormalImageMuted = Zenvitor.VideoConverter.Resources.Images.volume_no_normal.GetScaledImage(true);
            drpbtnPlayerVolume.HoverImageMuted = Zenvitor.VideoConverter.Resources.Images.volume_no_hover.GetScaledImage(true);
            drpbtnPlayerVolume.DownImageMuted = Zenvitor.VideoConverter.Resources.Images.volume_no_down.GetScaledImage(true);

            chkLoop.NormalImage = Zenvitor.VideoConverter.Resources.Images.player_noloop_normal.GetScaledImage(true);
            chkLoop.HoverImage = Zenvitor.VideoConverter.Resources.Images.player_noloop_hover.GetScaledImage(true);
            chkLoop.DownImage = Zenvitor.VideoConverter.Resources.Images.player_noloop_down.GetScaledImage(true);
            chkLoop.NormalImageChecked = Zenvitor.VideoConverter.Resources.Images.player_loop_normal.GetScaledImage(true);
            chkLoop.HoverImageChecked = Zenvitor.VideoConverter.Resources.Images.player_loop_hover.GetScaledImage(true);
            chkLoop.DownImageChecked = Zenvitor.VideoConverter.Resources.Images.player_loop_down.GetScaledImage(true);

            rdbtnSizeHalf.NormalImage = Zenvitor.VideoConverter.Resources.Images.player_size_half_normal.GetScaledImage(true);
            rdbtnSizeHalf.HoverImage = Zenvitor.VideoConverter.Resources.Images.player_size_half_hover.GetScaledImage(true);
            rdbtnSizeHalf.DownImage = Zenvitor.VideoConverter.Resources.Images.player_size_half_down.GetScaledImage(true);
            // The checked state of each size button reuses its pressed image, so the selected size
            // stays drawn as pressed.
            rdbtnSizeHalf.NormalImageChecked = Zenvitor.VideoConverter.Resources.Images.player_size_half_down.GetScaledImage(true);
            rdbtnSizeOnce.NormalImage = Zenvitor.VideoConverter.Resources.Images.player_size_once_normal.GetScaledImage(true);
            rdbtnSizeOnce.HoverImage = Zenvitor.VideoConverter.Resources.Images.player_size_once_hover.GetScaledImage(true);
            rdbtnSizeOnce.DownImage = Zenvitor.VideoConverter.Resources.Images.player_size_once_down.GetScaledImage(true);
            rdbtnSizeOnce.NormalImageChecked = Zenvitor.VideoConverter.Resources.Images.player_size_once_down.GetScaledImage(true);
            rdbtnSizeTwice.NormalImage = Zenvitor.VideoConverter.Resources.Images.player_size_twice_normal.GetScaledImage(true);
            rdbtnSizeTwice.HoverImage = Zenvitor.VideoConverter.Resources.Images.player_size_twice_hover.GetScaledImage(true);
            rdbtnSizeTwice.DownImage = Zenvitor.VideoConverter.Resources.Images.player_size_twice_down.GetScaledImage(true);
            rdbtnSizeTwice.NormalImageChecked = Zenvitor.VideoConverter.Resources.Images.player_size_twice_down.GetScaledImage(true);

            chkSubtitle.NormalImage = Zenvitor.VideoConverter.Resources.Images.player_subtitle_show_normal.GetScaledImage(true);
            chkSubtitle.HoverImage = Zenvitor.VideoConverter.Resources.Images.player_subtitle_show_hover.GetScaledImage(true);
            chkSubtitle.DownImage = Zenvitor.VideoConverter.Resources.Images.player_subtitle_show_down.GetScaledImage(true);
            // When checked, chkSubtitle_CheckedChanged strips subtitles from the task it passes
            // on, so the checked images are the hide variants.
            chkSubtitle.NormalImageChecked = Zenvitor.VideoConverter.Resources.Images.player_subtitle_hide_normal.GetScaledImage(true);
            chkSubtitle.HoverImageChecked = Zenvitor.VideoConverter.Resources.Images.player_subtitle_hide_hover.GetScaledImage(true);
            chkSubtitle.DownImageChecked = Zenvitor.VideoConverter.Resources.Images.player_subtitle_hide_down.GetScaledImage(true);

            chkFullscreen.NormalImage = Zenvitor.VideoConverter.Resources.Images.player_zoom_large_normal.GetScaledImage(true);
            chkFullscreen.HoverImage = Zenvitor.VideoConverter.Resources.Images.player_zoom_large_hover.GetScaledImage(true);
            chkFullscreen.DownImage = Zenvitor.VideoConverter.Resources.Images.player_zoom_large_down.GetScaledImage(true);
            chkFullscreen.NormalImageChecked = Zenvitor.VideoConverter.Resources.Images.player_zoom_mini_normal.GetScaledImage(true);
            chkFullscreen.HoverImageChecked = Zenvitor.VideoConverter.Resources.Images.player_zoom_mini_hover.GetScaledImage(true);
            chkFullscreen.DownImageChecked = Zenvitor.VideoConverter.Resources.Images.player_zoom_mini_down.GetScaledImage(true);
        }

        protected override void LoadText()
        {
            // Same title rule as the PlayTask setter, so switching language rebuilds the file name
            // suffix too.
            this.Text = Languages.Get("player_caption") + (PlayTask == null || PlayTask.Task == null ? string.Empty : " - " + Path.GetFileName(PlayTask.Task.in_file));
            btnMin.TooltipText = Languages.Get("main_tip_min");
            chkMax.TooltipText = Languages.Get("main_tip_max");
            chkMax.TooltipTextChecked = Languages.Get("main_tip_restore");
            btnClose.TooltipText = Languages.Get("main_tip_close");
            btnPrev.TooltipText = Languages.Get("fast_backward");
            chkPlayerStart.TooltipText = Languages.Get("play");
            chkPlayerStart.TooltipTextChecked = Languages.Get("pause");
            btnNext.TooltipText = Languages.Get("fast_forward");
            chkSubtitle.TooltipText = Languages.Get("subtitle_hide");
            chkSubtitle.TooltipTextChecked = Languages.Get("subtitle_show");
            // chkFullscreen is wired to chkMax_CheckedChanged, so it reuses the maximize and
            // restore tooltips.
            chkFullscreen.TooltipText = Languages.Get("main_tip_max");
            chkFullscreen.TooltipTextChecked = Languages.Get("main_tip_restore");
        }

        private void BindingControlData()
        {
            this.WindowStateChanged += (sender, args) =>
            {
                // Minimizing is ignored so both toggles keep their state and read correctly after
                // restore.
                if (args.NewData != FormWindowState.Minimized)
                {
                    // Both toggles mirror Maximized, so maximizing through either toggle or any
                    // other route checks both.
                    chkMax.SetChecked(args.NewData == FormWindowState.Maximized, false);
                    chkFullscreen.SetChecked(args.NewData == FormWindowState.Maximized, false);
                }
            };
        }

        #region Override:  OnLoad, OnShown，OnFormClosed
        protected override void OnLoad(EventArgs e)
        {
            // Set before the size switch because rdbtnSize_CheckedChanged clamps the new size
            // against MinimumSize.
            Size minimumSize = 640.GetScaledSize(446);
            this.MinimumSize = minimumSize;

            // Without a task there is no resolution to size from, so a fixed default size is used.
            if (PlayTask == null)
                this.Size = 960.GetScaledSize(626);
            else
                switch (InitialSizeMode)
                {
                    case 0:
                        // PerformClick checks the radio button, which raises CheckedChanged and
                        // runs rdbtnSize_CheckedChanged with that button's Tag; mode 0 matches Tag
                        // "0", 1 matches "1", 2 matches "2".
                        rdbtnSizeHalf.PerformClick();
                        break;

                    case 1:
                        rdbtnSizeOnce.PerformClick();
                        break;

                    case 2:
                        rdbtnSizeTwice.PerformClick();
                        break;

                    default:
                        // Negative modes and values above 2 get the default size; only negative
                        // ones are maximized later, in OnShown.
                        this.Size = 960.GetScaledSize(626);
                        break;
                }

            if (!NoMouseEvent)
            {
                SetMouseHandler(this, null, typeof(gTrackBar));
            }

            base.OnLoad(e);

            // Keeps the designer from registering controls with PlayerService.
            if (!InDesigner)
            {
                // Registers the playback controls under picPlayer; later SetTask, SetPlay and
                // SetParameters calls pass picPlayer to reach this set. The previous and next
                // video buttons are not registered and stay as the designer left them.
                PlayerService.Initialize(new PlayerService.PlayerComponents(picPlayer)
                {
                    ChkStart = chkPlayerStart,
                    BtnPrev = btnPrev,
                    BtnNext = btnNext,
                    TrackProgress = trackPlayerProgress,
                    LblProgress = lblPlayerProgress,
                    DrpbtnVolume = drpbtnPlayerVolume,
                    ChkLoop = chkLoop
                });

                // Hands over the first task here, with false as the third argument; PlayTask may
                // still be null.
                PlayerService.SetTask(picPlayer, PlayTask, false);
            }
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            // Maximizing after the window is shown raises WindowStateChanged, which checks both
            // maximize toggles.
            if (InitialSizeMode < 0)
            {
                this.WindowState = FormWindowState.Maximized;
            }

            // Playback starts only when both InitialPlay is set and a task exists.
            if (InitialPlay && PlayTask != null)
            {
                PlayerService.SetPlay(picPlayer, true);
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Play state for this player is set to null before the base class finishes closing,
            // while the controls still exist.
            PlayerService.SetPlay(picPlayer, null);
            base.OnFormClosed(e);
        }

        #endregion
        #endregion

        #region Event handlers

        #region TitleBar
        /// <summary>
        /// 显示窗口系统菜单栏
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void picIcon_Click(object sender, EventArgs e)
        {
            // Only a Control sender can supply the position used for the menu.
            Control control = sender as Control;
            if (control != null)
            {
                // Screen point for the menu, built from the icon's left and bottom edges.
                Point ptLowerLeft = control.PointToScreen(new Point(control.Left, control.Bottom));
                // MakeInt packs the X and Y coordinates into one int passed as the message's last
                // argument.
                NativeMethods.SendMessage(new System.Runtime.InteropServices.HandleRef(this, this.Handle), NativeMethods.WindowMessages.WM_GETSYSMENU, 0, ptLowerLeft.X.MakeInt(ptLowerLeft.Y));
            }
        }

        /// <summary>
        /// 最小化窗口
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnMin_Click(object sender, EventArgs e)
        {
            // Walks the Owner chain to its top; for a player owned by a dialog that a main form
            // owns, the main form is minimized, and Windows hides owned windows with their owner.
            Form mainForm = Owner;
            if (mainForm != null)
                while (mainForm.Owner != null)
                    mainForm = mainForm.Owner;
            
            // With no owner the player itself is minimized.
            if (mainForm != null)
                mainForm.WindowState = FormWindowState.Minimized;
            else
                this.WindowState = FormWindowState.Minimized;
        }

        /// <summary>
        /// 最大化/还原窗口
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void chkMax_CheckedChanged(object sender, EventArgs e)
        {
            // Shared by chkMax and chkFullscreen, so the cast needs an ImageCheckBox sender;
            // checked means Maximized, unchecked means Normal, so fullscreen here is a maximized
            // window.
            this.WindowState = ((Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox)sender).Checked ? FormWindowState.Maximized : FormWindowState.Normal;
        }

        /// <summary>
        /// 关闭窗口
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnClose_Click(object sender, EventArgs e)
        {
            // Close after setting Cancel, so a caller using ShowDialog sees Cancel; btnClose is
            // also the CancelButton, so Escape takes this path.
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }
        #endregion

        /// <summary>
        /// 字幕显示开关
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void chkSubtitle_CheckedChanged(object sender, EventArgs e)
        {
            // Works on a deep copy so removing subtitles never changes the task itself, and
            // unchecking sends an unmodified copy that brings subtitles back.
            ConvertTask task = PlayTask == null ? null : PlayTask.Task.DeepClone();
            if (task != null)
            {
                if (((Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox)sender).Checked)
                {
                    // Checked hides subtitles by clearing sub_info and setting subtitle_stream to
                    // -1.
                    task.sub_info = null;
                    task.subtitle_stream = -1;
                }
                PlayerService.SetParameters(picPlayer, task);
            }
        }

        /// <summary>
        /// 窗口大小处理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void rdbtnSize_CheckedChanged(object sender, EventArgs e)
        {
            // Unchecking the previously selected size button also raises CheckedChanged, so only
            // the newly checked button is acted on.
            Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton rdbtnSize = sender as Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton;
            if (PlayTask != null && PlayTask.Task != null && rdbtnSize != null && rdbtnSize.Checked)
            {
                int w = PlayTask.Task.out_reso_w;
                int h = PlayTask.Task.out_reso_h;
                // Falls back to the input resolution when either output dimension is zero or
                // negative.
                if (w <= 0 || h <= 0)
                {
                    w = PlayTask.Task.in_reso_w;
                    h = PlayTask.Task.in_reso_h;
                }

                // Scales the video size for DPI; Tag "0" halves it, "2" doubles it, and "1" keeps
                // it.
                Size clientSize = w.GetScaledSize(h);
                switch (Convert.ToString(rdbtnSize.Tag))
                {
                    case "0":
                        clientSize = Size.Round(new SizeF(clientSize.Width / 2f, clientSize.Height / 2f));
                        break;
                    case "2":
                        clientSize = Size.Round(new SizeF(clientSize.Width * 2f, clientSize.Height * 2f));
                        break;
                }
                // Width is clamped to the minimum, and height adds the title bar and control panel
                // before clamping. For example at unit scale, 1280x720 at half gives 640x360; with
                // bars totalling 86 pixels the window becomes 640x446, exactly the 640x446
                // minimum.
                clientSize = new Size(Math.Max(MinimumSize.Width, clientSize.Width), Math.Max(MinimumSize.Height, clientSize.Height + this.pnlTitleBar.Height + this.pnlControls.Height));

                // Restores first so a maximized window can be resized and Bounds are the normal
                // bounds; this also unchecks both maximize toggles through WindowStateChanged.
                WindowState = FormWindowState.Normal;
                RectangleF bound = Bounds;
                // Inflating by half the difference on each side keeps the center fixed; a 960-wide
                // window going to 640 shrinks by 160 on each side.
                bound.Inflate((clientSize.Width - bound.Width) / 2f, (clientSize.Height - bound.Height) / 2f);
                Rectangle rect = Rectangle.Round(bound);
                // The rectangle is cut down to the working area of this window's screen before
                // being moved back inside it.
                Rectangle wRect = Screen.GetWorkingArea(this);
                if (rect.Width > wRect.Width)
                    rect.Width = wRect.Width;
                if (rect.Height > wRect.Height)
                    rect.Height = wRect.Height;
                Point location = Point.Empty;
                // Since the size already fits, at most one check of each horizontal and vertical
                // pair applies, and the offset shifts the window back inside.
                if (wRect.Right < rect.Right)
                    location.X = wRect.Right - rect.Right;
                if (wRect.Bottom < rect.Bottom)
                    location.Y = wRect.Bottom - rect.Bottom;
                if (rect.Left < wRect.Left)
                    location.X = wRect.Left - rect.Left;
                if (rect.Top < wRect.Top)
                    location.Y = wRect.Top - rect.Top;
                rect.Offset(location);
                // Applies position and size in one call, with NativeMethods.TopHandleRef as the
                // insert-after handle and SWP_SHOWWINDOW.
                NativeMethods.SetWindowPos(new System.Runtime.InteropServices.HandleRef(this, this.Handle), NativeMethods.TopHandleRef, rect.Left, rect.Top, rect.Width, rect.Height, NativeMethods.SetWindowPosFlags.SWP_SHOWWINDOW);
            }
        }
        #endregion

        #region .Net Framework Generated Codes

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            // Disposing components also disposes formBindingSource, which was created inside that
            // container.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormPlayer));
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack colorPack3 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorPack();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient1 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient colorLinearGradient2 = new Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.gTrackBar.ColorLinearGradient();
            this.formBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.pnlBackground = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.pnlControls = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.btnNextVideo = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.btnNext = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.btnPrev = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.chkPlayerStart = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.lblPlayerProgress = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.trackPlayerProgress = new Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar();
            this.tableLayoutPanelEx2 = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.rdbtnSizeTwice = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.rdbtnSizeOnce = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.chkFullscreen = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.chkSubtitle = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.drpbtnPlayerVolume = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageVolumeButton();
            this.chkLoop = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            this.rdbtnSizeHalf = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton();
            this.btnPrevVideo = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton();
            this.picPlayer = new Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxExFFMpeg();
            this.pnlTitleBar = new Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx();
            this.lblCaption = new Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx();
            this.picIcon = new Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxEx();
            this.btnMin = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.btnClose = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton();
            this.chkMax = new Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).BeginInit();
            this.pnlBackground.SuspendLayout();
            this.pnlControls.SuspendLayout();
            this.tableLayoutPanelEx2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picPlayer)).BeginInit();
            this.pnlTitleBar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).BeginInit();
            this.SuspendLayout();
            // 
            // formBindingSource
            // 
            this.formBindingSource.AllowNew = false;
            this.formBindingSource.DataSource = this;
            this.formBindingSource.Position = 0;
            // 
            // pnlBackground
            // 
            this.pnlBackground.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlBackground.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlBackground.CellBorderPen = null;
            this.pnlBackground.ColumnCount = 1;
            this.pnlBackground.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.Controls.Add(this.pnlControls, 0, 2);
            this.pnlBackground.Controls.Add(this.picPlayer, 0, 1);
            this.pnlBackground.Controls.Add(this.pnlTitleBar, 0, 0);
            this.pnlBackground.CursorDefault = null;
            this.pnlBackground.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlBackground.ExStyleTransparent = false;
            this.pnlBackground.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlBackground.ForeColor = System.Drawing.Color.Transparent;
            this.pnlBackground.Location = new System.Drawing.Point(0, 0);
            this.pnlBackground.Margin = new System.Windows.Forms.Padding(0);
            this.pnlBackground.Name = "pnlBackground";
            this.pnlBackground.RowCount = 3;
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlBackground.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlBackground.Size = new System.Drawing.Size(2000, 1240);
            this.pnlBackground.TabIndex = 0;
            // 
            // pnlControls
            // 
            this.pnlControls.BackColor = System.Drawing.Color.FromArgb(34, 39, 46);
            this.pnlControls.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlControls.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlControls.CellBorderPen = null;
            this.pnlControls.ColumnCount = 7;
            this.pnlControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60F));
            this.pnlControls.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.pnlControls.Controls.Add(this.btnNextVideo, 5, 1);
            this.pnlControls.Controls.Add(this.btnNext, 4, 1);
            this.pnlControls.Controls.Add(this.btnPrev, 2, 1);
            this.pnlControls.Controls.Add(this.chkPlayerStart, 3, 1);
            this.pnlControls.Controls.Add(this.lblPlayerProgress, 0, 1);
            this.pnlControls.Controls.Add(this.trackPlayerProgress, 0, 0);
            this.pnlControls.Controls.Add(this.tableLayoutPanelEx2, 6, 1);
            this.pnlControls.Controls.Add(this.btnPrevVideo, 1, 1);
            this.pnlControls.CursorDefault = null;
            this.pnlControls.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlControls.ExStyleTransparent = false;
            this.pnlControls.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlControls.ForeColor = System.Drawing.Color.Transparent;
            this.pnlControls.Location = new System.Drawing.Point(0, 1132);
            this.pnlControls.Margin = new System.Windows.Forms.Padding(0);
            this.pnlControls.Name = "pnlControls";
            this.pnlControls.Padding = new System.Windows.Forms.Padding(16, 2, 16, 12);
            this.pnlControls.RowCount = 1;
            this.pnlControls.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.pnlControls.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlControls.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.pnlControls.Size = new System.Drawing.Size(2000, 108);
            this.pnlControls.TabIndex = 1;
            // 
            // btnNextVideo
            // 
            this.btnNextVideo.BackColor = System.Drawing.Color.Empty;
            this.btnNextVideo.BorderColor = System.Drawing.Color.Empty;
            this.btnNextVideo.DisableBackgroundImage = null;
            this.btnNextVideo.DisableImage = null;
            this.btnNextVideo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnNextVideo.DownBackgroundImage = null;
            this.btnNextVideo.DownImage = null;
            this.btnNextVideo.Enabled = false;
            this.btnNextVideo.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnNextVideo.FlatAppearance.BorderSize = 0;
            this.btnNextVideo.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnNextVideo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNextVideo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnNextVideo.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNextVideo.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnNextVideo.HoverBackgroundImage = null;
            this.btnNextVideo.HoverImage = null;
            this.btnNextVideo.Location = new System.Drawing.Point(1090, 42);
            this.btnNextVideo.Margin = new System.Windows.Forms.Padding(0);
            this.btnNextVideo.Name = "btnNextVideo";
            this.btnNextVideo.NormalBackgroundImage = null;
            this.btnNextVideo.NormalImage = null;
            this.btnNextVideo.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnNextVideo.Size = new System.Drawing.Size(60, 54);
            this.btnNextVideo.TabIndex = 6;
            this.btnNextVideo.TooltipText = null;
            this.btnNextVideo.UseVisualStyleBackColor = false;
            this.btnNextVideo.Visible = false;
            // 
            // btnNext
            // 
            this.btnNext.BackColor = System.Drawing.Color.Empty;
            this.btnNext.BorderColor = System.Drawing.Color.Empty;
            this.btnNext.DisableBackgroundImage = null;
            this.btnNext.DisableImage = null;
            this.btnNext.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnNext.DownBackgroundImage = null;
            this.btnNext.DownImage = null;
            this.btnNext.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnNext.FlatAppearance.BorderSize = 0;
            this.btnNext.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNext.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnNext.HoverBackgroundImage = null;
            this.btnNext.HoverImage = null;
            this.btnNext.Location = new System.Drawing.Point(1030, 42);
            this.btnNext.Margin = new System.Windows.Forms.Padding(0);
            this.btnNext.Name = "btnNext";
            this.btnNext.NormalBackgroundImage = null;
            this.btnNext.NormalImage = null;
            this.btnNext.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnNext.Size = new System.Drawing.Size(60, 54);
            this.btnNext.TabIndex = 5;
            this.btnNext.TooltipText = null;
            this.btnNext.UseVisualStyleBackColor = false;
            // 
            // btnPrev
            // 
            this.btnPrev.BackColor = System.Drawing.Color.Empty;
            this.btnPrev.BorderColor = System.Drawing.Color.Empty;
            this.btnPrev.DisableBackgroundImage = null;
            this.btnPrev.DisableImage = null;
            this.btnPrev.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnPrev.DownBackgroundImage = null;
            this.btnPrev.DownImage = null;
            this.btnPrev.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnPrev.FlatAppearance.BorderSize = 0;
            this.btnPrev.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPrev.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnPrev.HoverBackgroundImage = null;
            this.btnPrev.HoverImage = null;
            this.btnPrev.Location = new System.Drawing.Point(910, 42);
            this.btnPrev.Margin = new System.Windows.Forms.Padding(0);
            this.btnPrev.Name = "btnPrev";
            this.btnPrev.NormalBackgroundImage = null;
            this.btnPrev.NormalImage = null;
            this.btnPrev.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnPrev.Size = new System.Drawing.Size(60, 54);
            this.btnPrev.TabIndex = 3;
            this.btnPrev.TooltipText = null;
            this.btnPrev.UseVisualStyleBackColor = false;
            // 
            // chkPlayerStart
            // 
            this.chkPlayerStart.BackColor = System.Drawing.Color.Empty;
            this.chkPlayerStart.BorderColor = System.Drawing.Color.Empty;
            this.chkPlayerStart.DisableBackgroundImage = null;
            this.chkPlayerStart.DisableBackgroundImageChecked = null;
            this.chkPlayerStart.DisableImage = null;
            this.chkPlayerStart.DisableImageChecked = null;
            this.chkPlayerStart.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkPlayerStart.DownBackgroundImage = null;
            this.chkPlayerStart.DownBackgroundImageChecked = null;
            this.chkPlayerStart.DownImage = null;
            this.chkPlayerStart.DownImageChecked = null;
            this.chkPlayerStart.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.chkPlayerStart.FlatAppearance.BorderSize = 0;
            this.chkPlayerStart.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkPlayerStart.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkPlayerStart.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkPlayerStart.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkPlayerStart.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkPlayerStart.HoverBackgroundImage = null;
            this.chkPlayerStart.HoverBackgroundImageChecked = null;
            this.chkPlayerStart.HoverImage = null;
            this.chkPlayerStart.HoverImageChecked = null;
            this.chkPlayerStart.ImageTextSpacing = 4;
            this.chkPlayerStart.Location = new System.Drawing.Point(970, 42);
            this.chkPlayerStart.Margin = new System.Windows.Forms.Padding(0);
            this.chkPlayerStart.Name = "chkPlayerStart";
            this.chkPlayerStart.NormalBackgroundImage = null;
            this.chkPlayerStart.NormalBackgroundImageChecked = null;
            this.chkPlayerStart.NormalImage = null;
            this.chkPlayerStart.NormalImageChecked = null;
            this.chkPlayerStart.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.chkPlayerStart.Size = new System.Drawing.Size(60, 54);
            this.chkPlayerStart.TabIndex = 4;
            this.chkPlayerStart.TextChecked = null;
            this.chkPlayerStart.TooltipText = null;
            this.chkPlayerStart.TooltipTextChecked = null;
            this.chkPlayerStart.UseVisualStyleBackColor = false;
            // 
            // lblPlayerProgress
            // 
            this.lblPlayerProgress.AutoSize = true;
            this.lblPlayerProgress.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblPlayerProgress.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblPlayerProgress.CursorDefault = null;
            this.lblPlayerProgress.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblPlayerProgress.ExStyleTransparent = false;
            this.lblPlayerProgress.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblPlayerProgress.Font = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.lblPlayerProgress.ForeColor = System.Drawing.Color.FromArgb(205, 207, 210);
            this.lblPlayerProgress.Location = new System.Drawing.Point(24, 42);
            this.lblPlayerProgress.Margin = new System.Windows.Forms.Padding(8, 0, 0, 0);
            this.lblPlayerProgress.Name = "lblPlayerProgress";
            this.lblPlayerProgress.Size = new System.Drawing.Size(212, 54);
            this.lblPlayerProgress.TabIndex = 1;
            this.lblPlayerProgress.Text = "00:00:00 / 00:00:00";
            this.lblPlayerProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // trackPlayerProgress
            // 
            this.trackPlayerProgress.BackColor = System.Drawing.Color.Transparent;
            this.trackPlayerProgress.ClipRangeHigh = ((long)(0));
            this.trackPlayerProgress.ClipRangeImageHigh = ((System.Drawing.Image)(resources.GetObject("trackPlayerProgress.ClipRangeImageHigh")));
            this.trackPlayerProgress.ClipRangeImageLow = ((System.Drawing.Image)(resources.GetObject("trackPlayerProgress.ClipRangeImageLow")));
            this.trackPlayerProgress.ClipRangeLow = ((long)(0));
            colorPack1.Border = System.Drawing.Color.Transparent;
            colorPack1.Face = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack1.Highlight = System.Drawing.Color.White;
            this.trackPlayerProgress.ColorDown = colorPack1;
            colorPack2.Border = System.Drawing.Color.Transparent;
            colorPack2.Face = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack2.Highlight = System.Drawing.Color.White;
            this.trackPlayerProgress.ColorHover = colorPack2;
            colorPack3.Border = System.Drawing.Color.Transparent;
            colorPack3.Face = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(51)))), ((int)(((byte)(153)))), ((int)(((byte)(255)))));
            colorPack3.Highlight = System.Drawing.Color.White;
            this.trackPlayerProgress.ColorUp = colorPack3;
            this.pnlControls.SetColumnSpan(this.trackPlayerProgress, 7);
            this.trackPlayerProgress.Dock = System.Windows.Forms.DockStyle.Fill;
            this.trackPlayerProgress.EnableClipRanges = false;
            this.trackPlayerProgress.FloatValue = false;
            this.trackPlayerProgress.FloatValueFont = new System.Drawing.Font("Microsoft YaHei UI", 8F, System.Drawing.FontStyle.Bold);
            this.trackPlayerProgress.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.trackPlayerProgress.IsKeepSections = true;
            this.trackPlayerProgress.JumpToMouse = true;
            this.trackPlayerProgress.Label = null;
            this.trackPlayerProgress.LabelFont = new System.Drawing.Font("Microsoft YaHei UI", 12F, System.Drawing.FontStyle.Bold);
            this.trackPlayerProgress.Location = new System.Drawing.Point(16, 2);
            this.trackPlayerProgress.Margin = new System.Windows.Forms.Padding(0);
            this.trackPlayerProgress.Name = "trackPlayerProgress";
            this.trackPlayerProgress.ShowFocus = false;
            this.trackPlayerProgress.Size = new System.Drawing.Size(1968, 40);
            colorLinearGradient1.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(81)))), ((int)(((byte)(81)))), ((int)(((byte)(85)))));
            colorLinearGradient1.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(81)))), ((int)(((byte)(81)))), ((int)(((byte)(85)))));
            this.trackPlayerProgress.SliderColorHigh = colorLinearGradient1;
            colorLinearGradient2.ColorA = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            colorLinearGradient2.ColorB = System.Drawing.Color.FromArgb(((int)(((byte)(99)))), ((int)(((byte)(168)))), ((int)(((byte)(235)))));
            this.trackPlayerProgress.SliderColorLow = colorLinearGradient2;
            this.trackPlayerProgress.SliderHighlightPt = ((System.Drawing.PointF)(resources.GetObject("trackPlayerProgress.SliderHighlightPt")));
            this.trackPlayerProgress.SliderIndentAdjust = -4;
            this.trackPlayerProgress.SliderSize = new System.Drawing.Size(20, 20);
            this.trackPlayerProgress.SliderWidthHigh = 1F;
            this.trackPlayerProgress.SliderWidthLow = 1F;
            this.trackPlayerProgress.TabIndex = 0;
            this.trackPlayerProgress.ThumbImage = null;
            this.trackPlayerProgress.TickThickness = 1F;
            this.trackPlayerProgress.TrackImageHigh = null;
            this.trackPlayerProgress.TrackImageLow = null;
            this.trackPlayerProgress.TrackScaleRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.trackPlayerProgress.UpDownShow = false;
            this.trackPlayerProgress.Value = 100;
            this.trackPlayerProgress.ValueAdjusted = 100F;
            this.trackPlayerProgress.ValueBoxFont = new System.Drawing.Font("Microsoft YaHei UI", 8.25F);
            this.trackPlayerProgress.ValueDivisor = gTrackBar.eValueDivisor.e1;
            this.trackPlayerProgress.ValueStrFormat = null;
            // 
            // tableLayoutPanelEx2
            // 
            this.tableLayoutPanelEx2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.tableLayoutPanelEx2.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.tableLayoutPanelEx2.CellBorderPen = null;
            this.tableLayoutPanelEx2.ColumnCount = 8;
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanelEx2.Controls.Add(this.rdbtnSizeTwice, 5, 0);
            this.tableLayoutPanelEx2.Controls.Add(this.rdbtnSizeOnce, 4, 0);
            this.tableLayoutPanelEx2.Controls.Add(this.chkFullscreen, 7, 0);
            this.tableLayoutPanelEx2.Controls.Add(this.chkSubtitle, 6, 0);
            this.tableLayoutPanelEx2.Controls.Add(this.drpbtnPlayerVolume, 1, 0);
            this.tableLayoutPanelEx2.Controls.Add(this.chkLoop, 2, 0);
            this.tableLayoutPanelEx2.Controls.Add(this.rdbtnSizeHalf, 3, 0);
            this.tableLayoutPanelEx2.CursorDefault = null;
            this.tableLayoutPanelEx2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelEx2.ExStyleTransparent = false;
            this.tableLayoutPanelEx2.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.tableLayoutPanelEx2.ForeColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelEx2.Location = new System.Drawing.Point(1150, 42);
            this.tableLayoutPanelEx2.Margin = new System.Windows.Forms.Padding(0, 0, 4, 0);
            this.tableLayoutPanelEx2.Name = "tableLayoutPanelEx2";
            this.tableLayoutPanelEx2.RowCount = 1;
            this.tableLayoutPanelEx2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelEx2.Size = new System.Drawing.Size(830, 54);
            this.tableLayoutPanelEx2.TabIndex = 7;
            // 
            // rdbtnSizeTwice
            // 
            this.rdbtnSizeTwice.BackColor = System.Drawing.Color.Empty;
            this.rdbtnSizeTwice.BorderColor = System.Drawing.Color.Empty;
            this.rdbtnSizeTwice.DisableBackgroundImage = null;
            this.rdbtnSizeTwice.DisableBackgroundImageChecked = null;
            this.rdbtnSizeTwice.DisableImage = null;
            this.rdbtnSizeTwice.DisableImageChecked = null;
            this.rdbtnSizeTwice.Dock = System.Windows.Forms.DockStyle.Fill;
            this.rdbtnSizeTwice.DownBackgroundImage = null;
            this.rdbtnSizeTwice.DownBackgroundImageChecked = null;
            this.rdbtnSizeTwice.DownImage = null;
            this.rdbtnSizeTwice.DownImageChecked = null;
            this.rdbtnSizeTwice.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.rdbtnSizeTwice.FlatAppearance.BorderSize = 0;
            this.rdbtnSizeTwice.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeTwice.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeTwice.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeTwice.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rdbtnSizeTwice.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.rdbtnSizeTwice.GroupID = this.tableLayoutPanelEx2;
            this.rdbtnSizeTwice.HoverBackgroundImage = null;
            this.rdbtnSizeTwice.HoverBackgroundImageChecked = null;
            this.rdbtnSizeTwice.HoverImage = null;
            this.rdbtnSizeTwice.HoverImageChecked = null;
            this.rdbtnSizeTwice.Location = new System.Drawing.Point(662, 0);
            this.rdbtnSizeTwice.Margin = new System.Windows.Forms.Padding(0);
            this.rdbtnSizeTwice.Name = "rdbtnSizeTwice";
            this.rdbtnSizeTwice.NormalBackgroundImage = null;
            this.rdbtnSizeTwice.NormalBackgroundImageChecked = null;
            this.rdbtnSizeTwice.NormalImage = null;
            this.rdbtnSizeTwice.NormalImageChecked = null;
            this.rdbtnSizeTwice.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.rdbtnSizeTwice.Size = new System.Drawing.Size(56, 54);
            this.rdbtnSizeTwice.TabIndex = 4;
            this.rdbtnSizeTwice.Tag = "2";
            this.rdbtnSizeTwice.TextChecked = null;
            this.rdbtnSizeTwice.TooltipText = null;
            this.rdbtnSizeTwice.TooltipTextChecked = null;
            this.rdbtnSizeTwice.UseVisualStyleBackColor = false;
            this.rdbtnSizeTwice.CheckedChanged += new System.EventHandler(this.rdbtnSize_CheckedChanged);
            // 
            // rdbtnSizeOnce
            // 
            this.rdbtnSizeOnce.BackColor = System.Drawing.Color.Empty;
            this.rdbtnSizeOnce.BorderColor = System.Drawing.Color.Empty;
            this.rdbtnSizeOnce.DisableBackgroundImage = null;
            this.rdbtnSizeOnce.DisableBackgroundImageChecked = null;
            this.rdbtnSizeOnce.DisableImage = null;
            this.rdbtnSizeOnce.DisableImageChecked = null;
            this.rdbtnSizeOnce.Dock = System.Windows.Forms.DockStyle.Fill;
            this.rdbtnSizeOnce.DownBackgroundImage = null;
            this.rdbtnSizeOnce.DownBackgroundImageChecked = null;
            this.rdbtnSizeOnce.DownImage = null;
            this.rdbtnSizeOnce.DownImageChecked = null;
            this.rdbtnSizeOnce.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.rdbtnSizeOnce.FlatAppearance.BorderSize = 0;
            this.rdbtnSizeOnce.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeOnce.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeOnce.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeOnce.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rdbtnSizeOnce.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.rdbtnSizeOnce.GroupID = this.tableLayoutPanelEx2;
            this.rdbtnSizeOnce.HoverBackgroundImage = null;
            this.rdbtnSizeOnce.HoverBackgroundImageChecked = null;
            this.rdbtnSizeOnce.HoverImage = null;
            this.rdbtnSizeOnce.HoverImageChecked = null;
            this.rdbtnSizeOnce.Location = new System.Drawing.Point(606, 0);
            this.rdbtnSizeOnce.Margin = new System.Windows.Forms.Padding(0);
            this.rdbtnSizeOnce.Name = "rdbtnSizeOnce";
            this.rdbtnSizeOnce.NormalBackgroundImage = null;
            this.rdbtnSizeOnce.NormalBackgroundImageChecked = null;
            this.rdbtnSizeOnce.NormalImage = null;
            this.rdbtnSizeOnce.NormalImageChecked = null;
            this.rdbtnSizeOnce.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.rdbtnSizeOnce.Size = new System.Drawing.Size(56, 54);
            this.rdbtnSizeOnce.TabIndex = 3;
            this.rdbtnSizeOnce.Tag = "1";
            this.rdbtnSizeOnce.TextChecked = null;
            this.rdbtnSizeOnce.TooltipText = null;
            this.rdbtnSizeOnce.TooltipTextChecked = null;
            this.rdbtnSizeOnce.UseVisualStyleBackColor = false;
            this.rdbtnSizeOnce.CheckedChanged += new System.EventHandler(this.rdbtnSize_CheckedChanged);
            // 
            // chkFullscreen
            // 
            this.chkFullscreen.BackColor = System.Drawing.Color.Empty;
            this.chkFullscreen.BorderColor = System.Drawing.Color.Empty;
            this.chkFullscreen.DisableBackgroundImage = null;
            this.chkFullscreen.DisableBackgroundImageChecked = null;
            this.chkFullscreen.DisableImage = null;
            this.chkFullscreen.DisableImageChecked = null;
            this.chkFullscreen.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkFullscreen.DownBackgroundImage = null;
            this.chkFullscreen.DownBackgroundImageChecked = null;
            this.chkFullscreen.DownImage = null;
            this.chkFullscreen.DownImageChecked = null;
            this.chkFullscreen.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.chkFullscreen.FlatAppearance.BorderSize = 0;
            this.chkFullscreen.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkFullscreen.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkFullscreen.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkFullscreen.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkFullscreen.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkFullscreen.HoverBackgroundImage = null;
            this.chkFullscreen.HoverBackgroundImageChecked = null;
            this.chkFullscreen.HoverImage = null;
            this.chkFullscreen.HoverImageChecked = null;
            this.chkFullscreen.Location = new System.Drawing.Point(774, 0);
            this.chkFullscreen.Margin = new System.Windows.Forms.Padding(0);
            this.chkFullscreen.Name = "chkFullscreen";
            this.chkFullscreen.NormalBackgroundImage = null;
            this.chkFullscreen.NormalBackgroundImageChecked = null;
            this.chkFullscreen.NormalImage = null;
            this.chkFullscreen.NormalImageChecked = null;
            this.chkFullscreen.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.chkFullscreen.Size = new System.Drawing.Size(56, 54);
            this.chkFullscreen.TabIndex = 6;
            this.chkFullscreen.TextChecked = null;
            this.chkFullscreen.TooltipText = null;
            this.chkFullscreen.TooltipTextChecked = null;
            this.chkFullscreen.UseVisualStyleBackColor = false;
            this.chkFullscreen.CheckedChanged += new System.EventHandler(this.chkMax_CheckedChanged);
            // 
            // chkSubtitle
            // 
            this.chkSubtitle.BackColor = System.Drawing.Color.Empty;
            this.chkSubtitle.BorderColor = System.Drawing.Color.Empty;
            this.chkSubtitle.DisableBackgroundImage = null;
            this.chkSubtitle.DisableBackgroundImageChecked = null;
            this.chkSubtitle.DisableImage = null;
            this.chkSubtitle.DisableImageChecked = null;
            this.chkSubtitle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkSubtitle.DownBackgroundImage = null;
            this.chkSubtitle.DownBackgroundImageChecked = null;
            this.chkSubtitle.DownImage = null;
            this.chkSubtitle.DownImageChecked = null;
            this.chkSubtitle.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.chkSubtitle.FlatAppearance.BorderSize = 0;
            this.chkSubtitle.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkSubtitle.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkSubtitle.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkSubtitle.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkSubtitle.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkSubtitle.HoverBackgroundImage = null;
            this.chkSubtitle.HoverBackgroundImageChecked = null;
            this.chkSubtitle.HoverImage = null;
            this.chkSubtitle.HoverImageChecked = null;
            this.chkSubtitle.Location = new System.Drawing.Point(718, 0);
            this.chkSubtitle.Margin = new System.Windows.Forms.Padding(0);
            this.chkSubtitle.Name = "chkSubtitle";
            this.chkSubtitle.NormalBackgroundImage = null;
            this.chkSubtitle.NormalBackgroundImageChecked = null;
            this.chkSubtitle.NormalImage = null;
            this.chkSubtitle.NormalImageChecked = null;
            this.chkSubtitle.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.chkSubtitle.Size = new System.Drawing.Size(56, 54);
            this.chkSubtitle.TabIndex = 5;
            this.chkSubtitle.TextChecked = null;
            this.chkSubtitle.TooltipText = null;
            this.chkSubtitle.TooltipTextChecked = null;
            this.chkSubtitle.UseVisualStyleBackColor = false;
            this.chkSubtitle.CheckedChanged += new System.EventHandler(this.chkSubtitle_CheckedChanged);
            // 
            // drpbtnPlayerVolume
            // 
            this.drpbtnPlayerVolume.BackColor = System.Drawing.Color.Empty;
            this.drpbtnPlayerVolume.BorderColor = System.Drawing.Color.Empty;
            this.drpbtnPlayerVolume.DisableBackgroundImage = null;
            this.drpbtnPlayerVolume.DisableBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.DisableBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.DisableDropDownButtonImage = null;
            this.drpbtnPlayerVolume.DisableDropDownButtonImageChecked = null;
            this.drpbtnPlayerVolume.DisableImage = null;
            this.drpbtnPlayerVolume.DisableImageChecked = null;
            this.drpbtnPlayerVolume.DisableImageMuted = null;
            this.drpbtnPlayerVolume.Dock = System.Windows.Forms.DockStyle.Fill;
            this.drpbtnPlayerVolume.DownBackgroundImage = null;
            this.drpbtnPlayerVolume.DownBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.DownBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.DownDropDownButtonImage = null;
            this.drpbtnPlayerVolume.DownImage = null;
            this.drpbtnPlayerVolume.DownImageChecked = null;
            this.drpbtnPlayerVolume.DownImageMuted = null;
            this.drpbtnPlayerVolume.DropDownButtonWidth = 0F;
            this.drpbtnPlayerVolume.DropDownMenu = null;
            this.drpbtnPlayerVolume.DropDownPosition = new System.Drawing.Point(0, 0);
            this.drpbtnPlayerVolume.DropDownSource = null;
            this.drpbtnPlayerVolume.DropDownTriangleHeight = 0F;
            this.drpbtnPlayerVolume.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.drpbtnPlayerVolume.FlatAppearance.BorderSize = 0;
            this.drpbtnPlayerVolume.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.drpbtnPlayerVolume.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.drpbtnPlayerVolume.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.drpbtnPlayerVolume.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.drpbtnPlayerVolume.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.drpbtnPlayerVolume.HoverBackgroundImage = null;
            this.drpbtnPlayerVolume.HoverBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.HoverBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.HoverDropDownButtonImage = null;
            this.drpbtnPlayerVolume.HoverImage = null;
            this.drpbtnPlayerVolume.HoverImageChecked = null;
            this.drpbtnPlayerVolume.HoverImageMuted = null;
            this.drpbtnPlayerVolume.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.drpbtnPlayerVolume.ImageTextSpacing = 4;
            this.drpbtnPlayerVolume.Location = new System.Drawing.Point(438, 0);
            this.drpbtnPlayerVolume.Margin = new System.Windows.Forms.Padding(0);
            this.drpbtnPlayerVolume.Name = "drpbtnPlayerVolume";
            this.drpbtnPlayerVolume.NormalBackgroundImage = null;
            this.drpbtnPlayerVolume.NormalBackgroundImageChecked = null;
            this.drpbtnPlayerVolume.NormalBackgroundImageMuted = null;
            this.drpbtnPlayerVolume.NormalDropDownButtonImage = null;
            this.drpbtnPlayerVolume.NormalDropDownButtonImageChecked = null;
            this.drpbtnPlayerVolume.NormalImage = null;
            this.drpbtnPlayerVolume.NormalImageChecked = null;
            this.drpbtnPlayerVolume.NormalImageMuted = null;
            this.drpbtnPlayerVolume.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.drpbtnPlayerVolume.SeparatorLineColor = System.Drawing.SystemColors.ControlDarkDark;
            this.drpbtnPlayerVolume.Size = new System.Drawing.Size(56, 54);
            this.drpbtnPlayerVolume.TabIndex = 0;
            this.drpbtnPlayerVolume.TextChecked = null;
            this.drpbtnPlayerVolume.TooltipText = null;
            this.drpbtnPlayerVolume.TooltipTextChecked = null;
            this.drpbtnPlayerVolume.UseVisualStyleBackColor = false;
            this.drpbtnPlayerVolume.Volume = 0;
            // 
            // chkLoop
            // 
            this.chkLoop.BackColor = System.Drawing.Color.Empty;
            this.chkLoop.BorderColor = System.Drawing.Color.Empty;
            this.chkLoop.DisableBackgroundImage = null;
            this.chkLoop.DisableBackgroundImageChecked = null;
            this.chkLoop.DisableImage = null;
            this.chkLoop.DisableImageChecked = null;
            this.chkLoop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkLoop.DownBackgroundImage = null;
            this.chkLoop.DownBackgroundImageChecked = null;
            this.chkLoop.DownImage = null;
            this.chkLoop.DownImageChecked = null;
            this.chkLoop.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.chkLoop.FlatAppearance.BorderSize = 0;
            this.chkLoop.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkLoop.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkLoop.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkLoop.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkLoop.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkLoop.HoverBackgroundImage = null;
            this.chkLoop.HoverBackgroundImageChecked = null;
            this.chkLoop.HoverImage = null;
            this.chkLoop.HoverImageChecked = null;
            this.chkLoop.Location = new System.Drawing.Point(494, 0);
            this.chkLoop.Margin = new System.Windows.Forms.Padding(0);
            this.chkLoop.Name = "chkLoop";
            this.chkLoop.NormalBackgroundImage = null;
            this.chkLoop.NormalBackgroundImageChecked = null;
            this.chkLoop.NormalImage = null;
            this.chkLoop.NormalImageChecked = null;
            this.chkLoop.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.chkLoop.Size = new System.Drawing.Size(56, 54);
            this.chkLoop.TabIndex = 1;
            this.chkLoop.TextChecked = null;
            this.chkLoop.TooltipText = null;
            this.chkLoop.TooltipTextChecked = null;
            this.chkLoop.UseVisualStyleBackColor = false;
            // 
            // rdbtnSizeHalf
            // 
            this.rdbtnSizeHalf.BackColor = System.Drawing.Color.Empty;
            this.rdbtnSizeHalf.BorderColor = System.Drawing.Color.Empty;
            this.rdbtnSizeHalf.DisableBackgroundImage = null;
            this.rdbtnSizeHalf.DisableBackgroundImageChecked = null;
            this.rdbtnSizeHalf.DisableImage = null;
            this.rdbtnSizeHalf.DisableImageChecked = null;
            this.rdbtnSizeHalf.Dock = System.Windows.Forms.DockStyle.Fill;
            this.rdbtnSizeHalf.DownBackgroundImage = null;
            this.rdbtnSizeHalf.DownBackgroundImageChecked = null;
            this.rdbtnSizeHalf.DownImage = null;
            this.rdbtnSizeHalf.DownImageChecked = null;
            this.rdbtnSizeHalf.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.rdbtnSizeHalf.FlatAppearance.BorderSize = 0;
            this.rdbtnSizeHalf.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeHalf.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeHalf.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.rdbtnSizeHalf.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rdbtnSizeHalf.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.rdbtnSizeHalf.GroupID = this.tableLayoutPanelEx2;
            this.rdbtnSizeHalf.HoverBackgroundImage = null;
            this.rdbtnSizeHalf.HoverBackgroundImageChecked = null;
            this.rdbtnSizeHalf.HoverImage = null;
            this.rdbtnSizeHalf.HoverImageChecked = null;
            this.rdbtnSizeHalf.Location = new System.Drawing.Point(550, 0);
            this.rdbtnSizeHalf.Margin = new System.Windows.Forms.Padding(0);
            this.rdbtnSizeHalf.Name = "rdbtnSizeHalf";
            this.rdbtnSizeHalf.NormalBackgroundImage = null;
            this.rdbtnSizeHalf.NormalBackgroundImageChecked = null;
            this.rdbtnSizeHalf.NormalImage = null;
            this.rdbtnSizeHalf.NormalImageChecked = null;
            this.rdbtnSizeHalf.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.rdbtnSizeHalf.Size = new System.Drawing.Size(56, 54);
            this.rdbtnSizeHalf.TabIndex = 2;
            this.rdbtnSizeHalf.Tag = "0";
            this.rdbtnSizeHalf.TextChecked = null;
            this.rdbtnSizeHalf.TooltipText = null;
            this.rdbtnSizeHalf.TooltipTextChecked = null;
            this.rdbtnSizeHalf.UseVisualStyleBackColor = false;
            this.rdbtnSizeHalf.CheckedChanged += new System.EventHandler(this.rdbtnSize_CheckedChanged);
            // 
            // btnPrevVideo
            // 
            this.btnPrevVideo.BackColor = System.Drawing.Color.Empty;
            this.btnPrevVideo.BorderColor = System.Drawing.Color.Empty;
            this.btnPrevVideo.DisableBackgroundImage = null;
            this.btnPrevVideo.DisableImage = null;
            this.btnPrevVideo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnPrevVideo.DownBackgroundImage = null;
            this.btnPrevVideo.DownImage = null;
            this.btnPrevVideo.Enabled = false;
            this.btnPrevVideo.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnPrevVideo.FlatAppearance.BorderSize = 0;
            this.btnPrevVideo.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnPrevVideo.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPrevVideo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnPrevVideo.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPrevVideo.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnPrevVideo.HoverBackgroundImage = null;
            this.btnPrevVideo.HoverImage = null;
            this.btnPrevVideo.Location = new System.Drawing.Point(850, 42);
            this.btnPrevVideo.Margin = new System.Windows.Forms.Padding(0);
            this.btnPrevVideo.Name = "btnPrevVideo";
            this.btnPrevVideo.NormalBackgroundImage = null;
            this.btnPrevVideo.NormalImage = null;
            this.btnPrevVideo.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnPrevVideo.Size = new System.Drawing.Size(60, 54);
            this.btnPrevVideo.TabIndex = 2;
            this.btnPrevVideo.TooltipText = null;
            this.btnPrevVideo.UseVisualStyleBackColor = false;
            this.btnPrevVideo.Visible = false;
            // 
            // picPlayer
            // 
            this.picPlayer.BackColor = System.Drawing.Color.Black;
            this.picPlayer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.picPlayer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picPlayer.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.picPlayer.Image = null;
            this.picPlayer.Location = new System.Drawing.Point(0, 64);
            this.picPlayer.Margin = new System.Windows.Forms.Padding(0);
            this.picPlayer.Name = "picPlayer";
            this.picPlayer.PaddingExtra = new System.Windows.Forms.Padding(0);
            this.picPlayer.Size = new System.Drawing.Size(2000, 1068);
            this.picPlayer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.picPlayer.TabIndex = 1;
            this.picPlayer.TabStop = false;
            // 
            // pnlTitleBar
            // 
            this.pnlTitleBar.BackColor = System.Drawing.Color.FromArgb(72, 84, 100);
            this.pnlTitleBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pnlTitleBar.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.pnlTitleBar.CellBorderPen = null;
            this.pnlTitleBar.ColumnCount = 5;
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.pnlTitleBar.Controls.Add(this.lblCaption, 1, 0);
            this.pnlTitleBar.Controls.Add(this.picIcon, 0, 0);
            this.pnlTitleBar.Controls.Add(this.btnMin, 2, 0);
            this.pnlTitleBar.Controls.Add(this.btnClose, 4, 0);
            this.pnlTitleBar.Controls.Add(this.chkMax, 3, 0);
            this.pnlTitleBar.CursorDefault = null;
            this.pnlTitleBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlTitleBar.ExStyleTransparent = false;
            this.pnlTitleBar.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.pnlTitleBar.ForeColor = System.Drawing.Color.Transparent;
            this.pnlTitleBar.Location = new System.Drawing.Point(0, 0);
            this.pnlTitleBar.Margin = new System.Windows.Forms.Padding(0);
            this.pnlTitleBar.Name = "pnlTitleBar";
            this.pnlTitleBar.RowCount = 1;
            this.pnlTitleBar.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.pnlTitleBar.Size = new System.Drawing.Size(2000, 64);
            this.pnlTitleBar.TabIndex = 0;
            // 
            // lblCaption
            // 
            this.lblCaption.AutoEllipsis = true;
            this.lblCaption.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.lblCaption.BorderSides = System.Windows.Forms.AnchorStyles.None;
            this.lblCaption.CursorDefault = null;
            this.lblCaption.DataBindings.Add(new System.Windows.Forms.Binding("Text", this.formBindingSource, "Text", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.lblCaption.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblCaption.ExStyleTransparent = false;
            this.lblCaption.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lblCaption.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.lblCaption.ForeColor = System.Drawing.Color.FromArgb(216, 242, 254);
            this.lblCaption.Location = new System.Drawing.Point(64, 0);
            this.lblCaption.Margin = new System.Windows.Forms.Padding(0);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(1744, 64);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // picIcon
            // 
            this.picIcon.BackColor = System.Drawing.Color.Transparent;
            this.picIcon.DataBindings.Add(new System.Windows.Forms.Binding("Enabled", this.formBindingSource, "ShowIcon", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.picIcon.DataBindings.Add(new System.Windows.Forms.Binding("Visible", this.formBindingSource, "ShowIcon", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.picIcon.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picIcon.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.picIcon.Image = null;
            this.picIcon.Location = new System.Drawing.Point(0, 0);
            this.picIcon.Margin = new System.Windows.Forms.Padding(0);
            this.picIcon.Name = "picIcon";
            this.picIcon.Size = new System.Drawing.Size(64, 64);
            this.picIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.picIcon.TabIndex = 0;
            this.picIcon.TabStop = false;
            this.picIcon.Click += new System.EventHandler(this.picIcon_Click);
            // 
            // btnMin
            // 
            this.btnMin.BackColor = System.Drawing.Color.Empty;
            this.btnMin.BorderColor = System.Drawing.Color.Empty;
            this.btnMin.DataBindings.Add(new System.Windows.Forms.Binding("Enabled", this.formBindingSource, "MinimizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.btnMin.DataBindings.Add(new System.Windows.Forms.Binding("Visible", this.formBindingSource, "MinimizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.btnMin.DisableBackgroundImage = null;
            this.btnMin.DisableImage = null;
            this.btnMin.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnMin.DownBackgroundImage = null;
            this.btnMin.DownImage = null;
            this.btnMin.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnMin.FlatAppearance.BorderSize = 0;
            this.btnMin.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnMin.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMin.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnMin.HoverBackgroundImage = null;
            this.btnMin.HoverImage = null;
            this.btnMin.ImageTextSpacing = 4;
            this.btnMin.Location = new System.Drawing.Point(1808, 0);
            this.btnMin.Margin = new System.Windows.Forms.Padding(0);
            this.btnMin.Name = "btnMin";
            this.btnMin.NormalBackgroundImage = null;
            this.btnMin.NormalImage = null;
            this.btnMin.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnMin.Size = new System.Drawing.Size(64, 64);
            this.btnMin.TabIndex = 1;
            this.btnMin.TooltipText = null;
            this.btnMin.UseVisualStyleBackColor = false;
            this.btnMin.Click += new System.EventHandler(this.btnMin_Click);
            // 
            // btnClose
            // 
            this.btnClose.BackColor = System.Drawing.Color.Empty;
            this.btnClose.BorderColor = System.Drawing.Color.Empty;
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.DisableBackgroundImage = null;
            this.btnClose.DisableImage = null;
            this.btnClose.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnClose.DownBackgroundImage = null;
            this.btnClose.DownImage = null;
            this.btnClose.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.btnClose.FlatAppearance.BorderSize = 0;
            this.btnClose.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnClose.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.btnClose.HoverBackgroundImage = null;
            this.btnClose.HoverImage = null;
            this.btnClose.ImageTextSpacing = 4;
            this.btnClose.Location = new System.Drawing.Point(1936, 0);
            this.btnClose.Margin = new System.Windows.Forms.Padding(0);
            this.btnClose.Name = "btnClose";
            this.btnClose.NormalBackgroundImage = null;
            this.btnClose.NormalImage = null;
            this.btnClose.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.btnClose.Size = new System.Drawing.Size(64, 64);
            this.btnClose.TabIndex = 3;
            this.btnClose.TooltipText = null;
            this.btnClose.UseVisualStyleBackColor = false;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // chkMax
            // 
            this.chkMax.BackColor = System.Drawing.Color.Empty;
            this.chkMax.BorderColor = System.Drawing.Color.Empty;
            this.chkMax.DataBindings.Add(new System.Windows.Forms.Binding("Enabled", this.formBindingSource, "MaximizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.chkMax.DataBindings.Add(new System.Windows.Forms.Binding("Visible", this.formBindingSource, "MaximizeBox", true, System.Windows.Forms.DataSourceUpdateMode.Never));
            this.chkMax.DisableBackgroundImage = null;
            this.chkMax.DisableBackgroundImageChecked = null;
            this.chkMax.DisableImage = null;
            this.chkMax.DisableImageChecked = null;
            this.chkMax.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chkMax.DownBackgroundImage = null;
            this.chkMax.DownBackgroundImageChecked = null;
            this.chkMax.DownImage = null;
            this.chkMax.DownImageChecked = null;
            this.chkMax.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.chkMax.FlatAppearance.BorderSize = 0;
            this.chkMax.FlatAppearance.CheckedBackColor = System.Drawing.Color.Transparent;
            this.chkMax.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.chkMax.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.chkMax.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkMax.Font = new System.Drawing.Font("Microsoft YaHei UI", 9F);
            this.chkMax.HoverBackgroundImage = null;
            this.chkMax.HoverBackgroundImageChecked = null;
            this.chkMax.HoverImage = null;
            this.chkMax.HoverImageChecked = null;
            this.chkMax.ImageTextSpacing = 4;
            this.chkMax.Location = new System.Drawing.Point(1872, 0);
            this.chkMax.Margin = new System.Windows.Forms.Padding(0);
            this.chkMax.Name = "chkMax";
            this.chkMax.NormalBackgroundImage = null;
            this.chkMax.NormalBackgroundImageChecked = null;
            this.chkMax.NormalImage = null;
            this.chkMax.NormalImageChecked = null;
            this.chkMax.PaddingExtra = new System.Windows.Forms.Padding(2);
            this.chkMax.Size = new System.Drawing.Size(64, 64);
            this.chkMax.TabIndex = 2;
            this.chkMax.TextChecked = null;
            this.chkMax.TooltipText = null;
            this.chkMax.TooltipTextChecked = null;
            this.chkMax.UseVisualStyleBackColor = false;
            this.chkMax.CheckedChanged += new System.EventHandler(this.chkMax_CheckedChanged);
            // 
            // FormPlayer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
            this.BackColor = System.Drawing.Color.FromArgb(48, 56, 66);
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(2000, 1240);
            this.Controls.Add(this.pnlBackground);
            this.Name = "FormPlayer";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "FormPlayer";
            ((System.ComponentModel.ISupportInitialize)(this.formBindingSource)).EndInit();
            this.pnlBackground.ResumeLayout(false);
            this.pnlControls.ResumeLayout(false);
            this.pnlControls.PerformLayout();
            this.tableLayoutPanelEx2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picPlayer)).EndInit();
            this.pnlTitleBar.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Container created by InitializeComponent and released in Dispose.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx pnlBackground;
        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx pnlTitleBar;
        private Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxEx picIcon;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton btnMin;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageButton btnClose;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox chkMax;
        private Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx lblCaption;
        /// <summary>
        /// Its DataSource is the form itself; it binds lblCaption.Text to Text, picIcon to
        /// ShowIcon, btnMin to MinimizeBox and chkMax to MaximizeBox, all one-way with
        /// DataSourceUpdateMode.Never.
        /// </summary>
        private System.Windows.Forms.BindingSource formBindingSource;
        /// <summary>
        /// Passed to every PlayerService call as the key for this window's player; it also shows
        /// the audio picture and default background.
        /// </summary>
        private Zenvitor.Utils.VideoConverter.Controls.Common.PictureBoxExFFMpeg picPlayer;
        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx pnlControls;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox chkPlayerStart;
        private Zenvitor.Utils.VideoConverter.Controls.Common.LabelEx lblPlayerProgress;
        /// <summary>
        /// Registered as TrackProgress with PlayerService; its slider size and widths are rescaled
        /// in the constructor.
        /// </summary>
        private Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar trackPlayerProgress;
        private Zenvitor.Utils.VideoConverter.Controls.Common.TableLayoutPanelEx tableLayoutPanelEx2;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageVolumeButton drpbtnPlayerVolume;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton rdbtnSizeTwice;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton rdbtnSizeOnce;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox chkFullscreen;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox chkSubtitle;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageCheckBox chkLoop;
        /// <summary>
        /// The size buttons carry Tags "0", "1" and "2" and share tableLayoutPanelEx2 as GroupID,
        /// so checking one unchecks the others.
        /// </summary>
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageRadioButton rdbtnSizeHalf;
        /// <summary>
        /// The designer leaves btnNextVideo and btnPrevVideo disabled and hidden, and no code here
        /// wires them beyond their images.
        /// </summary>
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton btnNextVideo;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton btnNext;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton btnPrev;
        private Zenvitor.Utils.VideoConverter.Controls.Common.ImageRepeatButton btnPrevVideo;
        #endregion
    }
}
