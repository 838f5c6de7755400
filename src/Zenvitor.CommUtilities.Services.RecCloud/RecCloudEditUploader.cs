/*
 * Uploads a local video for an online editor page and returns the page URL to open, raising
 * Completed with the same result. DoUploadAndGetEditUrl first tries to reuse a video already in
 * the account, by uniqId and then by the file's MD5 hash, and uploads only when neither matches.
 * AiSubtitle and ChatVideo go through a quota check, RecCloudOssService and EditVideoInfo; the
 * other editor types go through GartarenOssService and SetVideoInfoCache. Progress from both
 * services is relayed through ProgressChanged. The completeUploadOss field links the completion
 * and progress handlers and is reset at the start of each call.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Helper;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.Oss.Models;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using LogHelper = Zenvitor.CommUtilities.Services.Helper.LogHelper;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class RecCloudEditUploader
    {
        private GartarenOssService gartarenOssService;
        private AccountService accountService;
        private RecCloudOssService recCloudOssService;
        /// <summary>
        /// Set by either service's completion callback and cleared at the start of each
        /// DoUploadAndGetEditUrl; overlapping calls on one instance share this flag.
        /// </summary>
        private bool completeUploadOss;

        public RecCloudEditUploader(string appVersion, string productName)
        {
            // Both upload services feed the same two handlers, so progress from either one reaches
            // this class's ProgressChanged. On the gartaren service the callbacks are assigned
            // rather than added, which replaces any handler it already held.
            gartarenOssService = new GartarenOssService();
            gartarenOssService.ProgressChanged = OnProgressChanged;
            gartarenOssService.Completed = OnOssCompleted;

            recCloudOssService = new RecCloudOssService();
            recCloudOssService.Completed += OnOssCompleted;
            recCloudOssService.ProgressChanged += OnProgressChanged;

            accountService = new AccountService();
            AppVersion = appVersion;
            ProductName = productName;
        }

        public string AppVersion { get; set; }
        public string ProductName { get; set; }
        /// <summary>
        /// Raised with the same object DoUploadAndGetEditUrl returns, both on the early return and
        /// at the end of the method.
        /// </summary>
        public Action<RecCloudEditUploader, EditUploaderResultArgs> Completed { get; set; }
        public Action<RecCloudEditUploader, ProgressArgs> ProgressChanged { get; set; }

        /// <summary>
        /// The status is Repeat whenever the URL carries a uniqid, Success for the generic page or
        /// a gartaren upload, and a failure status otherwise, with JumpUrl left empty on every
        /// failure. A given uniqId is checked before the hash lookup that doCheckRepeatFirst
        /// enables. limitedExtIsMp4 restricts only uploads, not reuse, to the extension ".mp4".
        /// </summary>
        public async Task<EditUploaderResultArgs> DoUploadAndGetEditUrl(string apiToken, string uid, string filePath, EditType editorType, string langCode, bool doCheckRepeatFirst = true, string uniqId = "", bool limitedExtIsMp4 = false)
        {
            // Starts as Faild with empty strings; the branches below either replace this object or
            // change its fields in place.
            EditUploaderResultArgs result = new EditUploaderResultArgs();
            result.ResultStatue = ResultStatue.Faild;
            result.Message = "";
            result.JumpUrl = "";
            // Cleared before any upload, so a completion from an earlier call cannot force this
            // call's progress to 100 percent.
            completeUploadOss = false;

            // A missing file or EditType.None skips all server work and returns Success with a
            // generic page. For EditType.None the URL is the product URL for langCode plus
            // "/online-video-editor".
            if (!File.Exists(filePath) || editorType == EditType.None)
            {
                var jumpErrorUrl = RecCloudUrls.GetProductUrl(langCode) + GetUrlPage(editorType);
                result.ResultStatue = ResultStatue.Success;
                result.Message = "File not exists or editor type is none.";
                result.JumpUrl = jumpErrorUrl;
                Completed?.Invoke(this, result);
                return result;
            }
            FileInfo fileInfo = new FileInfo(filePath);
            var ext = Path.GetExtension(filePath);
            // 1048576000 bytes is 1000 × 1024 × 1024. A larger file gets FileTooLarge without
            // hashing or uploading, and it still reaches Completed at the end.
            if (fileInfo.Length > 1048576000)
            {
                result = new EditUploaderResultArgs { ResultStatue = ResultStatue.FileTooLarge, Message = $"File size must < 1G.", JumpUrl = "" };
            }
            else
            {
                var baseUrl = RecCloudUrls.GetProductUrl(langCode);
                var url = baseUrl + GetUrlPage(editorType);

                // The MD5 is computed inside Task.Factory.StartNew and awaited, then used for the
                // account lookup and as the file_md5 tag. This runs outside the try, so an
                // exception from hashing propagates to the caller and Completed is not raised.
                string hash = await Task.Factory.StartNew(() =>
                {
                    return Utils.ComputeFileMD5(filePath);
                });
                try
                {
                    bool isRepeat = false;
                    // An explicit uniqId is checked first. If the server still has it, the URL
                    // gets that uniqid and both the hash lookup and the upload are skipped.
                    if (!string.IsNullOrEmpty(uniqId))
                    {
                        isRepeat = await RecCloudUploader.CheckVideoExists(apiToken, uniqId);
                        if (isRepeat)
                        {
                            url = UrlHelper.Combine(url, $"uniqid={uniqId}&source_from={ServicesConfig.AppInfo?.AppId}");
                            result = new EditUploaderResultArgs() { ResultStatue = ResultStatue.Repeat, Message = "Uniqid effective.", JumpUrl = url };
                        }
                    }
                    // Reached only without a uniqId match. An empty hash disables this lookup, and
                    // a found resource without a UniqId counts as not found, so the file is
                    // uploaded.
                    if (doCheckRepeatFirst && !string.IsNullOrEmpty(hash) && !isRepeat)
                    {
                        var video = await RecCloudUploader.FindResource(apiToken, filePath, hash, langCode);
                        
                        if (video != null && !string.IsNullOrEmpty(video.UniqId))
                        {
                            isRepeat = true;
                            url = UrlHelper.Combine(url, $"uniqid={video.UniqId}&source_from={ServicesConfig.AppInfo?.AppId}");
                            result = new EditUploaderResultArgs() { ResultStatue = ResultStatue.Repeat, Message = "Aleady in account.", JumpUrl = url };
                        }
                    }

                    if (!isRepeat)
                    {
                        // Equals here is case-sensitive. With limitedExtIsMp4 set, "clip.MP4" gets
                        // ExtensionLimited while "clip.mp4" is uploaded.
                        if (!limitedExtIsMp4 || ext.Equals(".mp4"))
                        {
                            // AiSubtitle and ChatVideo go through the quota check and the RecCloud
                            // storage upload; all other editor types use the gartaren upload path.
                            if (editorType == EditType.AiSubtitle || editorType == EditType.ChatVideo)
                            {

                                // canUpload is true only for QuateCheckResult.OK. Any other
                                // outcome besides the two limits below returns the initial Faild
                                // status with an empty message.
                                var quotacheckResult = await accountService.CheckQuateEnough(filePath, apiToken, uid);
                                var canUpload = quotacheckResult.QuateCheckResult == AccountService.QuateCheckResult.OK;
                                if (quotacheckResult.QuateCheckResult == AccountService.QuateCheckResult.QuantityLimited)
                                {
                                    canUpload = false;
                                    result.ResultStatue = ResultStatue.QuantityLimited;
                                    result.Message = "Quantity limited.";
                                    result.JumpUrl = "";
                                }
                                if (quotacheckResult.QuateCheckResult == AccountService.QuateCheckResult.StorageLimited)
                                {
                                    canUpload = false;
                                    result.ResultStatue = ResultStatue.StorageLimited;
                                    result.Message = "Storage limited.";
                                    result.JumpUrl = "";
                                }

                                if (canUpload)
                                {
                                    // The edit request carries the file name without its extension
                                    // and langCode; ProductName and AppVersion are added once the
                                    // upload succeeds.
                                    var resourceRequest = new VideoEditRequest(Path.GetFileNameWithoutExtension(filePath), langCode);
                                    var tags = new Dictionary<string, string>();
                                    tags.Add("file_md5", hash);
                                    // The upload is tagged with the file's MD5 under file_md5.
                                    // Success requires both Status 200 and a non-empty uniqid.
                                    var ossResource = await recCloudOssService.UploadFile(filePath, apiToken, uid, hash, tags, true);

                                    if (ossResource != null)
                                    {
                                        if (ossResource.Status == 200 && !string.IsNullOrEmpty(ossResource.uniqid))
                                        {
                                            resourceRequest.app_id = ProductName;
                                            resourceRequest.app_version = AppVersion;

                                            // The uploaded resource yields a jump URL only once
                                            // EditVideoInfo returns a video with a UniqId. That
                                            // URL uses the uniqid from the upload result, and the
                                            // status is Repeat, the same as for reused videos.
                                            var video = await RecCloudUploader.EditVideoInfo(apiToken, ossResource.uniqid, resourceRequest);
                                            if (video != null && !string.IsNullOrEmpty(video.UniqId))
                                            {
                                                url = UrlHelper.Combine(url, $"uniqid={ossResource.uniqid}&source_from={ServicesConfig.AppInfo?.AppId}");
                                                result = new EditUploaderResultArgs() { ResultStatue = ResultStatue.Repeat, Message = "Uniqid effective.", JumpUrl = url };
                                            }
                                            else
                                            {
                                                result.ResultStatue = ResultStatue.UploadFaild;
                                                result.Message = "Edit vidoinfo error";
                                                result.JumpUrl = "";
                                            }
                                        }
                                        else
                                        {
                                            result.ResultStatue = ResultStatue.UploadFaild;
                                            // The service's own message is passed through when the
                                            // status is not 200 or no uniqid came back.
                                            result.Message = ossResource.Message;
                                            result.JumpUrl = "";
                                        }
                                    }
                                    else
                                    {
                                        result.ResultStatue = ResultStatue.UploadFaild;
                                        result.Message = "Upload to oss filed";
                                        result.JumpUrl = "";
                                    }
                                }
                            }
                            else
                            {
                                if (editorType == EditType.None)
                                {
                                    url = UrlHelper.Combine(url, $"source_from={ServicesConfig.AppInfo?.AppId}");
                                    result = new EditUploaderResultArgs { ResultStatue = ResultStatue.Success, Message = "Success.", JumpUrl = url };
                                }
                                else
                                {
                                    Dictionary<string, string> tags = new Dictionary<string, string>();


                                    // EditType is set on the shared service instance right before
                                    // the upload, so at that point it must match this call's
                                    // editorType. No hash or tags are sent on this path.
                                    gartarenOssService.EditType = editorType;
                                    var uploadData = await gartarenOssService.UploadFile(filePath, apiToken, uid, "", tags, true);
                                    // A non-empty ResourceId is required before the video info is
                                    // cached. The Success URL then carries resource_id rather than
                                    // uniqid.
                                    if (uploadData != null && !string.IsNullOrEmpty(uploadData.ResourceId))
                                    {
                                        var resoonse = await VideoEditServer.SetVideoInfoCache(apiToken, uploadData);
                                        if (resoonse.status != 200)
                                        {
                                            // For any status other than 200, the server's message
                                            // is appended after "SetVideoInfoCache error.".
                                            result = new EditUploaderResultArgs { ResultStatue = ResultStatue.Faild, Message = $"SetVideoInfoCache error.{resoonse.message}", JumpUrl = "" };
                                        }
                                        else
                                        {
                                            url = UrlHelper.Combine(url, $"resource_id={uploadData.ResourceId}&source_from={ServicesConfig.AppInfo?.AppId}");
                                            result = new EditUploaderResultArgs { ResultStatue = ResultStatue.Success, Message = "Success.", JumpUrl = url };
                                        }
                                    }
                                    else
                                    {
                                        result = new EditUploaderResultArgs { ResultStatue = ResultStatue.UploadFaild, Message = "Resource id empty.", JumpUrl = "" };
                                    }
                                }

                            }
                        }
                        else
                        {
                            result = new EditUploaderResultArgs { ResultStatue = ResultStatue.ExtensionLimited, Message = "Just support mp4.", JumpUrl = "" };
                        }
                    }
                }
                catch (OssServicesException alLexcep)
                {
                    // Storage errors map to NetworkError with the exception's message. For
                    // AccessDenied the request and host ids are logged as well, and the exception
                    // itself is logged in every case.
                    result.ResultStatue = ResultStatue.NetworkError;
                    result.Message = alLexcep.Message;
                    result.JumpUrl = "";

                    if (alLexcep.ErrorCode == Zenvitor.CommUtilities.Services.Oss.OssServicesErrorCode.AccessDenied)
                    {
                        LogHelper.Log.e("RequestId : " + alLexcep.RequestId + "; HostId : " + alLexcep.HostId);
                    }
                    LogHelper.Log.e(alLexcep);
                }
                catch (WebException webException)
                {
                    // Web errors also map to NetworkError, but the message is the full ToString
                    // text including the stack trace, and nothing is logged here.
                    result.ResultStatue = ResultStatue.NetworkError;
                    result.Message = webException.ToString();
                    result.JumpUrl = "";
                }
                catch (Exception e)
                {
                    // Any other exception gives Faild with its full text. The fields are
                    // overwritten on whichever object an earlier branch left in result.
                    result.ResultStatue = ResultStatue.Faild;
                    result.Message = e.ToString();
                    result.JumpUrl = "";
                }
            }
            Completed?.Invoke(this, result);
            return result;
        }

        /// <summary>
        /// Only the gartaren upload is cancelled; any exception is logged and swallowed.
        /// </summary>
        public async Task CancelUpload()
        {
            try
            {
                await gartarenOssService?.CancelUpload();
            }
            catch (Exception e)
            {
                LogHelper.Log.e(e);
            }
        }

        /// <summary>
        /// Fires for either service's upload. It only sets the flag and does not read the upload
        /// result.
        /// </summary>
        private void OnOssCompleted(object sender, AliyunUploadResult e)
        {
            completeUploadOss = true;
        }

        /// <summary>
        /// Once an upload has completed, its later progress reports are forced to 100 percent. The
        /// flag is cleared when the next upload starts.
        /// </summary>
        private void OnProgressChanged(object sender, ProgressArgs e)
        {
            if (completeUploadOss)
            {
                // A new ProgressArgs keeps the byte counts but reports 100, so reports that arrive
                // after completion never show less than full.
                ProgressChanged?.Invoke(this, new ProgressArgs() { TotalBytes = e.TotalBytes, ProgressPercentage = 100, ProcessedBytes = e.ProcessedBytes });
            }
            else
            {
                ProgressChanged?.Invoke(this, e);
            }
        }

        /// <summary>
        /// Maps the editor type to a page path that is appended to the product URL. For example,
        /// Trim gives "/trim-video-online", while None and any unlisted type fall through to
        /// "/online-video-editor".
        /// </summary>
        private string GetUrlPage(EditType editType)
        {
            switch (editType)
            {
                case EditType.Trim:
                    return "/trim-video-online";
                case EditType.Crop:
                    return "/crop-video-online";
                case EditType.Merge:
                    return "/merge-video-online";
                case EditType.SpeechToText:
                    return "/speech-to-text-online";
                case EditType.AiSubtitle:
                    return "/ai-subtitle";
                case EditType.ChatVideo:
                    return "/chat-video";
                case EditType.None:
                default:
                    return "/online-video-editor";
            }
        }
    }
}
