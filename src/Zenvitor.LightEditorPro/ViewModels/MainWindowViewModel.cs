/*
 * Serves as the main window's view model: it builds one view model per tool (home, editing and AI
 * tools), keeps them in MainFunctions, groups them into toolbox categories, and tracks which tool
 * is current. A tool becomes current through FunctionSelectCommand, the InitFunction overloads or
 * command-line arguments. Each change of CurrentFunction passes through OnPropertyChanged, which
 * sets App-wide tracking strings, the window title, the player server and the render size.
 * Switching away from a tool with work in progress asks for confirmation first, and a language
 * change rebuilds the whole tool list and returns to the default tool.
 */
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services;
using Zenvitor.Infrastructure;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Models.Home;
using Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.SubtitleEdit;
using Zenvitor.UI.Prompts;
using Zenvitor.Utils.WinAPI;
using Zenvitor.WPS;
using GalaSoft.MvvmLight;
using log4net;
using MvvmDialogs;
using RecCloud.CustomControl;
using RecCloud.WebServer;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Zenvitor.LightEditorPro.ViewModels.Operate.ChatVideoViewModels;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// Title, Logo, IsMaximized and the base OnWindowClosing are inherited, since this class
    /// declares none of them. CurrentFunction stays null after construction until one of the
    /// InitFunction overloads, SwitchFunction or DealCommandLineArgs assigns it.
    /// </summary>
    class MainWindowViewModel : MaxableWindowViewModel
    {
        log4net.ILog log = log4net.LogManager.GetLogger(typeof(MainWindowViewModel));
        /// <summary>
        /// Passed as the dialog view model to every confirmation prompt. DealCommandLineArgs closes
        /// it through its CloseCommand before handling a new action, so an older prompt does not
        /// stay open.
        /// </summary>
        private MessageDialogViewModel functionSwitchVM;
        /// <summary>
        /// The constructor creates exactly one of WpsUserInfoCtrlVM and AccountInfoVM, chosen by
        /// App.IsWPS. The other one stays null, so bindings must allow for that.
        /// </summary>
        public WpsUserInfoCtrlViewModel WpsUserInfoCtrlVM { get; private set; }

        public AccountInfoViewModel AccountInfoVM { get; private set; }

        /// <summary>
        /// DefaultWidth and DefaultHeight are static and seed the width and height fields when an
        /// instance is created. Changing them affects only instances built afterwards.
        /// </summary>
        public static double DefaultWidth { get; set; } = 1440;

        public static double DefaultHeight { get; set; } = 900;

        /// <summary>
        /// Loaded once for the type from a pack URI and used as the starting value of
        /// notifyIconSource.
        /// </summary>
        private static readonly ImageSource notifyIconNormal =
            new System.Windows.Media.Imaging.BitmapImage(new Uri("pack://application:,,,/Zenvitor.LightEditorPro;component/Icons/lightEditorLight.ico"));

        private static readonly ImageSource defaultLogo = ImageResFileHelper.GetSvgImage("lightEditor");

        /// <summary>
        /// Points at the AI subtitle tool instance inside MainFunctions. It is reassigned each time
        /// initFnctionsSource rebuilds the tools.
        /// </summary>
        public VideoAISubtitleViewModel SubtitleVM { get; private set; }

        /// <summary>
        /// Read from the localization singleton on every access, so it reflects whatever language
        /// list that singleton holds at the time.
        /// </summary>
        public LangInfoEx[] LangItems => Localization.Localization.Instance.LangInfos;

        public bool IsChineseLang
        {
            get { return isChineseLang; }
            set { Set(ref isChineseLang, value); }
        }

        public WindowState WindowState
        {
            get { return windowState; }
            set { Set(ref windowState, value); }
        }

        public bool IsShowToast
        {
            get { return isShowToast; }
            set { Set(ref isShowToast, value); }
        }

        public string ToastText
        {
            get { return toastText; }
            set { Set(ref toastText, value); }
        }

        public double SubtitleStyleWidth
        {
            get { return subtitleStyleWidth; }
            set { Set(ref subtitleStyleWidth, value); }
        }

        public bool Masked
        {
            get { return masked; }
            set { Set(ref masked, value); }
        }

        /// <summary>
        /// True only when at least two languages are available. With a single entry, the language
        /// switch has nothing to choose.
        /// </summary>
        public bool CanChangeLanguage => LangItems.Length > 1;

        public ImageSource NotifyIconSource
        {
            get { return notifyIconSource; }
            set { Set(ref notifyIconSource, value); }
        }

        public double Width
        {
            get { return width; }
            set { Set(ref width, value); }
        }

        public double Height
        {
            get { return height; }
            set { Set(ref height, value); }
        }

        /// <summary>
        /// The minimum size matches the default size of 1440 by 900, so the window cannot be made
        /// smaller than it starts.
        /// </summary>
        public double MinWidth { get; set; } = 1440;

        public double MinHeight { get; set; } = 900;

        /// <summary>
        /// Set by the view. ShowMainWindowCommand invokes it with true through a null-conditional
        /// call, so it may stay unset.
        /// </summary>
        public Action<bool> ActivateWindow;

        /// <summary>
        /// Invoked without a null check in OnWindowClosing, so the view must assign it before the
        /// window can close.
        /// </summary>
        public Action CloseWindow;
        public Action CenterWindowToScreen;

        private VideoOperateViewModel currentFunction;
        public VideoOperateViewModel CurrentFunction
        {
            get { return currentFunction; }
            set { Set(ref currentFunction, value); }
        }

        ObservableCollection<VideoOperateViewModel> mainFunctions;
        public ObservableCollection<VideoOperateViewModel> MainFunctions
        {
            get { return mainFunctions; }
            set { Set(ref mainFunctions, value); }
        }

        ICollectionView _functionsView;
        public ICollectionView FunctionsView
        {
            get { return _functionsView; }
            set { Set(ref _functionsView, value); }
        }

        ICollectionView _homeToolsView;
        public ICollectionView HomeToolsView
        {
            get { return _homeToolsView; }
            set { Set(ref _homeToolsView, value); }
        }

        ICollectionView _homeConvertToolsView;
        public ICollectionView HomeConvertToolsView
        {
            get { return _homeConvertToolsView; }
            set { Set(ref _homeConvertToolsView, value); }
        }

        /// <summary>
        /// Maps external action names from the command line or host to tool Ids, for example
        /// "video_cut" to "videoSplit". "aiTranslation" and "chatVideo" have no entry, so they
        /// cannot be reached by action name.
        /// </summary>
        public Dictionary<string, string> FunctionsMatches { get; set; }

        /// <summary>
        /// Collapsed by initEditing when AppSettings.AppType contains "360"; otherwise it stays
        /// visible.
        /// </summary>
        private Visibility chatVideoVisibility = Visibility.Visible;

        public Visibility ChatVideoVisibility
        {
            get { return chatVideoVisibility; }
            set {Set(ref chatVideoVisibility, value); }
        }

        /// <summary>
        /// This localized text and EditProcessing are read once when the field is initialized.
        /// OnLanguageChanged does not refresh them.
        /// </summary>
        private string essentialTool = Localization.Localization.Get("EssentialTool");
        public string EssentialTool
        {
            get { return essentialTool; }
            set { Set(ref essentialTool, value); }
        }

        private string editProcessing = Localization.Localization.Get("EditProcessing");
        public string EditProcessing
        {
            get { return editProcessing; }
            set { Set(ref editProcessing, value); }
        }

        private ObservableCollection<ToolBoxCategory> toolBoxCates;
        public ObservableCollection<ToolBoxCategory> ToolBoxCates
        {
            get { return toolBoxCates; }
            set { Set(ref toolBoxCates, value); }
        }

        public ICommand AboutCommand { get; private set; }

        public ICommand CreateShortcutsCommand { get; private set; }

        public ICommand FeedbackCommand { get; private set; }

        public ICommand ShowMainWindowCommand { get; private set; }


        public ICommand FunctionSelectCommand { get; private set; }
        public ICommand SettingsCommand { get; private set; }

        public ICommand ServiceCommand { get; private set; }

        /// <summary>
        /// Decides whether initFnctionsSource picks the Chinese or the English icon resources.
        /// OnLanguageChanged refreshes it before rebuilding the tools.
        /// </summary>
        bool isChineseLang = Localization.Localization.Instance.IsCHS;
        WindowState windowState = WindowState.Normal;
        bool isShowToast = false;
        string toastText = "";
        double subtitleStyleWidth = 400d;
        bool masked = false;

        ImageSource notifyIconSource = notifyIconNormal;

        double width = DefaultWidth;
        double height = DefaultHeight;
        /// <summary>
        /// The order matters: initFnctionsSource must run before InitFunction or
        /// DealCommandLineArgs, because both read FunctionsMatches and MainFunctions. The media
        /// engine is set up after the tools exist, and the cleanup of the listening folder and the
        /// native check start as background tasks.
        /// </summary>
        public MainWindowViewModel(IDialogService dialogService)
        {
            Logo = defaultLogo;


            if (App.IsWPS)
            {
                WpsUserInfoCtrlVM = new WpsUserInfoCtrlViewModel();
            }
            else
                AccountInfoVM = new AccountInfoViewModel();
            AboutCommand = new GalaSoft.MvvmLight.Command.RelayCommand(AboutCommandImpl);
            FeedbackCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => { FeedbackCommandImpl(); });
            CreateShortcutsCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => { CreateShortcutsCommandImpl(); });
            ShowMainWindowCommand = new GalaSoft.MvvmLight.Command.RelayCommand<object>((object param) => ShowMainWindowCommandImpl(param));
            FunctionSelectCommand = new GalaSoft.MvvmLight.Command.RelayCommand<object>((object param) => FunctionSelectCommandImpl(param));
            SettingsCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => { SettingsCommandImpl(); });
            ServiceCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => { ServiceCommandImpl(); });

            // The view model listens to its own PropertyChanged so that changes to CurrentFunction
            // and IsMaximized trigger their side effects. LanguageChanged is static, so the
            // subscription keeps this instance reachable.
            PropertyChanged += OnPropertyChanged;
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            SetAppName();

            deleteListeningFiles();
            initIsDll();
            initFnctionsSource();
            initEditing();
            initNative();

        }


        public void SetAppName()
        {
            Title = App.Name;
        }

        /// <summary>
        /// Creates new instances of every tool each time it runs, so names and icons pick up the
        /// current language. Earlier instances are dropped from MainFunctions and from the toolbox,
        /// but CurrentFunction keeps pointing at its old instance until it is reassigned. Only six
        /// tools set OrderIndex: split 1, merge 2, audio extract 3, crop/rotate 4, GIF 5 and
        /// watermark removal 6.
        /// </summary>
        void initFnctionsSource()
        {
            // Keys are external action names and values are tool Ids. Most pairs differ, for
            // example "crop_rotate" maps to "videoClipping", but "aiTextToVoice" maps to itself.
            FunctionsMatches = new Dictionary<string, string>
                                {
                                    {"video2gif","videoToGif" },
                                    {"video_merge","videoMerge" },
                                    {"video_cut","videoSplit" },
                                    {"crop_rotate","videoClipping" },
                                    {"remove_watermark","videoRemoveMark" },
                                    {"video_aisubtitle","videoAISubtitle" },
                                    { "video_aivoicetotext","aiVoiceToText" },
                                    { "audio_extract","audioExtract" },
                                    { "video_convert","videoConvert" },
                                    { "video_compress","videoCompress" },
                                    { "open_cloudrec","openCloudRec" },
                                    { "aiTextToVoice","aiTextToVoice" },
                                };

            // IsHome lets SwitchFunction label this entry with the localized "Home" text and lets
            // CloseSure skip the closing prompt. Its Id "home" is the default target of
            // InitFunction outside WPS.
            VideoOperateViewModel home = new VideoOperateViewModel
            {
                Id = "home",
                Name = App.Name,
                IconHeight = 30,
                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "home-normal" : "home-normalEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "home-normal" : "home-normalEn"),
                IsHome = true
            };

            //视频转换
            VideoToGifViewModel videoToGif = new VideoToGifViewModel
            {
                Id = "videoToGif",
                Name = Localization.Localization.Get("VideoToGif"),
                IconHeight = 17,

                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoToGif" : "homeVideoToGif"),
                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoToGif" : "homeVideoToGif"),
                OrderIndex = 5,
            };

            //视频合并
            VideoMergeViewModel videoMerge = new VideoMergeViewModel
            {
                Id = "videoMerge",
                Name = Localization.Localization.Get("VideoMerge"),
                IconHeight = 17,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoMerge" : "homeVideoMerge"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoMerge" : "homeVideoMerge"),
                OrderIndex = 2
            };


            //视频分割
            VideoSplitViewModel videoSplit = new VideoSplitViewModel
            {
                Id = "videoSplit",
                Name = Localization.Localization.Get("VideoSplit"),
                IconHeight = 20,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoSplit" : "homeVideoSplit"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoSplit" : "homeVideoSplit"),
                OrderIndex = 1,
            };

            //视频剪裁
            VideoClipViewModel videoClip = new VideoClipViewModel
            {
                Id = "videoClipping",
                Name = Localization.Localization.Get("VideoCropRotate2"),
                IconHeight = 20,

                Icon = ImageResFileHelper.GetSvgImage(App.IsChineseRegion ? "homeVideoCropRotate" : "homeVideoCropRotateEn"),
                Cover = ImageResFileHelper.GetSvgImage(App.IsChineseRegion ? "homeVideoCropRotate" : "homeVideoCropRotateEn"),
                OrderIndex = 4

            };

            //视频去水印
            VideoToRemoveWatermarkViewModel videoRemoveMark = new VideoToRemoveWatermarkViewModel
            {
                Id = "videoRemoveMark",
                Name = Localization.Localization.Get("VideoRemoveMark"),
                IconHeight = 20,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoRemoveMark" : "homeVideoRemoveMarkEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoRemoveMark" : "homeVideoRemoveMarkEn"),
                OrderIndex = 6
            };


            //Ai字幕
            VideoAISubtitleViewModel videoAISubtitle = new VideoAISubtitleViewModel
            {
                Id = "videoAISubtitle",
                Name = Localization.Localization.Get("Aisubtitles"),
                IconHeight = 20,
                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAISubtitles" : "homeAISubtitlesEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAISubtitles" : "homeAISubtitlesEn")
            };
            // Publishes the subtitle tool separately so that bindings can reach it without
            // searching MainFunctions.
            SubtitleVM = videoAISubtitle;


            //视频语音转文本
            AIVoiceToTextViewModel videoTransferText = new AIVoiceToTextViewModel
            {
                Id = "aiVoiceToText",
                Name = Localization.Localization.Get("AIText"),
                IconHeight = 20,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAudioToText" : "homeAudioToTextEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAudioToText" : "homeAudioToTextEn"),
            };


            //音频提取
            AudioExtractViewModel audioExtractVM = new AudioExtractViewModel
            {
                Id = "audioExtract",
                Name = Localization.Localization.Get("AudioExtract"),
                IconHeight = 24,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAudioExtraction" : "homeAudioExtractionEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAudioExtraction" : "homeAudioExtractionEn"),
                OrderIndex = 3,
            };


            //格式转换
            VideoConvertViewModel videoConvertVM = new VideoConvertViewModel
            {
                Id = "videoConvert",
                Name = Localization.Localization.Get("videoConvert"),
                IconHeight = 22,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAudioConversion" : "homeAudioConversionEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAudioConversion" : "homeAudioConversionEn"),
            };


            //视频压缩
            VideoCompressViewModel videoCompressVM = new VideoCompressViewModel
            {
                Id = "videoCompress",
                Name = Localization.Localization.Get("videoCompress"),
                IconHeight = 23,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoCompress" : "homeVideoCompressEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeVideoCompress" : "homeVideoCompressEn"),
            };

            //录制
            VideoOperateViewModel openCloudRec = new VideoOperateViewModel
            {
                Id = "openCloudRec",
                Name = Localization.Localization.Get("openRec"),
                IconHeight = 23,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeOnlineRec" : "homeOnlineRec"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeOnlineRec" : "homeOnlineRec"),
            };


            //Ai语音合成
            TextToAudioManagerViewModel videoTextToVoice = new TextToAudioManagerViewModel
            {
                Id = "aiTextToVoice",
                Name = Localization.Localization.Get("AITextToVoice"),
                IconHeight = 20,

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeTextToVoice" : "homeTextToVoiceEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeTextToVoice" : "homeTextToVoiceEn"),
            };

            //AiTranslate
            AITranslateViewModel homeAITranslateVM = new AITranslateViewModel
            {
                Id = "aiTranslation",
                Name = Localization.Localization.Get("AITranslation"),

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAITranslation" : "homeAITranslationEn"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeAITranslation" : "homeAITranslationEn"),
            };

            //Chat with video
            ChatVideoViewModel chatVideoVM = new ChatVideoViewModel
            {
                Id = "chatVideo",
                Name = Localization.Localization.Get("WebsiteTitle"),

                Icon = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeChatViedo" : "homeChatViedo"),
                Cover = ImageResFileHelper.GetSvgImage(isChineseLang ? "homeChatViedo" : "homeChatViedo"),
            };


            // Replacing the whole collection raises one change notification for MainFunctions.
            // Every tool that can become current must be in this list, because each lookup by Id
            // searches only here.
            MainFunctions = new ObservableCollection<VideoOperateViewModel>
            {
                home,
                videoToGif,
                videoMerge,
                videoSplit,
                videoClip,
                videoRemoveMark,
                videoTransferText,
                videoAISubtitle,
                audioExtractVM,
                videoConvertVM,
                videoCompressVM,
                openCloudRec,
                videoTextToVoice,
                homeAITranslateVM,
                chatVideoVM            };
            // Groups the same instances into categories for the toolbox. The AI toolbox drops
            // text-to-voice when App.IsDll is set, and the "More" category holding cloud recording
            // is added only when App.IsDll is not set.
            ToolBoxCates = new ObservableCollection<ToolBoxCategory>();
            ToolBoxCategory toolBoxA = new ToolBoxCategory(Localization.Localization.Get("AIToolbox"), 
                new VideoOperateViewModel[] { videoTransferText, videoAISubtitle, videoTextToVoice, homeAITranslateVM, chatVideoVM });
            // In DLL mode the AI category is rebuilt without the text-to-voice tool; the other
            // four AI tools stay.
            if (App.IsDll)
            {
                toolBoxA = new ToolBoxCategory(Localization.Localization.Get("AIToolbox"),
                                new VideoOperateViewModel[] { videoTransferText, videoAISubtitle, homeAITranslateVM, chatVideoVM });
            }
            ToolBoxCategory toolBoxB = new ToolBoxCategory(Localization.Localization.Get("EditToolbox"),
                new VideoOperateViewModel[] { videoSplit, videoMerge, videoClip, videoToGif, audioExtractVM, videoRemoveMark, videoConvertVM, videoCompressVM });
            ToolBoxCategory toolBoxC = new ToolBoxCategory(Localization.Localization.Get("MoreToolbox"),
                new VideoOperateViewModel[] { openCloudRec });
            ToolBoxCates.Add(toolBoxA);
            ToolBoxCates.Add(toolBoxB);
            if (!App.IsDll)
            {
                ToolBoxCates.Add(toolBoxC);
            }
        }

        /// <summary>
        /// Falls back to "videoSplit" under WPS and to "home" otherwise when the action is empty or
        /// unknown. For example, "video_compress" selects "videoCompress" and "" selects the
        /// default. It assigns CurrentFunction directly, with no confirmation prompt.
        /// </summary>
        public void InitFunction(string action)
        {
            string id = App.IsWPS ? "videoSplit" : "home";

            if (FunctionsMatches.Keys.Contains(action))
                id = FunctionsMatches[action];

            CurrentFunction = MainFunctions.FirstOrDefault(o => o.Id == id);
        }

        /// <summary>
        /// Selects a tool from the host's enum value. A pending file path is imported only in DLL
        /// mode and only into a tool other than home.
        /// </summary>
        public void InitFunction(EditorFuncionID action)
        {
           
            // Several host names map to one tool Id, e.g. VideoTrim to "videoSplit".
            string id = action.ToFunctionId();
            CurrentFunction = MainFunctions.FirstOrDefault(o => o.Id == id);

            if(LightEditorMain.FilePath!="" && id!="home" && App.IsDll)
            {
                CurrentFunction.ImportFile(LightEditorMain.FilePath);
                // The path is cleared after import so that later switches do not import the same
                // file again.
                LightEditorMain.FilePath = "";
            }
        }


        /// <summary>
        /// A failure while setting up the media engine is logged and not rethrown, so construction
        /// continues. TempDir, AudioSource and the chat visibility are still applied.
        /// </summary>
        void initEditing()
        {
            // The media engine and the tools' player (server 1) are set up once per process.
            if (PlayerService.GetInstance(1) == null)
            {
                try
                {
                    // The media library is initialized with the brand and app name before the
                    // player service itself.
                    PlayerService.InitializeMediaLib(App.ProductInfo.Brand, App.Name);
                    PlayerService.Initialize();
                }
                catch (Exception ex)
                {
                    log.Error("Error in initializing the media engine.", ex);
                }
            }
            EditeOperate.Instance.TempDir = App.TempDir;
            EditeOperate.Instance.AudioSource = ImageResFileHelper.GetSvgImage("audioPlayImage2");
            if (AppSettings.AppType.Contains("360"))
                ChatVideoVisibility = Visibility.Collapsed;
        }

        /// <summary>
        /// App.CheckNative is assigned only when the background task finishes, so code that reads
        /// it right after construction may still see its earlier value.
        /// </summary>
        void initNative()
        {
            Task.Factory.StartNew(() =>
            {

                App.CheckNative = WpsBehavior.SendWpsBehaviorUser();
            });
        }

        void initIsDll()
        {
            if (App.IsDll)
            {

            }
        }



        /// <summary>
        /// Deletes the textToVoiceListen folder under App.TempDir, with all its contents, and
        /// recreates it empty. This runs on a background task that is not awaited, so an exception
        /// stays inside that task.
        /// </summary>
        void deleteListeningFiles()
        {
            Task.Factory.StartNew(() => 
            {
                var ListeningFir = Path.Combine(App.TempDir, @"textToVoiceListen");
                if (Directory.Exists(ListeningFir)) Directory.Delete(ListeningFir, true);
                Directory.CreateDirectory(ListeningFir);
            });
        }


        public void OnWindowExiting()
        {
        }

        /// <summary>
        /// IsChineseLang is refreshed first because initFnctionsSource reads the isChineseLang
        /// field to choose icons. InitFunction("") then selects the default tool from the new set,
        /// since the previous CurrentFunction belongs to the discarded instances.
        /// </summary>
        void OnLanguageChanged()
        {
            IsChineseLang = Localization.Localization.Instance.IsCHS;
            SetAppName();
            initFnctionsSource();
            InitFunction("");
        }

        /// <summary>
        /// Applies the side effects of choosing a tool, and adjusts the subtitle style width when
        /// the window is maximized or restored.
        /// </summary>
        void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(CurrentFunction):
                    if (CurrentFunction != null)
                    {
                        // Only the five editing tools listed here set Privilege, CSource and
                        // Position. For example, "videoSplit" sets "videotools_cut",
                        // "pc_videotools_cut" and "cut". Every other tool leaves the previous
                        // values in place.
                        switch (CurrentFunction.Id)
                        {
                            case "videoToGif":
                                App.Privilege = "videotools_2gif";
                                App.CSource = "pc_videotools_2gif";
                                App.Position = "2gif";
                                break;
                            case "videoMerge":
                                App.Privilege = "videotools_merge";
                                App.CSource = "pc_videotools_merge";
                                App.Position = "merge";
                                break;
                            case "videoSplit":
                                App.Privilege = "videotools_cut";
                                App.CSource = "pc_videotools_cut";
                                App.Position = "cut";
                                break;
                            case "videoClipping":
                                App.Privilege = "videotools_croprotate";
                                App.CSource = "pc_videotools_croprotate";
                                App.Position = "croprotate";
                                break;
                            case "videoRemoveMark":
                                App.Privilege = "videotools_watermark";
                                App.CSource = "pc_videotools_watermark";
                                App.Position = "watermark";
                                break;
                            default:
                                break;
                        }
                        Title = CurrentFunction?.Name;
                        // Every tool except AI translation, including home, has its player server
                        // initialized on selection.
                        if (!(CurrentFunction is AITranslateViewModel)) CurrentFunction.PlayerVM.InitPlayerServer();
                        // Subtitle work renders at 2560x1440 and voice-to-text at 640x360.
                        // Text-to-audio leaves the render size unchanged and runs its own Init,
                        // and all other tools use 1920x1080.
                        if (CurrentFunction is VideoAISubtitleViewModel)
                        {
                            EditeOperate.Instance.RenderingSize = new Size(2560, 1440);
                        }
                        else if (CurrentFunction is AIVoiceToTextViewModel)
                        {
                            EditeOperate.Instance.RenderingSize = new Size(640, 360);
                            (CurrentFunction as AIVoiceToTextViewModel).RreshFreeCovertTip();
                        }
                        else if (CurrentFunction is Operate.TextToAudioViewModel.TextToAudioManagerViewModel)
                        {
                            (CurrentFunction as Operate.TextToAudioViewModel.TextToAudioManagerViewModel).Init();
                        }
                        else
                        {
                            EditeOperate.Instance.RenderingSize = new Size(1920, 1080);
                        }

                        // Runs the page-show report on a pool thread without waiting for it, so
                        // selection is not delayed by it.
                        Task.Run(() => WpsBehaviorHelper.VideotoolsPageButton("show", "input", ""));
                    }
                    break;
                case nameof(IsMaximized):
                    // The subtitle style panel is 576 wide when the window is maximized and 400
                    // otherwise.
                    SubtitleStyleWidth = IsMaximized ? 576 : 400;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// App.Exiting and CloseWindow run after the base handler whatever value canceled holds
        /// when it returns.
        /// </summary>
        protected override void OnWindowClosing(ref bool canceled)
        {
            base.OnWindowClosing(ref canceled);

            App.Exiting = true;
            CloseWindow();
        }

        void AboutCommandImpl()
        {
            AboutDialogDialogHelper.Show();
        }

        /// <summary>
        /// Under WPS, feedback goes through the host. Otherwise every file in the user log folder
        /// is attached, and the feedback is submitted even if enumerating that folder fails.
        /// </summary>
        void FeedbackCommandImpl()
        {
            if (App.IsWPS)
            {
                WpsModel.OpenFeedBack();
            }
            else
            {
                try
                {
                    // The trailing backslash makes the path name the log folder itself.
                    var logDir = Path.Combine(AppSettings.UserAppDataPath, @"log\");
                    foreach (var file in Directory.EnumerateFiles(logDir, "*"))
                    {
                        Feedback.AddLogFile(file);
                    }
                }
                catch (Exception e)
                {
                    log.ErrorFormat("Error in feedback adding log, {0}.", e.Message);
                }
                Feedback.SubmitFeedback();
            }
        }

        void CreateShortcutsCommandImpl()
        {
            // Copies lightEditor.ico into a data folder under the user application data directory,
            // creating that folder if needed.
            var dir = Path.Combine(AppSettings.UserAppDataDir, @"data");
            var lnkPath = Path.Combine(dir, "lightEditor.ico");
            if (!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }

            // An existing icon copy is kept. The source is resolved from the application base
            // directory.
            if (!File.Exists(lnkPath))
            {
                string lnk = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"data\lightEditor.ico");
                File.Copy(lnk, lnkPath, true);
            }
        }

        void SettingsCommandImpl()
        {
            SettingsDialogHelper.Show();
        }

        void ServiceCommandImpl()
        {
            // Opens the online service address through the shared URL helper.
            CommUtilities.Native.Utils.OpenPurcheUrl(Urls.OnlineService);
        }

        void ShowMainWindowCommandImpl(object obj)
        {
            ActivateWindow?.Invoke(true);
        }

        /// <summary>
        /// The theme change runs before the argument is checked, so it happens even when nothing is
        /// selected. obj must be non-null because ToString is called on it directly.
        /// </summary>
        void FunctionSelectCommandImpl(object obj)
        {
            MainWindow.Instance.ChangeTheme();
            string para = obj.ToString();
            if (string.IsNullOrEmpty(para))
                return;
            switch (para)
            {
                // Cloud recording launches a separate executable instead of switching tools. For
                // example, the path resolves to
                // <base>\Zenvitor.ScreenRecorderPro3\Zenvitor.ScreenRecorderPro3.exe.
                case "openCloudRec":
                    var appDir = AppDomain.CurrentDomain.BaseDirectory;
                    var componentExeName = @"Zenvitor.ScreenRecorderPro3";

                    var exePath = Path.Combine(appDir, componentExeName, componentExeName + ".exe");
                    ChildAppLoader.Load(exePath); 
                    return;
                default:
                    break;
            }

            // The lookup never returns the recorder entry, and unknown Ids are ignored.
            // SwitchFunction's result is not used here.
            var select = MainFunctions.FirstOrDefault(o => o.Id != "openCloudRec" && o.Id == para);
            if (select == null) 
                return;
            SwitchFunction(select, CurrentFunction);
        }

        /// <summary>
        /// Setting false and then true makes IsShowToast raise a change even when a toast is
        /// already showing. MvvmLight's Set raises nothing when the value is equal.
        /// </summary>
        public void LoadToast(string message)
        {
            ToastText = message;
            IsShowToast = false;
            IsShowToast = true;
        }

        /// <summary>
        /// The marker text is removed and the rest is split on ';'. For example,
        /// "LightEditor_Send/src=abc;/action=video_cut;/file=a.mp4|b.mp4" becomes "/src=abc",
        /// "/action=video_cut" and "/file=a.mp4|b.mp4".
        /// </summary>
        public void DealCommandLines(string argStr)
        {
            log.Info("DealCommandLines:" + argStr);
            string[] strArry = argStr.Replace("LightEditor_Send", "").Split(';');
            DealCommandLineArgs(strArry);
        }

        /// <summary>
        /// Each segment is checked for "src=", then "file=", then "action=". A later segment of the
        /// same kind overwrites the component or action, and file segments add up. Only paths that
        /// exist on disk are kept from the '|'-separated list.
        /// </summary>
        public void DealCommandLineArgs(string [] strPam1)
        {
            List<string> tFiles = new List<string>();
            string component = "";
            string action = "";
            foreach (string p in strPam1)
            {
                if (p.Contains("src="))
                {
                    component = p.Replace("/src=", "").Trim().ToString();
                }
                else if(p.Contains("file="))
                {
                    var files = p.Replace("/file=", "").Trim().ToString();
                    files.Split('|').ToList().ForEach(itemPath => { if (File.Exists(itemPath)) { tFiles.Add(itemPath); } });
                }
                else if (p.Contains("action="))
                {
                    action = p.Replace("/action=", "").Trim().ToString();
                }
            }
            // Only an action found in FunctionsMatches is handled; for any other action, nothing
            // is switched and no files are imported.
            if (FunctionsMatches.Keys.Contains(action))
            {
                functionSwitchVM?.CloseCommand?.Execute(null);

                string id = FunctionsMatches[action];
                var select = MainFunctions.FirstOrDefault(o => o.Id == id);
                var sure = false;

                // When the current tool has a source, choosing a different tool needs
                // confirmation, then the current work is cancelled and HasSource is reset.
                // Choosing the same tool during an export needs confirmation to cancel the export.
                // A declined prompt returns before any import.
                if (CurrentFunction.HasSource)
                {
                    if (select.Id != CurrentFunction.Id)
                    {
                        // sure is read right after the call, so the confirmation callback must
                        // have run by the time ShowSureTip returns.
                        MessageDialogHelper.ShowSureTip(functionSwitchVM, Localization.Localization.Get("FileShowTipConverting"), () => sure = true);
                        if (!sure) return;

                        CurrentFunction.SwitchCancel();
                        CurrentFunction = select;
                        CurrentFunction.HasSource = false;
                    }
                    else if (CurrentFunction.IsExporting)
                    {
                        MessageDialogHelper.ShowSureTip(functionSwitchVM, Localization.Localization.Get("FileShowTipExporting"), () => sure = true);
                        if (!sure) return;

                        CurrentFunction.CancelExport();
                    }
                }
                else
                {
                    App.Component = component;
                    App.Action = action;
                    CurrentFunction = select;
                }
                // These values are set on every path that reaches the import, including the paths
                // that had work to cancel.
                App.Component = component;
                App.Action = action;
                // The import goes to whichever tool is current after the checks above, including
                // an unchanged tool that is not exporting.
                CurrentFunction.ImportCheckFile(tFiles);
            }
        }

        /// <summary>
        /// Returns false only when the user declines a prompt, and true otherwise. When nothing
        /// needs cancelling, the switch happens without a prompt.
        /// </summary>
        public bool SwitchFunction(VideoOperateViewModel select, VideoOperateViewModel current)
        {
            var sure = false;
            if (current.NeedCancel)
            {
                string selectText = select.IsHome ? Localization.Localization.Get("Home") : select.Name;
                string currentText = current.IsHome ? Localization.Localization.Get("Home") : current.Name;

                // The comparison uses CurrentFunction rather than the current parameter, so
                // callers are expected to pass CurrentFunction as current.
                if (select.Id != CurrentFunction.Id)
                {
                    MessageDialogHelper.ShowSureTip(functionSwitchVM, Localization.Localization.Get("FileShowTipConverting"), () => sure = true);
                    if (!sure) return false;

                    CurrentFunction.SwitchCancel();
                    CurrentFunction = select;
                    CurrentFunction.HasSource = false;
                }
                else if (CurrentFunction.IsExporting)
                {
                    MessageDialogHelper.ShowSureTip(functionSwitchVM, Localization.Localization.Get("FileShowTipExporting"), () => sure = true);
                    if (!sure) return false;

                    CurrentFunction.CancelExport();
                }
            }
            else
            {
                // Runs only on the path without cancellation, just before the selected tool
                // becomes current.
                AssCommon.SetEmptyAss();
                CurrentFunction = select;
            }
            // In DLL mode a pending host file is imported into the new current tool and then
            // cleared, as in InitFunction.
            if(App.IsDll && LightEditorMain.FilePath!="")
            {
                CurrentFunction.ImportFile(LightEditorMain.FilePath);
                LightEditorMain.FilePath = "";
            }
            // Runs even when the selection equals the current tool, so re-selecting a tool
            // re-enters it.
            CurrentFunction.EnterIntoFunction();
            return true;
        }

        /// <summary>
        /// Returns true without asking when home is showing or the tool has nothing to cancel;
        /// otherwise it returns the user's answer to the closing prompt.
        /// </summary>
        public bool CloseSure()
        {
            if (!CurrentFunction.IsHome && CurrentFunction.NeedCancel)
            {
                bool sure = false;
                MessageDialogHelper.ShowSureTip(functionSwitchVM, Localization.Localization.Get("FileShowTipClosing"), () => sure = true);
                return sure;
            }

            return true;
        }

    }

}
