/*
 * Runs one upload as a fixed pipeline: a size gate, a login check, an MD5 hash computed on a
 * worker task, an optional duplicate lookup by that hash, an optional quota check through
 * AccountService, the OSS upload, and finally either copying the OSS result or registering it
 * through EditVideoInfo. Every outcome is written into one UploaderResultArgs that is both
 * returned and passed to Completed. The completeUploadOss flag is state shared between the OSS
 * event handlers and DoUpload: DoUpload clears it before each upload, OnOssCompleted sets it, and
 * OnProgressChanged reads it. The static helpers turn server failures into empty values or
 * "EditFaild" exceptions.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Helper;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.Oss.Models;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using LogHelper = Zenvitor.CommUtilities.Services.Base.LogHelper;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// Uploads a local file to OSS, skipping duplicates found by MD5, and then registers the video
    /// details. It relays progress, and Completed fires once per DoUpload call.
    /// </summary>
    public class RecCloudUploader
    {
        /// <summary>
        /// Kept for the uploader's lifetime, so PauseUpload, RestartUpload and CancelUpload act on
        /// the same service instance that DoUpload uploads through.
        /// </summary>
        private RecCloudOssService recCloudOssService;
        /// <summary>
        /// Used only by the optional quota check in DoUpload.
        /// </summary>
        private AccountService accountService;

        //需要这个字段来做控制 如果为true 那么进度直接给出100
        private bool completeUploadOss = false;

        #region Constructors

        /// <summary>
        /// Handlers are attached once, here, for the lifetime of this uploader.
        /// </summary>
        public RecCloudUploader(string appVersion, string productName)
        {
            recCloudOssService = new RecCloudOssService();
            // The completion handler sets the flag that the progress handler reads, so both must
            // stay attached to this same service instance.
            recCloudOssService.Completed += OnOssCompleted;
            recCloudOssService.ProgressChanged += OnProgressChanged;
            accountService = new AccountService();
            AppVersion = appVersion;
            ProductName = productName;
        }



        #endregion Constructors

        #region Properties

        /// <summary>
        /// Overwritten by every DoUpload call that passes the login check, and that value is what
        /// UploadFile receives.
        /// </summary>
        public string UserId { get; set; }

        /// <summary>
        /// Copied into the edit request's app_version after a successful OSS upload.
        /// </summary>
        public string AppVersion { get; set; }

        /// <summary>
        /// Copied into the edit request's app_id after a successful OSS upload.
        /// </summary>
        public string ProductName { get; set; }

        /// <summary>
        /// A plain delegate property rather than an event, so assigning it replaces any earlier
        /// handler. It receives the same object that DoUpload returns.
        /// </summary>
        public Action<RecCloudUploader, UploaderResultArgs> Completed { get; set; }

        /// <summary>
        /// Receives events relayed by OnProgressChanged, whose percentage becomes 100 once OSS has
        /// reported completion.
        /// </summary>
        public Action<RecCloudUploader, ProgressArgs> ProgressChanged { get; set; }

        #endregion Properties

        #region Public Methods

        /// <summary>
        /// Looks up an already stored resource by content hash. On any failure or a miss it returns
        /// an empty VideoInfo, never null, so callers test UniqId.
        /// </summary>
        public async static Task<VideoInfo> FindResource(string apiToken, string fileName, string hash, string langcode)
        {
            // The lookup sends only the hash and the language code.
            var request = new FindResourceRequest { hash = hash, app_lang = langcode };
            try
            {
                var response = await RecCloudOssServer.FindResource(apiToken, request);
                // Only a 200 status with non-null data counts as a hit. Anything else falls
                // through to the empty VideoInfo.
                if (response != null && response.status == 200 && response.data != null)
                {
                    // If deserialization yields null, reading its fields throws, and the empty
                    // catch turns that into the same empty VideoInfo as a miss.
                    var result = Newtonsoft.Json.JsonConvert.DeserializeObject<FindResourceResponseData>(response.data.ToString());
                    // Hash is filled from the argument rather than from the response, so the
                    // caller's hash is echoed back.
                    return new VideoInfo()
                    {
                        PlayUrl = result.video_url,
                        ResourceId = result.resource_id,
                        UniqId = result.uniq_id,
                        Hash = hash
                    };
                }
            }
            catch (Exception)
            {
            }

            // Reached on a non-200 status, on null data, or after a swallowed exception.
            return new VideoInfo();
        }

        /// <summary>
        /// The service reports existence as the string "1". Any other value, or any error, gives
        /// false.
        /// </summary>
        public async static Task<bool> CheckVideoExists(string apiToken, string uniqid)
        {
            try
            {
                var response = await VideoOptionServer.CheckVideoExists(apiToken, uniqid);
                if (response != null && response.status == 200 && response.data != null)
                {
                    var result = response.data.ToString();
                    if (result == "1")
                    {
                        return true;
                    }
                    return false;
                }
            }
            catch (Exception)
            {
            }
           
            return false;
        }

        /// <summary>
        /// Missing arguments throw. Request or parse failures return an empty string instead.
        /// </summary>
        public static async Task<string> GetVideoPlayUrl(string apiToken, string uniqid, string langCode)
        {
            // Both the token and uniqid are required, while langCode is passed to
            // VideoPlayUrlRequest unchecked.
            if (string.IsNullOrEmpty(apiToken) || string.IsNullOrEmpty(uniqid))
            {
                throw new Exception("ParamError");
            }

            try
            {
                var request = new VideoPlayUrlRequest(uniqid, langCode);

                var response = await VideoOptionServer.GetVideoPlayUrl(apiToken, request);
                if (response != null && response.status == 200 && response.data != null)
                {
                    var result = Newtonsoft.Json.JsonConvert.DeserializeObject<VideoPlayUrlResponseData>(response.data.ToString());
                    // A null deserialization result throws here and is turned into an empty string
                    // by the catch below.
                    return result.video_url;
                }
                else if (response != null)
                {
                    // The numeric status is logged so a non-200 reply can be told apart from an
                    // empty response.
                    LogHelper.Log.e("Request filed," + response.status);
                    return "";
                }
                else
                {
                    LogHelper.Log.e("Response empty.");
                    return "";
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex);
                return "";
            }

            
        }
        #endregion

        /// <summary>
        /// Never throws for a failed upload: results are reported through ResultStatue. It throws
        /// only when the file is missing. Completed is invoked on every path that returns.
        /// </summary>
        public async Task<UploaderResultArgs> DoUpload(string apiToken, string userId, string filePath, VideoEditRequest videoEditRequest, bool doCheckRepeatFirst = true, bool checkUserLimitedFirst = false)
        {
            // Starts empty rather than null, so every result, including failures, carries a
            // VideoInfo object.
            var videoInfo = new VideoInfo { };
            // Each branch below fills the status, message and VideoInfo of this one object.
            var uploaderResultArgs = new UploaderResultArgs { };
            if (!File.Exists(filePath))
            {
                // The exception is thrown before any result exists, so Completed is not invoked
                // for a missing file.
                throw new Exception(filePath + " not exits!");
            }
            var fileInfo = new System.IO.FileInfo(filePath);
            // Path.GetExtension includes the leading dot, which is why the comparison is against
            // ".mp4".
            var extenstion = Path.GetExtension(filePath);
            // Files over 1000 MiB are rejected unless the extension is exactly ".mp4". The
            // comparison is case-sensitive, so ".MP4" is still size-limited.
            if (fileInfo.Length > 1000 * 1024 * 1024L && !extenstion.Equals(".mp4"))
            {
                // The limit is 1000 * 1024 * 1024 = 1,048,576,000 bytes. For example, a
                // 1,100,000,000-byte ".mov" file stops here, while the same size as ".mp4"
                // continues.
                uploaderResultArgs = new UploaderResultArgs
                {
                    ResultStatue = ResultStatue.FileTooLarge,
                    Message = "File size must < 1G.",
                    VideoInfo = videoInfo
                };
            }
            else
            {
                // A missing user or "0" ends the upload at NeedLogin, before anything is sent.
                if (string.IsNullOrEmpty(userId) || userId == "0")
                {
                    uploaderResultArgs.ResultStatue = ResultStatue.NeedLogin;
                    uploaderResultArgs.Message = "userid is null or empty or zero.";
                    uploaderResultArgs.VideoInfo = videoInfo;
                    // This early return skips the shared invoke at the end, so Completed is raised
                    // here directly.
                    Completed?.Invoke(this, uploaderResultArgs);
                    return uploaderResultArgs;
                }
                // Stored only after the login check, so a rejected call leaves the previous value
                // in place.
                UserId = userId;
                try
                {
                    // MD5 is computed off the calling thread because hashing a large file blocks.
                    var hash = await Task.Factory.StartNew(() =>
                    {
                        // Runs on a pool task so that hashing a large file does not block the
                        // caller while it waits.
                        return Utils.ComputeFileMD5(filePath);
                    });
                    // An empty hash skips the lookup, so videoInfo stays empty and the upload goes
                    // ahead. The same hash is still sent as file_md5.
                    if (doCheckRepeatFirst && !string.IsNullOrEmpty(hash))
                    {
                        // Reading app_lang needs a non-null videoEditRequest. A null request
                        // raises NullReferenceException, which the general catch reports as Faild.
                        videoInfo = await FindResource(apiToken, filePath, hash, videoEditRequest.app_lang);
                    }

                    // An empty UniqId means no duplicate was found, or the lookup was skipped, so
                    // the upload proceeds.
                    if (string.IsNullOrEmpty(videoInfo.UniqId))
                    {

                        // Defaults to true, so the upload proceeds when the quota check is skipped
                        // or returns anything other than the two limit values, including Error and
                        // FaildGetAccount.
                        bool checkUserLimitedResult = true;
                        // The quota check needs a token. Without one it is skipped and the upload
                        // is attempted.
                        if (checkUserLimitedFirst && !string.IsNullOrEmpty(apiToken))
                        {
                            // The file-path overload adds this file's size to storage used and one
                            // to the file count, then compares both against the totals.
                            var checkAccountResult = await accountService.CheckQuateEnough(filePath, apiToken, userId);
                            if (checkAccountResult.QuateCheckResult == AccountService.QuateCheckResult.QuantityLimited)
                            {
                                checkUserLimitedResult = false;
                                uploaderResultArgs.ResultStatue = ResultStatue.QuantityLimited;
                                uploaderResultArgs.Message = "Quantity limited.";
                                uploaderResultArgs.VideoInfo = videoInfo;
                            }
                            // These are separate ifs, but CheckQuateEnough returns a single value,
                            // so at most one of them applies. Storage is tested first there.
                            if (checkAccountResult.QuateCheckResult == AccountService.QuateCheckResult.StorageLimited)
                            {
                                checkUserLimitedResult = false;
                                uploaderResultArgs.ResultStatue = ResultStatue.StorageLimited;
                                uploaderResultArgs.Message = "Storage limited.";
                                uploaderResultArgs.VideoInfo = videoInfo;
                            }
                        }
                        // When false, the status is already set, and control goes straight to the
                        // shared Completed call at the end.
                        if (checkUserLimitedResult)
                        {
                            var dict = new Dictionary<string, string>()
                            {
                                { "file_md5", hash }
                            };
                            // Cleared before each upload so that a completion flag left over from
                            // an earlier call does not pin this upload's progress at 100.
                            completeUploadOss = false;
                            // The MD5 is sent as file_md5 metadata along with the upload.
                            var ossResource = await recCloudOssService.UploadFile(filePath, apiToken, UserId, hash, dict, true);
                            // A null resource maps to UploadFaild with a fixed message, unlike the
                            // status-based mapping below.
                            if (ossResource != null)
                            {
                                // Success needs both status 200 and a non-empty uniqid. A 200
                                // without a uniqid falls to the status mapping and ends as
                                // UploadFaild.
                                if (ossResource.Status == 200 && !string.IsNullOrEmpty(ossResource.uniqid))
                                {
                                    // These values are written into the caller's own request
                                    // object, so the caller sees app_id and app_version changed
                                    // after the call.
                                    videoEditRequest.app_id = ProductName;
                                    videoEditRequest.app_version = AppVersion;
                                    //没有token的话返回视频库上没有的视频信息
                                    if (string.IsNullOrEmpty(apiToken))
                                    {
                                        videoInfo.UniqId = ossResource.uniqid;
                                        videoInfo.ResourceId = ossResource.ResourceId;
                                        // Any fractional part of the duration is dropped by the
                                        // cast to long.
                                        videoInfo.Duration = (long)ossResource.duration;
                                        videoInfo.Size = ossResource.size;
                                        videoInfo.PlayUrl = ossResource.url;
                                        videoInfo.OSSUri = ossResource.uri;
                                        videoInfo.Hash = hash;
                                    }
                                    else
                                    {
                                        // With a token, the returned info comes from the edit
                                        // call, and that call throws if title or app_lang is
                                        // missing.
                                        videoInfo = await EditVideoInfo(apiToken, ossResource.uniqid, videoEditRequest);
                                    }

                                    // In the no-token branch UniqId is the OSS uniqid, which was
                                    // already checked as non-empty, so this test decides the
                                    // outcome mainly for the edit result.
                                    if (videoInfo != null && !string.IsNullOrEmpty(videoInfo.UniqId))
                                    {
                                        uploaderResultArgs.ResultStatue = ResultStatue.Success;
                                        uploaderResultArgs.Message = "Success";
                                        uploaderResultArgs.VideoInfo = videoInfo;
                                    }
                                    else
                                    {
                                        uploaderResultArgs.ResultStatue = ResultStatue.UploadFaild;
                                        uploaderResultArgs.Message = "Edit vidoinfo error";
                                        uploaderResultArgs.VideoInfo = videoInfo;
                                    }
                                }
                                else
                                {
                                    // Service-specific statuses: 19100 maps to Inadequate and
                                    // 19502 to InvalidToken. Every other status maps to
                                    // UploadFaild.
                                    if (ossResource.Status == 19100)
                                    {
                                        uploaderResultArgs.ResultStatue = ResultStatue.Inadequate;
                                        // The OSS result's message is passed through unchanged, as
                                        // in the two branches below.
                                        uploaderResultArgs.Message = ossResource.Message;
                                        uploaderResultArgs.VideoInfo = videoInfo;
                                    }
                                    else if (ossResource.Status == 19502)
                                    {
                                        uploaderResultArgs.ResultStatue = ResultStatue.InvalidToken;
                                        uploaderResultArgs.Message = ossResource.Message;
                                        uploaderResultArgs.VideoInfo = videoInfo;
                                    }
                                    else
                                    {
                                        uploaderResultArgs.ResultStatue = ResultStatue.UploadFaild;
                                        uploaderResultArgs.Message = ossResource.Message;
                                        uploaderResultArgs.VideoInfo = videoInfo;
                                    }
                                }

                            }
                            else
                            {
                                uploaderResultArgs.ResultStatue = ResultStatue.UploadFaild;
                                uploaderResultArgs.Message = "Upload to oss filed";
                                uploaderResultArgs.VideoInfo = videoInfo;
                            }
                        }
                    }
                    else
                    {
                        // The found resource is returned as is, with its PlayUrl, ResourceId,
                        // UniqId and Hash. Neither the quota check nor the upload runs.
                        uploaderResultArgs.ResultStatue = ResultStatue.Repeat;
                        uploaderResultArgs.Message = "Submit duplicates";
                        uploaderResultArgs.VideoInfo = videoInfo;
                    }
                }
                catch (OssServicesException ex1)
                {
                    // OSS service errors are reported as NetworkError whatever their ErrorCode.
                    uploaderResultArgs.ResultStatue = ResultStatue.NetworkError;
                    // Only the exception's Message is used here, while the full exception is
                    // logged below.
                    uploaderResultArgs.Message = ex1.Message;
                    uploaderResultArgs.VideoInfo = videoInfo;


                    if (ex1.ErrorCode == ErrorCode.NetworkError)
                    {
                        // RequestId and HostId are logged only for network-coded errors. Every OSS
                        // error is then logged in full.
                        LogHelper.Log.e("RequestId : " + ex1.RequestId + "; HostId : " + ex1.HostId);
                    }
                    LogHelper.Log.e(ex1);
                }
                catch (WebException ex2)
                {
                    // EditVideoInfo rethrows WebException as a WebException, so edit-call network
                    // failures also land here as NetworkError, with the full exception text as the
                    // message.
                    uploaderResultArgs.ResultStatue = ResultStatue.NetworkError;
                    uploaderResultArgs.Message = ex2.ToString();
                    uploaderResultArgs.VideoInfo = videoInfo;
                }
                catch (Exception ex)
                {
                    // Anything else ends here as Faild with the full exception text. That includes
                    // ParamError and the non-network EditFaild from EditVideoInfo.
                    uploaderResultArgs.ResultStatue = ResultStatue.Faild;
                    uploaderResultArgs.Message = ex.ToString();
                    uploaderResultArgs.VideoInfo = videoInfo;
                }

               
            }
            // The single completion point for FileTooLarge and for every outcome of the try block.
            // NeedLogin has already invoked Completed itself.
            Completed?.Invoke(this, uploaderResultArgs);
            return uploaderResultArgs;
        }

        /// <summary>
        /// Errors from cancelling are logged and swallowed.
        /// </summary>
        public async Task CancelUpload()
        {
            try
            {
                // Awaiting makes cancellation errors surface inside this try, so they are logged
                // rather than left on an unobserved task.
                await recCloudOssService?.CancelUpload();
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex);
            }
        }

        /// <summary>
        /// A synchronous pass-through with no try block, so any exception from the OSS service
        /// reaches the caller.
        /// </summary>
        public void PauseUpload()
        {
            recCloudOssService?.PauseUpload();

            LogHelper.Log.i("Pause.");
        }

        /// <summary>
        /// A synchronous pass-through like PauseUpload. Exceptions are not caught here.
        /// </summary>
        public void RestartUpload()
        {
            recCloudOssService?.RestartUpload();

            LogHelper.Log.i("Restart.");
        }

        #region Internal Methods

        /// <summary>
        /// Requires a non-empty title and app_lang. Every failure is rethrown as "EditFaild", and
        /// WebException keeps its own type.
        /// </summary>
        internal async static Task<VideoInfo> EditVideoInfo(string apiToken, string uniqid, VideoEditRequest videoEditRequest)
        {
            // Validation happens before the try block, so ParamError is thrown as is and not
            // wrapped in EditFaild.
            if (!CheckParam(videoEditRequest))
            {
                throw new Exception("ParamError");
            }
            try
            {
                var response = await VideoOptionServer.VideoInfoEdit(apiToken, uniqid, videoEditRequest);
                if (response != null && response.status == 200 && response.data != null)
                {
                    var data = JsonConvert.DeserializeObject<VideoEditResponseData>(response.data.ToString());
                    // The VideoInfo is built from the edit response, and PlayUrl is then set from
                    // video_open_url.
                    var videoInfo = new VideoInfo(data);
                    videoInfo.PlayUrl = data.video_open_url;

                    return videoInfo;
                }
                else if (response != null)
                {
                    // The server message becomes the inner exception. The catch below wraps this
                    // again, so the message ends up two levels down.
                    throw new Exception("EditFaild", new Exception(response.message));
                }
                else
                {
                    throw new Exception("EditFaild");
                }
            }
            catch (WebException ex1)
            {
                // Rewrapped as a WebException so that DoUpload's WebException handler still
                // classifies it as NetworkError.
                throw new WebException("EditFaild", ex1);
            }
            catch (Exception ex)
            {
                throw new Exception("EditFaild", ex);
            }
        }

        #endregion Internal Methods

        #region Private Methods

        /// <summary>
        /// A null request fails, as does an empty title or app_lang. No other field is checked.
        /// </summary>
        private static bool CheckParam(VideoEditRequest videoEditRequest)
        {
            if (videoEditRequest != null
                 && !string.IsNullOrEmpty(videoEditRequest.title)
                && !string.IsNullOrEmpty(videoEditRequest.app_lang))
            {
                return true;
            }
            return false;
        }

        #endregion Private Methods

        #region Evnet Handler

        /// <summary>
        /// Once OSS reports completion, later progress events are forced to 100 percent.
        /// </summary>
        private void OnOssCompleted(object sender, AliyunUploadResult e)
        {
            // Stays set until DoUpload clears it before the next upload.
            this.completeUploadOss = true;
        }

        private void OnProgressChanged(object sender, ProgressArgs e)
        {
            // For example, a raw 99 percent event after completion is relayed as 100, with
            // TotalBytes and ProcessedBytes unchanged.
            if (completeUploadOss)
            {
                ProgressChanged?.Invoke(this, new ProgressArgs
                {
                    TotalBytes = e.TotalBytes,
                    ProgressPercentage = 100,
                    ProcessedBytes = e.ProcessedBytes
                });
            }
            else
            {
                // Before completion, the original args object is forwarded untouched.
                ProgressChanged?.Invoke(this, e);
            }
        }

        #endregion
    }



    /// <summary>
    /// DoUpload returns the same instance it passes to Completed, so a change made by a handler is
    /// visible to the awaiting caller.
    /// </summary>
    public class UploaderResultArgs : EventArgs
    {
        public ResultStatue ResultStatue { get; set; }

        public string Message { get; set; }

        public VideoInfo VideoInfo { get; set; }
    }
}
