/*
 * Manages an edit window that shows a sorted, type-filtered list of recorded and imported media,
 * plays the chosen item and keeps a trim selection over it. Choosing an item sets EditSource, and
 * the class's own PropertyChanged handler turns that into a new FilePath, a reloaded VideoInfo and
 * player, and fresh selection bounds. The selection is held twice, in milliseconds
 * (SelectionStart/SelectionEnd) and in whole seconds (SelectionStartTime/SelectionEndTime); the
 * IsCanChange flag keeps the two in step without looping. Video export, audio export, cloud
 * export, compression and renew each build a worker view model, raise an event so the window can
 * host its progress control, and then start the job. Login and registration checks gate the cloud
 * and paid features, and FunctionCallImp dispatches toolbox entries after checking the file type.
 * Screenshot results come back through callbacks that share the screenshotPath field with the
 * method that requested them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Models.EditImp;
using Zenvitor.ScreenRecorderPro3.Utilities;
using Zenvitor.Utils.ScreenshotLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro;
using WXFFMPEG = Zenvitor.ScreenRecorderPro3.Models.WXFFMPEG;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// VideoEditWindowViewModel
    /// </summary>
    internal class VideoEditWindowViewModel : VideoPlayWindowViewModel
    {
        /// <summary>
        /// Receives errors from compression, copy, import and HD play, and the VideoInfo dump
        /// written each time the file path changes.
        /// </summary>
        private ILog log = LogManager.GetLogger(typeof(VideoEditWindowViewModel));

        /// <summary>
        /// Action to star format convert
        /// </summary>
        public event Action<VideoExportControlViewModel> StartingConvert = (a) => { };

        /// <summary>
        /// Action to start file compression
        /// </summary>
        public event Action<VideoCompressingControlViewModel> StaringFileCompression = (a) => { };

        /// <summary>
        /// Action to star the file renew
        /// </summary>
        public event Action<VideoRenewControlViewModel> StaringFileRenew = (a) => { };

        /// <summary>
        /// Action to buy the renew file
        /// </summary>
        public event Action FileRenewBuy = () => { };

        /// <summary>
        /// Invoked once per video, audio or cloud export. When no callback is assigned, the
        /// null-conditional call leaves the converter's WatermarkImageStream null.
        /// </summary>
        public Func<MemoryStream> GetWatermarkImageCallback { get; set; }

        /// <summary>
        /// Read at the same point as the watermark callback and passed to the converter as
        /// RemoveRound. An unassigned callback yields null.
        /// </summary>
        public Func<string> GetRemoveWaterMarkRound { get; set; }

        /// <summary>
        /// Empty unless App.IsEvviria is set.
        /// </summary>
        public string EvviriaBuyParm
        {
            get
            {
                if (App.IsEvviria)
                {
                    return BehaviorStatistics.GetEvviriaBuyParam();
                }
                return "";
            }
        }

        /// <summary>
        /// Read from App.IsWPS on every get. This class never raises a change notification for it,
        /// so a binding sees whatever value App.IsWPS has when it reads.
        /// </summary>
        public bool ShowForWPS
        {
            get
            {
                return App.IsWPS;
            }
        }

        /// <summary>
        /// Re-entrancy guard between the millisecond and second selection properties. Each handler
        /// in OnPropertyChanged clears it before writing the twin property and sets it again
        /// afterwards, so the twin's own change event does not write back. Example: SelectionStart
        /// becomes 12345, which sets SelectionStartTime to 12; without the guard the
        /// SelectionStartTime handler would then set SelectionStart to 12000 and lose 345 ms.
        /// </summary>
        public bool IsCanChange = true;

        /// <summary>
        /// Hooks the window assigns after construction. Each default is a no-op lambda, so calling
        /// one before the window fills it in does nothing.
        /// </summary>
        public Action<string> SetTipAnimotion = (a) => { };

        public Action RefreashLeftVideoUI = () => { };

        public Action RenameRefresh = () => { };

        public Action<int> ListIndex = (a) => { };

        /// <summary>
        /// DeleteFile calls this with the files about to be removed and uses the returned item as
        /// the file to select afterwards. The default returns null.
        /// </summary>
        public Func<List<RecordAVFile>, RecordAVFile> BeginDeleted = (a) => { return null; };

        /// <summary>
        /// Called by DeleteFile after removal with the file that BeginDeleted chose, or with the
        /// file passed in by the caller.
        /// </summary>
        public Action<RecordAVFile> EndDeleted = (a) => { };

        /// <summary>
        /// Asks the window to bring a file into view. It is called after sorting, importing,
        /// locating material and saving a screenshot. EditSource may be null at those points.
        /// </summary>
        public Action<RecordAVFile> LocateFile = (a) => { };

        /// <summary>
        /// PlayerPauseOnStart
        /// </summary>
        public override bool PlayerPauseOnStart
        {
            // The player loads each file paused. DoubleClickCommandImpl clears
            // VideoPlayer.PauseOnStart itself when the user wants playback to start at once.
            get { return true; }
        }

        /// <summary>
        /// Set by PopupMouseLeftDownCommand when the user presses on the progress bar. The next
        /// SelectionStart or SelectionEnd change consumes it once to count a drag, then clears it.
        /// </summary>
        private bool isLdProgressLeftClicked;

        private bool isPopupOpenLeft = true;

        /// <summary>
        /// is popup open for volume setting
        /// </summary>
        public bool IsPopupOpenLeft
        {
            get { return isPopupOpenLeft; }
            set { Set(() => IsPopupOpenLeft, ref isPopupOpenLeft, value); }
        }

        private bool isAllChecked = true;

        /// <summary>
        /// Is all checked
        /// </summary>
        public bool IsAllChecked
        {
            get { return isAllChecked; }
            set { Set(() => IsAllChecked, ref isAllChecked, value); }
        }

        public Thickness Offset = new Thickness(11, 1, 0, 0);

        private WindowState windowState = WindowState.Normal;

        /// <summary>
        /// 窗口状态
        /// </summary>
        public WindowState WindowState
        {
            get { return windowState; }
            set { Set(() => WindowState, ref windowState, value); }
        }

        private string screenshotPath = "";

        /// <summary>
        /// Copied once from the main view model when this instance is built. This class does not
        /// follow later changes made there.
        /// </summary>
        private bool showOrder = ViewModelLocator.Instance.Main.ShowOrder;

        /// <summary>
        /// 是否显示序号
        /// </summary>
        public bool ShowOrder
        {
            // With App.IsEvviria set, numbering always shows. With App.IsWPS set, it is hidden.
            // Otherwise the stored setting decides.
            get { return (showOrder && !App.IsWPS) || App.IsEvviria; }
            set { Set(() => ShowOrder, ref showOrder, value); }
        }

        private bool isPopupOpenRight = true;

        /// <summary>
        /// is popup open for speed setting
        /// </summary>
        public bool IsPopupOpenRight
        {
            get { return isPopupOpenRight; }
            set { Set(() => IsPopupOpenRight, ref isPopupOpenRight, value); }
        }

        private bool isChoosingWatermark;

        /// <summary>
        /// Is choosing watermark
        /// </summary>
        public bool IsChoosingWatermark
        {
            get { return isChoosingWatermark; }
            set { Set(() => IsChoosingWatermark, ref isChoosingWatermark, value); }
        }

        private bool isChoosingSort;

        /// <summary>
        /// 是否选择排序
        /// </summary>
        public bool IsChoosingSort
        {
            get { return isChoosingSort; }
            set { Set(() => IsChoosingSort, ref isChoosingSort, value); }
        }

        private bool isChoosingAudioVolumn;

        /// <summary>
        /// 是否选择音频音量
        /// </summary>
        public bool IsChoosingAudioVolumn
        {
            get { return isChoosingAudioVolumn; }
            set { Set(() => IsChoosingAudioVolumn, ref isChoosingAudioVolumn, value); }
        }

        private bool isChoosingExportFile;

        /// <summary>
        /// IsChoosingExportFile
        /// </summary>
        public bool IsChoosingExportFile
        {
            get { return isChoosingExportFile; }
            set { Set(() => IsChoosingExportFile, ref isChoosingExportFile, value); }
        }

        private bool isChoosingPlaySpeed;

        /// <summary>
        /// Is choosing play speed
        /// </summary>
        public bool IsChoosingPlaySpeed
        {
            get { return isChoosingPlaySpeed; }
            set { Set(() => IsChoosingPlaySpeed, ref isChoosingPlaySpeed, value); }
        }

        /// <summary>
        /// Starts false and is set from AppSettings.IsEditVisibility in the constructor.
        /// </summary>
        private bool btnEditVisibility = false;

        /// <summary>
        /// 是否显示编辑按钮
        /// </summary>
        public bool BtnEditVisibility
        {
            get { return btnEditVisibility; }
            set { Set(() => BtnEditVisibility, ref btnEditVisibility, value); }
        }

        public ICommand FunctionCallCommand { get; private set; }

        /// <summary>
        /// export command
        /// </summary>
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

        public VideoEditWindowViewModel()
        {
            // FilePath is whatever the base class holds at this point, so SubTitle is set again in
            // OnFilePathChanged once a source is chosen.
            Logo = ImageResFileHelper.GetSvgImage("editEdit");
            SubTitle = FileDirectoryHelper.GetFileName(FilePath);
            // Forwards list-level changes so bindings on RecFileList refresh. RePropertyChanged
            // passes on only that one property name.
            RecordAVFileList.PropertyChanged += RePropertyChanged;

            ExportCommand = new RelayCommand(ExportCommandImp);
            TextWaterMarkCommand = new RelayCommand(TextWaterMarkCommandImp);
            ImageWaterMarkCommand = new RelayCommand(ImageWaterMarkCommandImp);
            WatermarkCommand = new RelayCommand(WatermarkCommandImp);
            TitlesAndCreditsCommand = new RelayCommand(TitlesAndCreditsCommandImp);
            StartEditCommand = new RelayCommand(StartEditCommandImp);
            // Masked is raised while the purchase flow runs and lowered once RenewCommandImpl
            // returns. The same pattern is used in OnFileRenewBuy.
            RenewCommand1 = new RelayCommand(() =>
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_shopping_vip_editer");
                Masked = true;
                RenewCommandImpl();
                Masked = false;
            });
            PopupMouseLeftDownCommand = new RelayCommand(PopupMouseLeftDownCommandImp);
            ViewRecFileCommand = new RelayCommand<object>((param) => ViewRecFileCommandImpl(param));
            BeginRecEditNameCommand = new RelayCommand<object>((param) => BeginRecEditNameCommandImpl(param));
            CompressRecFileCommand = new RelayCommand<object>((param) => CompressRecFileCommandImpl(param));
            EditRecFileCommand = new RelayCommand<object>((param) => EditRecFileCommandImpl(param));
            DeleteRecFileCommand = new RelayCommand<object>((param) => DeleteRecFileCommandImpl(param));
            OpenRecFolderCommand = new RelayCommand<object>((param) => OpenRecFolderCommandImpl(param));
            ImportVideoCommand = new RelayCommand(() => ImportVideoCommandImpl());
            FullscreenCommand = new RelayCommand(() => FullscreenCommandImpl());
            VolumeChangeCommand = new RelayCommand<string>((param) => VolumeChangeCommandImp(param));
            MergeVideoCommand = new RelayCommand<object>((param) => MergeVideoCommandImpl(param));
            UploadRecFileCommand = new RelayCommand<object>((param) => UploadRecFileCommandImpl(param));
            VideoEditingCommand = new RelayCommand<object>((param) => VideoEditingCommandImpl(param));
            ReturnCommand = new RelayCommand(() => ReturnCommandImpl());
            DoubleClickCommand = new RelayCommand<object>((param) => DoubleClickCommandImpl(param));
            RenewFileCommand = new RelayCommand<object>((param) => RenewFileCommandImpl(param));
            SortCommand = new RelayCommand<object>((param) => SortCommandImpl(param));
            ChoosingPlaySpeedCommand = new RelayCommand(() =>
            {
                IsChoosingPlaySpeed = true;
            });
            SetPlaySpeedCommand = new RelayCommand<string>((param) => SetPlaySpeedCommandImp(param));
            ExportAudioCommand = new RelayCommand(() => ExportAudioCommandImp());
            QuestionnaireCommand = new RelayCommand(() => QuestionnaireCommandImpl());
            StartRecordingCommand = new RelayCommand(() =>
            {
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_recording_editer", "1");
                ViewModelLocator.Instance.Main.MainRecControl.UIRecOptions.StartOrStopRecording();
            });
            UploadCommand = new RelayCommand<object>((param) => UploadCommandCommandImpl(param));
            ExportCloudCommand = new RelayCommand(ExportCloudCommandImpl);
            CopyFileCommand = new RelayCommand(CopyFileCommandImpl);
            JumpWebTrimVideoCommand = new RelayCommand(JumpWebTrimVideoCommandImpl);
            OpenCloudCommand = new RelayCommand(OpenCloudCommandImpl);
            HDPlayCommand = new RelayCommand(HDPlayCommandImpl);
            FunctionCallCommand = new RelayCommand<LightEditorFunction>(FunctionCallImp);

            // RenewFileCommandImpl hands FileRenewBuy to RegisterMgr.WarnTrial, so raising that
            // event from the warning runs the purchase flow in OnFileRenewBuy.
            FileRenewBuy += OnFileRenewBuy;
            // The class listens to its own notifications; much of the coordination between
            // properties happens in OnPropertyChanged rather than in the setters.
            PropertyChanged += OnPropertyChanged;
            AppSettings.PropertyChanged += OnAppSettingsPropertyChanged;
            BehaviorStatistics.MaskedAction += MaskedActionChanged;
            // Raised by the recording options. OnAdminSatrt moves to the UI thread before it shows
            // its dialog.
            UIRecOptions.Instance.AdminSatrt += OnAdminSatrt;

            // The list is bound through this default view over RecFileList, so sorting and
            // filtering act on the view and leave the shared collection's order unchanged.
            View = CollectionViewSource.GetDefaultView(RecFileList);
            (View as ListCollectionView).NewItemPlaceholderPosition = NewItemPlaceholderPosition.None;
            // MaterialType 0 shows every item. Any other value keeps only items whose FileType,
            // converted to an int, equals it. OnPropertyChanged calls ViewRefresh on each
            // MaterialType change so the filter is applied again.
            View.Filter = (o) => MaterialType == 0 || Convert.ToInt32((o as RecordAVFile).FileType) == MaterialType;
            // Applies the default sort (CreateTime, descending), refreshes the filter and fills
            // the count strings before the window first binds.
            ViewRefresh();

            // The cloud shortcut appears only for a logged-in user, once UploadFirst has been
            // cleared, and when App.ShowLuka is set. The code here never hides it again.
            if (Account.IsLogged && !AppSettings.UploadFirst && App.ShowLuka)
            {
                OpenCloudVisibility = Visibility.Visible;
            }
            BtnEditVisibility = AppSettings.IsEditVisibility;

            // Shared arrays used as each tool's SupportFiles, the types FunctionCallImp accepts
            // for that tool.
            Models.MaterialType[] videoOnly = new Models.MaterialType[] { Models.MaterialType.Video };
            Models.MaterialType[] videoAndAudio = new Models.MaterialType[] { Models.MaterialType.Video, Models.MaterialType.Audio };

            // Each LightEditorFunction pairs an icon and SupportFiles with an Action. Most actions
            // log a click key and open the light editor on EditSource with a function ID. The
            // "More" entry lists every MaterialType value, so it accepts any source type.
            ToolboxCategories = new ObservableCollection<FeatureCategory>()
            {
                new FeatureCategory("AITools")
                {
                    ShowNewBadge = true,
                    Features = new ObservableCollection<LightEditorFunction>()
                    {
                        new LightEditorFunction("UploadTip")
                        {
                            Icon = "upload.png",
                            SupportFiles = videoAndAudio,
                            Action = Upload
                        },
                        new LightEditorFunction("Aisubtitles")
                        {
                            Icon = "AISubtitle.png",
                            SupportFiles = videoOnly,
                            Action = () => LaunchLightEditor("clicks_of_add_subtitle_editer", Zenvitor.LightEditorPro.EditorFuncionID.AISubtitle)
                        },
                        new LightEditorFunction("AiChatVideo")
                        {
                            Icon = "AIVideoSummary.png",
                            SupportFiles = videoAndAudio,
                            Action = ChatVideo
                        },
                        new LightEditorFunction("SpeetchToText")
                        {
                            Icon = "ExtractVideoText.png",
                            SupportFiles = videoAndAudio,
                            Action = () => LaunchLightEditor("clicks_of_add_speetchtotext_editer", Zenvitor.LightEditorPro.EditorFuncionID.SpeechToText)
                        }
                    }
                },
                new FeatureCategory("SeniorEditor")
                {
                    ShowNewBadge = true,
                    Features = new ObservableCollection<LightEditorFunction>()
                    {
                        new LightEditorFunction("MorePartCut")
                        {
                            Icon = "video_cut.png",
                            SupportFiles = videoOnly,
                            Action = () => LaunchLightEditor("clicks_of_add_videotrim_editer", Zenvitor.LightEditorPro.EditorFuncionID.VideoTrim)
                        },
                        new LightEditorFunction("VideoCrop")
                        {
                            Icon = "crop_rotate.png",
                            SupportFiles = videoOnly,
                            Action = () => LaunchLightEditor("clicks_of_add_videocrop_editer", Zenvitor.LightEditorPro.EditorFuncionID.VideoCrop)
                        },
                        new LightEditorFunction("MergeVideoText")
                        {
                            Icon = "video_merge.png",
                            SupportFiles = videoOnly,
                            Action = () => LaunchLightEditor("clicks_of_merge_mainlist", Zenvitor.LightEditorPro.EditorFuncionID.VideoMerge)
                        },
                        new LightEditorFunction("ExtractAudio")
                        {
                            Icon = "audio_extract.png",
                            SupportFiles = videoOnly,
                            Action = () => LaunchLightEditor("clicks_of_export_audio", Zenvitor.LightEditorPro.EditorFuncionID.ExtractAudio)
                        },
                        new LightEditorFunction("TitlesAndCredits")
                        {
                            Icon = "videoconvertcompress.png",
                            SupportFiles = videoOnly,
                            Action = CreatTitleAndCredit
                        },
                        new LightEditorFunction("More")
                        {
                            Icon = "videoBox.png",
                            SupportFiles = (Models.MaterialType[])Enum.GetValues(typeof(Models.MaterialType)),
                            Action = () => LaunchLightEditor("clicks_of_add_videonormal_editer", Zenvitor.LightEditorPro.EditorFuncionID.Normal)
                        }
                    }
                }
            };
        }

        /// <summary>
        /// Entry point for toolbox clicks. The source type must be in the tool's SupportFiles,
        /// otherwise a localized notice is shown and the action does not run. EditSource must be
        /// set, because its FileType is read first.
        /// </summary>
        private void FunctionCallImp(LightEditorFunction function)
        {
            if (!function.SupportFiles.Contains(EditSource.FileType))
            {
                MessageBoxDialogHelper.Show(this, LangEx.Get("ExtentionLimited"), LangEx.Get("Tip"));
                return;
            }
            // A tool with no Action does nothing after passing the type check.
            function.Action?.Invoke();
        }

        /// <summary>
        /// Opens the web chat-video flow for EditSource. It first makes sure a real account is
        /// signed in, then passes the file's path, size in megabytes, duration and cloud ID to the
        /// upload dialog.
        /// </summary>
        public void ChatVideo()
        {
            // A user counts as signed out when IsLogged is false, or when Uid is empty or "0" even
            // though IsLogged is true. In either case the login dialog is shown.
            if (!Account.IsLogged || (string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0"))
            {
                // The shared CommWindowInfo.Handle points at the current window while the login
                // dialog is open and is then set back to the main window. The same three-step
                // pattern appears before every login, pay and trial dialog in this class.
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayLogin();
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }
            //未登录
            if (!Account.IsLogged)
            {
                // The login dialog can be closed without signing in, so IsLogged is checked again;
                // the method stops with a notice if it is still false.
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            // Hides the chat-video tip once the feature has been used.
            ChatVideoTipVsibility = Visibility.Collapsed;
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_chatvideo_editer");

            // Gives an empty string unless the file already has a cloud URL; see GetUniqId.
            string uniqId = GetUniqId(EditSource.ShowMoreUrl);
            // Bytes to megabytes, rounded to four decimals. Example: 15,728,640 bytes gives 15.0,
            // and 1,000,000 bytes gives 0.9537.
            double fileSize = Math.Round(EditSource.Size * 1.0 / 1024 / 1024, 4);

            VideoWebEditUploadViewModel uploadvm = new VideoWebEditUploadViewModel(EditType.ChatVideo,
                EditSource.FullPath,
                fileSize,
                Convert.ToInt64(EditSource.Duration),
                uniqId);
            VideoWebEditDialogHelper.Show(this, uploadvm);
        }

        /// <summary>
        /// Logs the given click key and then opens EditSource in the light editor with the chosen
        /// function.
        /// </summary>
        private void LaunchLightEditor(string behavior, Zenvitor.LightEditorPro.EditorFuncionID editorFuncionID)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, behavior);
            LightEditorOperate.Show(EditSource.FullPath, editorFuncionID);
        }

        /// <summary>
        /// Toolbox upload. It runs the same login flow as ChatVideo and then passes SelectedItems,
        /// not EditSource, to UploadCommand, which picks the item whose path matches FilePath.
        /// </summary>
        private void Upload()
        {
            if (!Account.IsLogged || (string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0"))
            {
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayLogin();
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }
            //未登录
            if (!Account.IsLogged)
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_upload_editer");
            UploadCommand.Execute(SelectedItems);
        }

        /// <summary>
        /// 片头片尾
        /// </summary>
        private void CreatTitleAndCredit()
        {
            // Titles and credits need a registered copy. An unregistered user sees the trial
            // warning, and the method goes on only if RegisterMgr.TrialRecContinue is then true.
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_add_credits_titles_editer");
            if (!RegisterMgr.IsRegistered)
            {
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                RegisterMgr.WarnTrial(false, this);
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                if (!RegisterMgr.TrialRecContinue)
                {
                    return;
                }
            }

            // Runs TitlesAndCreditsCommandImp first so EditTitleCreditsInfo exists and carries the
            // video size before it is copied and edited below.
            TitlesAndCreditsCommand.Execute(null);
            EditInfo editedInfo = null;
            // Copy taken before the dialog; it is put back if the dialog is cancelled, so
            // cancelling leaves the earlier titles unchanged.
            EditInfo backupInfo = new EditInfo(EditTitleCreditsInfo);
            TiltlesAndCreditsViewModel titlesVM = new TiltlesAndCreditsViewModel(EditTitleCreditsInfo);
            // On confirm, the edited info replaces the current one and an export starts right away
            // with the new title and credit images.
            if (TiltlesAndCreditsDialogHelper.Show(this, titlesVM, out editedInfo))
            {
                EditTitleCreditsInfo = editedInfo;
                ExportCommand.Execute(null);
                return;
            }
            EditTitleCreditsInfo = backupInfo;
        }

        /// <summary>
        /// Exports the selected range of FilePath to a new video file. It caps the range for trial
        /// users, writes the title and credit images, builds a VideoConverter and raises
        /// StartingConvert so the window can host the progress control before the job starts.
        /// </summary>
        private void ExportCommandImp()
        {
            IsChoosingExportFile = false;

            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_export_editer");

            if (!RegisterMgr.IsRegistered)
            {
                // Here only the App.IsWPS and App.IsEvviria builds get a trial warning, and the
                // export goes on after it.
                if (App.IsWPS)
                {
                    RegisterMgr.WarnWpsTrial(WpsTrialTipDialogViewModel.ContentType.EditSave, "edit", this);
                }
                else if (App.IsEvviria)
                {
                    RegisterMgr.WarnWpsTrial(EvviriaTrialTipDialogViewModel.ContentType.EditSave, "edit", this);
                }
            }

            // Playback is paused before the save-name prompt and the conversion.
            PauseCommand?.Execute(null);

            // An empty name from the prompt ends the export without creating a job.
            string strExportFileFullName = FileNameHelper.GetExportFileName("Edit", "", true);
            if (string.IsNullOrEmpty(strExportFileFullName))
            {
                return;
            }

            // Registered users export up to selectionEnd. Unregistered users who chose to continue
            // get at most 60,000 ms from SelectionStart. Example: a selection from 5,000 to
            // 125,000 is 120,000 ms long, so the end becomes 65,000; a 40,000 ms selection is kept
            // as it is.
            double selectionEndTmp = selectionEnd;
            if (!RegisterMgr.IsRegistered && RegisterMgr.TrialRecContinue)
            {
                double duration = selectionEnd - SelectionStart;
                selectionEndTmp = (duration > 1000 * 60 ? 1000 * 60 : duration) + SelectionStart;
            }
            // Begin to convert
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_export_start_video", "1");
            string removeRound = GetRemoveWaterMarkRound?.Invoke();
            MemoryStream watermarkImageMemStream = GetWatermarkImageCallback?.Invoke();
            // The head and tail images are rendered at the video's pixel size and saved before
            // their paths are copied into the converter below.
            if (EditTitleCreditsInfo != null)
            {
                EditTitleCreditsInfo.ImageSize = new Size(VideoInfo.FileWidth, VideoInfo.FileHeight);
                EditTitleCreditsInfo.SaveImageFile();
            }
            // Start and end are in milliseconds, the same unit as the selection properties; size
            // and rate come from the loaded VideoInfo and the values UpdateEditInfo copied from
            // EditSource.
            var converter = new VideoConverter
            {
                SrcFile = FilePath,
                DstFile = strExportFileFullName,
                StartTime = (long)SelectionStart,
                EndTime = (long)selectionEndTmp,
                VideoBitrate = VideoBitrate,
                VideoFps = VideoFrameRate,
                WatermarkImageStream = watermarkImageMemStream,
                RemoveRound = removeRound,
                VideoWidth = (int)VideoInfo.FileWidth,
                VideoHeight = (int)VideoInfo.FileHeight,
            };
            converter.HeadImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.HeadImagePath;
            converter.TailImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.TailImagePath;

            // Lets the converter ask for the playback speed as an integer percentage; see
            // GetVedioSpeed.
            converter.GetVedioSpeed += GetVedioSpeed;

            var coninfo = new VideoExportControlViewModel(converter);
            coninfo.EditWindowVM = this;
            // Subscribers receive the control before StartConvertCommand runs, so the window can
            // attach to its progress before any progress is reported.
            StartingConvert(coninfo);

            coninfo.StartConvertCommand.Execute(null);
        }

        /// <summary>
        /// 导出音频
        /// </summary>
        private void ExportAudioCommandImp()
        {
            // Exports the whole file, from 0 to Duration, as an mp3, without the trial length cap
            // used by the video export.
            PauseCommand?.Execute(null);

            string strExportFileFullName = "";

            // Proposes the first free name "<name> (n).mp3" in the export folder, counting n from
            // 1. Example: if "clip (1).mp3" exists and "clip (2).mp3" does not, the dialog opens
            // with "clip (2).mp3". The loop stops at 9999, and the name stays at the last one it
            // tried.
            var targetFile = Path.GetFileNameWithoutExtension(EditSource.FullPath);
            var directory = AppSettings.ExportSaveDir;
            string exportFileName = "";
            int index = 1;
            while (true && index < 10000)
            {
                exportFileName = string.Format("{0} ({1}){2}", targetFile, index, ".mp3");
                if (!File.Exists(Path.Combine(directory, exportFileName)))
                {
                    break;
                }
                index++;
            }

            var dialog = new Microsoft.Win32.SaveFileDialog();
            dialog.Filter = "audio file |*.mp3";
            dialog.InitialDirectory = directory;
            dialog.FileName = exportFileName;
            if (dialog.ShowDialog() == true)
            {
                strExportFileFullName = dialog.FileName;
                // The folder the user picked becomes the default export folder for later exports.
                AppSettings.ExportSaveDir = Path.GetDirectoryName(dialog.FileName);
            }
            else
            {
                strExportFileFullName = "";
            }

            if (string.IsNullOrEmpty(strExportFileFullName))
            {
                return;
            }

            string removeRound = GetRemoveWaterMarkRound?.Invoke();
            MemoryStream watermarkImageMemStream = GetWatermarkImageCallback?.Invoke();
            // Same converter setup as the video export, including the watermark and title paths;
            // only DstFile's extension and the full time range differ.
            var converter = new VideoConverter
            {
                SrcFile = FilePath,
                DstFile = strExportFileFullName,
                StartTime = 0,
                EndTime = Duration,
                VideoBitrate = VideoBitrate,
                VideoFps = VideoFrameRate,
                WatermarkImageStream = watermarkImageMemStream,
                RemoveRound = removeRound,
                VideoWidth = (int)VideoInfo.FileWidth,
                VideoHeight = (int)VideoInfo.FileHeight,
            };

            converter.HeadImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.HeadImagePath;
            converter.TailImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.TailImagePath;

            converter.GetVedioSpeed += GetVedioSpeed;

            var control = new VideoExportControlViewModel(converter);
            control.EditWindowVM = this;
            // Lets the progress control ask the edit window to minimise.
            control.MinWindow += (() =>
            {
                MinCommand?.Execute(null);
            });

            StartingConvert(control);

            control.StartConvertCommand.Execute(null);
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
        /// Only opens the watermark chooser; the watermark image itself arrives later through
        /// GetWatermarkImageCallback at export time.
        /// </summary>
        private void WatermarkCommandImp()
        {
            IsChoosingWatermark = true;
        }

        /// <summary>
        /// Creates the titles info on first use and keeps its image size in step with the loaded
        /// video. If VideoInfo is null, ImageSize is left as it was.
        /// </summary>
        private void TitlesAndCreditsCommandImp()
        {
            if (EditTitleCreditsInfo == null)
            {
                EditTitleCreditsInfo = new EditInfo();
            }
            if (VideoInfo != null)
            {
                EditTitleCreditsInfo.ImageSize = new Size(VideoInfo.FileWidth, VideoInfo.FileHeight);
            }
        }

        /// <summary>
        /// Plays the selection. UpdateValueLocation first moves the position back to SelectionStart
        /// if playback had stopped at the end. A paused player resumes; otherwise it starts again.
        /// </summary>
        private void StartEditCommandImp()
        {
            if (VideoPlayer != null)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_view_editer");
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

        /// <summary>
        /// Marks that the next selection change comes from a press on the progress bar, for the
        /// drag count in OnPropertyChanged.
        /// </summary>
        private void PopupMouseLeftDownCommandImp()
        {
            isLdProgressLeftClicked = true;
        }

        /// <summary>
        /// 点击续费
        /// </summary>
        private void RenewCommandImpl()
        {
            if (App.IsEvviria)
            {
                // EvviriaBuyParm already returns BehaviorStatistics.GetEvviriaBuyParam() when
                // App.IsEvviria is set; the fallback applies only if that value is empty.
                EvviriaModel.Purchase(string.IsNullOrEmpty(EvviriaBuyParm) ? BehaviorStatistics.GetEvviriaBuyParam() : EvviriaBuyParm);
            }
            else
            {
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayPay(PurchaseSource.MainWindow);
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }
        }

        /// <summary>
        /// wx ffmpeg 回调
        /// </summary>
        public void WXFfmpegCallBack(uint iEvent, string wszMsg)
        {
            //截屏事件
            if (iEvent == 32)
            {
                // Acts only while a screenshot request is pending, that is while screenshotPath is
                // non-blank.
                if (!string.IsNullOrWhiteSpace(screenshotPath))
                {
                    if (File.Exists(screenshotPath))
                    {
                        // Dispatcher.Invoke runs synchronously, so the lambda reads screenshotPath
                        // before the field is cleared below. The refresh, locate and tip calls
                        // touch bound UI and must run on the UI thread.
                        Application.Current.Dispatcher.Invoke(new Action(() =>
                        {
                            var handler = Screenshot.OnScreenshotFileSavedCallback;
                            handler?.Invoke(screenshotPath);

                            ViewRefresh();
                            LocateFile(EditSource);
                            SetTipAnimotion?.Invoke(Lang.Get("ScreenshotTipSuccess") ?? "");


                            // The clipboard gets the saved image as a file-drop entry, plus a
                            // four-byte stream under an extra custom format name.
                            IDataObject data = new DataObject(DataFormats.FileDrop, new string[] { screenshotPath });
                            MemoryStream ms = new MemoryStream(4);

                            byte[] bytes = new byte[] { 5, 0, 0, 0 };
                            ms.Write(bytes, 0, bytes.Length);
                            data.SetData("ttt", ms);

                            Clipboard.SetDataObject(data);
                        }));
                    }

                    // Cleared even when the file is missing, so a later event for the same request
                    // does nothing.
                    screenshotPath = "";
                }
            }
        }

        /// <summary>
        /// Checks a seconds value against the clip before the second-based setters accept it. A
        /// start is rejected past Duration / 1000 or past the current end; an end is rejected past
        /// Duration / 1000 or before the current start. Example: with Duration 90,500 and
        /// SelectionEndTime 60, a start of 61 or an end of 91 is rejected. Unknown property names
        /// always pass.
        /// </summary>
        public bool TimeValidate(string propertyName, int value)
        {
            var validated = true;

            switch (propertyName)
            {
                case "SelectionStartTime":
                    if (value > Duration / 1000 || value > SelectionEndTime)
                    {
                        validated = false;
                    }
                    break;
                case "SelectionEndTime":
                    if (value > Duration / 1000 || value < SelectionStartTime)
                    {
                        validated = false;
                    }
                    break;
                default:
                    break;
            }

            return validated;
        }

        /// <summary>
        /// Set by the window before an upload. UploadCommandCommandImpl copies it into the upload
        /// dialog and then resets it to false.
        /// </summary>
        private bool isShare;

        public bool IsShare
        {
            get { return isShare; }
            set { Set(() => IsShare, ref isShare, value); }
        }

        private bool isStretch2 = true;

        /// <summary>
        /// 是否一比一
        /// </summary>
        public bool IsStretch2
        {
            get { return isStretch2; }
            set { Set(() => IsStretch2, ref isStretch2, value); }
        }

        private double watermarkCanvasHeight;

        public double WatermarkCanvasHeight
        {
            get { return watermarkCanvasHeight; }
            set { Set(() => WatermarkCanvasHeight, ref watermarkCanvasHeight, value); }
        }

        private double watermarkCanvasWidth;

        public double WatermarkCanvasWidth
        {
            get { return watermarkCanvasWidth; }
            set { Set(() => WatermarkCanvasWidth, ref watermarkCanvasWidth, value); }
        }

        /// <summary>
        /// Null until the first titles command runs. Video and cloud exports read its head and tail
        /// image paths, and DeleteLastInfo removes those files.
        /// </summary>
        private EditInfo editTitleCreditsInfo;

        /// <summary>
        /// 片头片尾信息
        /// </summary>
        public EditInfo EditTitleCreditsInfo
        {
            get { return editTitleCreditsInfo; }
            set { Set(() => EditTitleCreditsInfo, ref editTitleCreditsInfo, value); }
        }

        /// <summary>
        /// Raised around purchase flows and whenever BehaviorStatistics.MaskedAction fires.
        /// </summary>
        private bool masked;

        public bool Masked
        {
            get { return masked; }
            set { Set(() => Masked, ref masked, value); }
        }

        /// <summary>
        /// Evaluated once at construction from the region and UI language.
        /// </summary>
        private bool isChinese = Config.IsChineseRegion || Localization.Localization.Instance.IsCHS;

        public bool IsChinese
        {
            get { return isChinese; }
            set { Set(() => IsChinese, ref isChinese, value); }
        }

        public void MaskedActionChanged(bool mask)
        {
            Masked = mask;
        }

        /// <summary>
        /// Asks whether to restart as administrator. On Yes, the checkbox state is saved as
        /// RunAsAdminAlways, the restart flags are set and the main exit command runs.
        /// </summary>
        public void OnAdminSatrt()
        {
            // The event can arrive off the UI thread, and the dialog must be shown on it.
            Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                bool deny = true;
                // deny starts true and holds the "always run as admin" checkbox state when the
                // dialog returns.
                if (MessageBoxDialogHelper.Show(this, Localization.Localization.Get("FileNotCreat") + "\n" + Localization.Localization.Get("IfRunAsAdmin"), "", MessageBoxButton.YesNo, MessageBoxImage.Question, ref deny, Localization.Localization.Get("AlwaysRunAsAdmin")) == MessageBoxResult.Yes)
                {
                    AppSettings.RunAsAdminAlways = deny;
                    App.RunAsAdmin = true;
                    LastRecord.IsGameOn = true;
                    ViewModelLocator.Instance.Main.ExitCommand?.Execute(null);
                }
            }));
        }

        /// <summary>
        /// Gives the speed as a whole percentage, truncated. Example: PlaySpeed 1.25 gives 125, and
        /// 1.5 gives 150.
        /// </summary>
        public int GetVedioSpeed()
        {
            return (int)(PlaySpeed * 100);
        }



        /// <summary>
        /// Keeps playback inside the selection. Once the position reaches or passes SelectionEnd,
        /// it jumps back to SelectionStart and pauses.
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
        /// Deletes the saved head and tail image files. Empty paths are skipped.
        /// EditTitleCreditsInfo itself and its paths are left as they are.
        /// </summary>
        public void DeleteLastInfo()
        {
            if (EditTitleCreditsInfo != null)
            {
                if (!string.IsNullOrEmpty(EditTitleCreditsInfo.HeadImagePath))
                {
                    FileDirectoryHelper.TryDelFile(EditTitleCreditsInfo.HeadImagePath);
                }
                if (!string.IsNullOrEmpty(EditTitleCreditsInfo.TailImagePath))
                {
                    FileDirectoryHelper.TryDelFile(EditTitleCreditsInfo.TailImagePath);
                }
            }
        }

        /// <summary>
        /// Central reaction to this object's own property changes. It keeps selection, source, list
        /// and player state consistent. The first group (Duration, MaterialType, IsEditShow) and
        /// the second group are separate if-chains, so a name from each group could both be
        /// handled.
        /// </summary>
        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Duration")
            {
                // A new duration resets the selection to the whole clip. Example: Duration 90,500
                // gives a selection from 0 to 90,500 and CutDuration 90,500.
                SelectionStart = 0;
                SelectionEnd = Duration;
                CutDuration = Duration;
            }
            else if (e.PropertyName == "MaterialType")
            {
                ViewRefresh();
            }
            else if (e.PropertyName == "IsEditShow")
            {
                // While the edit panel is shown, playback runs at 1x. When it closes, the speed
                // the user chose (PlayingSpeed) is restored.
                if (IsEditShow)
                {
                    ChangeSpeed(1);
                }
                else
                {
                    ChangeSpeed(PlayingSpeed);
                }
            }

            //editsource
            if (e.PropertyName == "EditSource")
            {
                // FilePath is set first because OnFilePathChanged reads it to build VideoInfo and
                // start the player. UpdateEditInfo then copies the bitrate, fps and duration. A
                // null source gives an empty path.
                FilePath = (EditSource == null) ? "" : EditSource.FullPath;
                OnFilePathChanged();
                UpdateEditInfo();
            }
            else if (e.PropertyName == "FileListCount")
            {
                // FileListCount is stored as a string, so it is parsed back here; an empty list
                // lets the window return to the recording view.
                IsReturnRecView = Convert.ToInt32(FileListCount) == 0;
            }
            else if (e.PropertyName == "SelectedItems")
            {
                // Merge is offered only for two or more selected items that are all non-audio AV
                // files sharing the first item's audio codec, video codec, width and height.
                // Example: two 1920x1080 H.264 recordings enable it; adding a 1280x720 one or a
                // screenshot disables it. OnFilePathChanged fills in missing codecs and sizes,
                // which this check depends on.
                if (SelectedItems.Count > 1 && !SelectedItems.Any((RecordAVFile item) => item.FileProperties != enumFilePropertity.AVFiles || item.IsAudio))
                {
                    bool canMerge = true;
                    string acodec = SelectedItems[0].Acodec;
                    string vcodec = SelectedItems[0].Vcodec;
                    double fileWidth = SelectedItems[0].FileWidth;
                    double fileHeight = SelectedItems[0].FileHeight;

                    if (SelectedItems.Any((RecordAVFile o) => o.Acodec != acodec))
                    {
                        canMerge = false;
                    }
                    if (SelectedItems.Any((RecordAVFile o) => o.Vcodec != vcodec))
                    {
                        canMerge = false;
                    }
                    if (SelectedItems.Any((RecordAVFile o) => o.FileWidth != fileWidth))
                    {
                        canMerge = false;
                    }
                    if (SelectedItems.Any((RecordAVFile o) => o.FileHeight != fileHeight))
                    {
                        canMerge = false;
                    }

                    IsMergeVideoEnabled = canMerge;
                }
                else
                {
                    IsMergeVideoEnabled = false;
                }

                // Rename and other single-item actions check this flag.
                IsSingleItemSelected = (SelectedItems.Count == 1);
            }
            else if (e.PropertyName == "SelectionStart")
            {
                // Counts one drag per press on the progress bar; the flag is cleared so further
                // programmatic changes are not counted.
                if (isLdProgressLeftClicked)
                {
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_drag_editer");
                    isLdProgressLeftClicked = false;
                }
                // A selection shorter than AppSettings.EditSeekAccuracy counts as no selection.
                HasSelection = SelectionEnd - SelectionStart >= AppSettings.EditSeekAccuracy;
                // Moving the start while playing, and not while the progress bar is being dragged,
                // pauses and seeks to the new start so the user sees the frame at the cut.
                if (IsPlaying && !ChangingProgress)
                {
                    PauseCommand.Execute(null);
                    SeekTo((long)SelectionStart);
                    CurrentTime = ((long)SelectionStart);
                    CutDuration = (long)(SelectionEnd - SelectionStart);
                }
                // Mirrors the new start into whole seconds, truncated (12,999 ms gives 12). The
                // guard keeps the SelectionStartTime handler from writing back a rounded
                // millisecond value.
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
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_drag_editer");
                    isLdProgressLeftClicked = false;
                }
                HasSelection = SelectionEnd - SelectionStart >= AppSettings.EditSeekAccuracy;
                // Unlike the start handler, this seek to the new end also requires the edit panel
                // to be open.
                if (IsPlaying && !ChangingProgress && IsEditShow)
                {
                    PauseCommand.Execute(null);
                    SeekTo((long)SelectionEnd);
                    CurrentTime = ((long)SelectionEnd);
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
                // Typed seconds become milliseconds, for example 12 becomes 12,000. Only values
                // that passed TimeValidate in the setter reach this point.
                if (IsCanChange)
                {
                    IsCanChange = false;
                    SelectionStart = SelectionStartTime * 1000;
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_start_time_editer");
                    IsCanChange = true;
                }
            }
            else if (e.PropertyName == "SelectionEndTime")
            {
                if (IsCanChange)
                {
                    IsCanChange = false;
                    SelectionEnd = SelectionEndTime * 1000;
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_edit_end_time_editer");
                    IsCanChange = true;
                }
            }
            else if (e.PropertyName == "Volume")
            {
                // The field is read directly; VideoPlayer must be non-null here.
                VideoPlayer.SetVolume(volume);
            }
        }

        /// <summary>
        /// Selects a file only if the current filter and view include it, so a file hidden by the
        /// type filter is not selected.
        /// </summary>
        public void LocateMaterial(RecordAVFile recordAVFile)
        {
            if (View.Contains(recordAVFile))
            {
                EditSource = recordAVFile;
                LocateFile(recordAVFile);
            }
        }

        /// <summary>
        /// Loads media information and the player for the new FilePath. It reuses EditSource's
        /// cached VideoInfo when its signature matches, otherwise it builds and caches a new one.
        /// It then derives the audio, video and valid flags, fills in missing metadata on
        /// EditSource and initializes the player.
        /// </summary>
        private void OnFilePathChanged()
        {
            SubTitle = FileDirectoryHelper.GetFileName(FilePath);
            // The previous VideoInfo is disposed before being replaced.
            VideoInfo?.Dispose();

            // The cache is trusted only while the file's current signature equals the one stored
            // in VideoInfo, so a file that changed on disk gets fresh information.
            if (EditSource != null && EditSource.VideoInfo != null && EditSource.GetOnlySign() == EditSource.VideoInfo.OnlySign)
            {
                VideoInfo = EditSource.VideoInfo;
                IsAudio = VideoInfo.IsAudio;
                IsVideo = VideoInfo.VideoChannelNum > 0;
                IsValid = IsAudio || IsVideo;
                if (IsAudio)
                {
                    // Audio has no frames, so a fixed 900x526 placeholder image is supplied on a
                    // worker task instead.
                    Task.Factory.StartNew(new Action(() =>
                    {
                        OnVideoPlayerVideoInitialImage(ImageResFileHelper.GetPngImage("audioPlayImage", false), 900, 526);
                    }));
                }
            }
            else
            {
                // Probes the file afresh. IsAudioKnown can fire after Initialize returns, so the
                // audio, video and valid flags are set again in that handler.
                VideoInfo = new Models.VideoInfo(FilePath);
                VideoInfo.OnVideoInitialImage += OnVideoPlayerVideoInitialImage;
                VideoInfo.IsAudioKnown += (() =>
                {
                    IsAudio = VideoInfo.IsAudio;
                    IsVideo = VideoInfo.VideoChannelNum > 0;
                    IsValid = IsAudio || IsVideo;
                    if (IsAudio)
                    {
                        Task.Factory.StartNew(new Action(() =>
                        {
                            OnVideoPlayerVideoInitialImage(ImageResFileHelper.GetPngImage("audioPlayImage", false), 900, 526);
                        }));
                    }
                });
                // Set before Initialize so no preview picture is produced during probing.
                VideoInfo.NeedPictureOnInitialize = false;
                VideoInfo.Initialize();
                // Cached on EditSource only when it still refers to the same path.
                if (EditSource != null && EditSource.FullPath.Equals(FilePath))
                {
                    EditSource.VideoInfo = VideoInfo;
                }
            }

            // Read again here for both branches; the IsAudioKnown handler can update them later.
            IsAudio = VideoInfo.IsAudio;
            IsVideo = VideoInfo.VideoChannelNum > 0;
            IsValid = IsAudio || IsVideo;

            // Only blank codecs and zero sizes are filled, so values already stored on the list
            // item are kept. The merge check in OnPropertyChanged compares these fields.
            if (EditSource != null)
            {
                if (EditSource.Acodec == "")
                {
                    EditSource.Acodec = VideoInfo.Acodec;
                }
                if (EditSource.Vcodec == "")
                {
                    EditSource.Vcodec = VideoInfo.Vcodec;
                }
                if (EditSource.FileWidth == 0)
                {
                    EditSource.FileWidth = VideoInfo.FileWidth;
                }
                if (EditSource.FileHeight == 0)
                {
                    EditSource.FileHeight = VideoInfo.FileHeight;
                }
            }

            log.InfoFormat(VideoInfo.ToString());

            // The player gets MaterialType.None when there is no source.
            Models.MaterialType fileType = EditSource == null ? Models.MaterialType.None : EditSource.FileType;
            VideoPlayer.Initialize(FilePath, fileType);
            // Routes the player's events to WXFfmpegCallBack so its screenshot event can be
            // handled here.
            VideoPlayer.WXFfmpegCallBack = WXFfmpegCallBack;
            IsSupportChangeSpeed = VideoPlayer.SupportChangeSpeed;
            UpdateShowMoreEnabled();
        }

        /// <summary>
        /// Copies playback settings from EditSource and starts the player. Screenshots get a zero
        /// duration and have viewing disabled. Any exception thrown here is caught and the
        /// remaining steps are skipped without logging.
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
                        // Zero duration makes the Duration handler reset the selection to 0..0.
                        Duration = 0;
                        ViewEnabled = false;
                    }
                    else
                    {
                        Duration = Convert.ToInt32(editSource.Duration);
                        ViewEnabled = true;
                    }

                    // Both branches execute StartCommand; the screenshot branch sets Duration to 0
                    // again and flags IsScreenShot.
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

                    // A renewed copy is offered only for AV files whose FileRenewName points at a
                    // file that exists.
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
        /// On a language change the cloud name binding is refreshed and each toolbox category
        /// re-reads its localized titles.
        /// </summary>
        private void OnAppSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Language")
            {
                RaisePropertyChanged("RecCloudName");
                foreach (FeatureCategory category in ToolboxCategories)
                {
                    category.UpdateLanguge();
                }
            }
        }

        /// <summary>
        /// Prepares play. If the position sits exactly at SelectionEnd it moves back to
        /// SelectionStart. ShouldBeStop is true whenever the position is at or before the end, and
        /// false only when it lies past the end.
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

        private double selectionStart = default(double);

        private int selectionStartTime = default(int);

        private double selectionEnd = default(double);

        private int selectionEndTime = default(int);

        private bool hasSelection = default(bool);

        private bool shouldBeStop = default(bool);

        public double SelectionStart
        {
            get { return selectionStart; }
            set { Set(() => SelectionStart, ref selectionStart, value); }
        }

        public int SelectionStartTime
        {
            get { return selectionStartTime; }
            // Validation runs before Set, so a rejected value leaves the field as it was and
            // raises no notification. The bound text box then keeps showing the typed value until
            // the property changes again.
            set
            {
                if (TimeValidate("SelectionStartTime", value))
                {
                    Set(() => SelectionStartTime, ref selectionStartTime, value);
                }
            }
        }

        public double SelectionEnd
        {
            get { return selectionEnd; }
            set { Set(() => SelectionEnd, ref selectionEnd, value); }
        }

        public int SelectionEndTime
        {
            get { return selectionEndTime; }
            set
            {
                if (TimeValidate("SelectionEndTime", value))
                {
                    Set(() => SelectionEndTime, ref selectionEndTime, value);
                }
            }
        }

        public bool HasSelection
        {
            get { return hasSelection; }
            set { Set(() => HasSelection, ref hasSelection, value); }
        }

        public bool ShouldBeStop
        {
            get { return shouldBeStop; }
            set { Set(() => ShouldBeStop, ref shouldBeStop, value); }
        }

        internal RecordAVFile FirstLocateFile { get; set; }

        /// <summary>
        /// The comparison ignores case by upper-casing both sides, so "chinesesimplified" also
        /// selects the first name.
        /// </summary>
        public string RecCloudName => AppSettings.Language.ToUpper() == "ChineseSimplified".ToUpper() ? "录咖" : "RecCloud";

        /// <summary>
        /// Default view of RecFileList set up in the constructor; filtering by MaterialType and
        /// sorting by SortName are applied here.
        /// </summary>
        public ICollectionView View { get; set; }

        private Visibility chatVideoTipVsibility = Visibility.Collapsed;

        public Visibility ChatVideoTipVsibility
        {
            get { return chatVideoTipVsibility; }
            set { Set(() => ChatVideoTipVsibility, ref chatVideoTipVsibility, value); }
        }

        private Visibility thumbVisibility = Visibility.Collapsed;

        public Visibility ThumbVisibility
        {
            get { return thumbVisibility; }
            set { Set(() => ThumbVisibility, ref thumbVisibility, value); }
        }

        private Visibility openCloudVisibility = Visibility.Collapsed;

        public Visibility OpenCloudVisibility
        {
            get { return openCloudVisibility; }
            set { Set(() => OpenCloudVisibility, ref openCloudVisibility, value); }
        }

        private int materialType;

        /// <summary>
        /// 0 means all types; any other value is compared with each item's FileType as an int in
        /// the view filter.
        /// </summary>
        public int MaterialType
        {
            get { return materialType; }
            set { Set(() => MaterialType, ref materialType, value); }
        }

        public ListSortDirection SortDirection
        {
            get { return sortDirection; }
            set { Set(() => SortDirection, ref sortDirection, value); }
        }

        private ListSortDirection sortDirection = ListSortDirection.Descending;

        /// <summary>
        /// Used as the SortDescription property path; SortCommandImpl sets it to the parameter it
        /// receives, such as "CreateTime" or "FileName".
        /// </summary>
        public string SortName
        {
            get { return sortName; }
            set { Set(() => SortName, ref sortName, value); }
        }

        private string sortName = "CreateTime";

        /// <summary>
        /// The list shared through RecordAVFileList; adding, removing and saving go through that
        /// class, not through this property.
        /// </summary>
        public ObservableCollection<RecordAVFile> RecFileList => RecordAVFileList.FileList;

        private RecordAVFile editSource;
        public RecordAVFile EditSource
        {
            get { return editSource; }
            // If the current item is still in rename mode, the typed name is committed before
            // switching, so switching items does not lose the edit.
            set
            {
                if (editSource != null && editSource.IsInput == true)
                {
                    ReNameFile();
                }

                Set(() => EditSource, ref editSource, value);
            }
        }

        /// <summary>
        /// Sort by or desc
        /// </summary>
        public SortOrDescByEnum IsSortByDesc;

        public SortByEnum IsSortBy = SortByEnum.SortByDate;

        private List<RecordAVFile> selectedItems = new List<RecordAVFile>();

        /// <summary>
        /// Set compares by reference, so only assigning a new list raises SelectedItems and reruns
        /// the merge check; adding to the existing list raises nothing.
        /// </summary>
        public List<RecordAVFile> SelectedItems
        {
            get { return selectedItems; }
            set { Set(() => SelectedItems, ref selectedItems, value); }
        }

        private bool isEditShow;

        public bool IsEditShow
        {
            get { return isEditShow; }
            set { Set(() => IsEditShow, ref isEditShow, value); }
        }

        /// <summary>
        /// 是否截图
        /// </summary>
        private bool isScreenShot;

        public bool IsScreenShot
        {
            get { return isScreenShot; }
            set { Set(() => IsScreenShot, ref isScreenShot, value); }
        }

        private bool isMergeVideoEnabled;

        private bool isReturnRecView = true;

        public bool IsReturnRecView
        {
            get { return isReturnRecView; }
            set { Set(() => IsReturnRecView, ref isReturnRecView, value); }
        }

        private bool viewEnabled = true;

        public bool ViewEnabled
        {
            get { return viewEnabled; }
            set { Set(() => ViewEnabled, ref viewEnabled, value); }
        }

        /// <summary>
        /// The counts are strings for direct binding; ViewCountChange fills them from the whole
        /// list, not the filtered view.
        /// </summary>
        private string fileListCount = "0";

        public string FileListCount
        {
            get { return fileListCount; }
            set { Set(() => FileListCount, ref fileListCount, value); }
        }

        private string videoListCount = "0";

        public string VideoListCount
        {
            get { return videoListCount; }
            set { Set(() => VideoListCount, ref videoListCount, value); }
        }

        private string audioListCount = "0";

        public string AudioListCount
        {
            get { return audioListCount; }
            set { Set(() => AudioListCount, ref audioListCount, value); }
        }

        private string shotListCount = "0";

        public string ShotListCount
        {
            get { return shotListCount; }
            set { Set(() => ShotListCount, ref shotListCount, value); }
        }

        private ImageSource allListSource = ImageResFileHelper.GetSvgImage("allList");

        public ImageSource AllListSource
        {
            get { return allListSource; }
            set { Set(() => AllListSource, ref allListSource, value); }
        }

        private bool isReNewFile = false;

        private bool isSingleItemSelected;

        private bool isSelectedAllDataItems;

        public ICommand BeginRecEditNameCommand { get; private set; }

        public ICommand ViewRecFileCommand { get; private set; }

        public ICommand CompressRecFileCommand { get; private set; }

        public ICommand EditRecFileCommand { get; private set; }

        public ICommand DeleteRecFileCommand { get; private set; }

        public ICommand OpenRecFolderCommand { get; private set; }

        public ICommand FullscreenCommand { get; private set; }

        public ICommand VolumeChangeCommand { get; private set; }

        public ICommand MergeVideoCommand { get; private set; }

        /// <summary>
        /// Gets the UploadRecFileCommand command.
        /// 上传命令
        /// </summary>
        public ICommand UploadRecFileCommand { get; private set; }

        /// <summary>
        /// Gets the VideoEditingCommand command.
        /// </summary>
        public ICommand VideoEditingCommand { get; private set; }

        public ICommand ReturnCommand { get; private set; }

        public ICommand RenewFileCommand { get; private set; }

        public ICommand SortCommand { get; private set; }

        public ICommand HDPlayCommand { get; private set; }

        /// <summary>
        /// Default 50. VolumeChangeCommandImp steps it by 10, and OnPropertyChanged passes every
        /// change to the player.
        /// </summary>
        public int Volume
        {
            get { return volume; }
            set { Set(() => Volume, ref volume, value); }
        }

        private int volume = 50;

        public double PlayingSpeed
        {
            get { return playingSpeed; }
            set { Set(() => PlayingSpeed, ref playingSpeed, value); }
        }

        /// <summary>
        /// The speed the user picked, reapplied when the edit panel closes.
        /// </summary>
        private double playingSpeed = 1.00;

        private List<double> playingSpeeds = new List<double>() { 1.00, 1.25, 1.50, 2.00, 3.00, 5.00, 10.00 };

        public List<double> PlayingSpeeds
        {
            get
            {
                return playingSpeeds;
            }
        }


        public bool IsMergeVideoEnabled
        {
            get { return isMergeVideoEnabled; }
            set { Set(() => IsMergeVideoEnabled, ref isMergeVideoEnabled, value); }
        }

        public bool IsReNewFile
        {
            get { return isReNewFile; }
            set { Set(() => IsReNewFile, ref isReNewFile, value); }
        }

        public bool IsSingleItemSelected
        {
            get { return isSingleItemSelected; }
            set { Set(() => IsSingleItemSelected, ref isSingleItemSelected, value); }
        }

        public bool IsSelectedAllDataItems
        {
            get { return isSelectedAllDataItems; }
            set { Set(() => IsSelectedAllDataItems, ref isSelectedAllDataItems, value); }
        }

        private bool isShowTip = false;

        /// <summary>
        /// 视频剪切提示
        /// </summary>
        public bool IsShowTip
        {
            get
            {
                return isShowTip;
            }
            set
            {
                Set(() => IsShowTip, ref isShowTip, value);
            }
        }

        private ObservableCollection<FeatureCategory> toolboxCategories;

        public ObservableCollection<FeatureCategory> ToolboxCategories
        {
            get
            {
                return toolboxCategories;
            }
            set
            {
                Set(() => ToolboxCategories, ref toolboxCategories, value);
            }
        }

        public string Speed1dot0
        {
            get { return (1.00).ToString(); }
        }

        public string Speed1dot25
        {
            get { return (1.25).ToString(); }
        }
        public string Speed1dot5
        {
            get { return (1.5).ToString(); }
        }
        public string Speed2dot0
        {
            get { return (2).ToString(); }
        }
        public string Speed3dot0
        {
            get { return (3.0).ToString(); }
        }
        public string Speed5dot0
        {
            get { return (5.0).ToString(); }
        }

        /// <summary>
        /// 始终更新UI
        /// </summary>
        public void RePropertyChanged(string propertyName)
        {
            // Forwards only "RecFileList"; any other name is ignored.
            if (propertyName == "RecFileList")
                RaisePropertyChanged(propertyName);
        }

        /// <summary>
        /// Starts inline rename of EditSource. It needs exactly one selected item, fills the text
        /// box with the file name without its extension, then focuses it and selects all the text.
        /// Leaving rename mode is handled by ReNameFile.
        /// </summary>
        private void BeginRecEditNameCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_rename_mainlist");

            if (!IsSingleItemSelected || EditSource == null)
                return;

            var recAVFile = EditSource;

            EditSource.InputFileName = Path.GetFileNameWithoutExtension(recAVFile.FullPath);
            EditSource.IsInput = true;
            EditSource.InputTextbox.Focus();
            EditSource.InputTextbox.CaretIndex = recAVFile.InputFileName.Length;
            EditSource.InputTextbox.SelectAll();
        }

        /// <summary>
        /// The parameter is either a bare IList (double-click) or a Tuple of an IList and a source
        /// tag; only the first item is used. Missing files go through the remove prompt in
        /// CheckFileExist. Operable AV files play in place, and screenshots open in the system
        /// viewer.
        /// </summary>
        private void ViewRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_view_mainlist");

            IList selectedList = param as IList;
            RecordAVFile targetFile;

            if (param as IList != null)    //双击用
                selectedList = param as IList;
            else
            {
                var listTuple = param as Tuple<IList, string>;
                if (listTuple == null || listTuple.Item1 == null || listTuple.Item1.Count == 0)
                    return;

                selectedList = listTuple.Item1;
            }

            targetFile = (selectedList != null && selectedList.Count > 0) ? selectedList[0] as RecordAVFile : null;

            if (targetFile != null && !CheckFileExist(targetFile))
                return;

            if (targetFile != null && targetFile.FileProperties == enumFilePropertity.AVFiles && targetFile.CanOperate)
            {
                StartEditCommandImp();
            }
            else if (targetFile != null && targetFile.FileProperties == enumFilePropertity.ScreenShotFiles)
            {
                FileManager.OpenLocalUrl(targetFile.FullPath);
            }
        }

        /// <summary>
        /// Opens the compression dialog for the first selected item. Screenshots are accepted even
        /// when not marked operable. Errors are logged with their message only.
        /// </summary>
        private void CompressRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_compress_mainlist");

            try
            {
                IList selectedList = param as IList;

                RecordAVFile targetFile = (selectedList != null && selectedList.Count > 0) ? selectedList[0] as RecordAVFile : null;

                var canOperate = targetFile.FileProperties == enumFilePropertity.ScreenShotFiles || targetFile.CanOperate;
                if (targetFile != null && canOperate && CheckFileExist(targetFile))
                {
                    // Zero bitrate or fps on the list item falls back to the loaded VideoInfo.
                    // Example: a file with Fps 0 and VideoInfo.Fps 30 is passed 30.
                    long bitrate = targetFile.Bitrate == 0 ? VideoInfo.Bitrate : targetFile.Bitrate;
                    float fps = targetFile.Fps == 0 ? VideoInfo.Fps : targetFile.Fps;

                    VideoCompressDialogHelper.Show(this, targetFile.FullPath, targetFile.RecMode, (int)fps, (int)bitrate, Duration);
                }
            }
            catch (Exception ex)
            {
                log.Error("CompressRecFileCommandImpl error:" + ex.Message);
            }
        }

        /// <summary>
        /// GIF files open an external page instead of the editor. Other files close the main window
        /// to the tray and open a new edit window with the item's bitrate and fps.
        /// </summary>
        private void EditRecFileCommandImpl(object param)
        {
            IList selectedList = param as IList;
            RecordAVFile targetFile = (selectedList != null && selectedList.Count > 0) ? selectedList[0] as RecordAVFile : null;

            var canOperate = targetFile != null && (targetFile.FileProperties == enumFilePropertity.ScreenShotFiles || targetFile.CanOperate);
            if (targetFile != null && canOperate && CheckFileExist(targetFile))
            {
                // The extension is compared in lower case, so "GIF" is matched as well.
                if (targetFile.FileExt.ToLower() == "gif")
                {
                    Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.BeeCut);
                    return;
                }
                ViewModelLocator.Instance.Main.CloseToTray();
                VideoEditWindowHelper.Show(ViewModelLocator.Instance.Main, targetFile.FullPath, targetFile.Bitrate, targetFile.Fps, true);
            }
        }

        /// <summary>
        /// Deletes the selected items after confirmation. A single item that is not a RecordAVFile
        /// is ignored. In mixed lists, only the RecordAVFile items are passed on.
        /// </summary>
        private void DeleteRecFileCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_delete_mainlist");

            if (param is IList list && list.Count > 0)
            {
                if (list.Count == 1 && (!(list[0] is RecordAVFile)))
                    return;

                // The dialog's checkbox starts from the saved choice and is stored back on Yes.
                bool delFromDisk = AppSettings.DeleteFromDisk;
                if (MessageBoxDialogHelper.Show(this, Localization.Localization.Get("DeleteTip"), Localization.Localization.Get("Confirm")
                    , MessageBoxButton.YesNo, MessageBoxImage.Question, ref delFromDisk, Localization.Localization.Get("DeleteFromDisk")) == MessageBoxResult.Yes)
                {
                    AppSettings.DeleteFromDisk = delFromDisk;
                    // The player is freed and the thread then waits 300 ms before the files are
                    // removed.
                    VideoPlayerFree();
                    System.Threading.Thread.Sleep(300);
                    var filesToDelete = from obj in list.Cast<object>()
                                        where obj is RecordAVFile
                                        select obj as RecordAVFile;
                    DeleteFile(filesToDelete.ToList(), delFromDisk);
                }
            }
        }

        /// <summary>
        /// Opens the item's folder with the file selected, or the recording output folder when
        /// nothing is selected.
        /// </summary>
        private void OpenRecFolderCommandImpl(object param)
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_open_folder_mainlist");

            IList selectedList = param as IList;
            RecordAVFile targetFile = (selectedList != null && selectedList.Count > 0) ? selectedList[0] as RecordAVFile : null;

            if (targetFile != null)
            {
                FileDirectoryHelper.OpenDirectory(targetFile.Directory, targetFile.FullPath);
            }
            else
            {
                FileDirectoryHelper.OpenDirectory(AppSettings.OutputSaveDir);
            }
        }

        /// <summary>
        /// Uploads a file or opens its existing cloud page. With a file loaded, the item is taken
        /// from SelectedItems by matching FilePath rather than from the parameter, and may be null.
        /// After login it checks whether the file is already in the cloud. It then either opens the
        /// web page or shows the upload dialog, and resets the share flag afterwards.
        /// </summary>
        private async void UploadCommandCommandImpl(object param)
        {

            IList selectedList = param as IList;
            RecordAVFile targetFile = (selectedList != null && selectedList.Count > 0) ? selectedList[0] as RecordAVFile : null;

            //如果从窗口拖进文件，只需要上传打开的那个视频
            if (!string.IsNullOrEmpty(FilePath))
            {
                targetFile = SelectedItems.Where((RecordAVFile item) => item.FullPath.Equals(FilePath)).FirstOrDefault();
            }

            if (targetFile != null)
            {
                // This path uses Account.Display rather than DisplayLogin, and does not switch
                // CommWindowInfo.Handle.
                if (!Account.IsLogged || (string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0"))
                {
                    Account.Display();
                }

                if (!Account.IsLogged)
                {
                    MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "",
                        MessageBoxButton.OK, MessageBoxImage.Information);
                    IsShare = false;
                    return;
                }

                // Empty when the file has no cloud URL or the service reports it missing.
                string uploadedUrl = await CheckFileIsUpload(targetFile.ShowMoreUrl, Account.Uid, Account.ApiToken);
                // In share mode the upload dialog is shown even for files already in the cloud.
                if (!string.IsNullOrEmpty(uploadedUrl) && !IsShare)
                {
                    FileManager.OpenWebUrl(CommProductInfo.GetUrlWithLoginInfo(uploadedUrl, Account.Uid, Account.ApiToken));
                }
                else
                {
                    double fileSize = Math.Round(targetFile.Size * 1.0 / 1024 / 1024, 4);
                    VideoUploadViewModel uploadvm = new VideoUploadViewModel(targetFile.FullPath, fileSize, Convert.ToInt64(targetFile.Duration));
                    uploadvm.IsShare = this.IsShare;
                    VideoUploadDialogHelper.Show(this, uploadvm);

                    RefreashLeftVideoUI();
                }

                IsShare = false;

                // UploadFirst is cleared after the first upload attempt; the constructor shows the
                // cloud shortcut only once this flag is false.
                if (AppSettings.UploadFirst)
                {
                    AppSettings.UploadFirst = !AppSettings.UploadFirst;
                }
            }
        }

        /// <summary>
        /// 导出到云
        /// </summary>
        private void ExportCloudCommandImpl()
        {
            // Exports the selection and marks the job for upload. Compared with ExportCommandImp,
            // every unregistered build, not only App.IsWPS and App.IsEvviria, is warned and
            // stopped unless TrialRecContinue is set.
            IsChoosingExportFile = false;
            // Without the native account module, a web page is opened instead and nothing is
            // exported.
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
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "",
                    MessageBoxButton.OK, MessageBoxImage.Information);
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
                    Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                    RegisterMgr.WarnTrial(false, this);
                    Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                }
                if (!RegisterMgr.TrialRecContinue)
                {
                    return;
                }
            }

            PauseCommand?.Execute(null);

            // Called with false as the last argument, where the local export passes true.
            string strExportFileFullName = FileNameHelper.GetExportFileName("Edit", "", false);
            if (string.IsNullOrEmpty(strExportFileFullName))
            {
                return;
            }

            // Same 60,000 ms trial cap as ExportCommandImp. Example: a 30,000 to 150,000 ms
            // selection becomes 30,000 to 90,000 ms.
            double selectionEndTmp = selectionEnd;
            if (!RegisterMgr.IsRegistered && RegisterMgr.TrialRecContinue)
            {
                double duration = selectionEnd - SelectionStart;
                selectionEndTmp = (duration > 1000 * 60 ? 1000 * 60 : duration) + SelectionStart;
            }
            // Begin to convert
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_export_start_video", "1");
            string removeRound = GetRemoveWaterMarkRound?.Invoke();
            MemoryStream watermarkImageMemStream = GetWatermarkImageCallback?.Invoke();
            if (EditTitleCreditsInfo != null)
            {
                EditTitleCreditsInfo.ImageSize = new Size(VideoInfo.FileWidth, VideoInfo.FileHeight);
                EditTitleCreditsInfo.SaveImageFile();
            }
            var converter = new VideoConverter
            {
                SrcFile = FilePath,
                DstFile = strExportFileFullName,
                StartTime = (long)SelectionStart,
                EndTime = (long)selectionEndTmp,
                VideoBitrate = VideoBitrate,
                VideoFps = VideoFrameRate,
                WatermarkImageStream = watermarkImageMemStream,
                RemoveRound = removeRound,
                VideoWidth = (int)VideoInfo.FileWidth,
                VideoHeight = (int)VideoInfo.FileHeight,
            };
            converter.HeadImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.HeadImagePath;
            converter.TailImagePath = EditTitleCreditsInfo == null ? "" : EditTitleCreditsInfo.TailImagePath;
            converter.GetVedioSpeed += GetVedioSpeed;

            var coninfo = new VideoExportControlViewModel(converter);
            coninfo.EditWindowVM = this;
            // Marks the job as a cloud export before subscribers receive it.
            coninfo.IsUpload = true;
            StartingConvert(coninfo);

            coninfo.StartConvertCommand.Execute(null);
        }

        /// <summary>
        /// Puts every selected file that still exists on the clipboard as a file list. If none
        /// exist, SetFileDropList rejects the empty collection with an exception, and the catch
        /// block logs it.
        /// </summary>
        private void CopyFileCommandImpl()
        {
            try
            {
                StringCollection filelist = new StringCollection();
                foreach (var item in this.SelectedItems)
                {
                    if (File.Exists(item.FullPath))
                        filelist.Add(item.FullPath);
                }

                System.Windows.Clipboard.SetFileDropList(filelist);
            }
            catch (Exception ex)
            {
                log.Error("CopyFileCommandImpl error:" + ex.Message);
            }
        }

        /// <summary>
        /// Opens the web trimming flow for EditSource after the login check. Both editSource and
        /// EditSource refer to the same item here.
        /// </summary>
        private async void JumpWebTrimVideoCommandImpl()
        {
            //检测登录状态
            if (!Account.IsLogged || (string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0"))
            {
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayLogin();
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }
            //未登录
            if (!Account.IsLogged)
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"), "",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            var file = this.EditSource;

            #region 视频是否已经上传过

            string uniqId = GetUniqId(editSource.ShowMoreUrl);
            double fileSize = Math.Round(file.Size * 1.0 / 1024 / 1024, 4);

            VideoWebEditUploadViewModel uploadvm = new VideoWebEditUploadViewModel(EditType.TrimVideo,
                file.FullPath,
                fileSize,
                Convert.ToInt64(file.Duration),
                uniqId);
            VideoWebEditDialogHelper.Show(this, uploadvm);
            #endregion
        }

        /// <summary>
        /// Opens the user's cloud page after login, passing the token and user ID.
        /// </summary>
        private void OpenCloudCommandImpl()
        {
            if (!Account.IsLogged || (string.IsNullOrEmpty(Account.Uid) || Account.Uid == "0"))
            {
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayLogin();
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }

            //未登录
            if (!Account.IsLogged)
            {
                MessageBoxDialogHelper.Show(this, Localization.Localization.Get("LoginToUploadShowMore"),
                    "", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            string lang = AppSettings.Language;
            // Languages in Urls.SpecialLangs are matched in lower case and replaced by English for
            // the page language.
            if (Urls.SpecialLangs.Contains(AppSettings.Language.ToLower()))
            {
                //清除 语言设置  用英语
                lang = "English";
            }

            FileManager.OpenWebUrl(CommUtilities.Services.RecCloud.RecCloudUrls.GetUserUrl(Lang.GetLangCode(lang), Account.ApiToken, Account.Uid));
        }

        /// <summary>
        /// Opens the current file in the system's default player when one is registered. Otherwise
        /// it offers the cloud instead. The item comes from SelectedItems by matching FilePath;
        /// when none matches, the first access throws and the catch records a failure.
        /// </summary>
        private void HDPlayCommandImpl()
        {
            var targetFile = SelectedItems.Where((RecordAVFile item) => item.FullPath.Equals(FilePath)).FirstOrDefault();
            try
            {
                log.Info("HD play " + targetFile.FullPath);
                bool hasClasses = false;
                // First looks for a file class for the extension with an Open command under
                // HKEY_CLASSES_ROOT; a missing or empty value counts as none.
                var keyClass = Microsoft.Win32.Registry.GetValue(@"HKEY_CLASSES_ROOT\" + Path.GetExtension(targetFile.FullPath), "", null);
                if (keyClass != null && keyClass.ToString() != "")
                {
                    var sub = Microsoft.Win32.Registry.GetValue(string.Format(@"HKEY_CLASSES_ROOT\{0}\shell\Open\command", keyClass), "", null);
                    hasClasses = sub != null && sub.ToString() != "";
                }

                if (!hasClasses)
                {
                    // Falls back to the per-user most-recently-used list for the extension; any
                    // non-empty MRUList counts as a handler.
                    var key = Microsoft.Win32.Registry.GetValue(@"HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" +
                        Path.GetExtension(targetFile.FullPath) + "" + @"\OpenWithList", "MRUList", null);

                    hasClasses = key != null && key.ToString() != "";
                }

                if (hasClasses)
                {
                    System.Diagnostics.Process.Start(targetFile.FullPath);
                    // If a process named "OpenWith" is running after the launch, it is taken as
                    // the chooser prompt instead of a player. It is asked to close, killed if that
                    // fails, and the cloud option is offered.
                    var openWith = System.Diagnostics.Process.GetProcessesByName("OpenWith");
                    if (openWith.Length > 0)
                    {
                        //弹出打开方式窗口要关闭
                        if (!openWith[0].CloseMainWindow())
                            openWith[0].Kill();

                        TurnToCloudUpload(targetFile);
                    }
                }
                else
                {
                    TurnToCloudUpload(targetFile);
                }

            }
            catch (Exception ex)
            {
                // With a known file, any error leads to the cloud offer; without one, only the
                // failure reason is logged.
                log.Error(ex);
                if (targetFile != null)
                {
                    TurnToCloudUpload(targetFile);
                }
                else
                    BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>() {
                        { "hdplay_filed","1"},
                        { "hdplay_filed_reson", ex.Message } });
            }
        }

        /// <summary>
        /// Logs the failure with the file extension, then asks whether to continue in the cloud.
        /// The button text depends on whether the file already has a cloud URL. OK runs
        /// UploadCommand with SelectedItems, which then opens the existing page or uploads.
        /// </summary>
        private void TurnToCloudUpload(RecordAVFile file)
        {
            BehaviorStatistics.RealTimeSetDataNew(new Dictionary<string, string>(){
                        { "hdplay_filed","1"},
                        { "hdplay_filed_reson", "cant find player to play." },
                        {"hdplay_ext", Path.GetExtension(file.FullPath) } });

            bool ok = false;
            if (!string.IsNullOrEmpty(file.ShowMoreUrl))
            {
                ok = MessageBoxDialogHelper.Show(this, LangEx.Get("HDPlayErrorTip"), "", LangEx.Get("OpenUrl"), "", MessageBoxImage.Information) == MessageBoxResult.OK;
            }

            else
            {
                ok = MessageBoxDialogHelper.Show(this, LangEx.Get("HDPlayErrorTip"), "", LangEx.Get("UploadTip"), "", MessageBoxImage.Information) == MessageBoxResult.OK;
            }


            if (ok)
            {
                BehaviorStatistics.RealTimeSetDataNew("click_upload_to_cloud_from_hdplay", "1");
                UploadCommand?.Execute(SelectedItems);

            }
        }


        private void FullscreenCommandImpl()
        {
        }

        /// <summary>
        /// Steps of 10. At 100 or above, +10 gives 100, and at 0 or below, -10 gives 0. Example: 50
        /// becomes 60 or 40. Nothing happens without a player.
        /// </summary>
        private void VolumeChangeCommandImp(string param)
        {
            if (VideoPlayer == null)
            {
                return;
            }
            if (param == "+10")
            {
                Volume = Volume >= 100 ? 100 : Volume + 10;
            }
            else if (param == "-10")
            {
                Volume = Volume <= 0 ? 0 : Volume - 10;
            }
        }

        /// <summary>
        /// Merges the selected AV video files. A missing file stops the merge; if the user confirms
        /// the error, every list entry whose file no longer exists is removed. Unregistered builds
        /// other than App.IsWPS and App.IsEvviria pass through the trial warning first.
        /// </summary>
        private void MergeVideoCommandImpl(object param)
        {
            IList list = param as IList;
            foreach (object item in list)
            {
                if (item != null && item is RecordAVFile && !File.Exists((item as RecordAVFile).FullPath))
                {
                    if (MessageBoxDialogHelper.Show(ViewModelLocator.Instance.Main, $"{Localization.Localization.Get("FileNotExsit")}\n{Localization.Localization.Get("FileNotExsitError")}", Localization.Localization.Get("Error"), Localization.Localization.Get("OK"), MessageBoxImage.Hand) == MessageBoxResult.OK)
                    {
                        // Walking from the end keeps the indices still to be visited valid as
                        // entries are removed.
                        for (int i = RecordAVFileList.FileList.Count - 1; i > -1; i--)
                        {
                            if (RecordAVFileList.FileList[i] != null && !File.Exists(RecordAVFileList.FileList[i].FullPath))
                            {
                                RecordAVFileList.RemoveAt(RecordAVFileList.FileList[i], i);
                            }
                        }
                    }
                    // Returns whether or not the error was confirmed, so no merge starts while a
                    // file is missing.
                    return;
                }
            }
            // The trial gate is skipped for App.IsWPS and App.IsEvviria. Other unregistered builds
            // stop unless TrialRecContinue is set.
            if (!RegisterMgr.IsRegistered && !App.IsWPS && !App.IsEvviria)
            {
                RegisterMgr.WarnTrial(false, this);
                if (!RegisterMgr.TrialRecContinue)
                {
                    return;
                }
            }
            if (list != null && list.Count > 0)
            {
                List<RecordAVFile> filesToMerge = new List<RecordAVFile>();
                foreach (object item in list)
                {

                    // Screenshots, audio and non-RecordAVFile entries are dropped from the merge
                    // list.
                    if (item != null && item is RecordAVFile && (item as RecordAVFile).FileProperties == enumFilePropertity.AVFiles && !(item as RecordAVFile).IsAudio)
                    {
                        filesToMerge.Add(item as RecordAVFile);
                    }
                }
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_merge_start_mainlist", "1");
                BehaviorStatistics.RealTimeSetDataNew("merge_file_count", filesToMerge.Count.ToString());
                // The target resolution string comes from the currently loaded VideoInfo, for
                // example "1920x1080".
                VideoMergeDialogHelper.Show(this, filesToMerge, $"{VideoInfo.FileWidth}x{VideoInfo.FileHeight}");
            }
        }

        /// <summary>
        /// Expects a Tuple whose first item is the list and whose second is the upload channel.
        /// Audio files always use "FTP" and skip the existence check; other files must exist and
        /// use the given channel.
        /// </summary>
        private void UploadRecFileCommandImpl(object param)
        {
            Tuple<IList, string> listTuple = param as Tuple<IList, string>;
            if (listTuple == null || listTuple.Item1 == null || listTuple.Item1.Count == 0)
                return;

            BehaviorStatistics.RealTimeSetDataNew("clicks_of_upload_mainlist", listTuple.Item2 ?? "");

            RecordAVFile recAVFile = listTuple.Item1[0] as RecordAVFile;
            if (recAVFile != null && recAVFile.IsAudio)
            {
                VideoFileUploadHelper.UploadRecordAVFile(this, recAVFile, "FTP");
            }
            else if (recAVFile != null && CheckFileExist(recAVFile))
            {
                VideoFileUploadHelper.UploadRecordAVFile(this, recAVFile, listTuple.Item2);
            }
        }

        private void VideoEditingCommandImpl(object param)
        {
            IList selectedList = param as IList;
            RecordAVFile targetFile = (selectedList != null && selectedList.Count > 0) ? selectedList[0] as RecordAVFile : null;
            if (targetFile != null)
                UIRecOptions.Instance.VideoEditingCommand?.Execute(targetFile.FullPath);
        }

        private void ReturnCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_return_mainpanel_editer");
            CloseCommand.Execute(null);
        }

        /// <summary>
        /// Clicking the current sort column flips its direction; clicking a new column sorts it
        /// descending. The view is re-sorted and EditSource is scrolled back into view.
        /// </summary>
        private void SortCommandImpl(object obj)
        {

            string param = obj.ToString();
            if (!string.IsNullOrEmpty(param))
            {
                // Logged as "date" for CreateTime, "name" for FileName and "size" for any other
                // column.
                BehaviorStatistics.RealTimeSetDataNew("clicks_of_sort_class_editer", param == "CreateTime" ? "date" : (param == "FileName" ? "name" : "size"));
                if (SortName == param)
                {
                    SortDirection = ((SortDirection == ListSortDirection.Ascending) ? ListSortDirection.Descending : ListSortDirection.Ascending);
                }
                else
                {
                    SortName = param;
                    SortDirection = ListSortDirection.Descending;
                }
                ViewSort();
                LocateFile(EditSource);
            }

        }

        /// <summary>
        /// Double-click on the player. Screenshots and an empty source are ignored. A paused player
        /// resumes. Otherwise PauseOnStart is cleared and, after 50 ms, the player is started on
        /// the UI thread if it is not already starting and its state reads 0.
        /// </summary>
        private void DoubleClickCommandImpl(object param)
        {
            //编辑模式
            if (EditSource == null)
                return;

            if (EditSource.FileProperties == enumFilePropertity.ScreenShotFiles)
                return;

            if (VideoPlayer != null)
            {
                BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "double_click_for_editer");
                if (IsPaused)
                {
                    VideoPlayer.Resume();
                    return;
                }
                VideoPlayer.PauseOnStart = false;
                Task.Factory.StartNew(new Action(() =>
                {
                    System.Threading.Thread.Sleep(50);
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        if (!VideoPlayer.IsStarting && VideoPlayer.GetWXFfplayState() == 0)
                        {
                            VideoPlayer.Start(false);
                        }
                    }));
                }));
            }
        }

        public void ChangeSpeed(double playingSpeed)
        {
            VideoPlayer.ChangeSpeed(playingSpeed);
        }

        /// <summary>
        /// The chosen speed is logged even when it is then ignored. No player, or an open edit
        /// panel (which keeps 1x), leaves the speed unchanged.
        /// </summary>
        private void SetPlaySpeedCommandImp(string param)
        {
            BehaviorStatistics.RealTimeSetDataNew("set_player_speed_value", param);
            if (VideoPlayer == null || IsEditShow)
                return;

            PlayingSpeed = Convert.ToDouble(param);
            VideoPlayer.ChangeSpeed(PlayingSpeed);

            IsChoosingPlaySpeed = false;

            // PlaySpeed itself is not assigned here; only its change notification is raised for
            // bindings.
            RaisePropertyChanged("PlaySpeed");
        }

        /// <summary>
        /// Starts the renew job for the first selected item and raises StaringFileRenew so the
        /// window can host its control before it starts.
        /// </summary>
        private void RenewFileCommandImpl(object param)
        {
            // Unregistered builds, or builds where CheckNative is false, get the trial warning
            // with FileRenewBuy as the buy action, and stop there. App.IsWPS and App.IsEvviria
            // builds go ahead.
            if (!RegisterMgr.IsRegistered || !App.CheckNative)
            {
                if (!App.IsWPS && !App.IsEvviria)
                {
                    BehaviorStatistics.RealTimeSetDataNew("clicks_of_Renew_start_video", "1");
                    RegisterMgr.WarnTrial(true, this, FileRenewBuy);
                    return;
                }
            }

            IList selectedList = param as IList;
            if (selectedList != null && selectedList.Count > 0)
            {
                RecordAVFile targetFile = selectedList[0] as RecordAVFile;

                VideoRenewControlViewModel vrcvm = new VideoRenewControlViewModel();
                vrcvm.OwnerWindowVM = this;
                vrcvm.MinWindow += (() =>
                {
                    MinCommand?.Execute(null);
                });
                vrcvm.file = targetFile;
                StaringFileRenew(vrcvm);

                vrcvm.StartConvertCommand.Execute(null);
            }
        }

        /// <summary>
        /// Leaves inline rename mode and, when a non-blank name was typed, frees the player and
        /// renames the file. RenameRecordAVFile skips names equal to the current title.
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
        /// Returns the last '/'-separated segment of a URL that contains "reccloud", otherwise an
        /// empty string. Example: "reccloud/v/ab12" gives "ab12".
        /// </summary>
        public string GetUniqId(string fileUrl)
        {
            if (!string.IsNullOrEmpty(fileUrl) && fileUrl.Contains("reccloud"))
            {
                var urlFileNames = fileUrl.Split(new char[] { '/' });
                return urlFileNames.Last();
            }
            else
            {
                return "";
            }
        }


        /// <summary>
        /// ViewSort already refreshes the view; the second refresh follows, then the counts are
        /// recomputed from the full list.
        /// </summary>
        public void ViewRefresh()
        {
            ViewSort();
            View.Refresh();
            ViewCountChange();
        }

        /// <summary>
        /// Counts the whole list regardless of the active filter. Video means non-audio AV files,
        /// audio means any item flagged IsAudio, and shots are screenshot files.
        /// </summary>
        public void ViewCountChange()
        {
            FileListCount = RecFileList.Count.ToString();
            VideoListCount = RecFileList.Where(i => !i.IsAudio && i.FileProperties == enumFilePropertity.AVFiles).Count().ToString();
            AudioListCount = RecFileList.Where(i => i.IsAudio).Count().ToString();
            ShotListCount = RecFileList.Where(i => i.FileProperties == enumFilePropertity.ScreenShotFiles).Count().ToString();
        }

        /// <summary>
        /// Replaces any previous sort with a single key, so only one column sorts at a time.
        /// </summary>
        public void ViewSort()
        {
            View.SortDescriptions.Clear();
            View.SortDescriptions.Add(new SortDescription()
            {
                PropertyName = SortName,
                Direction = SortDirection
            });
            View.Refresh();
        }

        /// <summary>
        /// Called from outside with a prepared compression job. It connects minimise and ownership,
        /// lets the window host the control, then starts the job. A null job is ignored.
        /// </summary>
        public void StartEditFileCompression(VideoCompressingControlViewModel vccvm)
        {
            if (vccvm != null)
            {
                vccvm.OwnerWindowVM = this;
                vccvm.MinWindow += (() =>
                {
                    MinCommand?.Execute(null);
                });

                StaringFileCompression(vccvm);

                BehaviorStatistics.RealTimeSetDataNew("clicks_of_compress_start_video", "1");

                vccvm.StartConvertCommand.Execute(null);
            }
        }

        /// <summary>
        /// Runs the purchase flow reached from the renew trial warning, with Masked raised while it
        /// is open. The pay dialog is opened with PurchaseSource.RenewAction.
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
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = Account.CurrentWindoHandle();
                Account.DisplayPay(PurchaseSource.RenewAction);
                Zenvitor.CommUtilities.Native.CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
            }
            Masked = false;
        }

        /// <summary>
        /// Removes files from the list, and from disk when delFiles is true. When no file to select
        /// is passed in, BeginDeleted chooses it from the doomed items before removal, and
        /// EndDeleted receives it afterwards.
        /// </summary>
        public void DeleteFile(List<RecordAVFile> query, bool delFiles = false, RecordAVFile LocateFile = null)
        {
            var fileToLocate = LocateFile == null ? BeginDeleted?.Invoke(query.ToList()) : LocateFile;

            RecordAVFileList.Remove(query.ToArray(), delFiles);

            EndDeleted?.Invoke(fileToLocate);
        }


        /// <summary>
        /// Lets the user pick video files and adds them through AddVideoFiles. It then logs whether
        /// the first picked file came from the recording output folder. Cancelling the dialog adds
        /// nothing.
        /// </summary>
        public void ImportVideoCommandImpl()
        {
            BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "clicks_of_import_video_mainlist");
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_mainlist", "1");
            Microsoft.Win32.OpenFileDialog openFileDialog = new Microsoft.Win32.OpenFileDialog();
            openFileDialog.Filter = "Video Files|*.mp4;*.wmv;*.avi;*.mov;*.mpeg;*.flv;*.vob;*.asf";
            openFileDialog.CheckFileExists = true;
            openFileDialog.Multiselect = true;
            bool? result = openFileDialog.ShowDialog();
            BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_at_select_mainlist", "1");
            if (!result.GetValueOrDefault())
                return;

            AddVideoFiles(openFileDialog.FileNames.ToList());

            //统计导入的视频是否是录制的视频
            if (openFileDialog.FileNames.Count() > 0)
            {
                var targetFileDirect = Path.GetDirectoryName(openFileDialog.FileNames[0]);
                string saveDir = "";
                // Both branches normalise the output folder by dropping a trailing backslash.
                // Example: "C:\Videos\" and "C:\Videos" both become "C:\Videos", which is then
                // compared with the picked file's folder, ignoring case.
                if (AppSettings.OutputSaveDir.EndsWith(@"\"))
                {
                    saveDir = Path.GetDirectoryName(AppSettings.OutputSaveDir) ?? "";
                }
                else
                {
                    saveDir = Path.GetDirectoryName(AppSettings.OutputSaveDir + @"\") ?? "";
                }
                if (string.Equals(targetFileDirect, saveDir, StringComparison.OrdinalIgnoreCase))
                {
                    BehaviorStatistics.RealTimeSetDataNew("import_video_dir_is_saving_dir", "1");
                }
                else
                {
                    BehaviorStatistics.RealTimeSetDataNew("import_video_dir_is_saving_dir", "0");
                }
            }
        }

        /// <summary>
        /// Single-file wrapper used where one path is added.
        /// </summary>
        public void AddVideoFile(string fileName)
        {
            AddVideoFiles(new List<string> { fileName });
        }

        /// <summary>
        /// Adds files to the shared list and selects them. Paths already listed are reselected
        /// rather than added twice. New paths are probed for bitrate, fps, size and duration, and a
        /// thumbnail is written. The last added or reselected item is then located in the view.
        /// </summary>
        public void AddVideoFiles(List<string> fileNames)
        {
            RecordAVFile recAVFile = null;
            // Any non-empty batch first clears the previous selection, so only this batch ends up
            // selected.
            if (fileNames.Count > 0)
            {
                (from o in RecFileList
                 where o.IsSelected
                 select o).ToList().ForEach(delegate (RecordAVFile o)
                 {
                     o.IsSelected = false;
                 });
            }
            foreach (string item in fileNames)
            {
                try
                {
                    // Paths are compared exactly, so the same file with different letter case
                    // counts as new.
                    if (RecFileList.Any((RecordAVFile o) => o.FullPath == item))
                    {
                        recAVFile = RecFileList.FirstOrDefault((RecordAVFile o) => o.FullPath == item);
                        recAVFile.IsSelected = true;
                        continue;
                    }

                    RecordAVFile newAVFile = new RecordAVFile(item);

                    int result = 0;
                    // A non-zero result means the probe failed; such a file is skipped without a
                    // message, and the handle is still destroyed below.
                    IntPtr hMediaInfo = WXFFMPEG.WXMediaInfoLib.WXMediaInfoCreateFast(item, ref result);

                    if (result == 0)
                    {
                        recAVFile = newAVFile;
                        long bitrate = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetVideoBitrate(hMediaInfo);
                        double fps = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetVideoAvgFps(hMediaInfo);
                        long fileSize = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetFileSize(hMediaInfo);
                        long fileDuration = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetFileDuration(hMediaInfo);

                        newAVFile.Bitrate = bitrate;
                        newAVFile.Fps = (float)fps;
                        newAVFile.Size = fileSize;
                        // The probe gives milliseconds; the list stores whole seconds as a string.
                        // Example: 83,500 becomes "83".
                        newAVFile.Duration = (fileDuration / 1000).ToString();
                        newAVFile.CanOperate = true;

                        // A second handle is opened on the same path just for the thumbnail, and
                        // destroyed right after use.
                        var hMediaPicInfo = WXFFMPEG.WXMediaInfoLib.WXMediaInfoCreateFast(newAVFile.FullPath, ref result);

                        if (hMediaPicInfo != IntPtr.Zero)
                        {
                            // Nine characters of a new GUID followed by a timestamp, written under
                            // the videoPic folder in the user's app data; if that folder cannot be
                            // created, no thumbnail is set.
                            string picName = Guid.NewGuid().ToString().Substring(0, 9) + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".jpg";
                            string imagePath = Path.Combine(AppSettings.UserAppDataPath, "videoPic\\");
                            if (FileDirectoryHelper.CreatPath(imagePath))
                            {
                                picName = System.IO.Path.Combine(imagePath, picName);

                                result = WXFFMPEG.WXMediaInfoLib.WXMediaInfoGetCusPicture(hMediaPicInfo, picName, 102);

                                newAVFile.FilePicName = picName;
                            }

                            WXFFMPEG.WXMediaInfoLib.WXMediaInfoDestroy(hMediaPicInfo);
                        }

                        newAVFile.IsSelected = true;

                        // Only files that probed successfully reach the shared list.
                        RecordAVFileList.Add(newAVFile);

                        IsAllChecked = true;
                    }
                    if (hMediaInfo != IntPtr.Zero)
                        WXFFMPEG.WXMediaInfoLib.WXMediaInfoDestroy(hMediaInfo);

                }
                catch (Exception ex)
                {
                    log.Error("ImportVideoCommandImpl Error:" + ex.Message);
                    BehaviorStatistics.RealTimeSetDataNew("clicks_of_import_video_exception_mainlist", ex.Message);
                    // An exception stops the whole batch, so later files are not added and the
                    // view is not refreshed.
                    return;
                }
            }
            // recAVFile is the last file added or reselected; LocateMaterial selects it only if
            // the current filter shows it.
            if (recAVFile != null)
            {
                ViewRefresh();

                if (recAVFile != null)
                    LocateMaterial(recAVFile);
            }
        }

        /// <summary>
        /// Saves the current frame of a video source to the recording folder. Non-video sources are
        /// ignored. The capture runs on a worker task, and CaptureImageCallback handles the result.
        /// </summary>
        public void TakeCurrentScreenshot()
        {
            BehaviorStatistics.RealTimeSetDataNew("screenshot_for_player", "1");

            if (EditSource == null || EditSource.FileType != Models.MaterialType.Video)
                return;

            // The timestamp includes fractions of a second so quick successive shots get different
            // names.
            string picName = DateTime.Now.ToString("yyyyMMdd_HHmmssfffff") + ".jpg";

            // Stored in the shared field that the callbacks check; a new request replaces any path
            // still pending.
            screenshotPath = Path.Combine(AppSettings.OutputSaveDir, picName);

            Task.Factory.StartNew(() =>
            {
                CaptureImage(EditSource.FullPath, screenshotPath, CurrentTime);
            });
        }

        /// <summary>
        /// Asks ffmpeg for one frame at the given time, with no audio, as an image file. The time
        /// in milliseconds is written as a TimeSpan, for example 83,500 becomes "00:01:23.5000000".
        /// </summary>
        public void CaptureImage(string intFilePath, string outFilePath, long time)
        {
            //ffmpeg -ss 目标时间戳 -i 扩展名为mp4的视频文件 -r 1 -vframes 1 -an -f image2 输出图片（jpeg格式）
            var param = String.Format("-ss {0} -i \"{1}\" -r 1 -vframes 1 -an -f image2  \"{2}\"", TimeSpan.FromMilliseconds(time), intFilePath, outFilePath);
            var convert = new FFmpegConvert();
            convert.StartConvert(param, 100, 0, a => CaptureImageCallback(a));
        }

        /// <summary>
        /// Reacts only when progress reaches 100, then does the same work as the player's
        /// screenshot event: notify, refresh, locate, show the tip and copy the file to the
        /// clipboard.
        /// </summary>
        public void CaptureImageCallback(int progress)
        {
            if (progress == 100)
            {
                if (!string.IsNullOrWhiteSpace(screenshotPath))
                {
                    if (File.Exists(screenshotPath))
                    {
                        // Synchronous Invoke, so the path is read before the field is cleared
                        // below.
                        Application.Current.Dispatcher.Invoke(new Action(() =>
                        {
                            var handler = Screenshot.OnScreenshotFileSavedCallback;
                            handler?.Invoke(screenshotPath);

                            ViewRefresh();
                            LocateFile(EditSource);
                            SetTipAnimotion?.Invoke(Lang.Get("ScreenshotTipSuccess") ?? "");


                            IDataObject data = new DataObject(DataFormats.FileDrop, new string[] { screenshotPath });
                            MemoryStream ms = new MemoryStream(4);

                            byte[] bytes = new byte[] { 5, 0, 0, 0 };
                            ms.Write(bytes, 0, bytes.Length);
                            data.SetData("ttt", ms);

                            Clipboard.SetDataObject(data);
                        }));
                    }

                    screenshotPath = "";
                }
            }
        }

        /// <summary>
        /// True only for an item whose file exists. A missing file triggers a prompt offering to
        /// remove it from the list; null items or empty paths return false without a prompt.
        /// </summary>
        public bool CheckFileExist(RecordAVFile file)
        {
            if (file != null && !string.IsNullOrEmpty(file.FullPath))
            {
                if (File.Exists(file.FullPath))
                    return true;

                if (MessageBoxDialogHelper.Show(this, $"{Localization.Localization.Get("FileNotFound")}{""}", Localization.Localization.Get("Error"), Localization.Localization.Get("Remove"), MessageBoxImage.Hand) == MessageBoxResult.OK)
                {
                    DeleteFile(new List<RecordAVFile> { file });
                }
            }
            return false;
        }

        /// <summary>
        /// Renames the file on disk and saves the list. It acts only when the new title differs
        /// from the current one, the item is operable or a screenshot, and the file exists.
        /// </summary>
        private void RenameRecordAVFile(object targetFile, string newFileTitle)
        {
            RecordAVFile recordAVFile = targetFile as RecordAVFile;
            var canOperate = recordAVFile.FileProperties == enumFilePropertity.ScreenShotFiles || recordAVFile.CanOperate;
            if ((recordAVFile != null && !string.IsNullOrEmpty(newFileTitle) && recordAVFile.FileTitle != newFileTitle) && canOperate && CheckFileExist(recordAVFile))
            {
                // Waits 300 ms before renaming; ReNameFile has just freed the player.
                System.Threading.Thread.Sleep(300);

                if (recordAVFile.Rename(newFileTitle))
                {
                    RaisePropertyChanged("EditSource");

                    // Raising EditSource refreshes bindings for the renamed item without
                    // reassigning the property.
                    RecordAVFileList.Save();
                }
            }
        }

        /// <summary>
        /// Returns the URL unchanged when the service reports the video as stored for this account,
        /// otherwise an empty string. URLs without "reccloud" are not checked.
        /// </summary>
        private async Task<string> CheckFileIsUpload(string fileUrl, string uid, string apiToken)
        {
            if (!string.IsNullOrEmpty(fileUrl) && fileUrl.Contains("reccloud"))
            {
                var urlFileNames = fileUrl.Split(new char[] { '/' });
                string uniqId = urlFileNames.Last();
                var isUploaded = await RecCloudUploader.CheckVideoExists(apiToken, uniqId);
                if (isUploaded)
                {
                    return fileUrl;
                }
                return "";
            }
            else
            {
                return "";
            }
        }

    }
}
