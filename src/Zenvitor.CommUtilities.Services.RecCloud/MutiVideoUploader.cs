/*
 * Uploads a batch of local videos and groups them in a playlist, returning the outcome as a
 * MutiVideoUploaderResultArgs instead of throwing, except when apiToken is null. The first
 * DoMutiVideoUpload creates the playlist on the server and passes the parsed playlist to the
 * second overload. That overload checks the playlist id and then calls DoVideosUpload.
 * DoVideosUpload starts an upload for each model not yet marked Success, polls the models'
 * FileUploadState until none is Uploading, and adds videos the server reported as repeats to the
 * playlist. The models' FileUploadState and VideoInfo are changed in place, so passing the same
 * array again uploads only the models that did not succeed.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class MutiVideoUploader
    {
        /// <summary>
        /// PlayListInfo is set on full success, and also when the playlist exists but some uploads
        /// failed. It is null when playlist creation fails or an exception is caught.
        /// </summary>
        public class MutiVideoUploaderResultArgs : EventArgs
        {
            public ResultStatue ResultStatue { get; set; }
            public string Message { get; set; }
            public CreatePlayListResponseData PlayListInfo { get; set; }
        }

        /// <summary>
        /// Entry point that first creates a playlist from createPlayListRequest. A WebException
        /// from any step becomes NetworkError, and any other exception becomes Faild.
        /// </summary>
        public async Task<MutiVideoUploaderResultArgs> DoMutiVideoUpload(string apiToken, string uid, string langCode, MultiVideoUploadModel[] multiVideoUploadModels, CreatePlayListRequest createPlayListRequest)
        {
            // This check sits before the try block, so a null token reaches the caller as an
            // exception rather than as a result.
            if (apiToken == null)
            {
                throw new ArgumentNullException("apiToken");
            }

            MutiVideoUploaderResultArgs mutiVideoUploaderResultArgs = new MutiVideoUploaderResultArgs();

            try
            {
                var ret = await PlaylistsServer.CreatePlayList(apiToken, createPlayListRequest);
                if (ret.status == 200 && ret.data != null)
                {
                    // ret.data is turned back into JSON text with ToString and then parsed into
                    // the typed playlist data.
                    var playListData = JsonConvert.DeserializeObject<CreatePlayListResponseData>(ret.data.ToString());
                    mutiVideoUploaderResultArgs =await DoMutiVideoUpload(apiToken, uid, langCode, multiVideoUploadModels, playListData);
                }
                else
                {
                    mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.MutiUploadFaild;
                    mutiVideoUploaderResultArgs.Message = ret.message;
                    mutiVideoUploaderResultArgs.PlayListInfo = null;
                }
                
            }
            catch(System.Net.WebException ex)
            {
                mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.NetworkError;
                mutiVideoUploaderResultArgs.Message = ex.ToString();
                mutiVideoUploaderResultArgs.PlayListInfo = null;
            }
            catch(Exception ex)
            {
                mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.Faild;
                mutiVideoUploaderResultArgs.Message = ex.ToString();
                mutiVideoUploaderResultArgs.PlayListInfo = null;
            }

            return mutiVideoUploaderResultArgs;
        }

        /// <summary>
        /// Takes an existing playlist, so a caller can upload into, or retry against, a playlist it
        /// already holds.
        /// </summary>
        public async Task<MutiVideoUploaderResultArgs> DoMutiVideoUpload(string apiToken, string uid, string langCode, MultiVideoUploadModel[] multiVideoUploadModels,CreatePlayListResponseData playList)
        {
            if (apiToken == null)
            {
                throw new ArgumentNullException("apiToken");
            }

            MutiVideoUploaderResultArgs mutiVideoUploaderResultArgs = new MutiVideoUploaderResultArgs();
            try
            {
                var playListData = playList;
                var playUrl = playListData.open_url;
                // A playlist without a uniq_id means nothing is uploaded and the call reports
                // MutiUploadFaild.
                if(string.IsNullOrEmpty(playListData.uniq_id))
                {
                    mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.MutiUploadFaild;
                    mutiVideoUploaderResultArgs.Message = "Create playlist faild, uniqid empty." ;
                    mutiVideoUploaderResultArgs.PlayListInfo = null;
                }
                else
                {
                    var uniqids = await DoVideosUpload(apiToken, uid, langCode, multiVideoUploadModels, playListData.uniq_id);
                    // Success needs one id per model. For example, with 3 models and 1 failed
                    // upload, 2 ids come back, so the result is MutiUploadFaild, with PlayListInfo
                    // still set.
                    if (uniqids.Length == multiVideoUploadModels.Length)
                    {
                        mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.Success;
                        mutiVideoUploaderResultArgs.Message = "Success.";
                        mutiVideoUploaderResultArgs.PlayListInfo = playListData;
                    }
                    else
                    {
                        mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.MutiUploadFaild;
                        mutiVideoUploaderResultArgs.Message = "Upload files to oss error.";
                        mutiVideoUploaderResultArgs.PlayListInfo = playListData;
                    }
                }
                
                
            }
            catch (System.Net.WebException webException)
            {
                mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.NetworkError;
                mutiVideoUploaderResultArgs.Message = webException.ToString();
                mutiVideoUploaderResultArgs.PlayListInfo = null;
            }
            catch(Exception ex)
            {
                mutiVideoUploaderResultArgs.ResultStatue = ResultStatue.Faild;
                mutiVideoUploaderResultArgs.Message = ex.ToString();
                mutiVideoUploaderResultArgs.PlayListInfo = null;
            }

            return mutiVideoUploaderResultArgs;
        }


        /// <summary>
        /// Returns the uniq ids of every model that ended in Success, whether from an earlier run
        /// or from this one. When playListUniqid is non-empty, each new upload is tagged with that
        /// playlist.
        /// </summary>
        public virtual async Task<string[]> DoVideosUpload(string apiToken, string uid, string langCode, MultiVideoUploadModel[] multiVideoUploadModels, string playListUniqid="")
        {
            List<string> videoUniqids = new List<string>();
            List<string> repeatedUniqids = new List<string>();
            foreach (var rvuModel in multiVideoUploadModels)
            {
                
                // Models that already succeeded are not uploaded again; only their stored id is
                // collected.
                if (rvuModel.FileUploadState == MultiVideoUploadModel.UploadState.Success)
                {
                    videoUniqids.Add(rvuModel.VideoInfo.UniqId);
                }
                else
                {
                    var requestEx = new VideoEditRequest(rvuModel.VideoTitle, langCode);
                    if (!string.IsNullOrEmpty(playListUniqid))
                    {
                        requestEx.playlist_uniqids = new List<string> { playListUniqid };
                    }
                    // The state is set before the upload starts, so the polling loop below counts
                    // this model as pending from the start.
                    rvuModel.FileUploadState = MultiVideoUploadModel.UploadState.Uploading;
                    await Task.Factory.StartNew(new Action(async() => {
                        var upRes = await rvuModel.RecCloudUploader.DoUpload(apiToken, uid, rvuModel.VideoFilePath, requestEx,true,false);
                        // A Repeat result that carries a non-empty id counts as success; a Repeat
                        // without an id is treated as a failure.
                        if (upRes.ResultStatue == ResultStatue.Success || (upRes.ResultStatue == ResultStatue.Repeat && !string.IsNullOrEmpty(upRes.VideoInfo.UniqId)))
                        {
                            rvuModel.FileUploadState = MultiVideoUploadModel.UploadState.Success;
                            rvuModel.VideoInfo = upRes.VideoInfo;
                            // Callbacks finish on other threads, so the lists are locked.
                            lock (videoUniqids)
                            {
                                videoUniqids.Add(upRes.VideoInfo.UniqId);
                                if (upRes.ResultStatue == ResultStatue.Repeat)
                                    repeatedUniqids.Add(upRes.VideoInfo.UniqId);
                            }
                        }
                        else
                        {
                            rvuModel.FileUploadState = MultiVideoUploadModel.UploadState.Failed;
                        }
                    }));

                }
                
            }

            // Uploads are tracked through FileUploadState rather than by awaiting them. This loop
            // checks every model once per second and ends when none is Uploading.
            await Task.Factory.StartNew(() => {
                var isUploading = true;
                while (isUploading)
                {
                    isUploading = multiVideoUploadModels.Where((model) => { return model.FileUploadState == MultiVideoUploadModel.UploadState.Uploading; }).Count() > 0;
                    // The sleep follows each check, so even when nothing is uploading the wait
                    // lasts at least about one second.
                    Thread.Sleep(1000);
                }

                return isUploading;
            });
            
            // A video already in the library is not edited, which is what puts an upload in the
            // playlist, so it is added to the playlist here.
            if (repeatedUniqids.Count > 0 && !string.IsNullOrEmpty(playListUniqid))
            {
                await PlaylistsServer.AddVideoToPlayList(apiToken, playListUniqid, repeatedUniqids.ToArray());
            }

            // Ids appear in the order they were added, which can differ from the order of the
            // models.
            return videoUniqids.ToArray();
        }
    }
}
