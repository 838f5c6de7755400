using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using Microsoft.Win32;
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.SubtitleEdit;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// One tool of the editor: its source, its player, the local or cloud export with the VIP
    /// export limit, and the upload of a file to the cloud. Home and the recorder tile are plain
    /// instances; every tool derives from it.
    /// </summary>
    class VideoOperateViewModel : OperateFunction
    {
        protected log4net.ILog log;

        private RecCloudUploader recCloudUploader;

        public VideoOperateViewModel()
        {
            log = log4net.LogManager.GetLogger(GetType());
            PlayerVM = new PlayerBaseViewModel();
            ExportCommand = new RelayCommand(async () => await ExportCommandImpl());
            ExportCloudCommand = new RelayCommand<object>(async o => await ExportCloudCommandImpl(o));
            DefaultCommand = new RelayCommand<object>(DefaultCommandImpl);
            // Merge takes several files at once; the other tools one.
            ImportCommand = new RelayCommand(() => ImportFile(OpenVideoFileDialog(this is VideoMergeViewModel)));
        }

        #region 属性

        public PlayerBaseViewModel PlayerVM { get; set; }

        public ICommand ExportCommand { get; private set; }
        public ICommand ExportCloudCommand { get; private set; }
        public ICommand DefaultCommand { get; private set; }
        public ICommand ImportCommand { get; private set; }

        private string title;
        public string Title
        {
            get { return title; }
            set { Set(ref title, value); }
        }

        private bool hasSource;
        public bool HasSource
        {
            get { return hasSource; }
            set { Set(ref hasSource, value); }
        }

        private string filePath = "";
        public string FilePath
        {
            get { return filePath; }
            set { Set(ref filePath, value); }
        }

        private string outputDir;
        /// <summary>The local export folder; the host's export folder unless set.</summary>
        public string OutputDir
        {
            get { return string.IsNullOrEmpty(outputDir) ? AppSettings.ExportSaveDir ?? "" : outputDir; }
            set { Set(ref outputDir, value); }
        }

        /// <summary>Where a cloud export is written before its upload.</summary>
        public string OutputCloudDir
        {
            get
            {
                Directory.CreateDirectory(AppSettings.CloudPath);
                return AppSettings.CloudPath;
            }
        }

        private string outPath = "";
        public string OutPath
        {
            get { return outPath; }
            set { Set(ref outPath, value); }
        }

        /// <summary>The folder the last source came from.</summary>
        public string InDir { get; set; } = "";

        private bool isUpload;
        /// <summary>The export goes to the cloud (uploaded when written).</summary>
        public bool IsUpload
        {
            get { return isUpload; }
            set { Set(ref isUpload, value); }
        }

        private bool isExporting;
        public bool IsExporting
        {
            get { return isExporting; }
            set { Set(ref isExporting, value); }
        }

        private bool showResetBtn;
        public bool ShowResetBtn
        {
            get { return showResetBtn; }
            set { Set(ref showResetBtn, value); }
        }

        private OperateProgress uploadProgress = new OperateProgress();
        public OperateProgress UploadProgress
        {
            get { return uploadProgress; }
            set { Set(ref uploadProgress, value); }
        }

        /// <summary>The result of the last upload.</summary>
        public ResultStatue StatueCode { get; set; } = ResultStatue.NoError;

        /// <summary>The quota check of the last upload.</summary>
        public AccountService.QuateCheckResult ReturnState { get; set; } = AccountService.QuateCheckResult.OK;

        /// <summary>The cloud id, play address, object key, size (MB), length (s) and extension of the last uploaded file.</summary>
        public string uniqid { get; set; } = "";
        public string VideoUrl { get; set; } = "";
        public string OssUri { get; set; } = "";
        public double Size { get; set; }
        public double Duration { get; set; }
        public string Extention { get; set; } = "";

        /// <summary>The text of the last failed export or upload.</summary>
        public string FailText { get; set; } = "";

        /// <summary>Export statistics: what was exported (count, size...).</summary>
        public string exportStr { get; set; } = "";

        /// <summary>The user cancelled the running step.</summary>
        public bool isCancel { get; set; }

        /// <summary>The "loading" box of the running step.</summary>
        public RecCloud.CustomControl.Dialogs.FileLoadDialog fileLoad
        {
            get { return loadDialog ?? (loadDialog = new RecCloud.CustomControl.Dialogs.FileLoadDialog()); }
            set { loadDialog = value; }
        }

        private RecCloud.CustomControl.Dialogs.FileLoadDialog loadDialog;

        public MediaType MediaType { get; set; } = MediaType.Video;

        /// <summary>Work is in progress, so leaving the tool must be confirmed.</summary>
        public virtual bool NeedCancel => HasSource || IsExporting;

        /// <summary>The tool's cloud steps run without an account.</summary>
        public virtual bool IsAnonymous => false;

        #endregion

        #region 虚方法

        /// <summary>Takes the imported items as the tool's source.</summary>
        public virtual Task ImportFile(List<TrackItem> videoItems)
        {
            if (videoItems != null && videoItems.Count > 0)
            {
                InDir = Path.GetDirectoryName(videoItems[0].DescriptionBase.FullPath);
                MediaType = videoItems[0].DescriptionBase.MediaType;
            }
            return Task.FromResult(0);
        }

        /// <summary>Checks before a local export: a source and no export running.</summary>
        protected virtual Task<bool> ExportCommandImpl()
        {
            PlayerVM?.Pause();
            return Task.FromResult(HasSource && !IsExporting);
        }

        /// <summary>Checks before a cloud export: a source, no export running and a signed-in account.</summary>
        protected virtual async Task<bool> ExportCloudCommandImpl(object obj)
        {
            PlayerVM?.Pause();
            if (!HasSource || IsExporting) return false;
            if (!VipInfo.IsLogin)
            {
                Passport.Instance.ShowLoginWindow();
                return false;
            }
            return await Task.FromResult(true);
        }

        /// <summary>Puts the tool back to its defaults (the view's reset button).</summary>
        protected virtual void DefaultCommandImpl(object obj)
        {
            ShowResetBtn = false;
        }

        /// <summary>Leaving the tool: stops playing and any export.</summary>
        public virtual void SwitchCancel()
        {
            PlayerVM?.Pause();
            if (IsExporting) CancelExport();
            HasSource = false;
        }

        /// <summary>Entering the tool: reports the page.</summary>
        public virtual void EnterIntoFunction()
        {
            RecordEnter();
        }

        public virtual void RecordEnter()
        {
            BehaviorStatistics.RealTimeSetDataNew("lightEditorFunction", Id ?? "");
        }

        /// <summary>Runs a command of the tool by name (from a host or a shared button).</summary>
        public virtual void ExecuteFunction(string para, object obj = null)
        {
        }

        public virtual void NewProject()
        {
            HasSource = false;
            FilePath = "";
        }

        public virtual void ResetData()
        {
        }

        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);
            PropertyHasChanged(propertyName);
        }

        /// <summary>A tool's follow-up to a changed property, after the change is raised.</summary>
        public virtual void PropertyHasChanged(string propertyName = null)
        {
        }

        /// <summary>Points a cloud step costs; none unless the tool says.</summary>
        public virtual int CalculateDeductionPoints()
        {
            return 0;
        }

        /// <summary>Whether the file is looked up in the cloud by its hash before it is uploaded again.</summary>
        public virtual bool DoCheckHash => true;

        /// <summary>The tool works only for a signed-in account (its import and history ask for the login).</summary>
        public virtual bool CheckLogin => false;

        /// <summary>The output path the tool writes its export to.</summary>
        public virtual string OutPutFilePath => OutPath;

        /// <summary>Before an export renders: the player stops and shows nothing.</summary>
        public virtual void BeforeConvert()
        {
            PlayerVM?.Pause();
            IsExporting = true;
        }

        public virtual void AfterConvert()
        {
            IsExporting = false;
        }

        #endregion

        #region 导入

        /// <summary>Imports one file; "" (a cancelled dialog) does nothing.</summary>
        public async void ImportFile(string path)
        {
            if (string.IsNullOrEmpty(path)) return;
            await ImportFile(new List<string> { path });
        }

        /// <summary>
        /// Imports the files that can be read, with the "loading" box shown for the whole import
        /// (a tool closes it early to show a failure or its own progress); none readable reports
        /// the failure.
        /// </summary>
        public async Task ImportFile(List<string> paths)
        {
            paths = paths?.Where(p => !string.IsNullOrEmpty(p)).ToList();
            if (paths == null || paths.Count == 0) return;
            fileLoad = new RecCloud.CustomControl.Dialogs.FileLoadDialog();
            fileLoad.ShowLoadingDialog(Localization.Localization.Get("FileLoading"), false);
            try
            {
                var items = await GetVideoItems(paths);
                if (items.Count == 0)
                {
                    fileLoad.Close();
                    ImportFileFail();
                    return;
                }
                FilePath = items[0].DescriptionBase.FullPath;
                await ImportFile(items);
            }
            finally
            {
                fileLoad.Close();
            }
        }

        /// <summary>Imports the files of a supported format (command lines, drops).</summary>
        public void ImportCheckFile(List<string> paths)
        {
            var valid = (paths ?? new List<string>()).Where(p => OperateHelper.VideoFormats.Contains(Path.GetExtension(p).ToLower())).ToList();
            if (valid.Count == 0)
            {
                if (paths != null && paths.Count > 0) ImportFileFormatFail();
                return;
            }
            ImportFile(valid).ConfigureAwait(false);
        }

        /// <summary>Says that the file could not be read.</summary>
        public void ImportFileFail()
        {
            MessageDialogHelper.ShowFail(Localization.Localization.Get("ImportFail"), Localization.Localization.Get("ImportFail2Tip"));
        }

        /// <summary>Says that the file's format is not one the tool takes.</summary>
        public void ImportFileFormatFail()
        {
            MessageDialogHelper.ShowFail(Localization.Localization.Get("ImportFail"), Localization.Localization.Get("ImportFailTip"));
        }

        /// <summary>The files chosen in an open dialog of the tool's formats; empty when cancelled.</summary>
        public List<string> OpenVideoFileDialog(bool multiselect)
        {
            var formats = OperateHelper.VideoFormats;
            var dialog = new OpenFileDialog
            {
                Multiselect = multiselect,
                Filter = Localization.Localization.Get("Video") + "|" + string.Join(";", formats.Select(f => "*" + f)),
                InitialDirectory = Directory.Exists(InDir) ? InDir : ""
            };
            return dialog.ShowDialog() == true ? dialog.FileNames.ToList() : new List<string>();
        }

        #endregion

        #region 导出

        /// <summary>
        /// The VIP export limit: a member exports; anyone else gets the limit dialog, which offers
        /// the upgrade or, where allowed, the free export.
        /// </summary>
        public bool LimitExport()
        {
            if (VipInfo.IsActived) return true;
            return LimitDialogHelper.Show(App.Position);
        }

        /// <summary>The limit of the AI tools: a member, else the purchase prompt.</summary>
        public bool LimitText(string source = "")
        {
            if (VipInfo.IsActived) return true;
            return LimitDialogHelper.Show(source);
        }

        /// <summary>A free path for outPath: "name(1).ext" and so on when it exists; "" when its folder cannot be made.</summary>
        public string SetOutputFilePath(string outPath)
        {
            var dir = FileDirectoryHelper.GetPathDir(outPath);
            if (!FileDirectoryHelper.CreatPath(dir))
            {
                MessageDialogHelper.ShowExportFail(Name ?? "", Localization.Localization.Get("FailedRenew"));
                return "";
            }
            var name = Path.GetFileNameWithoutExtension(outPath);
            var ext = Path.GetExtension(outPath);
            for (int i = 1; File.Exists(outPath); i++)
            {
                outPath = Path.Combine(dir, name + "(" + i + ")" + ext);
            }
            return outPath;
        }

        /// <summary>
        /// Sets OutputDir for an export of sourcePath: the chosen folder, else (none chosen) the
        /// source's folder; false, with the failure shown, when it cannot be made.
        /// </summary>
        public bool SetOutputDir(string sourcePath)
        {
            var dir = AppSettings.UseSelectDir || string.IsNullOrEmpty(sourcePath) || !string.IsNullOrEmpty(AppSettings.ExportSaveDir)
                ? OutputDir : Path.GetDirectoryName(sourcePath);
            if (!FileDirectoryHelper.CreatPath(dir))
            {
                MessageDialogHelper.ShowExportFail(Name ?? "", Localization.Localization.Get("FailedRenew"));
                return false;
            }
            OutputDir = dir;
            return true;
        }

        /// <summary>
        /// The watermark of a free export, sized for the output; none for a member. It is set
        /// even when the file is missing, so such an export fails rather than goes without it.
        /// </summary>
        public static void RefreshWatermarkImage(Size outSize)
        {
            if (VipInfo.IsActived)
            {
                EditeOperate.Instance.WarterImagPath = "";
                return;
            }
            EditeOperate.Instance.WarterImagPath = Path.Combine(App.RootDir, "PlayData", "watermark.png");
            var width = (int)(outSize.Width / 5);
            EditeOperate.Instance.WaterRect = new System.Drawing.Rectangle((int)outSize.Width - width - 10, 10, width, width / 4);
        }

        /// <summary>Renders the items to outPath with a progress dialog, then shows the result or uploads it.</summary>
        public void Export(List<VideoItem> videoItems, Size outSize, string outPath, string tipTitle, List<SubtitleInfo> subtitleInfos = null, List<AudioItem> audioItems = null)
        {
            Export(videoItems.Cast<VideoTrackBaseItem>().ToList(), outSize, outPath, tipTitle, subtitleInfos, audioItems);
        }

        public void Export(List<VideoTrackBaseItem> videoItems, Size outSize, string outPath, string tipTitle, List<SubtitleInfo> subtitleInfos = null, List<AudioItem> audioItems = null)
        {
            RefreshWatermarkImage(outSize);
            RunExport(tipTitle, new[] { outPath }, () => audioItems == null
                ? EditeOperate.Instance.Export(videoItems, outSize, outPath, subtitleInfos)
                : EditeOperate.Instance.Export(videoItems, audioItems, outSize, outPath, subtitleInfos));
        }

        /// <summary>Writes the audio of the items to outPath.</summary>
        public void ExportAudio(List<AudioItem> audioItems, string outPath, string tipTitle)
        {
            RunExport(tipTitle, new[] { outPath }, () => EditeOperate.Instance.ExportAudio(audioItems, outPath));
        }

        /// <summary>Converts one item to outPath at outSize (a video at the given bitrate, else its own; an audio at the given Kbps).</summary>
        public void ExportConvert(TrackItem item, Size outSize, string outPath, string tipTitle, long bitrate = 0)
        {
            RefreshWatermarkImage(outSize);
            RunExport(tipTitle, new[] { outPath }, () =>
            {
                if (item is AudioItem audio)
                    return EditeOperate.Instance.ExportAudio(new List<AudioItem> { audio }, outPath, (int)bitrate);
                var video = (VideoItem)item;
                var outMedia = new OutputMedia
                {
                    FrameSize = outSize,
                    VideoTrack = new VideoTrack { Items = new List<VideoTrackBaseItem> { video } },
                    OutVbitrate = bitrate > 0 ? bitrate : video.DescriptionBase.Task.in_vbitrate,
                    Quality = 1
                };
                outMedia.MediaEditor.Out_Convert_task.out_file = outPath;
                if (!string.IsNullOrEmpty(EditeOperate.Instance.WarterImagPath) && EditeOperate.Instance.WaterRect.Width > 0)
                {
                    outMedia.MediaEditor.Out_Convert_task.warter_img_path = EditeOperate.Instance.WarterImagPath;
                    outMedia.MediaEditor.Out_Convert_task.Water_rect = EditeOperate.Instance.WaterRect;
                }
                return EditeOperate.Instance.Export(outMedia);
            });
        }

        /// <summary>Exports each item to its own file; outPaths pairs each item with its path.</summary>
        public void ExportSeparate(Dictionary<VideoItem, string> outPaths, Size outSize, string tipTitle)
        {
            RefreshWatermarkImage(outSize);
            RunExport(tipTitle, outPaths.Values.ToList(), async () =>
            {
                foreach (var pair in outPaths)
                {
                    if (!await EditeOperate.Instance.Export(new List<VideoTrackBaseItem> { pair.Key }, outSize, pair.Value))
                        return false;
                }
                return true;
            });
        }

        /// <summary>Writes the subtitles as .srt, or as plain text for any other extension.</summary>
        public void ExportText(List<SubtitleInfo> subtitleInfos, string outPath, string tipTitle)
        {
            try
            {
                if (Path.GetExtension(outPath).ToLower() == ".srt")
                    subtitleInfos.ToSrt(outPath);
                else
                    subtitleInfos.ToTxt(outPath);
                MessageDialogHelper.ShowExportSuccess(tipTitle, () => { FileDirectoryHelper.OpenDirectory(null, outPath); return true; });
            }
            catch (Exception ex)
            {
                log.Error("ExportText", ex);
                MessageDialogHelper.ShowExportFail(tipTitle, Localization.Localization.Get("FailedRenew"));
            }
        }

        public void CancelExport()
        {
            EditeOperate.Instance.Cancel();
            IsExporting = false;
        }

        /// <summary>
        /// The export itself: a progress dialog whose cancel stops the render; afterwards the
        /// result dialog, or for a cloud export the upload of the written files.
        /// </summary>
        private void RunExport(string tipTitle, IList<string> outPaths, Func<Task<bool>> export)
        {
            var outPath = outPaths.FirstOrDefault();
            if (string.IsNullOrEmpty(outPath)) return;
            IsExporting = true;
            OutPath = outPath;
            bool isSuccess = false;
            EditeOperate.Instance.FileProgress.Progress = 0;
            EditeOperate.Instance.ExportProgressChanged = p => EditeOperate.Instance.FileProgress.Progress = p;
            MessageDialogHelper.ShowExportProcess(dialog =>
            {
                Task.Run(async () =>
                {
                    try
                    {
                        isSuccess = await export();
                    }
                    catch (Exception ex)
                    {
                        log.Error("Export", ex);
                    }
                    Application.Current.Dispatcher.Invoke(() => dialog.CloseDialog());
                });
            }, dialog =>
            {
                bool cancel = false;
                MessageDialogHelper.ShowCancel(() => cancel = true, tipTitle);
                if (cancel) CancelExport();
                return cancel;
            }, tipTitle, EditeOperate.Instance.FileProgress);

            if (!IsExporting)
            {
                // Cancelled: what was written is removed.
                foreach (var path in outPaths) FileDirectoryHelper.TryDelFile(path);
                OutPath = "";
                return;
            }
            IsExporting = false;
            WpsBehaviorHelper.VideotoolsExport(Path.GetExtension(outPath).TrimStart('.'), File.Exists(outPath) ? (new FileInfo(outPath).Length / 1024.0 / 1024.0).ToString("0.##") : "0", "", exportStr: exportStr);
            if (!isSuccess)
            {
                MessageDialogHelper.ShowExportFail(tipTitle, Localization.Localization.Get("FailedRenew"));
            }
            else if (IsUpload)
            {
                UploadExported(tipTitle, outPaths);
            }
            else
            {
                MessageDialogHelper.ShowExportSuccess(tipTitle, () => { FileDirectoryHelper.OpenDirectory(null, outPath); return true; });
            }
            OutPath = "";
        }

        /// <summary>Uploads the files of a cloud export in turn and shows the address, or why it failed.</summary>
        private void UploadExported(string tipTitle, IList<string> outPaths)
        {
            UploadProgress = new OperateProgress();
            bool cancelled = false;
            MessageDialogHelper.ShowExportProcess(dialog =>
            {
                Task.Run(async () =>
                {
                    foreach (var path in outPaths)
                    {
                        Title = Path.GetFileName(path);
                        await InitUploadFile(path);
                        if (cancelled || (StatueCode != ResultStatue.NoError && StatueCode != ResultStatue.LastProcess)) break;
                    }
                    Application.Current.Dispatcher.Invoke(() => dialog.CloseDialog());
                });
            }, dialog =>
            {
                cancelled = true;
                CancelUploadWithRemove();
                return true;
            }, Localization.Localization.Get("CloudExport"), UploadProgress);
            IsUpload = false;
            if (StatueCode == ResultStatue.NoError || StatueCode == ResultStatue.LastProcess)
            {
                MessageDialogHelper.ShowExportSuccess(tipTitle, () =>
                {
                    CommUtilities.Native.Utils.OpenFile(CommProductInfo.GetUrlWithLoginInfo(VideoUrl, VipInfo.Uid, VipInfo.ApiToken));
                    return true;
                }, "");
            }
            else if (ReturnState != AccountService.QuateCheckResult.OK)
            {
                UploadFailed(ReturnState, VipInfo.RecCloudAccountInfo);
            }
            else
            {
                MessageDialogHelper.ShowExportFail(tipTitle, FailText);
            }
        }

        #endregion

        #region 上传

        /// <summary>
        /// Uploads the file to the cloud account: the quota is checked first (ReturnState), then
        /// the upload sets StatueCode, uniqid, VideoUrl and OssUri. progress, when given, gets each
        /// progress report instead of UploadProgress.
        /// </summary>
        public async Task InitUploadFile(string path, Action<RecCloudUploader, ProgressArgs> progress = null)
        {
            StatueCode = ResultStatue.Faild;
            FailText = Localization.Localization.Get("UploadFailed2");
            if (string.IsNullOrEmpty(path) || !File.Exists(path)) return;
            var info = new FileInfo(path);
            Size = Math.Round(info.Length / 1024.0 / 1024.0, 4);
            Extention = info.Extension.ToLower();
            FilePath = string.IsNullOrEmpty(FilePath) ? path : FilePath;

            var check = await RecCloudUploadService.CreateRecCloundAccount().CheckQuateEnough(path, VipInfo.ApiToken, VipInfo.Uid);
            ReturnState = check.QuateCheckResult;
            VipInfo.RecCloudAccountInfo = check.AccountInfo ?? VipInfo.RecCloudAccountInfo;
            if (ReturnState != AccountService.QuateCheckResult.OK)
            {
                StatueCode = ResultStatue.Vip_End;
                return;
            }

            recCloudUploader = RecCloudUploadService.CreateRecCloudUploader();
            recCloudUploader.ProgressChanged = (r, p) =>
            {
                if (progress != null) progress(r, p);
                else Application.Current?.Dispatcher.Invoke(() => UploadProgress.Progress = p.ProgressPercentage);
            };
            var langCode = Lang.GetLangCode(AppSettings.Language);
            var request = new VideoEditRequest(Title ?? Path.GetFileName(path), langCode == "da" ? "dk" : langCode);
            var result = await recCloudUploader.DoUpload(VipInfo.ApiToken, VipInfo.Uid, path, request, DoCheckHash);
            recCloudUploader = null;
            StatueCode = result.ResultStatue;
            FailText = result.ResultStatue == ResultStatue.NetworkError ? Localization.Localization.Get("CheckNetwork") : FailText;
            if (result.VideoInfo != null)
            {
                uniqid = result.VideoInfo.UniqId ?? "";
                VideoUrl = result.VideoInfo.PlayUrl ?? "";
                OssUri = result.VideoInfo.OSSUri ?? "";
                Duration = result.VideoInfo.Duration;
            }
        }

        /// <summary>Stops a running upload.</summary>
        public async void CancelUploadWithRemove()
        {
            var uploader = recCloudUploader;
            recCloudUploader = null;
            if (uploader != null) await uploader.CancelUpload();
            StatueCode = ResultStatue.Faild;
        }

        /// <summary>Says that the upload was cancelled.</summary>
        public void UploadCancelTips(bool cancelled)
        {
            if (cancelled)
                LoadToast(Localization.Localization.Get("Cancelled"));
        }

        /// <summary>Shows why the account cannot take the upload (storage or quantity limit).</summary>
        public void UploadFailed(AccountService.QuateCheckResult resultStatue, AccountInfo accountInfo)
        {
            Application.Current.Dispatcher.Invoke(() =>
            {
                IsExporting = false;
                string message;
                if (resultStatue == AccountService.QuateCheckResult.StorageLimited)
                    message = Localization.Localization.Get("ReccloudStorageLimited");
                else if (resultStatue == AccountService.QuateCheckResult.QuantityLimited)
                    message = Localization.Localization.Get("ReccloudQuantityLimited").Replace("{i}", accountInfo?.QuantityInfo?.Total.ToString() ?? "");
                else
                    message = Localization.Localization.Get("UploadFailed2");
                MessageDialogHelper.ShowExportFail("", message);
            });
        }

        #endregion

        #region 其他

        public void SeekTo(double value)
        {
            PlayerVM?.SeekTo(value);
        }

        /// <summary>Shows a short message over the main window.</summary>
        public void LoadToast(string message)
        {
            ViewModelLocator.Instance.Main?.LoadToast(message);
        }

        #endregion
    }
}
