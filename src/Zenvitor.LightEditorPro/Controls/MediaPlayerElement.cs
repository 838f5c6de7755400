/*
 * A templated WPF control that plays one audio or video file through a MediaElement driven by a
 * MediaClock, with play and pause buttons, a progress slider measured in milliseconds and an
 * optional volume popup. OnApplyTemplate finds the named parts and wires their handlers.
 * ChangeSource builds a new MediaTimeline and clock whenever Source differs from the loaded one,
 * and the clock's events keep the slider, the play button and IsPlaying in step. The progress
 * slider drives seeking, and isSliderUpdating stops clock-driven updates and thumb drags from
 * seeking back into the clock. The static lastPlayElement records the control whose play or pause
 * last ran, so starting another control pauses it first.
 */
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace Zenvitor.LightEditorPro.Controls
{
    /// <summary>
    /// OnApplyTemplate uses the player, progress slider, play button and pause button without null
    /// checks. The volume button and volume slider are checked and may be absent.
    /// </summary>
    [TemplatePart(Name = playerName, Type = typeof(MediaElement))]
    [TemplatePart(Name = progressSliderName, Type = typeof(Slider))]
    [TemplatePart(Name = volumeButtonName, Type = typeof(Button))]
    [TemplatePart(Name = playButtonName, Type = typeof(Button))]
    [TemplatePart(Name = pauseButtonName, Type = typeof(Button))]
    [TemplatePart(Name = volumePopupName, Type = typeof(Popup))]
    [TemplatePart(Name = volumeSliderName, Type = typeof(Slider))]
    public class MediaPlayerElement : Control
    {
        /// <summary>
        /// 最后一个点击播放的元素
        /// </summary>
        public static MediaPlayerElement lastPlayElement = null;
        
        #region 依赖属性
        /// <summary>
        /// Seconds, while the slider works in milliseconds, hence the ×1000 wherever it is applied.
        /// It is used only when PreLoad is false; with preloading the slider maximum comes from the
        /// opened media's natural duration.
        /// </summary>
        public static readonly DependencyProperty DurationProperty = DependencyProperty.Register("Duration", typeof(double), typeof(MediaPlayerElement), new PropertyMetadata(0.0, OnDurationChanged));

        /// <summary>
        /// Copied into the clock's SpeedRatio when it changes and again in Player_MediaOpened, so a
        /// speed set before loading still takes effect.
        /// </summary>
        public static readonly DependencyProperty SpeedProperty = DependencyProperty.Register("Speed", typeof(double), typeof(MediaPlayerElement), new PropertyMetadata(1.0, OnSpeedChanged));

        /// <summary>
        /// Set true when ChangeSource starts loading, and false once the media opens or Source is
        /// cleared.
        /// </summary>
        public static readonly DependencyProperty IsProgressingProperty =
            DependencyProperty.Register("IsProgressing", typeof(bool), typeof(MediaPlayerElement), new PropertyMetadata(false));

        /// <summary>
        /// Chosen from the file extension in OnSourceChanged and copied to the player's
        /// ScrubbingEnabled in ChangeSource. An unknown extension leaves the previous value.
        /// </summary>
        public static readonly DependencyProperty IsVideoModeProperty =
            DependencyProperty.Register("IsVideoMode", typeof(bool), typeof(MediaPlayerElement), new PropertyMetadata(false));

        public static readonly RoutedEvent VolumeDragCompletedEvent =
            EventManager.RegisterRoutedEvent("VolumeDrageCompleted", RoutingStrategy.Bubble, typeof(DragCompletedEventArgs), typeof(MediaPlayerElement));

        /// <summary>
        /// Raised on every progress slider change, including those caused by clock ticks. It
        /// carries the slider value in milliseconds.
        /// </summary>
        public static readonly RoutedEvent PositionChangedEvent =
            EventManager.RegisterRoutedEvent("PositionChanged", RoutingStrategy.Bubble, typeof(DragCompletedEventArgs), typeof(MediaPlayerElement));

        public static readonly DependencyProperty ShowTimeProperty =
            DependencyProperty.Register("ShowTime", typeof(bool), typeof(MediaPlayerElement), new PropertyMetadata(false));

        /// <summary>
        /// OnApplyTemplate replaces this with a command that runs the same toggle as the buttons,
        /// so any value set before the template is applied is overwritten.
        /// </summary>
        public static readonly DependencyProperty PlayOrPauseCommandProperty =
            DependencyProperty.Register("PlayOrPauseCommand", typeof(RelayCommand), typeof(MediaPlayerElement), new PropertyMetadata(null));

        public static readonly DependencyProperty IsPlayingProperty =
            DependencyProperty.Register("IsPlaying", typeof(bool), typeof(MediaPlayerElement), new PropertyMetadata(false));

        /// <summary>
        /// Each change resets Volume to half of MaxVolume, through ChangeMaxVolume.
        /// </summary>
        public static readonly DependencyProperty MaxVolumeProperty =
             DependencyProperty.Register("MaxVolume", typeof(double), typeof(MediaPlayerElement), new PropertyMetadata(1.0, OnMaxVolumeChanged));

        /// <summary>
        /// Consulted only in Player_MediaOpened, and only matters when PreLoad is also true.
        /// </summary>
        public static readonly DependencyProperty AutoPlayProperty =
             DependencyProperty.Register("AutoPlay", typeof(bool), typeof(MediaPlayerElement), new PropertyMetadata(true));

        public static readonly DependencyProperty PreLoadProperty =
             DependencyProperty.Register("PreLoad", typeof(bool), typeof(MediaPlayerElement), new PropertyMetadata(false));

        /// <summary>
        /// Overwritten by ChangeMaxVolume in OnApplyTemplate; with the default MaxVolume of 1.0 the
        /// result is still 0.5.
        /// </summary>
        public static readonly DependencyProperty VolumeProperty =
            DependencyProperty.Register("Volume", typeof(double), typeof(MediaPlayerElement), new PropertyMetadata(0.5));

        /// <summary>
        /// Parsed with the single-argument Uri constructor in both OnSourceChanged and
        /// ChangeSource, so it must be an absolute URI or an absolute file path.
        /// </summary>
        public static readonly DependencyProperty SourceProperty =
            DependencyProperty.Register("Source", typeof(string), typeof(MediaPlayerElement),
                new PropertyMetadata(string.Empty, OnSourceChanged));

        #endregion

        #region 属性

        /// <summary>可选的播放倍速</summary>
        public List<double> Speeds { get; set; } = new List<double>() { 2.0, 1.75, 1.5, 1.25, 1.0, 0.75, 0.5 };

        #endregion

        /// <summary>
        /// mediaTimeline and mediaClock are replaced together in ChangeSource and stay null until
        /// the first load.
        /// </summary>
        private MediaTimeline mediaTimeline;
        private MediaClock mediaClock;
        /// <summary>
        /// True while the user drags the progress thumb, or while MediaClock_CurrentTimeInvalidated
        /// writes the slider. In both cases ProgressSlider_ValueChanged skips seeking.
        /// </summary>
        private bool isSliderUpdating=false;

        #region 模板部件
        
        private const string playerName = "Part_MediaElement";
        private const string progressSliderName = "Part_Progress";
        private const string playButtonName = "Part_PlayButton";
        private const string pauseButtonName = "Part_PauseButton";
        private const string volumeButtonName = "Part_VolumeButton";
        private const string volumePopupName = "Part_VolumePopup";
        private const string volumeSliderName = "Part_VolumeSlider";
        private MediaElement player;
        private Button playButton;
        private Button pauseButton;
        private Button volumeButton;
        private Slider progressSlider;
        private Popup volumePopup;
        private Slider volumeSlider;

        #endregion

        public MediaPlayerElement()
        {
            IsVisibleChanged -= MediaPlayerElement_IsVisibleChanged;
            IsVisibleChanged += MediaPlayerElement_IsVisibleChanged;
        }
        
        /// <summary>
        /// Only becoming hidden is handled. The handler is async void, so during the 100 ms delay
        /// control returns to the dispatcher and other events can run before the second Pause.
        /// Setting the slider to 0 also seeks the clock back to the start through
        /// ProgressSlider_ValueChanged.
        /// </summary>
        private async void MediaPlayerElement_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue is bool isVisible && isVisible == false)
            {
                if (mediaClock != null)
                {
                    mediaClock?.Controller?.Pause();
                    await System.Threading.Tasks.Task.Delay(100);
                    mediaClock.Controller.Pause();
                    playButton.Visibility = Visibility.Visible;
                    progressSlider.Value = 0;
                    IsPlaying = false;
                }
            }
        }
        
        /// <summary>当控件模板被调用</summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            player = GetTemplateChild(playerName) as MediaElement;
            // Player_MediaOpened sets the slider range and applies Speed, so it must be hooked
            // before any clock is attached.
            player.MediaOpened += Player_MediaOpened;

            progressSlider = GetTemplateChild(progressSliderName) as Slider;
            playButton = GetTemplateChild(playButtonName) as Button;
            pauseButton = GetTemplateChild(pauseButtonName) as Button;
            volumeButton = GetTemplateChild(volumeButtonName) as Button;
            volumePopup = GetTemplateChild(volumePopupName) as Popup;
            volumeSlider = GetTemplateChild(volumeSliderName) as Slider;

            // Both buttons share one toggle, so the template decides which of them is shown
            // through playButton visibility.
            playButton.Click += PlayPauseButton_Click;
            pauseButton.Click += PlayPauseButton_Click;
            progressSlider.ValueChanged += ProgressSlider_ValueChanged;
            if (volumeButton != null)
                volumeButton.Click += VolumeButton_Click;
            PlayOrPauseCommand = new RelayCommand(() =>
            {
                PlayPauseButton_Click(null, null);
            });

            // The slider's Thumb exists only after the slider's own template is applied, so drag
            // handlers are attached on Loaded.
            progressSlider.Loaded += ProgressSlider_Loaded;

            //暂时保留音量功能
            if (volumeSlider != null)
                volumeSlider.Loaded += VolumeSlider_Loaded;

            // Runs last so the tick frequency reaches the volume slider that was just looked up.
            ChangeMaxVolume();
        }

        /// <summary>当媒体打开的时候，设置滑块的最大值</summary>
        private async void Player_MediaOpened(object sender, RoutedEventArgs e)
        {
            // With AutoPlay on, the clock is not paused here and keeps playing as begun.
            if (AutoPlay == false)
            {
                // With AutoPlay off and PreLoad on, the clock begun in ChangeSource is paused at
                // once, so preloading shows the media without playing it.
                if (PreLoad)
                {
                    mediaClock.Controller.Pause();
                    await System.Threading.Tasks.Task.Delay(100);
                    mediaClock.Controller.Pause();
                    playButton.Visibility = Visibility.Visible;
                    IsPlaying = false;
                }
            }
            mediaClock.Controller.SpeedRatio = Speed;
            // Example: a 2 minute 30 second file gives a maximum of 150000.
            progressSlider.Maximum = mediaClock.NaturalDuration.TimeSpan.TotalMilliseconds;
            IsProgressing = false;
        }
        
        private void VolumeSlider_Loaded(object sender, RoutedEventArgs e)
        {
            var thumb = GetThumbFromSlider(volumeSlider);
            // Removing first keeps exactly one handler even if Loaded fires more than once.
            thumb.DragCompleted -= Volume_DragCompleted;
            thumb.DragCompleted += Volume_DragCompleted;
        }

        private void Volume_DragCompleted(object sender, DragCompletedEventArgs e)
        {
            // Re-raised as a bubbling routed event from this control, so ancestors hear about the
            // volume only when a drag ends, not on every tick.
            var args = new RoutedEventArgs(MediaPlayerElement.VolumeDragCompletedEvent, this);
            RaiseEvent(args);
        }

        private void ProgressSlider_Loaded(object sender, RoutedEventArgs e)
        {
            Thumb thumb = GetThumbFromSlider(progressSlider);
            thumb.DragStarted += Thumb_DragStarted;
            thumb.DragCompleted += Thumb_DragCompleted;

            // Without preloading the media is not opened yet, so the range comes from Duration;
            // 12.5 seconds gives 12500.
            if (!PreLoad)
            {
                progressSlider.Maximum = Duration * 1000;
            }
        }

        /// <summary>音量按钮点击</summary>
        private void VolumeButton_Click(object sender, RoutedEventArgs e)
        {
            volumePopup.IsOpen = true;
        }

        /// <summary>滑块值变化的时候，设置播放进度</summary>
        private void ProgressSlider_ValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            // Seeks only for user-driven changes once the clock knows its length; ticks and
            // in-progress drags are filtered out by isSliderUpdating.
            if (!isSliderUpdating && mediaClock != null && mediaClock.NaturalDuration.HasTimeSpan)
            {
                // Slider milliseconds map straight to a position from the start; 65000 seeks to
                // 1:05.
                var to = TimeSpan.FromMilliseconds(progressSlider.Value);
                mediaClock.Controller.Seek(to, TimeSeekOrigin.BeginTime);
            }

            // Raised whether or not a seek happened.
            var args = new PositionChangedEventArgs(PositionChangedEvent, progressSlider.Value);
            RaiseEvent(args);
        }

        /// <summary>播放暂停</summary>
        private void PlayPauseButton_Click(object sender, RoutedEventArgs e)
        {
            //如果当前点击的元素不是上一个播放的元素
            if (lastPlayElement != this)
            {
                // Pauses and rewinds whichever other control played last, so only one plays at a
                // time.
                PauseLast();
            }
            // Loads the media lazily on first play; when Source has not changed this returns
            // without reloading.
            ChangeSource();
            // Still null when Source is empty or the template has not been applied.
            if (mediaClock == null)
                return;
            // A finished or stopped clock restarts from zero. MediaClock_CurrentStateInvalidated
            // pauses a clock that reaches Stopped or Filling, so Resume is needed after Begin to
            // clear that pause.
            if (mediaClock.CurrentState == ClockState.Filling || mediaClock.CurrentState == ClockState.Stopped)
            {
                mediaTimeline.BeginTime = TimeSpan.Zero;
                mediaClock.Controller.Begin();
                mediaClock.Controller.Resume();
            }
            else
            {
                if (mediaClock.IsPaused)
                {
                    mediaClock.Controller.Resume();
                    playButton.Visibility = Visibility.Collapsed;
                    IsPlaying = true;
                }
                else
                {
                    mediaClock.Controller.Pause();
                    playButton.Visibility = Visibility.Visible;
                    IsPlaying = false;
                }
            }
            // Recorded only when a clock exists, so a failed load leaves the previous element in
            // place.
            lastPlayElement = this;
        }

        #region Slider handlers

        private void Thumb_DragStarted(object sender, DragStartedEventArgs e)
        {
            isSliderUpdating = true;
        }

        private void Thumb_DragCompleted(object sender, DragCompletedEventArgs e)
        {
            isSliderUpdating = false;
            // Values changed during the drag were not sought, so this seeks once to the final
            // thumb position. The handler does not read its arguments, which is why null is
            // passed.
            ProgressSlider_ValueChanged(progressSlider, null);
        }

        private static Thumb GetThumbFromSlider(Slider slider)
        {
            // Forces the slider's template so PART_Track can be found. The result is null when the
            // template has no Track with that name.
            slider.ApplyTemplate();

            var track = slider.Template.FindName("PART_Track", slider) as Track;
            return track == null ? null : track.Thumb;
        }

        #endregion

        #region 属性设置

        public void ChangeSource()
        {
            // An empty Source does nothing here; clearing is handled in OnSourceChanged.
            if (!string.IsNullOrEmpty(Source))
            {
                var currentSource = Source;
                // The comparison is against the string the current timeline was created from, so
                // repeated calls with the same Source reuse the clock instead of reloading it.
                if (mediaTimeline?.Source?.AbsoluteUri != null
                    && currentSource.Equals(mediaTimeline?.Source?.OriginalString))
                {
                    return;
                }

                // Nothing loads before the template is applied; a later play click retries.
                if (player != null)
                {
                    IsProgressing = true;
                    player.ScrubbingEnabled = IsVideoMode;
                    // The old clock is stopped and its handlers removed, so its events no longer
                    // update this control.
                    if (mediaClock != null)
                    {
                        mediaClock.Controller.Stop();
                        mediaClock.Completed -= MediaClock_Completed;
                        mediaClock.CurrentStateInvalidated -= MediaClock_CurrentStateInvalidated;
                        mediaClock.CurrentTimeInvalidated -= MediaClock_CurrentTimeInvalidated;
                    }

                    // A null BeginTime keeps the timeline from starting on its own; it starts only
                    // at the Controller.Begin below.
                    mediaTimeline = new MediaTimeline(new Uri(currentSource)) { BeginTime = null };
                    mediaClock = mediaTimeline.CreateClock();
                    player.Clock = mediaClock;
                    // This raises ProgressSlider_ValueChanged, whose seek requires the new clock's
                    // natural duration.
                    progressSlider.Value = 0;
                    
                    mediaClock.Controller.Begin();
                    mediaClock.Completed += MediaClock_Completed;
                    mediaClock.CurrentStateInvalidated += MediaClock_CurrentStateInvalidated;
                    mediaClock.CurrentTimeInvalidated += MediaClock_CurrentTimeInvalidated;
                }
            }
        }

        /// <summary>源文件地址</summary>
        public string Source
        {
            get { return (string)GetValue(SourceProperty); }
            set { SetValue(SourceProperty, value); }
        }


        /// <summary>音量</summary>
        public double Volume
        {
            get { return (double)GetValue(VolumeProperty); }
            set { SetValue(VolumeProperty, value); }
        }

        /// <summary>媒体时长, 秒</summary>
        public double Duration
        {
            get { return (double)GetValue(DurationProperty); }
            set { SetValue(DurationProperty, value); }
        }

        private static void OnDurationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is MediaPlayerElement mediaPlayerElement)
            {
                // Skipped before the template is applied and when preloading, where MediaOpened
                // supplies the range.
                if (!mediaPlayerElement.PreLoad && mediaPlayerElement.progressSlider != null)
                {
                    mediaPlayerElement.progressSlider.Maximum = mediaPlayerElement.Duration * 1000;
                }
            }
        }


        /// <summary>最大音量</summary>
        public double MaxVolume
        {
            get { return (double)GetValue(MaxVolumeProperty); }
            set { SetValue(MaxVolumeProperty, value); }
        }


        /// <summary>是否正在播放</summary>
        public bool IsPlaying
        {
            get { return (bool)GetValue(IsPlayingProperty); }
            private set { SetValue(IsPlayingProperty, value); }
        }

        /// <summary>播放或暂停命令</summary>
        public RelayCommand PlayOrPauseCommand
        {
            get { return (RelayCommand)GetValue(PlayOrPauseCommandProperty); }
            set { SetValue(PlayOrPauseCommandProperty, value); }
        }

        /// <summary>显示播放时间</summary>
        public bool ShowTime
        {
            get { return (bool)GetValue(ShowTimeProperty); }
            set { SetValue(ShowTimeProperty, value); }
        }

        public bool IsVideoMode
        {
            get { return (bool)GetValue(IsVideoModeProperty); }
            set { SetValue(IsVideoModeProperty, value); }
        }
        public bool IsProgressing
        {
            get { return (bool)GetValue(IsProgressingProperty); }
            set { SetValue(IsProgressingProperty, value); }
        }

        public double Speed
        {
            get { return (double)GetValue(SpeedProperty); }
            set { SetValue(SpeedProperty, value); }
        }

        private static void OnSpeedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Applied live to a loaded clock; otherwise Player_MediaOpened picks it up.
            if (d is MediaPlayerElement mediaPlayerElement && mediaPlayerElement.mediaClock != null && e.NewValue is double speed)
            {
                mediaPlayerElement.mediaClock.Controller.SpeedRatio = speed;
            }
        }

        public event RoutedEventHandler VolumeDragCompleted
        {
            add { AddHandler(VolumeDragCompletedEvent, value); }
            remove { RemoveHandler(VolumeDragCompletedEvent, value); }
        }

        public event RoutedEventHandler PositionChanged
        {
            add { AddHandler(PositionChangedEvent, value); }
            remove { RemoveHandler(PositionChangedEvent, value); }
        }

        public bool AutoPlay
        {
            get { return (bool)GetValue(AutoPlayProperty); }
            set { SetValue(AutoPlayProperty, value); }
        }

        public bool PreLoad
        {
            get { return (bool)GetValue(PreLoadProperty); }
            set { SetValue(PreLoadProperty, value); }
        }



        /// <summary>当最大音量改变</summary>
        private static void OnMaxVolumeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var element = d as MediaPlayerElement;
            if (element != null)
            {
                element.ChangeMaxVolume();
            }
        }
        private void ChangeMaxVolume()
        {
            // Example: MaxVolume 1.0 gives a tick frequency of 0.01 and a Volume of 0.5.
            var ratio = MaxVolume / 100;
            if (volumeSlider != null)
            {
                volumeSlider.TickFrequency = ratio;
            }
            Volume = MaxVolume / 2;
        }

        /// <summary>
        /// Writes the slider, whose ValueChanged handler performs the seek, so the template must
        /// already be applied.
        /// </summary>
        public void Seek(double milliseconds)
        {
            progressSlider.Value = milliseconds;
        }
        /// <summary>源文件地址改变</summary>
        private static void OnSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var element = d as MediaPlayerElement;
            if (element == null)
                return;

            if (!string.IsNullOrEmpty(element.Source))
            {
                Uri uri = new Uri(element.Source);
                string localPath = uri.LocalPath;
                // Lowercased so case does not matter; "C:\clips\Intro.MP4" gives ".mp4" and video
                // mode.
                string ext = System.IO.Path.GetExtension(localPath).ToLowerInvariant();

                if (ext == ".mp4"
                || ext == ".mov"
                || ext == ".mkv"
                || ext == ".webm"
                || ext == ".mkv"
                    )
                {
                    element.IsVideoMode = true;
                }
                else if (ext == ".mp3"
                    || ext == ".flac"
                    || ext == ".wav"
                    || ext == ".m4a"
                    )
                {
                    element.IsVideoMode = false;
                }

                // Preloading loads the media now; otherwise only the slider is reset to the range
                // from Duration, and loading waits for the first play.
                if (element.PreLoad)
                {
                    element.ChangeSource();
                }
                else
                {
                    if (element.progressSlider != null)
                    {
                        element.progressSlider.Minimum = 0;
                        element.progressSlider.Value = 0;
                        element.progressSlider.Maximum = element.Duration * 1000;
                    }
                }
            }
            else
            {
                // Clearing Source stops playback, detaches the clock from the player and rewinds
                // the slider.
                element.mediaClock?.Controller?.Stop();
                element.IsProgressing = false;
                if (element.player != null)
                {
                    element.player.Clock = null;
                }

                if (element.progressSlider != null)
                {
                    element.progressSlider.Minimum = 0;
                    element.progressSlider.Value = 0;
                }
            }
        }

        #endregion

        /// <summary>当内容播放结束后，设置播放按钮为可见状态</summary>
        private void MediaClock_Completed(object sender, EventArgs e)
        {
            playButton.Visibility = Visibility.Visible;

            // Rewinds to the start so the next play begins from the beginning.
            mediaClock.Controller.Seek(TimeSpan.Zero, TimeSeekOrigin.BeginTime);

            IsPlaying = false;
        }

        /// <summary>展现状态改变</summary>
        private void MediaClock_CurrentStateInvalidated(object sender, EventArgs e)
        {
            // The extra Pause on Stopped or Filling leaves the clock paused, which is why the
            // restart branch of PlayPauseButton_Click calls Resume.
            if (mediaClock.IsPaused || mediaClock.CurrentState == ClockState.Stopped || mediaClock.CurrentState == ClockState.Filling)
            {
                playButton.Visibility = Visibility.Visible;
                IsPlaying = false;
                mediaClock.Controller.Pause();
            }
            else
            {
                playButton.Visibility = Visibility.Collapsed;
                IsPlaying = true;
            }
        }

        /// <summary>当前时间改变，设置进度条的值</summary>
        private void MediaClock_CurrentTimeInvalidated(object sender, EventArgs e)
        {
            // Skipped while the user drags. The guard stays set while writing, so the write does
            // not seek back into the clock. The maximum is refreshed on every tick once the length
            // is known.
            if (!isSliderUpdating && mediaClock.CurrentTime.HasValue && mediaClock.NaturalDuration.HasTimeSpan)
            {
                isSliderUpdating = true;
                progressSlider.Maximum = mediaClock.NaturalDuration.TimeSpan.TotalMilliseconds;
                progressSlider.Value = mediaClock.CurrentTime.Value.TotalMilliseconds;
                isSliderUpdating = false;
            }
        }

        /// <summary>暂停上一个播放中的视频</summary>
        internal static void PauseLast()
        {
            // Setting the slider to 0 also rewinds that control's clock through its ValueChanged
            // handler.
            if (lastPlayElement != null)
            {
                lastPlayElement?.mediaClock?.Controller?.Pause();
                lastPlayElement.playButton.Visibility = Visibility.Visible;
                lastPlayElement.progressSlider.Value = 0;
                lastPlayElement.IsPlaying = false;
            }
        }
        internal static void Close()
        {
            if (lastPlayElement != null)
            {
                // Stops and closes the last-used player and drops its reference, so ChangeSource
                // on that control skips loading afterwards. lastPlayElement itself stays set.
                lastPlayElement?.mediaClock?.Controller?.Stop();
                lastPlayElement?.player?.Close();
                lastPlayElement.player = null;
                lastPlayElement.playButton.Visibility = Visibility.Visible;
                lastPlayElement.progressSlider.Value = 0;
                lastPlayElement.IsPlaying = false;
                lastPlayElement.UpdateLayout();
            }
        }
    }
}
