/*
 * Drives a video editor window that pairs a filterable, sortable library of recordings,
 * screenshots and imported files with a player, a trim selection, and export, upload, rename,
 * delete, merge and screenshot actions. Choosing EditSource sets FilePath, then OnFilePathChanged
 * loads media info and initializes the player, then UpdateEditInfo copies bitrate, frame rate and
 * duration and starts playback. The trim range is held twice: as millisecond
 * SelectionStart/SelectionEnd and as whole-second SelectionStartTime/SelectionEndTime.
 * OnPropertyChanged keeps each pair in step under the IsCanChange guard. Exports build a
 * VideoConverter, wrap it in a VideoExportControlViewModel, raise StartingConvert so the host can
 * show it, and then start it. The host plugs in through the public Func and Action members, most
 * of which start as empty lambdas.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.CommNative;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.EditImp;
using Zenvitor.ScreenRecorderPro3.Models.Interface;
using Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;
using Zenvitor.ScreenRecorderPro3.Protocols;
using Zenvitor.ScreenRecorderPro3.ThirdParty;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.ScreenRecorderPro3.ViewModels.DialogViewModels;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Resources;
using Zenvitor.Utils.ScreenshotLight;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// Members such as VideoPlayer, Duration, CurrentTime, PlaySpeed, SeekTo, PauseCommand and
    /// StartCommand are not declared here, so they come from the VideoPlayWindowViewModel base;
    /// this class adds editing, library and export behaviour on top of that player state.
    /// </summary>
    class VideoEditWindowViewModel : VideoPlayWindowViewModel
    {
        /// <summary>
        /// Re-entrancy guard for the millisecond/second selection sync. OnPropertyChanged clears it
        /// while it writes the partner property, so the partner's own change event does not write
        /// back. Without it, setting SelectionStart to 12345 would set SelectionStartTime to 12,
        /// and that change would then round SelectionStart down to 12000.
        /// </summary>
        public bool IsCanChange = true;
        /// <summary>
        /// Set by PopupMouseLeftDownCommand and consumed by the next SelectionStart or SelectionEnd
        /// change. A press followed by a drag is therefore counted once in the drag statistic, and
        /// the flag is cleared again.
        /// </summary>
        private bool isLdProgressLeftClicked;

        private WindowState windowState;
        private bool isChoosingWatermark;
        private bool isChoosingSort;
        private bool isChoosingAudioVolumn;
        private bool isChoosingExportFile;
        private bool isChoosingPlaySpeed;
        private bool btnEditVisibility;

        // 编辑视频范围区域
        private double selectionStart;
        /// <summary>
        /// Whole-second mirror of selectionStart, produced by integer truncation of the millisecond
        /// value; the same pairing holds for selectionEndTime below.
        /// </summary>
        private int selectionStartTime;
        private double selectionEnd;
        private int selectionEndTime;
        private bool hasSelection; //是否有有效的选中区域
        private bool shouldBeStop;
        private double watermarkCanvasHeight;
        private double watermarkCanvasWidth;
        //水印设置窗口
        private EditInfo editTitleCreditsInfo;
        private bool masked;
        private bool isShare;
        public SortOrDescByEnum IsSortByDesc; // 降序     
        public SortByEnum IsSortBy = SortByEnum.SortByDate;

        /// <summary>
        /// Each event starts as an empty lambda, so it can be raised without a null check.
        /// Subscribers receive the control view model before this class executes its
        /// StartConvertCommand.
        /// </summary>
        public event Action<VideoCompressingControlViewModel> StaringFileCompression = a => { };
        public event Action<VideoRenewControlViewModel> StaringFileRenew = a => { };
        public event Action<VideoExportControlViewModel> StartingConvert = a => { };
        public event Action FileRenewBuy = () => { };

        private ILog log = LogManager.GetLogger(typeof(VideoEditWindowViewModel));

        public VideoEditWindowViewModel()
        {
            Logo = ImageResFileHelper.GetSvgImage("editEdit");
            SubTitle = FileDirectoryHelper.GetFileName(FilePath);

            // RecordAVFileList reports changes by property name; RePropertyChanged relays only the
            // RecFileList name so bindings to RecFileList re-read it.
            RecordAVFileList.PropertyChanged += RePropertyChanged;

            ExportCommand = new RelayCommand(ExportCommandImp);
            TextWaterMarkCommand = new RelayCommand(TextWaterMarkCommandImp);
            ImageWaterMarkCommand = new RelayCommand(ImageWaterMarkCommandImp);
            WatermarkCommand = new RelayCommand(WatermarkCommandImp);
            TitlesAndCreditsCommand = new RelayCommand(TitlesAndCreditsCommandImp);
            StartEditCommand = new RelayCommand(StartEditCommandImp);
            // Masked is raised around the purchase call, so the overlay bound to it stays up while
            // RenewCommandImpl runs and is dropped only after it returns.
            RenewCommand1 = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_shopping_vip_editer", 1);
                Masked = true;
                RenewCommandImpl();
                Masked = false;
            });
            PopupMouseLeftDownCommand = new RelayCommand(PopupMouseLeftDownCommandImp);

            ViewRecFileCommand = new RelayCommand<object>(param => { ViewRecFileCommandImpl(param); });
            BeginRecEditNameCommand = new RelayCommand<object>(param => { BeginRecEditNameCommandImpl(param); });
            CompressRecFileCommand = new RelayCommand<object>(param => { CompressRecFileCommandImpl(param); });
            EditRecFileCommand = new RelayCommand<object>(param => { EditRecFileCommandImpl(param); });
            DeleteRecFileCommand = new RelayCommand<object>(param => { DeleteRecFileCommandImpl(param); });
            OpenRecFolderCommand = new RelayCommand<object>(param => { OpenRecFolderCommandImpl(param); });
            ImportVideoCommand = new RelayCommand(() => { ImportVideoCommandImpl(); });
            FullscreenCommand = new RelayCommand(() => { FullscreenCommandImpl(); });
            VolumeChangeCommand = new RelayCommand<string>(param => { VolumeChangeCommandImp(param); });
            MergeVideoCommand = new RelayCommand<object>(param => { MergeVideoCommandImpl(param); });
            UploadRecFileCommand = new RelayCommand<object>(param => { UploadRecFileCommandImpl(param); });
            VideoEditingCommand = new RelayCommand<object>(param => { VideoEditingCommandImpl(param); });
            ReturnCommand = new RelayCommand(() => { ReturnCommandImpl(); });
            DoubleClickCommand = new RelayCommand<object>(param => { DoubleClickCommandImpl(param); });
            RenewFileCommand = new RelayCommand<object>(param => { RenewFileCommandImpl(param); });
            SortCommand = new RelayCommand<object>(param => { SortCommandImpl(param); });
            ChoosingPlaySpeedCommand = new RelayCommand(() => { IsChoosingPlaySpeed = true; });
            SetPlaySpeedCommand = new RelayCommand<string>(param => { SetPlaySpeedCommandImp(param); });
            ExportAudioCommand = new RelayCommand(() => { ExportAudioCommandImp(); });
            QuestionnaireCommand = new RelayCommand(() => { QuestionnaireCommandImpl(); });
            StartRecordingCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_recording_editer", "1");
                ViewModelLocator.Instance.Main.MainRecControl.UIRecOptions.StartOrStopRecording();
            });
            UploadCommand = new RelayCommand<object>(param => { UploadCommandCommandImpl(param); });
            ExportCloudCommand = new RelayCommand(ExportCloudCommandImpl);
            CopyFileCommand = new RelayCommand(CopyFileCommandImpl);
            JumpWebTrimVideoCommand = new RelayCommand(JumpWebTrimVideoCommandImpl);
            OpenCloudCommand = new RelayCommand(OpenCloudCommandImpl);
            HDPlayCommand = new RelayCommand(HDPlayCommandImpl);
            // FileRenewBuy is handed to RegisterMgr.WarnTrial by RenewFileCommandImpl; subscribing
            // here routes that callback to OnFileRenewBuy.
            FileRenewBuy += OnFileRenewBuy;


            // The class listens to its own PropertyChanged. Most cross-property logic (selection
            // sync, source loading, merge enabling, view refresh) therefore lives in
            // OnPropertyChanged rather than in the setters, and it runs after every Set that
            // actually changes a value.
            PropertyChanged += OnPropertyChanged;
            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;
            // BehaviorStatistics can raise or drop the overlay from outside through MaskedAction,
            // which simply copies the flag into Masked.
            BehaviorStatistics.MaskedAction += MaskedActionChanged;
            UIRecOptions.Instance.AdminSatrt += OnAdminSatrt;

            // 编辑界面优化相关
            this.View = CollectionViewSource.GetDefaultView(RecFileList);
            (this.View as ListCollectionView).NewItemPlaceholderPosition = NewItemPlaceholderPosition.None;
            // 绑定一个过滤器
            this.View.Filter = o => { return this.MaterialType == 0 || Convert.ToInt32((o as RecordAVFile).FileType) == this.MaterialType; };

            // The filter set just above keeps every item when MaterialType is 0; otherwise it
            // keeps only items whose FileType, converted to int, equals MaterialType. ViewRefresh
            // then applies the initial CreateTime descending sort and fills the per-kind counters
            // before the list is first shown.
            ViewRefresh();

            // Await 相关提示的控制
            if (Account.IsLogged && !AppSettings.UploadFirst && App.ShowLuka)
                this.OpenCloudVisibility = Visibility.Visible;

            // Read once at construction; later changes to AppSettings.IsEditVisibility do not
            // reach this property unless it is set again.
            BtnEditVisibility = AppSettings.IsEditVisibility;
        }

        #region Properties

        /// <summary>
        /// Supplied by the view. Each export calls it once and passes the resulting stream to
        /// VideoConverter; when it is unset, the null-conditional call yields null and the
        /// converter receives null.
        /// </summary>
        public Func<MemoryStream> GetWatermarkImageCallback { get; set; }
        /// <summary>
        /// Supplied by the view and read once per export, just like the image callback; an unset
        /// delegate gives a null RemoveRound.
        /// </summary>
        public Func<string> GetRemoveWaterMarkRound { get; set; }
        /// <summary>
        /// Empty unless App.IsEvviria is set; the purchase paths fall back to
        /// BehaviorStatistics.GetEvviriaBuyParam when it is empty.
        /// </summary>
        public string EvviriaBuyParm
        {
            get
            {
                if (App.IsEvviria)
                    return BehaviorStatistics.GetEvviriaBuyParam();

                return "";
            }
        }

        public bool ShowForWPS
        {
            get { return App.IsWPS; }
        }

        // 播放暂停工具栏
        public override bool PlayerPauseOnStart
        {
            get { return true; }
        }

        // --------------------------------------绑定属性---------------------------------------------------

        // ------通用属性-------

        private bool isAllChecked = true;
        public bool IsAllChecked
        {
            get { return isAllChecked; }
            set { Set(() => this.IsAllChecked, ref isAllChecked, value); }
        }

        public WindowState WindowState
        {
            get { return windowState; }
            set { Set(() => this.WindowState, ref windowState, value); }
        }

        /// <summary>
        /// Captured from the main view model when this object is built. Later changes on Main are
        /// not seen here unless ShowOrder is set.
        /// </summary>
        private bool showOrder = ViewModelLocator.Instance.Main.ShowOrder;
        public bool ShowOrder
        {
            // Evviria builds always show the order entry. WPS builds never do unless they are also
            // Evviria.
            get { return (showOrder && !App.IsWPS) || App.IsEvviria; }
            set { Set(() => this.ShowOrder, ref showOrder, value); }
        }

        private bool isPopupOpenLeft = true;
        public bool IsPopupOpenLeft
        {
            get { return isPopupOpenLeft; }
            set { Set(() => this.IsPopupOpenLeft, ref isPopupOpenLeft, value); }
        }

        public System.Windows.Thickness Offset = new System.Windows.Thickness(11, 1, 0, 0);
        private bool isPopupOpenRight = true;
        public bool IsPopupOpenRight
        {
            get { return isPopupOpenRight; }
            set { Set(() => this.IsPopupOpenRight, ref isPopupOpenRight, value); }
        }

        public bool IsChoosingWatermark
        {
            get { return isChoosingWatermark; }
            set { Set(() => this.IsChoosingWatermark, ref isChoosingWatermark, value); }
        }

        public bool IsChoosingSort
        {
            get { return isChoosingSort; }
            set { Set(() => this.IsChoosingSort, ref isChoosingSort, value); }
        }

        public bool IsChoosingAudioVolumn
        {
            get { return isChoosingAudioVolumn; }
            set { Set(() => this.IsChoosingAudioVolumn, ref isChoosingAudioVolumn, value); }
        }

        public bool IsChoosingExportFile
        {
            get { return isChoosingExportFile; }
            set { Set(() => this.IsChoosingExportFile, ref isChoosingExportFile, value); }
        }

        public bool IsChoosingPlaySpeed
        {
            get { return isChoosingPlaySpeed; }
            set { Set(() => this.IsChoosingPlaySpeed, ref isChoosingPlaySpeed, value); }
        }

        public bool BtnEditVisibility
        {
            get { return btnEditVisibility; }
            set { Set(() => this.BtnEditVisibility, ref btnEditVisibility, value); }
        }

        // -------编辑标签--------
        public double SelectionStart
        {
            get { return selectionStart; }
            set { Set(() => this.SelectionStart, ref selectionStart, value); }
        }

        /// <summary>
        /// TimeValidate refuses a start beyond Duration/1000 or beyond SelectionEndTime. A refused
        /// value is dropped with no field change and no notification. For Duration 90000 and
        /// SelectionEndTime 50, the values 91 and 60 are refused and 30 is accepted.
        /// </summary>
        public int SelectionStartTime
        {
            get { return selectionStartTime; }
            set
            {
                if (TimeValidate("SelectionStartTime", value))
                {
                    Set(() => this.SelectionStartTime, ref selectionStartTime, value);
                }
            }
        }

        private Visibility thumbVisibility = Visibility.Collapsed;
        public Visibility ThumbVisibility
        {
            get { return thumbVisibility; }
            set { Set(() => this.ThumbVisibility, ref thumbVisibility, value); }
        }

        private Visibility openCloudVisibility = Visibility.Collapsed;
        public Visibility OpenCloudVisibility
        {
            get { return openCloudVisibility; }
            set { Set(() => this.OpenCloudVisibility, ref openCloudVisibility, value); }
        }

        public double SelectionEnd
        {
            get { return selectionEnd; }
            set { Set(() => this.SelectionEnd, ref selectionEnd, value); }
        }

        /// <summary>
        /// TimeValidate refuses an end beyond Duration/1000 or below SelectionStartTime. With
        /// Duration 90000 and SelectionStartTime 10, the value 95 is refused, 5 is refused, and 40
        /// is accepted and then copied into SelectionEnd as 40000.
        /// </summary>
        public int SelectionEndTime
        {
            get { return selectionEndTime; }
            set
            {
                if (TimeValidate("SelectionEndTime", value))
                {
                    Set(() => this.SelectionEndTime, ref selectionEndTime, value);
                }
            }
        }

        /// <summary>
        /// Recomputed whenever either end of the selection moves. It is true when the span is at
        /// least AppSettings.EditSeekAccuracy.
        /// </summary>
        public bool HasSelection
        {
            get { return hasSelection; }
            set { Set(() => this.HasSelection, ref hasSelection, value); }
        }

        /// <summary>
        /// Written only by UpdateValueLocation, just before playback starts from the edit button.
        /// </summary>
        public bool ShouldBeStop
        {
            get { return shouldBeStop; }
            set { Set(() => this.ShouldBeStop, ref shouldBeStop, value); }
        }

        private bool isStretch2 = true;
        public bool IsStretch2
        {
            get { return isStretch2; }
            set { Set(() => this.IsStretch2, ref isStretch2, value); }
        }

        public double WatermarkCanvasHeight
        {
            get { return watermarkCanvasHeight; }
            set { Set(() => this.WatermarkCanvasHeight, ref watermarkCanvasHeight, value); }
        }

        public double WatermarkCanvasWidth
        {
            get { return watermarkCanvasWidth; }
            set { Set(() => this.WatermarkCanvasWidth, ref watermarkCanvasWidth, value); }
        }

        // -----------用于编辑标题和片尾----------
        public EditInfo EditTitleCreditsInfo
        {
            get { return editTitleCreditsInfo; }
            set { Set(() => this.EditTitleCreditsInfo, ref editTitleCreditsInfo, value); }
        }

        // -----------遮罩----------
        public bool Masked
        {
            get { return masked; }
            set { Set(() => this.Masked, ref masked, value); }
        }

        // 分享
        public bool IsShare
        {
            get { return isShare; }
            set { Set(() => this.IsShare, ref isShare, value); }
        }

        /// <summary>
        /// Evaluated once at construction from the region setting or the current localization, not
        /// re-read when the language changes.
        /// </summary>
        bool isChinese = Config.IsChineseRegion || Localization.Localization.Instance.IsCHS;
        public bool IsChinese
        {
            get { return isChinese; }
            set { Set(() => this.IsChinese, ref isChinese, value); }
        }

        // -----------重命名----------
        public Action RenameRefresh = () => { };

        #endregion

        #region Commands

        public ICommand ExportCommand { get; private set; }

        public ICommand TextWaterMarkCommand { get; private set; }

        public ICommand ImageWaterMarkCommand { get; private set; }

        public ICommand WatermarkCommand { get; private set; }

        public ICommand TitlesAndCreditsCommand { get; private set; }

        public ICommand StartEditCommand { get; private set; }

        public ICommand PopupMouseLeftDownCommand { get; private set; }

        public ICommand RenewCommand1 { get; private set; }

        public ICommand ImportVideoCommand { get; private set; }

        public ICommand DoubleClickCommand { get; private set; }

        public ICommand StartRecordingCommand { get; private set; }

        public ICommand ChoosingPlaySpeedCommand { get; private set; }

        public ICommand SetPlaySpeedCommand { get; private set; }

        public ICommand ExportAudioCommand { get; private set; }

        public ICommand QuestionnaireCommand { get; private set; }

        public ICommand UploadCommand { get; private set; }

        public ICommand ExportCloudCommand { get; private set; }

        public ICommand CopyFileCommand { get; private set; }

        public ICommand JumpWebTrimVideoCommand { get; private set; }

        public ICommand OpenCloudCommand { get; private set; }

        /// <summary>
        /// Exports the trim selection. The registration prompt below appears only for App.IsWPS or
        /// App.IsEvviria builds and does not stop the export; unregistered builds that continue a
        /// trial get the length cap further down instead.
        /// </summary>
        private void ExportCommandImp()
        {
            IsChoosingExportFile = false;
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_export_editer", 1);
            if (!RegisterMgr.IsRegistered)
            {
                if (App.IsWPS)
                {
                    RegisterMgr.WarnWpsTrial(WpsTrialTipDialogViewModel.ContentType.EditSave, "edit", this);
                }
                else if (App.IsEvviria)
                {
                    RegisterMgr.WarnWpsTrial(EvviriaTrialTipDialogViewModel.ContentType.EditSave, "edit", this);
                }
            }
            PauseCommand?.Execute(null);

            string destFile = FileNameHelper.GetExportFileName("Edit", "", true);

            // An empty name from GetExportFileName ends the export before anything is built or
            // started.
            if (string.IsNullOrEmpty(destFile))
            {
                return;
            }

            double endTime = SelectionEnd;
            // Selection values are milliseconds, so unregistered trial exports keep at most 60000
            // ms from the start. For a selection from 10000 to 100000 the span is 90000, so
            // endTime becomes 70000; for 10000 to 40000 it stays 40000.
            if (!RegisterMgr.IsRegistered && RegisterMgr.TrialRecContinue)
            {
                double maxDuration = 60000;
                endTime = (SelectionEnd - SelectionStart > maxDuration ? maxDuration : (SelectionEnd - SelectionStart)) + SelectionStart;
            }

            BehaviorStatistics.RealTimeSetDataNew("clicks_of_export_start_video", "1");
            // Both view callbacks are read once here, so the watermark that is exported is the one
            // present when the button was pressed.
            string removeRound = GetRemoveWaterMarkRound?.Invoke();
            var imageStream = GetWatermarkImageCallback?.Invoke();
            // The title and credits images are sized to the source frame and written to disk
            // before the converter below copies their paths; without EditTitleCreditsInfo, both
            // paths are empty strings.
            if (EditTitleCreditsInfo != null)
            {
                EditTitleCreditsInfo.ImageSize = new Size(this.VideoInfo.FileWidth, VideoInfo.FileHeight);
                EditTitleCreditsInfo.SaveImageFile();
            }

            var converter = new VideoConverter()
            {
                SrcFile = FilePath,
                DstFile = destFile,
                StartTime = (long)SelectionStart,
                EndTime = (long)endTime,
                VideoBitrate = VideoBitrate,
                VideoFps = VideoFrameRate,
                WatermarkImageStream = imageStream,
                RemoveRound = removeRound,
                VideoWidth = (int)VideoInfo.FileWidth,
                VideoHeight = (int)VideoInfo.FileHeight,
                HeadImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.HeadImagePath,
                TailImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.TailImagePath
            };

            // The converter pulls the current playback speed through GetVedioSpeed rather than
            // receiving a fixed value.
            converter.GetVedioSpeed += GetVedioSpeed;
            var content = new VideoExportControlViewModel(converter) { EditWindowVM = this };

            // StartingConvert is raised before StartConvertCommand runs, so the host has the
            // progress view model before conversion begins.
            StartingConvert(content);
            content.StartConvertCommand.Execute(null);
        }

        /// <summary>
        /// Extracts audio from the whole file, from 0 to Duration, whatever the trim selection is.
        /// It reuses the same VideoConverter setup with an .mp3 target and proposes a free name in
        /// the last export folder.
        /// </summary>
        private void ExportAudioCommandImp()
        {
            PauseCommand?.Execute(null);
            string destFile = "";
            string strExportFile = Path.GetFileNameWithoutExtension(EditSource.FullPath);
            string exportDir = AppSettings.ExportSaveDir;
            string fileName = "";

            // Proposes the first free numbered name in ExportSaveDir. A source named clip.mp4
            // gives "clip (1).mp3", or "clip (2).mp3" if that already exists. If every candidate
            // up to 9999 exists, the last name tried is proposed.
            int i = 1;
            while (i < 10000)
            {
                string.Format("{0} ({1})", strExportFile, i);
                fileName = string.Format("{0} ({1}){2}", strExportFile, i++, ".mp3");
                if (!File.Exists(exportDir + "\\" + fileName))
                {
                    break;
                }
            }

            SaveFileDialog sd = new SaveFileDialog();
            sd.Filter = "audio file |*.mp3";
            sd.InitialDirectory = exportDir;
            sd.FileName = fileName;

            // A confirmed dialog stores its folder back into ExportSaveDir, so the next audio
            // export opens there; a cancelled dialog leaves destFile empty and the method returns.
            if (sd.ShowDialog() == true)
            {
                destFile = sd.FileName;
                AppSettings.ExportSaveDir = Path.GetDirectoryName(sd.FileName);
            }
            else
            {
                destFile = "";
            }
            if (string.IsNullOrEmpty(destFile))
            {
                return;
            }

            string removeRound = GetRemoveWaterMarkRound?.Invoke();
            var imageStream = GetWatermarkImageCallback?.Invoke();
            var converter = new VideoConverter()
            {
                SrcFile = FilePath,
                DstFile = destFile,
                StartTime = 0,
                EndTime = Duration,
                VideoBitrate = VideoBitrate,
                VideoFps = VideoFrameRate,
                WatermarkImageStream = imageStream,
                RemoveRound = removeRound,
                VideoWidth = (int)VideoInfo.FileWidth,
                VideoHeight = (int)VideoInfo.FileHeight,
                HeadImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.HeadImagePath,
                TailImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.TailImagePath
            };

            converter.GetVedioSpeed += GetVedioSpeed;
            var content = new VideoExportControlViewModel(converter) { EditWindowVM = this };
            // Unlike the video export, the audio export progress view can minimize the editor
            // window through MinCommand.
            content.MinWindow += () => MinCommand?.Execute(null);

            StartingConvert(content);
            content.StartConvertCommand.Execute(null);
        }

        private void QuestionnaireCommandImpl()
        {
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_questionnaire", "1");
            Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.QuestionnaireUrl);
        }

        private void TextWaterMarkCommandImp()
        {
        }

        private void ImageWaterMarkCommandImp()
        {
        }

        /// <summary>
        /// Only opens the watermark chooser; the actual watermark reaches the export through
        /// GetWatermarkImageCallback.
        /// </summary>
        private void WatermarkCommandImp()
        {
            IsChoosingWatermark = true;
        }

        /// <summary>
        /// Creates the title/credits model on first use and sizes its images to the source frame.
        /// ExportCommandImp sets the size again before saving, so a source change between the two
        /// calls is still honoured at export.
        /// </summary>
        private void TitlesAndCreditsCommandImp()
        {
            if (EditTitleCreditsInfo == null)
            {
                EditTitleCreditsInfo = new EditInfo();
            }
            if (VideoInfo != null)
            {
                EditTitleCreditsInfo.ImageSize = new Size(this.VideoInfo.FileWidth, VideoInfo.FileHeight);
            }
        }

        /// <summary>
        /// UpdateValueLocation runs first, so a playhead sitting exactly at SelectionEnd is rewound
        /// to SelectionStart before playback. A paused player resumes where it was; otherwise
        /// playback starts anew.
        /// </summary>
        private void StartEditCommandImp()
        {
            if (VideoPlayer != null)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_view_editer", 1);
                UpdateValueLocation();
                if (IsPaused)
                {
                    VideoPlayer.Resume();
                }
                else
                {
                    VideoPlayer.Start(true);
                }
            }
        }

        private void PopupMouseLeftDownCommandImp()
        {
            isLdProgressLeftClicked = true;
        }

        /// <summary>
        /// 打开购买页
        /// </summary>
        private void RenewCommandImpl()
        {
            if (App.IsEvviria)
            {
                // Outside Evviria builds this uses the native pay dialog; here the purchase
                // parameter comes from EvviriaBuyParm, or from BehaviorStatistics when that is
                // empty.
                EvviriaModel.Purchase(string.IsNullOrEmpty(EvviriaBuyParm) ? BehaviorStatistics.GetEvviriaBuyParam() : EvviriaBuyParm);
            }
            else
            {
                // The shared CommWindowInfo.Handle is pointed at the current account window for
                // the duration of DisplayPay and then set back to the main window handle. Other
                // native calls that read it therefore see the main window again afterwards.
                CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayPay(PurchaseSource.MainWindow);
                CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }
        }

        #endregion

        #region Fucntions

        /// <summary>
        /// Callback from the player, wired in OnFilePathChanged. Only event code 32 is acted on,
        /// and only while a screenshot path is pending. The path is cleared whether or not the file
        /// exists, so a later event of the same code does nothing until TakeCurrentScreenshot sets
        /// a new path.
        /// </summary>
        public void WXFfmpegCallBack(uint iEvent, string wszMsg)
        {
            if (iEvent == 32 && !string.IsNullOrWhiteSpace(screenshotPath))
            {
                if (File.Exists(screenshotPath))
                {
                    // Dispatcher.Invoke runs the list refresh, tip and clipboard work on the UI
                    // thread and blocks the calling thread until that work finishes.
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        Zenvitor.Utils.ScreenshotLight.Screenshot.OnScreenshotFileSavedCallback?.Invoke(screenshotPath);
                        ViewRefresh();
                        LocateFile(EditSource);
                        SetTipAnimotion?.Invoke(Lang.Get("ScreenshotTipSuccess", false, false) ?? "");

                        // The screenshot is placed on the clipboard as a file drop, together with
                        // an extra "ttt" format holding the fixed four-byte stream below.
                        // CaptureImageCallback repeats this exact sequence.
                        DataObject data = new DataObject(DataFormats.FileDrop, new[] { screenshotPath });
                        MemoryStream memo = new MemoryStream(4);
                        byte[] bytes = new byte[] { (byte)5, (byte)0, (byte)0, (byte)0 };
                        memo.Write(bytes, 0, bytes.Length);
                        data.SetData("ttt", memo);
                        Clipboard.SetDataObject(data);
                    }));
                }
                screenshotPath = "";
            }
        }

        /// <summary>
        /// Validates the whole-second selection inputs against Duration/1000 and against the
        /// opposite end. Equal start and end pass, and unknown property names always pass. With
        /// Duration 61500, the limit is 61 because of integer division.
        /// </summary>
        public bool TimeValidate(string propertyName, int value)
        {
            bool vret = true;
            switch (propertyName)
            {
                case "SelectionStartTime":
                    if (value > Duration / 1000 || value > SelectionEndTime)
                    {
                        vret = false;
                    }
                    break;
                case "SelectionEndTime":
                    if (value > Duration / 1000 || value < SelectionStartTime)
                    {
                        vret = false;
                    }
                    break;
                default:
                    break;
            }
            return vret;
        }

        public void MaskedActionChanged(bool mask)
        {
            Masked = mask;
        }

        /// <summary>
        /// Raised by UIRecOptions and may arrive off the UI thread, hence the dispatcher. The
        /// "always" checkbox starts ticked and is saved only when the user answers Yes. That answer
        /// also sets the restart flags and runs the main ExitCommand.
        /// </summary>
        public void OnAdminSatrt()
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                bool alwaysRun = true;
                if (MessageBoxDialogHelper.Show(this, Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("FileNotCreat") + "\n" + Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("IfRunAsAdmin"), "",
                    MessageBoxButton.YesNo, MessageBoxImage.Question, ref alwaysRun, Zenvitor.ScreenRecorderPro3.Localization.Localization.Get("AlwaysRunAsAdmin")) == MessageBoxResult.Yes)
                {
                    AppSettings.RunAsAdminAlways = alwaysRun;
                    App.RunAsAdmin = true;
                    LastRecord.IsGameOn = true;
                    ViewModelLocator.Instance.Main.ExitCommand?.Execute(null);
                }
            });
        }

        /// <summary>
        /// Speed as an integer percentage for the converter: 1.25 gives 125 and 0.5 gives 50, with
        /// any fractional percent truncated.
        /// </summary>
        public int GetVedioSpeed()
        {
            return (int)(PlaySpeed * 100);
        }

        /// <summary>
        /// Keeps playback inside the selection. Once CurrentTime reaches or passes SelectionEnd,
        /// the player seeks back to SelectionStart and pauses. With a selection of 5000 to 20000
        /// and CurrentTime 20040, the playhead goes to 5000 and stops.
        /// </summary>
        public void CheckToStop()
        {
            if (CurrentTime >= SelectionEnd)
            {
                CurrentTime = (long)SelectionStart;
                SeekTo((long)SelectionStart);
                VideoPlayer?.Pause();
            }
        }

        /// <summary>
        /// Removes the generated head and tail images from disk; empty paths are skipped, and the
        /// EditInfo object itself is kept.
        /// </summary>
        public void DeleteLastInfo()
        {
            if (this.EditTitleCreditsInfo != null)
            {
                if (!string.IsNullOrEmpty(this.EditTitleCreditsInfo.HeadImagePath))
                {
                    FileDirectoryHelper.TryDelFile(this.EditTitleCreditsInfo.HeadImagePath);
                }

                if (!string.IsNullOrEmpty(this.EditTitleCreditsInfo.TailImagePath))
                {
                    FileDirectoryHelper.TryDelFile(this.EditTitleCreditsInfo.TailImagePath);
                }
            }
        }

        /// <summary>
        /// Central reaction to property changes, including changes made by this handler itself. For
        /// example, the Duration branch sets SelectionEnd, which re-enters here through the
        /// SelectionEnd branch and updates SelectionEndTime.
        /// </summary>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Duration")
            {
                // A new duration resets the selection end and the cut length to the full file; the
                // start is left as it was.
                SelectionEnd = Duration;
                CutDuration = Duration;
            }
            else if (e.PropertyName == "MaterialType")
            {
                ViewRefresh();
            }
            else if (e.PropertyName == "IsEditShow")
            {
                // The edit view always plays at normal speed; leaving it re-applies the speed last
                // chosen through SetPlaySpeedCommand.
                if (IsEditShow)
                {
                    ChangeSpeed(1);
                }
                else
                {
                    ChangeSpeed(this.PlayingSpeed);
                }
            }
            else if (e.PropertyName == "EditSource")
            {
                // Order matters: FilePath must be set before OnFilePathChanged loads media info
                // and initializes the player for it, and UpdateEditInfo then sets duration and
                // starts playback on that player.
                FilePath = EditSource?.FullPath ?? "";
                OnFilePathChanged();
                UpdateEditInfo();
            }
            else if (e.PropertyName == "FileListCount")
            {
                // FileListCount is kept as a string for binding, so it is converted before the
                // empty-list check.
                IsReturnRecView = Convert.ToInt32(FileListCount) == 0;
            }
            else if (e.PropertyName == "SelectedItems")
            {
                // Merge is enabled only for two or more selected items that are all non-audio
                // AVFiles sharing the first item's audio codec, video codec, width and height. Two
                // 1920×1080 clips with the same codecs qualify; if one clip is 1280×720, merging
                // is disabled.
                if (SelectedItems.Count > 1)
                {
                    if (!SelectedItems.Any(item => item.FileProperties != enumFilePropertity.AVFiles || item.IsAudio))
                    {
                        bool isEnabled = true;
                        var acodec = SelectedItems[0].Acodec;
                        var vcodec = SelectedItems[0].Vcodec;
                        var width = SelectedItems[0].FileWidth;
                        var height = SelectedItems[0].FileHeight;
                        if (SelectedItems.Any(o => o.Acodec != acodec))
                            isEnabled = false;
                        if (SelectedItems.Any(o => o.Vcodec != vcodec))
                            isEnabled = false;
                        if (SelectedItems.Any(o => o.FileWidth != width))
                            isEnabled = false;
                        if (SelectedItems.Any(o => o.FileHeight != height))
                            isEnabled = false;

                        IsMergeVideoEnabled = isEnabled;
                    }
                    else
                    {
                        //不是视频数据
                        IsMergeVideoEnabled = false;
                    }
                }
                else
                {
                    IsMergeVideoEnabled = false;
                }

                IsSingleItemSelected = SelectedItems.Count == 1;
            }
            else if (e.PropertyName == "SelectionStart")
            {
                // A pending mouse press from the progress popup turns this change into one drag
                // statistic and is then cleared.
                if (isLdProgressLeftClicked)
                {
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_drag_editer", 1);
                    isLdProgressLeftClicked = false;
                }
                // Example: with EditSeekAccuracy 500, a selection from 1000 to 1400 spans 400 and
                // counts as no selection, while 1000 to 1500 counts as one.
                HasSelection = SelectionEnd - SelectionStart >= AppSettings.EditSeekAccuracy;

                // While playing and not dragging the main progress bar, moving the start pauses
                // playback and jumps to the new start. The end branch below additionally requires
                // IsEditShow and jumps to the new end.
                if (IsPlaying && !ChangingProgress)
                {
                    PauseCommand.Execute(null);
                    SeekTo((long)SelectionStart);
                    CurrentTime = (long)SelectionStart;
                    CutDuration = (long)(SelectionEnd - SelectionStart);
                }

                // Truncates to whole seconds for the input box: 12999 becomes 12. The guard keeps
                // the resulting SelectionStartTime change from writing 12000 back.
                if (IsCanChange)
                {
                    IsCanChange = false;
                    SelectionStartTime = (int)(SelectionStart / 1000);
                    IsCanChange = true;
                }
            }
            else if (e.PropertyName == "SelectionEnd")
            {
                if (isLdProgressLeftClicked)
                {
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_drag_editer", 1);
                    isLdProgressLeftClicked = false;
                }
                HasSelection = SelectionEnd - SelectionStart >= AppSettings.EditSeekAccuracy;

                if (IsPlaying && !ChangingProgress && IsEditShow)
                {
                    PauseCommand.Execute(null);
                    SeekTo((long)SelectionEnd);
                    CurrentTime = (long)SelectionEnd;
                    CutDuration = (long)(SelectionEnd - SelectionStart);
                }

                if (IsCanChange)
                {
                    IsCanChange = false;
                    SelectionEndTime = (int)(SelectionEnd / 1000);
                    IsCanChange = true;
                }
            }
            else if (e.PropertyName == "SelectionStartTime")
            {
                if (IsCanChange)
                {
                    IsCanChange = false;
                    // Only reached when the seconds value was changed directly, because the
                    // millisecond branches clear IsCanChange while they write it. The statistic
                    // therefore counts typed edits: 12 becomes 12000.
                    SelectionStart = SelectionStartTime * 1000;
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_start_time_editer", 1);
                    IsCanChange = true;
                }
            }
            else if (e.PropertyName == "SelectionEndTime")
            {
                if (IsCanChange)
                {
                    IsCanChange = false;
                    SelectionEnd = SelectionEndTime * 1000;
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_end_time_editer", 1);
                    IsCanChange = true;
                }
            }
            else if (e.PropertyName == "Volume")
            {
                // The backing field is passed directly to the player, so each volume step from
                // VolumeChangeCommand reaches it immediately.
                VideoPlayer.SetVolume(volume);
            }
        }

        /// <summary>
        /// Only items that pass the current filter become EditSource, so an item hidden by
        /// MaterialType is not silently opened.
        /// </summary>
        public void LocateMaterial(RecordAVFile recordAVFile)
        {
            if (this.View.Contains(recordAVFile))
            {
                this.EditSource = recordAVFile;
                LocateFile(recordAVFile);
            }
        }

        /// <summary>
        /// Loads media info for FilePath and prepares the player. When EditSource already carries a
        /// VideoInfo whose OnlySign still matches, that cached info is reused; otherwise a new one
        /// is created, initialized and cached on the entry if the paths match.
        /// </summary>
        private void OnFilePathChanged()
        {
            SubTitle = FileDirectoryHelper.GetFileName(FilePath);
            VideoInfo?.Dispose();
            if (this.EditSource != null && this.EditSource.VideoInfo != null && this.EditSource.GetOnlySign() == this.EditSource.VideoInfo.OnlySign)
            {
                this.VideoInfo = this.EditSource.VideoInfo;
                IsAudio = this.VideoInfo.IsAudio;
                IsVideo = this.VideoInfo.VideoChannelNum > 0;
                IsValid = IsAudio || IsVideo;
                //.adj封面填充空音频处理
                if (IsAudio)
                {
                    // Audio files have no frame to show, so a fixed placeholder image is handed to
                    // the initial-image handler on a background task.
                    Task.Factory.StartNew(() =>
                    {
                        OnVideoPlayerVideoInitialImage(ImageResFileHelper.GetPngImage("audioPlayImage", false), 900, 526);
                    });
                }
            }
            else
            {
                VideoInfo = new VideoInfo(FilePath);
                VideoInfo.OnVideoInitialImage += OnVideoPlayerVideoInitialImage;
                // The audio and video flags may not be final when Initialize returns, so
                // IsAudioKnown recomputes them and shows the audio placeholder once the kind is
                // known.
                VideoInfo.IsAudioKnown += () =>
                {
                    IsAudio = VideoInfo.IsAudio;
                    IsVideo = VideoInfo.VideoChannelNum > 0;
                    IsValid = IsAudio || IsVideo;
                    //.adj封面填充空音频处理
                    if (IsAudio)
                    {
                        Task.Factory.StartNew(() =>
                        {
                            OnVideoPlayerVideoInitialImage(ImageResFileHelper.GetPngImage("audioPlayImage", false), 900, 526);
                        });
                    }
                };
                // The initial picture is not requested from VideoInfo here; audio gets the
                // placeholder, and video frames come through OnVideoInitialImage.
                VideoInfo.NeedPictureOnInitialize = false;
                VideoInfo.Initialize();
                // The new info is cached on the entry only when the entry still points at this
                // path, so a later visit can take the cached branch above.
                if (EditSource != null && EditSource.FullPath.Equals(FilePath))
                {
                    EditSource.VideoInfo = VideoInfo;
                }
            }

            // Recomputed from whichever VideoInfo is now current; the IsAudioKnown callback may
            // update these flags again later.
            IsAudio = VideoInfo.IsAudio;
            IsVideo = VideoInfo.VideoChannelNum > 0;
            IsValid = IsAudio || IsVideo;

            // 编码器编码与视频规格更新
            if (this.EditSource != null)
            {
                // Only empty codecs and zero dimensions are filled from the probed info, so values
                // already on the entry win. These are the fields the merge check in
                // OnPropertyChanged compares.
                this.EditSource.Acodec = this.EditSource.Acodec == "" ? VideoInfo.Acodec : this.EditSource.Acodec;
                this.EditSource.Vcodec = this.EditSource.Vcodec == "" ? VideoInfo.Vcodec : this.EditSource.Vcodec;
                this.EditSource.FileWidth = this.EditSource.FileWidth == 0 ? VideoInfo.FileWidth : this.EditSource.FileWidth;
                this.EditSource.FileHeight = this.EditSource.FileHeight == 0 ? VideoInfo.FileHeight : this.EditSource.FileHeight;
            }

            log.InfoFormat(VideoInfo.ToString());
            var type = this.EditSource == null ? Zenvitor.ScreenRecorderPro3.Models.MaterialType.None : this.EditSource.FileType;
            // A missing EditSource initializes the player with MaterialType.None; the player
            // callback is attached after initialization.
            VideoPlayer.Initialize(FilePath, type);
            VideoPlayer.WXFfmpegCallBack = WXFfmpegCallBack;
            IsSupportChangeSpeed = VideoPlayer.SupportChangeSpeed;
            UpdateShowMoreEnabled();
        }

        /// <summary>
        /// Copies playback parameters from editSource and starts it. Screenshots get Duration 0 and
        /// ViewEnabled false but still run StartCommand. The renew flag is set only for AV files
        /// whose FileRenewName exists on disk. Any exception is swallowed, leaving whatever was
        /// already assigned.
        /// </summary>
        private void UpdateEditInfo()
        {
            try
            {
                if (editSource != null)
                {
                    FilePath = editSource.FullPath;
                    VideoBitrate = editSource.Bitrate;
                    VideoFrameRate = editSource.Fps;
                    if (editSource.FileProperties == enumFilePropertity.ScreenShotFiles)
                    {
                        Duration = 0;
                        ViewEnabled = false;
                    }
                    else
                    {
                        Duration = Convert.ToInt32(editSource.Duration);
                        ViewEnabled = true;
                    }
                    RestoreMainUIOnClose = true;
                    IsPaused = false;
                    if (editSource.FileProperties != enumFilePropertity.ScreenShotFiles)
                    {
                        StartCommand?.Execute(null);
                        IsScreenShot = false;
                    }
                    else
                    {
                        StartCommand?.Execute(null);
                        Duration = 0;
                        IsScreenShot = true;
                    }

                    // 续费窗口
                    if (editSource.FileProperties == enumFilePropertity.AVFiles && !string.IsNullOrEmpty(editSource.FileRenewName) && File.Exists(editSource.FileRenewName))
                    {
                        IsReNewFile = true;
                    }
                    else
                    {
                        IsReNewFile = false;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// RecCloudName depends on the language, so a language change raises it for bindings to
        /// re-read.
        /// </summary>
        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Language")
            {
                RaisePropertyChanged("RecCloudName");
            }
        }

        /// <summary>
        /// Prepares the playhead before playback. At exactly SelectionEnd it rewinds to
        /// SelectionStart; before the end it leaves the position. In both cases ShouldBeStop is
        /// true; past the end it is false.
        /// </summary>
        private void UpdateValueLocation()
        {
            if (CurrentTime == SelectionEnd)
            {
                CurrentTime = (long)SelectionStart;
                SeekTo((long)SelectionStart);
                ShouldBeStop = true;
            }
            else if (CurrentTime < SelectionEnd)
            {
                ShouldBeStop = true;
            }
            else
            {
                ShouldBeStop = false;
            }
        }

        internal RecordAVFile FirstLocateFile { get; set; }

        /// <summary>
        /// Compares the language case-insensitively with "ChineseSimplified" and returns the
        /// localized service name for that language, or the English name otherwise.
        /// </summary>
        public string RecCloudName
        {
            get
            {
                return (AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper()) ? "录咖" : "RecCloud";
            }
        }

        /// <summary>
        /// The default view of RecFileList. Because GetDefaultView returns one shared view per
        /// collection, the filter and sort set here apply to every control bound directly to that
        /// collection.
        /// </summary>
        public ICollectionView View { get; set; }

        private int materialType = 0;
        /// <summary>
        /// 0 means all kinds; any change refreshes the view through OnPropertyChanged.
        /// </summary>
        public int MaterialType
        {
            get { return materialType; }
            set { Set(() => this.MaterialType, ref materialType, value); }
        }

        private ListSortDirection sortDirection = ListSortDirection.Descending;
        public ListSortDirection SortDirection
        {
            get { return sortDirection; }
            set { Set(() => this.SortDirection, ref sortDirection, value); }
        }

        private string sortName = "CreateTime";
        /// <summary>
        /// Property name of RecordAVFile used as the single sort key, such as CreateTime or
        /// FileName.
        /// </summary>
        public string SortName
        {
            get { return sortName; }
            set { Set(() => this.SortName, ref sortName, value); }
        }

        /// <summary>
        /// Exposes the shared list model's collection; this view model does not own a copy.
        /// </summary>
        public ObservableCollection<RecordAVFile> RecFileList
        {
            get
            {
                return RecordAVFileList.FileList;
            }
        }

        private RecordAVFile editSource;
        /// <summary>
        /// A rename still being typed on the outgoing entry is committed before the new value is
        /// stored. ReNameFile acts on the old EditSource, so this call must stay ahead of Set.
        /// </summary>
        public RecordAVFile EditSource
        {
            get { return editSource; }
            set
            {
                if (editSource != null && editSource.IsInput)
                    ReNameFile();
                Set(() => this.EditSource, ref editSource, value);
            }
        }

        private List<RecordAVFile> selectedItems = new List<RecordAVFile>();
        /// <summary>
        /// Must be replaced with a new list to reach OnPropertyChanged; Set compares references, so
        /// editing the existing list in place raises nothing and merge enabling is not recomputed.
        /// </summary>
        public List<RecordAVFile> SelectedItems
        {
            get { return selectedItems; }
            set { Set(() => this.SelectedItems, ref selectedItems, value); }
        }

        private bool isEditShow;
        public bool IsEditShow
        {
            get { return isEditShow; }
            set { Set(() => this.IsEditShow, ref isEditShow, value); }
        }

        private bool isScreenShot;
        public bool IsScreenShot
        {
            get { return isScreenShot; }
            set { Set(() => this.IsScreenShot, ref isScreenShot, value); }
        }


        private bool isReturnRecView = true;
        public bool IsReturnRecView
        {
            get { return isReturnRecView; }
            set { Set(() => this.IsReturnRecView, ref isReturnRecView, value); }
        }

        private bool viewEnabled = true;
        public bool ViewEnabled
        {
            get { return viewEnabled; }
            set { Set(() => this.ViewEnabled, ref viewEnabled, value); }
        }

        private string fileListCount = "0";
        public string FileListCount
        {
            get { return fileListCount; }
            set { Set(() => this.FileListCount, ref fileListCount, value); }
        }

        private string videoListCount = "0";
        public string VideoListCount
        {
            get { return videoListCount; }
            set { Set(() => this.VideoListCount, ref videoListCount, value); }
        }

        private string audioListCount = "0";
        public string AudioListCount
        {
            get { return audioListCount; }
            set { Set(() => this.AudioListCount, ref audioListCount, value); }
        }

        private string shotListCount = "0";
        public string ShotListCount
        {
            get { return shotListCount; }
            set { Set(() => this.ShotListCount, ref shotListCount, value); }
        }

        private ImageSource allListSource = ImageResFileHelper.GetSvgImage("allList");
        public ImageSource AllListSource
        {
            get { return allListSource; }
            set { Set(() => this.AllListSource, ref allListSource, value); }
        }

        private int volume = 50;
        public int Volume
        {
            get { return volume; }
            set { Set(() => this.Volume, ref volume, value); }
        }

        private double playingSpeed = 1.0;
        public double PlayingSpeed
        {
            get { return playingSpeed; }
            set { Set(() => this.PlayingSpeed, ref playingSpeed, value); }
        }

        /// <summary>
        /// Choices offered for normal playback; the edit view forces 1.0 whatever is chosen here.
        /// </summary>
        private List<double> playingSpeeds = new List<double> { 1.0, 1.25, 1.5, 2.0, 3.0, 5.0, 10.0 };
        public List<double> PlayingSpeeds
        {
            get { return playingSpeeds; }
        }

        public string Speed1dot0
        {
            get { return 1.0.ToString(); }
        }

        public string Speed1dot25
        {
            get { return 1.25.ToString(); }
        }

        public string Speed1dot5
        {
            get { return 1.5.ToString(); }
        }

        public string Speed2dot0
        {
            get { return 2.0.ToString(); }
        }

        public string Speed3dot0
        {
            get { return 3.0.ToString(); }
        }

        public string Speed5dot0
        {
            get { return 5.0.ToString(); }
        }

        private bool isMergeVideoEnabled;
        public bool IsMergeVideoEnabled
        {
            get { return isMergeVideoEnabled; }
            set { Set(() => this.IsMergeVideoEnabled, ref isMergeVideoEnabled, value); }
        }

        private bool isReNewFile;//续费文件的显示标志
        public bool IsReNewFile
        {
            get { return isReNewFile; }
            set { Set(() => this.IsReNewFile, ref isReNewFile, value); }
        }

        // -------------单例-------------
        private bool isSingleItemSelected;
        public bool IsSingleItemSelected
        {
            get { return isSingleItemSelected; }
            set { Set(() => this.IsSingleItemSelected, ref isSingleItemSelected, value); }
        }

        // -------------更改全选状态-------------
        private bool isSelectedAllDataItems;
        public bool IsSelectedAllDataItems
        {
            get { return isSelectedAllDataItems; }
            set { Set(() => this.IsSelectedAllDataItems, ref isSelectedAllDataItems, value); }
        }

        // --------------底部信息提示--------------
        private bool isShowTip;
        public bool IsShowTip
        {
            get { return isShowTip; }
            set { Set(() => this.IsShowTip, ref isShowTip, value); }
        }

        #region 相关命令

        public ICommand BeginRecEditNameCommand { get; private set; }
        public ICommand ViewRecFileCommand { get; private set; }
        public ICommand CompressRecFileCommand { get; private set; }
        public ICommand EditRecFileCommand { get; private set; }
        public ICommand DeleteRecFileCommand { get; private set; }
        public ICommand OpenRecFolderCommand { get; private set; }
        public ICommand FullscreenCommand { get; private set; }
        public ICommand VolumeChangeCommand { get; private set; }
        public ICommand MergeVideoCommand { get; private set; }
        public ICommand UploadRecFileCommand { get; private set; }
        public ICommand VideoEditingCommand { get; private set; }
        public ICommand ReturnCommand { get; private set; }
        public ICommand RenewFileCommand { get; private set; }
        public ICommand SortCommand { get; private set; }
        public ICommand HDPlayCommand { get; private set; }
        #endregion

        /// <summary>
        /// Relays only the RecFileList notification from the list model; other names are ignored.
        /// </summary>
        public void RePropertyChanged(string propertyName)
        {
            if (propertyName == "RecFileList")
            {
                RaisePropertyChanged(propertyName);
            }
        }

        /// <summary>
        /// Sorts, refreshes the view again, and then recounts; ViewSort already refreshes, so the
        /// view is refreshed twice per call.
        /// </summary>
        public void ViewRefresh()
        {
            // 排序
            ViewSort();
            this.View.Refresh();
            ViewCountChange();
        }

        /// <summary>
        /// Counts run over the whole list, not the filtered view, so the per-kind badges stay the
        /// same when MaterialType changes. Videos are AVFiles that are not audio.
        /// </summary>
        public void ViewCountChange()
        {
            FileListCount = RecFileList.Count.ToString();
            VideoListCount = RecFileList.Where(i => !i.IsAudio && i.FileProperties == enumFilePropertity.AVFiles).Count().ToString();
            AudioListCount = RecFileList.Where(i => i.IsAudio).Count().ToString();
            ShotListCount = RecFileList.Where(i => i.FileProperties == enumFilePropertity.ScreenShotFiles).Count().ToString();
        }

        /// <summary>
        /// 排序
        /// </summary>
        public void ViewSort()
        {
            // Only one sort key is active at a time; clearing first keeps keys from accumulating
            // across calls.
            this.View.SortDescriptions.Clear();
            this.View.SortDescriptions.Add(new SortDescription(SortName, SortDirection));
            this.View.Refresh();
        }

        /// <summary>
        /// Wires the compression view to this window and lets it minimize the editor.
        /// StaringFileCompression is raised before StartConvertCommand, so the host shows the
        /// control before work begins; a null argument does nothing.
        /// </summary>
        public void StartEditFileCompression(VideoCompressingControlViewModel vccvm)
        {
            if (vccvm != null)
            {
                vccvm.OwnerWindowVM = this;
                vccvm.MinWindow += () => MinCommand?.Execute(null);
                StaringFileCompression.Invoke(vccvm);
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_compress_start_video", "1");
                vccvm.StartConvertCommand.Execute(null);
            }
        }

        /// <summary>
        /// Runs when the trial prompt from RenewFileCommandImpl leads to a purchase; the overlay is
        /// raised for the duration of the purchase call, mirroring RenewCommand1.
        /// </summary>
        public void OnFileRenewBuy()
        {
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_renew_buy_video", "1");
            Masked = true;
            if (App.IsEvviria)
            {
                EvviriaModel.Purchase(string.IsNullOrEmpty(EvviriaBuyParm) ? BehaviorStatistics.GetEvviriaBuyParam() : EvviriaBuyParm);
            }
            else
            {
                CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayPay(PurchaseSource.RenewAction);
                CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }
            Masked = false;
        }

        /// <summary>
        /// BeginDeleted returns the entry to locate after deletion unless the caller passes one.
        /// Inside this method the parameter named LocateFile hides the LocateFile field. EndDeleted
        /// receives that entry after the list removal.
        /// </summary>
        public void DeleteFile(List<RecordAVFile> query, bool delFiles = false, RecordAVFile LocateFile = null)
        {
            var oldSource = LocateFile == null ? BeginDeleted?.Invoke(query.ToList()) : LocateFile;
            RecordAVFileList.Remove(query.ToArray(), delFiles);
            EndDeleted?.Invoke(oldSource);
        }

        /// <summary>
        /// Imports through a multi-select dialog. A cancelled dialog returns after the statistics
        /// are sent and adds nothing.
        /// </summary>
        public void ImportVideoCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_import_video_mainlist", 1);
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_mainlist", "1");
            var dialog = new Microsoft.Win32.OpenFileDialog();
            dialog.Filter = "Video Files|*.mp4;*.wmv;*.avi;*.mov;*.mpeg;*.flv;*.vob;*.asf";
            dialog.CheckFileExists = true;
            dialog.Multiselect = true;
            var ret = dialog.ShowDialog();
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_at_select_mainlist", "1");
            if (ret != true)
            {
                return;
            }

            AddVideoFiles(dialog.FileNames.ToList());

            // Reports whether files came from the save folder. GetDirectoryName on a path with a
            // trailing backslash strips only that backslash, so "D:\Rec" and "D:\Rec\" both
            // normalize to "D:\Rec". A file picked from D:\Rec then reports "1", ignoring case.
            if (dialog.FileNames.Count() > 0)
            {
                string importDir = Path.GetDirectoryName(dialog.FileNames[0]);
                string savingPath = "";
                if (AppSettings.OutputSaveDir.EndsWith("\\"))
                {
                    savingPath = Path.GetDirectoryName(AppSettings.OutputSaveDir) ?? "";
                }
                else
                {
                    savingPath = Path.GetDirectoryName(AppSettings.OutputSaveDir + "\\") ?? "";
                }

                if (string.Equals(importDir, savingPath, StringComparison.OrdinalIgnoreCase))
                {
                    BehaviorStatistics.RealTimeSetDataNew("import_video_dir_is_saving_dir", "1");
                }
                else
                {
                    BehaviorStatistics.RealTimeSetDataNew("import_video_dir_is_saving_dir", "0");
                }
            }
        }

        public void AddVideoFile(string fileName)
        {
            AddVideoFiles(new List<string>() { fileName });
        }

        /// <summary>
        /// Adds files to the shared list and selects them. Already listed paths are only
        /// reselected, and files the media probe rejects are skipped without notice. Afterwards the
        /// view is refreshed and the last reselected or added entry is located.
        /// </summary>
        public void AddVideoFiles(List<string> fileNames)
        {
            RecordAVFile locateFile = null;
            if (fileNames.Count > 0)
            {
                // Clears prior selections first, so afterwards only the files from this import are
                // marked selected.
                RecFileList.Where(o => o.IsSelected).ToList().ForEach(o => o.IsSelected = false);
            }

            foreach (var item in fileNames)
            {
                try
                {
                    // A repeat import adds nothing; the existing entry is selected and becomes the
                    // one located at the end.
                    if (RecFileList.Any(o => o.FullPath == item))
                    {
                        // 重复导入选中
                        locateFile = RecFileList.FirstOrDefault(o => o.FullPath == item);
                        locateFile.IsSelected = true;
                        continue;
                    }

                    var recordAVFile = new RecordAVFile(item, false);
                    var error = 0;
                    // A nonzero error skips the entry without a message; the probe handle is still
                    // released below when it is non-zero.
                    var infoPtr = WXMediaInfoLib.WXMediaInfoCreateFast(item, ref error);
                    if (error == 0)
                    {
                        locateFile = recordAVFile;
                        long bitrate = WXMediaInfoLib.WXMediaInfoGetVideoBitrate(infoPtr);
                        double fps = WXMediaInfoLib.WXMediaInfoGetVideoAvgFps(infoPtr);
                        long filesize = WXMediaInfoLib.WXMediaInfoGetFileSize(infoPtr);
                        long duration = WXMediaInfoLib.WXMediaInfoGetFileDuration(infoPtr);
                        recordAVFile.Bitrate = bitrate;
                        recordAVFile.Fps = (float)fps;
                        recordAVFile.Size = filesize;
                        recordAVFile.Duration = (duration / 1000).ToString();
                        recordAVFile.CanOperate = true;

                        // A second probe handle is opened just for the thumbnail and destroyed
                        // right after. The image name is the first nine GUID characters followed
                        // by a yyyyMMdd_HHmmss stamp, stored under videoPic in the user data
                        // folder.
                        IntPtr infoPtrPic = WXMediaInfoLib.WXMediaInfoCreateFast(recordAVFile.FullPath, ref error);

                        if (infoPtrPic != IntPtr.Zero)
                        {
                            //压缩文件需要从指定目录中获取
                            string picPath = Guid.NewGuid().ToString().Substring(0, 9) + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".jpg";
                            string basePicPath = Path.Combine(AppSettings.UserAppDataPath, "videoPic\\");

                            if (FileDirectoryHelper.CreatPath(basePicPath))
                            {
                                picPath = Path.Combine(basePicPath, picPath);
                                error = WXMediaInfoLib.WXMediaInfoGetCusPicture(infoPtrPic, picPath, 102);
                                recordAVFile.FilePicName = picPath;
                            }
                            WXMediaInfoLib.WXMediaInfoDestroy(infoPtrPic);
                        }

                        recordAVFile.IsSelected = true;
                        RecordAVFileList.Add(recordAVFile, false, 0);
                        IsAllChecked = true;
                    }
                    if (infoPtr != IntPtr.Zero)
                        WXMediaInfoLib.WXMediaInfoDestroy(infoPtr);

                }
                catch (Exception e)
                {
                    // An exception stops the whole import: the remaining names are not processed,
                    // and the refresh and locate step at the end is skipped.
                    log.Error("ImportVideoCommandImpl Error:" + e.Message);
                    BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_exception_mainlist", e.Message);
                    return;
                }
            }

            if (locateFile != null)
            {
                ViewRefresh();
                if (locateFile != null)
                    LocateMaterial(locateFile);
            }
        }

        /// <summary>
        /// Captures the frame at CurrentTime from the current video into OutputSaveDir on a
        /// background task. Only entries of type Video qualify. Each call overwrites
        /// screenshotPath, and a single pending path is held at a time.
        /// </summary>
        public void TakeCurrentScreenshot()
        {
            BehaviorStatistics.RealTimeSetDataNew("screenshot_for_player", "1");
            if (EditSource == null || EditSource.FileType != Zenvitor.ScreenRecorderPro3.Models.MaterialType.Video)
                return;
            string filename = DateTime.Now.ToString("yyyyMMdd_HHmmssfffff") + ".jpg";
            screenshotPath = System.IO.Path.Combine(AppSettings.OutputSaveDir, filename);
            Task.Factory.StartNew(() =>
            {
                CaptureImage(EditSource.FullPath, screenshotPath, CurrentTime);
            });
        }

        private string screenshotPath = "";

        /// <summary>
        /// Builds an ffmpeg command that seeks before opening the input and writes one frame with
        /// no audio as an image. TimeSpan formats the position, so 83500 ms becomes
        /// 00:01:23.5000000.
        /// </summary>
        public void CaptureImage(string intFilePath, string outFilePath, long time)
        {
            var query_args = string.Format("-ss {0} -i \"{1}\" -r 1 -vframes 1 -an -f image2  \"{2}\"", System.TimeSpan.FromMilliseconds(time), intFilePath, outFilePath);
            var convert = new FFmpegConvert();
            convert.StartConvert(query_args, 100, 0, CaptureImageCallback);
        }

        /// <summary>
        /// Acts only on progress 100 with a pending path. It then follows the same steps as
        /// WXFfmpegCallBack: notify, refresh, relocate EditSource, show the tip and copy the file
        /// to the clipboard, then clear the path.
        /// </summary>
        public void CaptureImageCallback(int progress)
        {
            if (progress == 100 && !string.IsNullOrWhiteSpace(screenshotPath))
            {
                if (File.Exists(screenshotPath))
                {
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        Zenvitor.Utils.ScreenshotLight.Screenshot.OnScreenshotFileSavedCallback?.Invoke(screenshotPath);
                        ViewRefresh();
                        LocateFile(EditSource);
                        SetTipAnimotion?.Invoke(Lang.Get("ScreenshotTipSuccess", false, false) ?? "");

                        DataObject data = new DataObject(DataFormats.FileDrop, new[] { screenshotPath });
                        MemoryStream memo = new MemoryStream(4);
                        byte[] bytes = new byte[] { (byte)5, (byte)0, (byte)0, (byte)0 };
                        memo.Write(bytes, 0, bytes.Length);
                        data.SetData("ttt", memo);
                        Clipboard.SetDataObject(data);
                    }));
                }

                screenshotPath = "";
            }
        }

        /// <summary>
        /// Starts inline renaming for a single selected entry. The box is prefilled with the
        /// current name without extension, focused and fully selected; the rename is committed by
        /// ReNameFile.
        /// </summary>
        private void BeginRecEditNameCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_rename_mainlist", 1);
            if (!IsSingleItemSelected || EditSource == null)
                return;
            var recordAVFile = EditSource;
            EditSource.InputFileName = Path.GetFileNameWithoutExtension(recordAVFile.FullPath);
            EditSource.IsInput = true;
            EditSource.InputTextbox.Focus();
            EditSource.InputTextbox.CaretIndex = recordAVFile.InputFileName.Length;
            EditSource.InputTextbox.SelectAll();
        }

        /// <summary>
        /// Leaves input mode, then renames only when a non-blank name was typed. The player is
        /// released first, following the same pattern as delete.
        /// </summary>
        public void ReNameFile()
        {
            EditSource.IsInput = false;
            if (EditSource != null && !string.IsNullOrWhiteSpace(EditSource.InputFileName))
            {
                VideoPlayerFree();
                RenameRecordAVFile(EditSource, EditSource.InputFileName);
            }
        }

        /// <summary>
        /// Accepts either a plain list or a tuple whose first item is the list. Playable AV files
        /// start playback in place, screenshots open with the system handler, and missing files go
        /// through the remove prompt in CheckFileExist.
        /// </summary>
        private void ViewRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_view_mainlist", 1);
            IList ilist = null;
            if (param is IList)
            {
                ilist = param as IList;
            }
            else
            {
                Tuple<IList, string> uploadParam = param as Tuple<IList, string>;
                if (uploadParam == null || uploadParam.Item1 == null || uploadParam.Item1.Count == 0)
                {
                    return;
                }
                ilist = uploadParam.Item1;
            }

            RecordAVFile recordAVFile = ilist != null && ilist.Count > 0 ? ilist[0] as RecordAVFile : null;
            if (recordAVFile != null && !CheckFileExist(recordAVFile))
                return;
            if (recordAVFile != null && (recordAVFile.FileProperties == enumFilePropertity.AVFiles && recordAVFile.CanOperate))
            {
                StartEditCommandImp();
            }
            else if (recordAVFile != null && recordAVFile.FileProperties == enumFilePropertity.ScreenShotFiles)
            {
                FileManager.OpenLocalUrl(recordAVFile.FullPath);
            }
        }

        /// <summary>
        /// Opens the compression dialog for the first item. A zero bitrate or frame rate on the
        /// entry falls back to the values of the currently loaded VideoInfo. Errors are logged and
        /// otherwise ignored.
        /// </summary>
        private void CompressRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_compress_mainlist", 1);
            try
            {
                IList ilist = param as IList;
                RecordAVFile recordAVFile = ilist != null && ilist.Count > 0 ? ilist[0] as RecordAVFile : null;

                var enableCompress = recordAVFile.FileProperties == enumFilePropertity.ScreenShotFiles || recordAVFile.CanOperate;
                if (recordAVFile != null && enableCompress && CheckFileExist(recordAVFile))
                {
                    var bitrate = recordAVFile.Bitrate == 0 ? VideoInfo.Bitrate : recordAVFile.Bitrate;
                    var fps = recordAVFile.Fps == 0 ? VideoInfo.Fps : recordAVFile.Fps;
                    VideoCompressDialogHelper.Show(this, recordAVFile.FullPath, recordAVFile.RecMode, (int)fps, (int)bitrate, Duration);
                }
            }
            catch (Exception e)
            {
                log.Error("CompressRecFileCommandImpl error:" + e.Message);
            }
        }

        /// <summary>
        /// GIF files are sent to an external page instead of the editor. Other files close the main
        /// window to the tray and open a new editor window with the entry's bitrate and frame rate.
        /// </summary>
        private void EditRecFileCommandImpl(object param)
        {
            IList ilist = param as IList;
            RecordAVFile recordAVFile = ilist != null && ilist.Count > 0 ? ilist[0] as RecordAVFile : null;
            var enableEdit = recordAVFile != null && (recordAVFile.FileProperties == enumFilePropertity.ScreenShotFiles || recordAVFile.CanOperate);
            if (recordAVFile != null && enableEdit && CheckFileExist(recordAVFile))
            {
                // 编辑器区分编辑视频还是编辑gif
                if (recordAVFile.FileExt.ToLower() == "gif")
                {
                    Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.BeeCut);
                    return;
                }

                ViewModelLocator.Instance.Main.CloseToTray();
                VideoEditWindowHelper.Show(ViewModelLocator.Instance.Main, recordAVFile.FullPath, recordAVFile.Bitrate, recordAVFile.Fps, true, null);
            }
        }

        /// <summary>
        /// A single non-RecordAVFile argument is ignored. The dialog checkbox for deleting from
        /// disk starts at the saved preference and is stored back on Yes, and only RecordAVFile
        /// items are removed.
        /// </summary>
        private void DeleteRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_delete_mainlist", 1);
            IList ilist = param as IList;
            if (ilist != null && ilist.Count > 0)
            {
                if (ilist.Count == 1 && !(ilist[0] is RecordAVFile))
                {
                    return;
                }
                bool deleteFiles = AppSettings.DeleteFromDisk;
                if (MessageBoxDialogHelper.Show(this, Localization.Localization.Get("DeleteTip"),
                        Localization.Localization.Get("Confirm"), MessageBoxButton.YesNo, MessageBoxImage.Question, ref deleteFiles,
                        Localization.Localization.Get("DeleteFromDisk")) == MessageBoxResult.Yes)
                {
                    AppSettings.DeleteFromDisk = deleteFiles;
                    VideoPlayerFree();
                    // 需要等播放器停止播放
                    System.Threading.Thread.Sleep(300);
                    var query = ilist.Cast<object>().Where(obj => obj is RecordAVFile).Select(obj => obj as RecordAVFile);
                    DeleteFile(query.ToList(), deleteFiles);
                }
            }
        }

        /// <summary>
        /// With no entry given, the output folder is opened instead of a file's folder.
        /// </summary>
        private void OpenRecFolderCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_open_folder_mainlist", 1);
            IList ilist = param as IList;
            RecordAVFile recordAVFile = ilist != null && ilist.Count > 0 ? ilist[0] as RecordAVFile : null;
            if (recordAVFile != null)
                FileDirectoryHelper.OpenDirectory(recordAVFile.Directory, recordAVFile.FullPath);
            else
                FileDirectoryHelper.OpenDirectory(AppSettings.OutputSaveDir, "");
        }

        /// <summary>
        /// Uploads or opens the cloud copy of a file. When a file is loaded, the selected item
        /// whose path equals FilePath replaces the argument, and if none matches nothing happens. A
        /// login is offered first, and still not being logged in ends the flow with a message.
        /// </summary>
        private async void UploadCommandCommandImpl(object param)
        {
            IList ilist = param as IList;
            var file = ilist != null && ilist.Count > 0 ? ilist[0] as RecordAVFile : null;

            if (!string.IsNullOrEmpty(this.FilePath))
            {
                file = this.SelectedItems.Where(item => item.FullPath.Equals(this.FilePath)).FirstOrDefault();
            }

            if (file != null)
            {
                if (!Account.IsLogged || string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0")
                {
                    Account.Display();
                }

                if (!Account.IsLogged)
                {
                    MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    IsShare = false;
                    return;
                }

                // A file that already exists in the cloud opens in the browser unless sharing was
                // requested; otherwise the upload dialog is shown and the left list is refreshed.
                var url = await CheckFileIsUpload(file.ShowMoreUrl, Account.Uid, Account.ApiToken);
                if (!string.IsNullOrEmpty(url) && !IsShare)
                {
                    FileManager.OpenWebUrl(url.GetUrlWithLoginInfo(Account.Uid, Account.ApiToken));
                }
                else
                {
                    // Size is given to the dialog in megabytes, rounded to four places: 5242880
                    // bytes become 5.0.
                    double fileSize = Math.Round((double)(file.Size * 1.0) / 1024 / 1024, 4);
                    VideoUploadViewModel vm = new VideoUploadViewModel(file.FullPath, fileSize, Convert.ToInt64(file.Duration));
                    vm.IsShare = IsShare;
                    VideoUploadDialogHelper.Show(this, vm);
                    RefreashLeftVideoUI();
                }

                IsShare = false;
                // UploadFirst is cleared after the first upload attempt, which also keeps the
                // cloud hint in the constructor from appearing again.
                if (AppSettings.UploadFirst)
                {
                    AppSettings.UploadFirst = !AppSettings.UploadFirst;
                }
            }
        }

        /// <summary>
        /// Exports the selection for upload. It checks in turn for native account support, login
        /// and registration; each failed check returns before anything is paused or built.
        /// </summary>
        private void ExportCloudCommandImpl()
        {
            IsChoosingExportFile = false;

            if (!Account.UseNativeCommon)
            {
                Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.ShowMoreUpload);
                return;
            }

            if (!Account.IsLogged)
            {
                Account.Display();
            }

            if (!Account.IsLogged)
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            if (!RegisterMgr.IsRegistered)
            {
                if (App.IsWPS)
                {
                    RegisterMgr.WarnWpsTrial(WpsTrialTipDialogViewModel.ContentType.EditSave, "edit", this);
                }
                else if (App.IsEvviria)
                {
                    RegisterMgr.WarnWpsTrial(EvviriaTrialTipDialogViewModel.ContentType.EditSave, "edit", this);
                }
                else
                {
                    CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                    RegisterMgr.WarnTrial(false, this, null);
                    CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                }

                // Unregistered users who do not continue the trial stop here; continuing users
                // fall into the 60000 ms cap below, just as with the local export.
                if (!RegisterMgr.TrialRecContinue)
                {
                    return;
                }
            }

            PauseCommand?.Execute(null);

            string destFile = FileNameHelper.GetExportFileName("Edit", "", false);

            if (string.IsNullOrEmpty(destFile))
            {
                return;
            }

            double endTime = SelectionEnd;
            if (!RegisterMgr.IsRegistered && RegisterMgr.TrialRecContinue)
            {
                double maxDuration = 60000;
                endTime = (SelectionEnd - SelectionStart > maxDuration ? maxDuration : (SelectionEnd - SelectionStart)) + SelectionStart;
            }

            BehaviorStatistics.RealTimeSetDataNew("clicks_of_export_start_video", "1");
            string removeRound = GetRemoveWaterMarkRound?.Invoke();
            var imageStream = GetWatermarkImageCallback?.Invoke();
            if (EditTitleCreditsInfo != null)
            {
                EditTitleCreditsInfo.ImageSize = new Size(this.VideoInfo.FileWidth, VideoInfo.FileHeight);
                EditTitleCreditsInfo.SaveImageFile();
            }

            var converter = new VideoConverter()
            {
                SrcFile = FilePath,
                DstFile = destFile,
                StartTime = (long)SelectionStart,
                EndTime = (long)endTime,
                VideoBitrate = VideoBitrate,
                VideoFps = VideoFrameRate,
                WatermarkImageStream = imageStream,
                RemoveRound = removeRound,
                VideoWidth = (int)VideoInfo.FileWidth,
                VideoHeight = (int)VideoInfo.FileHeight,
                HeadImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.HeadImagePath,
                TailImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.TailImagePath
            };

            converter.GetVedioSpeed += GetVedioSpeed;
            // IsUpload marks this conversion for upload; otherwise the setup matches
            // ExportCommandImp.
            var content = new VideoExportControlViewModel(converter) { EditWindowVM = this, IsUpload = true };

            StartingConvert(content);
            content.StartConvertCommand.Execute(null);
        }

        /// <summary>
        /// Copies the selected files that still exist as a file-drop list. If none exist, the empty
        /// list makes the clipboard call throw, and the catch only logs it.
        /// </summary>
        private void CopyFileCommandImpl()
        {
            try
            {
                StringCollection files = new StringCollection();
                foreach (var item in SelectedItems)
                {
                    if (File.Exists(item.FullPath))
                    {
                        files.Add(item.FullPath);
                    }
                }

                Clipboard.SetFileDropList(files);
            }
            catch (Exception e)
            {
                log.Error("CopyFileCommandImpl error:" + e.Message);
            }
        }

        /// <summary>
        /// After login, opens the web trim dialog for EditSource with its cloud id, taken from
        /// ShowMoreUrl and empty when that URL is not a cloud one, its size in megabytes and its
        /// duration.
        /// </summary>
        private async void JumpWebTrimVideoCommandImpl()
        {
            // 登录
            if (!Account.IsLogged || string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0")
            {
                CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayLogin();
                CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }

            if (!Account.IsLogged)
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            var file = EditSource;
            string uniqId = GetUniqId(editSource.ShowMoreUrl);
            double fileSize = Math.Round((double)(file.Size * 1.0) / 1024 / 1024, 4);
            VideoWebEditUploadViewModel vm = new VideoWebEditUploadViewModel(EditType.Trim, file.FullPath, fileSize, Convert.ToInt64(file.Duration), uniqId);
            VideoWebEditDialogHelper.Show(this, vm);
        }

        /// <summary>
        /// Opens the user's cloud page. Languages listed in Urls.SpecialLangs fall back to English;
        /// the comparison lowercases the current language first.
        /// </summary>
        private void OpenCloudCommandImpl()
        {
            // 登录
            if (!Account.IsLogged || string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0")
            {
                CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayLogin();
                CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }

            if (!Account.IsLogged)
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            string lang = AppSettings.Language;
            if (Urls.SpecialLangs.Contains(AppSettings.Language.ToLower()))
            {
                lang = "English";
            }

            FileManager.OpenWebUrl(RecCloudUrls.GetUserUrl(lang.GetLangCode(), Account.ApiToken, Account.Uid));
        }

        /// <summary>
        /// Tries to open the loaded file with the system's default player. A registry check looks
        /// for a shell open command for the extension's file type, or else an Open With history. If
        /// neither exists, or an OpenWith process is running after launch, that process is closed
        /// and the cloud upload is offered instead.
        /// </summary>
        private void HDPlayCommandImpl()
        {
            var file = this.SelectedItems.Where(item => item.FullPath.Equals(this.FilePath)).FirstOrDefault();
            try
            {
                log.Info("HD play " + file.FullPath);

                bool isOpenWithValid1 = false;
                var fileType = Microsoft.Win32.Registry.GetValue(@"HKEY_CLASSES_ROOT\" + Path.GetExtension(file.FullPath), "", null);
                if (fileType != null && !string.IsNullOrEmpty(fileType.ToString()))
                {
                    var rst1 = Microsoft.Win32.Registry.GetValue(string.Format(@"HKEY_CLASSES_ROOT\{0}\shell\Open\command", fileType), "", null);
                    isOpenWithValid1 = rst1 != null && !string.IsNullOrEmpty(rst1.ToString());
                }

                if (!isOpenWithValid1)
                {
                    var rst = Microsoft.Win32.Registry.GetValue(@"HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" + Path.GetExtension(file.FullPath) + @"\OpenWithList", "MRUList", null);
                    isOpenWithValid1 = rst != null && !string.IsNullOrEmpty(rst.ToString());
                }

                if (isOpenWithValid1)
                {
                    System.Diagnostics.Process.Start(file.FullPath);
                    var processes = System.Diagnostics.Process.GetProcessesByName("OpenWith");
                    if (processes.Length > 0)
                    {
                        // CloseMainWindow asks politely first; Kill is used only when that request
                        // cannot be delivered.
                        if (!processes[0].CloseMainWindow()) processes[0].Kill();
                        TurnToCloudUpload(file);
                    }
                }
                else
                {
                    TurnToCloudUpload(file);
                }
            }
            catch (Exception e)
            {
                log.Error(e);
                // When no selected item matches FilePath, the failure is only reported to
                // statistics, because there is no file to offer for upload.
                if (file != null)
                {
                    TurnToCloudUpload(file);
                }
                else
                {
                    BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>() { { "hdplay_filed", "1" }, { "hdplay_filed_reson", e.Message } });
                }
            }
        }

        /// <summary>
        /// Reports the failed playback, then asks whether to go to the cloud. The button text
        /// depends on whether the file already has a cloud URL. OK runs UploadCommand with the
        /// current selection.
        /// </summary>
        private void TurnToCloudUpload(RecordAVFile file)
        {
            BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>() { { "hdplay_filed", "1" }, { "hdplay_filed_reson", "cant find player to play." }, { "hdplay_ext", Path.GetExtension(file.FullPath) } });
            // 提示用户到升云上去上传
            bool turn = false;
            if (!string.IsNullOrEmpty(file.ShowMoreUrl))
            { turn = MessageBoxDialogHelper.Show(this, LangEx.Get("HDPlayErrorTip"), "", LangEx.Get("OpenUrl"), "", MessageBoxImage.Asterisk) == MessageBoxResult.OK; }
            else
            { turn = MessageBoxDialogHelper.Show(this, LangEx.Get("HDPlayErrorTip"), "", LangEx.Get("UploadTip"), "", MessageBoxImage.Asterisk) == MessageBoxResult.OK; }

            if (turn)
            {
                BehaviorStatistics.RealTimeSetDataNew("click_upload_to_cloud_from_hdplay", "1");
                UploadCommand?.Execute(SelectedItems);
            }
        }

        private void FullscreenCommandImpl()
        {
        }

        /// <summary>
        /// Steps volume by ten. From 40, "+10" gives 50 and "-10" gives 30; at 100 or more "+10"
        /// sets 100, and at 0 or less "-10" sets 0. Any other parameter is ignored.
        /// </summary>
        private void VolumeChangeCommandImp(string param)
        {
            if (VideoPlayer == null)
                return;
            if (param == "+10")
            {
                Volume = Volume >= 100 ? 100 : (Volume + 10);
            }
            else if (param == "-10")
            {
                Volume = Volume <= 0 ? 0 : (Volume - 10);
            }
        }

        /// <summary>
        /// Checks that every listed file exists. If any is missing, the error box is shown and the
        /// method returns whatever the answer. Otherwise it applies the trial gate for builds that
        /// are neither WPS nor Evviria and opens the merge dialog for the non-audio AV files.
        /// </summary>
        private void MergeVideoCommandImpl(object param)
        {
            IList ilist = param as IList;

            foreach (var item in ilist)
            {
                if (item != null && item is RecordAVFile && !File.Exists((item as RecordAVFile).FullPath))
                {
                    if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, string.Format("{0}\n{1}", Localization.Localization.Get("FileNotExsit"),
                                Localization.Localization.Get("FileNotExsitError")), Localization.Localization.Get("Error"),
                        Localization.Localization.Get("OK"), MessageBoxImage.Error) == MessageBoxResult.OK)
                    {
                        // Walks the shared list backwards so that removing an entry does not shift
                        // the indices still to be visited; every entry whose file is gone is
                        // removed, not just the one that triggered the message.
                        for (int i = Zenvitor.ScreenRecorderPro3.Models.RecordAVFileList.FileList.Count - 1; i > -1; i--)
                        {
                            if (Zenvitor.ScreenRecorderPro3.Models.RecordAVFileList.FileList[i] != null)
                            {
                                if (!File.Exists(Zenvitor.ScreenRecorderPro3.Models.RecordAVFileList.FileList[i].FullPath))
                                {
                                    Zenvitor.ScreenRecorderPro3.Models.RecordAVFileList.RemoveAt(Zenvitor.ScreenRecorderPro3.Models.RecordAVFileList.FileList[i], i);
                                }
                            }
                        }
                    }
                    return;
                }
            }

            if (!RegisterMgr.IsRegistered && !App.IsWPS && !App.IsEvviria)
            {
                RegisterMgr.WarnTrial(false, this, null);
                if (!RegisterMgr.TrialRecContinue)
                {
                    return;
                }
            }
            if (ilist != null && ilist.Count > 0)
            {
                List<RecordAVFile> audios = new List<RecordAVFile>();
                foreach (var item in ilist)
                {
                    if (item != null && item is RecordAVFile && (item as RecordAVFile).FileProperties == enumFilePropertity.AVFiles && !(item as RecordAVFile).IsAudio)
                    {
                        audios.Add(item as RecordAVFile);
                    }
                }
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_merge_start_mainlist", "1");
                BehaviorStatistics.RealTimeSetDataNew("merge_file_count", audios.Count.ToString());
                // The list named audios holds only non-audio AV files. The target size comes from
                // the currently loaded video, for example "1920x1080".
                VideoMergeDialogHelper.Show(this, audios, string.Format("{0}x{1}", this.VideoInfo.FileWidth, this.VideoInfo.FileHeight));
            }
        }

        /// <summary>
        /// Audio files go through the "FTP" channel without the existence check; other files must
        /// exist and use the channel named in the tuple's second item.
        /// </summary>
        private void UploadRecFileCommandImpl(object param)
        {
            Tuple<IList, string> uploadParam = param as Tuple<IList, string>;
            if (uploadParam == null || uploadParam.Item1 == null || uploadParam.Item1.Count == 0)
            {
                return;
            }
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_upload_mainlist", uploadParam.Item2 ?? "");
            RecordAVFile recordAVFile = uploadParam.Item1[0] as RecordAVFile;
            if (recordAVFile != null && recordAVFile.IsAudio)
            {
                VideoFileUploadHelper.UploadRecordAVFile(this, recordAVFile, "FTP");
            }
            else if (recordAVFile != null && CheckFileExist(recordAVFile))
            {
                VideoFileUploadHelper.UploadRecordAVFile(this, recordAVFile, uploadParam.Item2);
            }
        }

        /// <summary>
        /// 视频编辑功能
        /// </summary>
        /// <param name="param"></param>
        private void VideoEditingCommandImpl(object param)
        {
            // Forwards the first item's path to the recorder's own video editing command; nothing
            // happens when the first item is not a RecordAVFile.
            IList ilist = param as IList;
            RecordAVFile recordAVFile = ilist != null && ilist.Count > 0 ? ilist[0] as RecordAVFile : null;
            if (recordAVFile != null)
                UIRecOptions.Instance.VideoEditingCommand?.Execute(recordAVFile.FullPath);
        }

        private void ReturnCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_return_mainpanel_editer", 1);
            this.CloseCommand.Execute(null);
        }

        /// <summary>
        /// Choosing the active sort key again flips its direction; choosing a new key sorts it
        /// descending. The current EditSource is then relocated so it stays in view after
        /// reordering.
        /// </summary>
        private void SortCommandImpl(object obj)
        {
            string sortProperty = obj.ToString();
            if (!string.IsNullOrEmpty(sortProperty))
            {
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_sort_class_editer", sortProperty == "CreateTime" ? "date" : (sortProperty == "FileName" ? "name" : "size"));
                if (this.SortName == sortProperty)
                {
                    this.SortDirection = this.SortDirection == ListSortDirection.Descending ? ListSortDirection.Ascending : ListSortDirection.Descending;
                }
                else
                {
                    this.SortName = sortProperty;
                    this.SortDirection = ListSortDirection.Descending;
                }

                ViewSort();
                LocateFile(this.EditSource);
            }
        }

        /// <summary>
        /// Double-click toggles into playback for non-screenshot entries. A paused player resumes;
        /// otherwise PauseOnStart is cleared and, after a 50 ms delay, playback starts on the UI
        /// thread only if the player is not already starting and GetWXFfplayState returns 0.
        /// </summary>
        private void DoubleClickCommandImpl(object param)
        {
            if (EditSource == null)
                return;
            if (EditSource.FileProperties == enumFilePropertity.ScreenShotFiles)
                return;
            if (VideoPlayer != null)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "double_click_for_editer", 1);

                if (IsPaused)
                {
                    VideoPlayer.Resume();
                }
                else
                {
                    VideoPlayer.PauseOnStart = false;
                    Task.Factory.StartNew(() =>
                    {
                        System.Threading.Thread.Sleep(50);
                        Application.Current.Dispatcher.Invoke(new Action(() =>
                        {
                            if (!VideoPlayer.IsStarting && VideoPlayer.GetWXFfplayState() == 0)
                                VideoPlayer.Start(false);
                        }));
                    });
                }
            }
        }

        /// <summary>
        /// Passes the speed straight to the player without changing PlayingSpeed, so the edit view
        /// can force 1.0 and later restore the saved choice.
        /// </summary>
        public void ChangeSpeed(double playingSpeed)
        {
            VideoPlayer.ChangeSpeed(playingSpeed);
        }

        /// <summary>
        /// Applies a chosen speed only outside the edit view, where speed is pinned to 1.0.
        /// PlaySpeed is raised so that values derived from it, such as GetVedioSpeed, are re-read.
        /// </summary>
        private void SetPlaySpeedCommandImp(string param)
        {
            BehaviorStatistics.RealTimeSetDataNew("set_player_speed_value", param);
            if (VideoPlayer != null && !IsEditShow)
            {
                PlayingSpeed = Convert.ToDouble(param);
                VideoPlayer.ChangeSpeed(PlayingSpeed);
                IsChoosingPlaySpeed = false;
                RaisePropertyChanged("PlaySpeed");
            }
        }

        /// <summary>
        /// Builds the renew progress view for the first item, lets it minimize the editor, hands it
        /// to the host through StaringFileRenew, and only then starts it.
        /// </summary>
        private void RenewFileCommandImpl(object param)
        {
            // Unregistered or non-native builds see the trial purchase prompt. WPS and Evviria
            // builds go on to renew.
            if (!(RegisterMgr.IsRegistered && App.CheckNative))
            {
                if (!App.IsWPS && !App.IsEvviria)
                {
                    BehaviorStatistics.RealTimeSetDataNew("clicks_of_Renew_start_video", "1");
                    RegisterMgr.WarnTrial(true, this, FileRenewBuy);
                    return;
                }
            }
            IList ilist = param as IList;
            if (ilist != null && ilist.Count > 0)
            {
                RecordAVFile recordAVFile = ilist[0] as RecordAVFile;
                VideoRenewControlViewModel content = new VideoRenewControlViewModel();
                content.OwnerWindowVM = this;
                content.MinWindow += () => MinCommand?.Execute(null);
                content.file = recordAVFile;
                StaringFileRenew(content);
                content.StartConvertCommand.Execute(null);
            }
        }

        /// <summary>
        /// Returns the last '/' segment of a cloud URL, so a path ending in a/b/abc123 gives
        /// "abc123". A URL ending in '/' gives an empty string, as does any other URL.
        /// </summary>
        public string GetUniqId(string fileUrl)
        {
            if (!string.IsNullOrEmpty(fileUrl) && fileUrl.Contains("reccloud"))
            {
                string[] urlParts = fileUrl.Split(new char[] { '/' });
                return urlParts.Last();
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Returns true only when the entry's file exists. A missing file prompts for removal, and
        /// OK removes just the list entry, since DeleteFile is called with delFiles false. A null
        /// entry or empty path returns false without a prompt.
        /// </summary>
        public bool CheckFileExist(RecordAVFile file)
        {
            if (file != null && !string.IsNullOrEmpty(file.FullPath))
            {
                if (File.Exists(file.FullPath))
                {
                    return true;
                }
                else
                {
                    if (MessageBoxDialogHelper.Show(this, string.Format("{0}{1}", Localization.Localization.Get("FileNotFound"), Environment.NewLine),
                        Localization.Localization.Get("Error"), Localization.Localization.Get("Remove"), MessageBoxImage.Error) == MessageBoxResult.OK)
                    {
                        DeleteFile(new List<RecordAVFile>() { file });
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Renames only when the title actually changes, the entry may be operated on, and the file
        /// still exists. After a successful rename, EditSource is re-raised so bindings update, and
        /// the list is saved.
        /// </summary>
        private void RenameRecordAVFile(object targetFile, string newFileTitle)
        {
            RecordAVFile file = targetFile as RecordAVFile;

            var enableRename = file.FileProperties == enumFilePropertity.ScreenShotFiles || file.CanOperate;
            if (file != null && !string.IsNullOrEmpty(newFileTitle) && file.FileTitle != newFileTitle && enableRename && CheckFileExist(file))
            {
                Thread.Sleep(300);
                if (file.Rename(newFileTitle))
                {
                    RaisePropertyChanged("EditSource");
                    RecordAVFileList.Save();
                }
            }
        }

        /// <summary>
        /// Extracts the id the same way as GetUniqId and asks the cloud whether the video still
        /// exists; it returns the original URL on success and an empty string otherwise or for
        /// non-cloud URLs.
        /// </summary>
        private async Task<string> CheckFileIsUpload(string fileUrl, string uid, string apiToken)
        {
            if (!string.IsNullOrEmpty(fileUrl) && fileUrl.Contains("reccloud"))
            {
                string[] urlParts = fileUrl.Split(new char[] { '/' });
                var uniqId = urlParts.Last();

                return await RecCloudUploader.CheckVideoExists(apiToken, uniqId) ? fileUrl : "";
            }
            else
            {
                return "";
            }
        }

        // ---------------品牌----------------
        public Action<string> SetTipAnimotion = a => { };

        // ---------------左侧列表----------------
        public Action RefreashLeftVideoUI = () => { };
        public Action<int> ListIndex = a => { };

        // ---------------删除对接----------------
        public Func<List<RecordAVFile>, RecordAVFile> BeginDeleted = a => null;
        /// <summary>
        /// EndDeleted receives the entry chosen by BeginDeleted or by the caller. LocateFile is
        /// called after screenshots, sorting and material changes to bring an entry into view; both
        /// start as empty lambdas until the view replaces them.
        /// </summary>
        public Action<RecordAVFile> EndDeleted = a => { };
        public Action<RecordAVFile> LocateFile = a => { };

        #endregion
    }
}
