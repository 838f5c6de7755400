/*
 * Uploads a local file to OSS and turns the callback reply into the caller's ResourceData type.
 * UploadFile may return a cached result keyed by MD5. Otherwise, under a static semaphore, it
 * reuses or fetches a batch token from the URL given by GetOssTokenServerUrl and builds an
 * OssConfig. An AliyunOss instance then runs the upload, and its progress is turned into
 * ProgressArgs events. Token state and the MD5 cache are static, so all instances with the same
 * ResourceData type share them. The progress fields and the AliyunOss client belong to the
 * instance and are replaced by each UploadFile call.
 */
using Aliyun.OSS;
using Aliyun.OSS.Common;
using Zenvitor.CommUtilities.Services.Http;
using Zenvitor.CommUtilities.Services.Oss.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;

namespace Zenvitor.CommUtilities.Services.Oss
{

    /// <summary>
    /// A single instance is reused and changed for every event of an upload, so handlers that keep
    /// it see later values.
    /// </summary>
    public class ProgressArgs
    {
        /// <summary>
        /// 上传总大小
        /// </summary>
        public long TotalBytes { get; set; }

        /// <summary>
        /// 已上传大小
        /// </summary>
        public long ProcessedBytes { get; set; }

        /// <summary>
        /// 进度
        /// </summary>
        public int ProgressPercentage { get; set; }
    }

    public abstract class OssServiceBase<ResourceData> where ResourceData : OssResourceDataBase, new()
    {
        /// <summary>
        /// 批量上传oss授权token数量
        /// </summary>
        public int BatchOssAuthCount { get; set; } = 1;

        /// <summary>
        /// totalBytes is the local file length. transferredBytes is the size of the parts that have
        /// completed, set through TransferredBytesChanged.
        /// </summary>
        private long totalBytes = 0;
        private long transferredBytes = 0;

        private ProgressArgs progressArgs;

        /// <summary>
        /// Reset to -1 at the start of each upload so that a first reading of 0% is still raised.
        /// </summary>
        private int lastUploadProgressPercentage;


        AliyunOss ossClient;

        /// <summary>
        /// Number of uses left in the current token batch. It is 0 at first, so the first call
        /// always fetches a token.
        /// </summary>
        static int unusedAuthCount = 0;
        static OssToken lastToken = null;
        /// <summary>
        /// Starts null. On the first call the unusedAuthCount test short-circuits before Contains
        /// is reached.
        /// </summary>
        static List<string> formatFileNames = null;
        static DateTime lastTokenTime;
        /// <summary>
        /// Results cached by file MD5. An entry is reused for 24 hours and removed on the first
        /// lookup after that.
        /// </summary>
        static ConcurrentDictionary<string, FileResourceID> fileResourceIds = new ConcurrentDictionary<string, FileResourceID>();



        /// <summary>
        /// Held from the token check through consumption of the batch entry, so concurrent uploads
        /// cannot take the same entry or refresh twice.
        /// </summary>
        private static readonly SemaphoreSlim _mutex = new SemaphoreSlim(1);

        #region 公共属性区
        public bool DoCache { get; set; }

        /// <summary>
        /// Raised with the raw upload result before parsing, for failed uploads as well.
        /// </summary>
        public EventHandler<AliyunUploadResult> Completed { get; set; }

        public EventHandler<ProgressArgs> ProgressChanged { get; set; }
        #endregion

        #region 抽象函数X
        protected abstract string GetOssTokenServerUrl();
        #endregion

        #region 公共函数
        /// <summary>
        /// Returns the parsed resource, or throws OssServicesException when the upload, the parse
        /// or the token request fails. With useServerDateTime set, the token's server time is
        /// passed to the uploader; otherwise 0 is passed.
        /// </summary>
        public virtual async Task<ResourceData> UploadFile(string localFileName, string apiToken, string uid, string md5 = "", Dictionary<string, string> callbackBodyParams = null, bool useServerDateTime = true)
        {
            totalBytes = 0;
            transferredBytes = 0;
            lastUploadProgressPercentage = -1;
            this.progressArgs = new ProgressArgs();
            // Reads the length of the file first, so a missing file throws here before any token
            // or cache work.
            this.totalBytes = new FileInfo(localFileName).Length;



            #region 去掉重复的文件
            if (this.DoCache)
            {
                // The MD5 is computed only when the caller passed none. It comes back empty when
                // the file is missing or cannot be read, and caching is then skipped.
                if (string.IsNullOrEmpty(md5))
                {
                    md5 = ComputeFileMD5(localFileName);
                }


                if (!string.IsNullOrEmpty(md5))
                {

                    if (fileResourceIds.TryGetValue(md5, out FileResourceID fileResourceID))
                    {
                        if (DateTime.Now - fileResourceID.CreateTime < new TimeSpan(24, 0, 0))
                        {
                            return fileResourceID.ID;
                        }
                        else
                        {
                            fileResourceIds.TryRemove(md5, out fileResourceID);
                        }
                    }
                }

            }
            #endregion

            //并发请求(解决相同文件重复上传)
            OssToken ossToken = null;
            // Each exit path releases the semaphore: the catch below on a token failure, and the
            // finally after the config has been built.
            await _mutex.WaitAsync();
            // Refresh when the batch is used up, when it holds no entry for this file's name, or
            // when a token exists and is over 10 minutes old. Each batch entry carries the name of
            // the file that asked for the batch, so only a file of that name may take one.
            if (OssServiceBase<ResourceData>.unusedAuthCount <= 0 || !OssServiceBase<ResourceData>.formatFileNames.Contains(this.FileNmeFormat(Path.GetFileName(localFileName))) || ((OssServiceBase<ResourceData>.lastToken != null) && (DateTime.Now - OssServiceBase<ResourceData>.lastTokenTime).TotalSeconds > 10 * 60))
            {
                // Example: with BatchOssAuthCount 3 and the file "a b.png", the list holds
                // "a_b.png" three times and the token is requested for those names.
                OssServiceBase<ResourceData>.formatFileNames = new List<string>();
                for (int i = 0; i < this.BatchOssAuthCount; i++)
                {
                    //格式化需要上传的文件名
                    string formatFileName = this.FileNmeFormat(Path.GetFileName(localFileName));
                    OssServiceBase<ResourceData>.formatFileNames.Add(formatFileName);
                }
                try
                {
                    ossToken = OssServiceBase<ResourceData>.lastToken = await this.GetOssToken(OssServiceBase<ResourceData>.formatFileNames, apiToken);
                    if (ossToken != null)
                    {
                        // The count is refilled only when a token comes back. lastTokenTime is
                        // still updated below even when the token is null.
                        OssServiceBase<ResourceData>.unusedAuthCount = this.BatchOssAuthCount;
                    }

                }
                catch (Exception ex)
                {
                    _mutex.Release();
                    throw ex;
                }
                OssServiceBase<ResourceData>.lastTokenTime = DateTime.Now;
            }
            else
            {
                ossToken = OssServiceBase<ResourceData>.lastToken;
            }



            long dateTime;
            OssConfig ossConfig;
            try
            {
                //使用服务器时间
                dateTime = ossToken.server_time;

                // Takes the first batch entry when the list exists; otherwise the name is
                // formatted again from the local file.
                string formatFileName = OssServiceBase<ResourceData>.formatFileNames?.FirstOrDefault() ?? this.FileNmeFormat(Path.GetFileName(localFileName));

                ossConfig = this.CreateOssConfig(ossToken, formatFileName, uid, callbackBodyParams);

                //去掉已经使用掉的授权
                if (OssServiceBase<ResourceData>.formatFileNames != null && OssServiceBase<ResourceData>.formatFileNames.Count > 0)
                {
                    // Entries of one name share the one object the token holds for it, so using
                    // that object spends them all: the next file asks for a batch of its own.
                    OssServiceBase<ResourceData>.formatFileNames.RemoveAll(name => name == formatFileName);
                }

                // Example: a batch of 3 leaves the count at 2 after this use. The list, however,
                // is already empty, so the next file still triggers a refresh.
                OssServiceBase<ResourceData>.unusedAuthCount--;
            }
            finally
            {
                _mutex.Release();
            }

            // A new uploader is made for each file and kept in the field, so CancelUpload,
            // PauseUpload and RestartUpload act on the latest upload.
            this.ossClient = new AliyunOss(ossConfig, localFileName);
            this.ossClient.ProgressChanged = this.OnProgressChanged;
            this.ossClient.TransferredBytesChanged = this.TransferredBytesChanged;
            AliyunUploadResult ossResult = await this.ossClient.StartUpload(localFileName, useServerDateTime ? dateTime : 0);
            this.Completed?.Invoke(this, ossResult);
            // Only a 200 result with a body is parsed. Otherwise the exception message, or the
            // Error text when there is no exception, goes into an OssUploadFaild exception.
            if (ossResult.Code == 200 && !string.IsNullOrEmpty(ossResult.JsonStr))
            {
                try
                {
                    Response response = JsonConvert.DeserializeObject<Response>(ossResult.JsonStr);
                    if (response != null && response.data != null)
                    {
                        // data is serialized back to text with ToString and then read into
                        // ResourceData. Status and message come from the outer Response.
                        ResourceData resourceData = JsonConvert.DeserializeObject<ResourceData>(response.data.ToString());
                        resourceData.Status = response.status;
                        resourceData.Message = response.message;

                        // Caches only when an MD5 is known, DoCache is on and a ResourceId came
                        // back. A newer result replaces an older one for the same MD5.
                        if (!string.IsNullOrEmpty(md5) && this.DoCache && resourceData != null && !string.IsNullOrEmpty(resourceData.ResourceId))
                        {
                            FileResourceID fileResourceID = new FileResourceID() { ID = resourceData, CreateTime = DateTime.Now };
                            if (!OssServiceBase<ResourceData>.fileResourceIds.ContainsKey(md5))
                            {
                                OssServiceBase<ResourceData>.fileResourceIds.TryAdd(md5, fileResourceID);
                            }
                            else
                            {
                                OssServiceBase<ResourceData>.fileResourceIds[md5] = fileResourceID;
                            }
                        }


                        return resourceData;
                    }
                    if (response != null)
                    {
                        // A reply without data gives a ResourceData that holds only status and
                        // message, and it is never cached.
                        return new ResourceData() { Status = response.status, Message = response.message };
                    }
                    throw ExceptionFactory.CreateException(ErrorCode.ResponseEmpty, "Response empty!", "", "");
                }
                catch (OssException oss)
                {
                    throw ExceptionFactory.CreateException(ErrorCode.OssException, oss.Message, oss.RequestId, oss.HostId, oss.InnerException);
                }
                catch (Exception e)
                {
                    // An OssServicesException thrown inside this try, such as the ResponseEmpty
                    // one, is also caught here and reported as OssUploadFaild, with the original
                    // as inner exception.
                    throw ExceptionFactory.CreateException(ErrorCode.OssUploadFaild, "Upload failed with exception. " + e.Message, "", "", e);
                }
            }
            throw ExceptionFactory.CreateException(ErrorCode.OssUploadFaild, "Upload faile, httpResult code is not 200. " + (ossResult.Exception?.Message ?? ossResult.Error), "", "", ossResult.Exception);
        }

        /// <summary>
        /// Replaces spaces with underscores, then URL-encodes as UTF-8. Example: "a b+c.txt"
        /// becomes "a_b%2bc.txt". The result is the key used in the batch list and in
        /// token.objects.
        /// </summary>
        public virtual string FileNmeFormat(string fileName)
        {
            fileName = HttpUtility.UrlEncode(fileName.Replace(" ", "_"), Encoding.UTF8);
            return fileName;
        }

        /// <summary>
        /// Does nothing when no upload has been started. OSS errors come back as OssException
        /// codes, and any other error as OssUploadFaild.
        /// </summary>
        public virtual async Task CancelUpload()
        {
            //调用取消
            try
            {
                if (this.ossClient != null)
                {
                    await this.ossClient.Cancel();
                }
            }
            catch (OssException oss)
            {
                throw ExceptionFactory.CreateException(ErrorCode.OssException, oss.Message, oss.RequestId, oss.HostId, oss.InnerException);
            }
            catch (Exception e)
            {
                throw ExceptionFactory.CreateException(ErrorCode.OssUploadFaild, "Cancel failed." + e.Message, "", "", e);
            }
        }



        /// <summary>
        /// Takes effect only between parts. A part that is already sending is not held back.
        /// </summary>
        public virtual void PauseUpload()
        {
            this.ossClient?.ChangeUploadStatue(true);
        }

        public virtual void RestartUpload()
        {
            this.ossClient?.ChangeUploadStatue(false);
        }

        #endregion
        #region 公共虚函数V
        /// <summary>
        /// The object name is looked up in token.objects by the formatted file name and is left
        /// empty when absent. ExpiresIn, part size and protocol keep their OssConfig defaults.
        /// token.credential must be non-null.
        /// </summary>
        protected virtual OssConfig CreateOssConfig(OssToken token, string fileName, string uid, Dictionary<string, string> keyValues)
        {
            String objectFileName = "";
            String callBackBody = "";
            if (token.objects != null)
            {
                if (token.objects.ContainsKey(fileName))
                {
                    objectFileName = token.objects[fileName];
                }
            }
            if (token.callback != null && token.callback.body != null)
            {
                callBackBody = this.FormatCallbackBody(token.callback.body, fileName, uid, keyValues);
            }

            return new OssConfig() { BucketName = token.bucket, CallbackUrl = token.callback?.url, CallbackBody = callBackBody, AccessKeyId = token.credential.access_key_id, AccessKeySecret = token.credential.access_key_secret, Endpoint = token.endpoint, SecurityToken = token.credential.security_token, ObjectName = objectFileName };
        }




        /// <summary>
        /// Fills placeholders in the callback body. Example:
        /// "name=${filename}&amp;x:user_id=${user_id}" with filename "a.png", user "42" and
        /// keyValues {k:"v"} becomes "name=a.png&amp;x:user_id=42&amp;x:k=v". For each key, a
        /// "x:k=$k" placeholder is replaced in place; otherwise "&amp;x:k=v" is appended.
        /// </summary>
        protected virtual string FormatCallbackBody(string callbackBody, string filename, string user_id, Dictionary<string, string> keyValues)
        {
            if (callbackBody.Contains("${filename}"))
            {
                callbackBody = callbackBody.Replace("${filename}", filename == null ? "" : filename);
            }

            if (callbackBody.Contains($"x:user_id=${{user_id}}"))
            {
                callbackBody = callbackBody.Replace("x:user_id=${user_id}", $"x:user_id={user_id}");
            }

            if (keyValues != null)
            {
                foreach (var keyValue in keyValues)
                {
                    if (callbackBody.Contains($"x:{keyValue.Key}=${keyValue.Key}"))
                    {
                        callbackBody = callbackBody.Replace($"x:{keyValue.Key}=${keyValue.Key}", $"x:{keyValue.Key}={keyValue.Value}");
                    }
                    else
                    {
                        callbackBody += $"&x:{keyValue.Key}={keyValue.Value}";
                    }
                }
            }

            return callbackBody;
        }


        /// <summary>
        /// On status 200, data is read into an OssToken, and server_time is replaced with
        /// HttpHelper.LastEffectiveResponseDateTime. Every exception raised in the try, including
        /// the GetTokenFaild ones thrown here, is rethrown as GetTokenFaild, using the inner
        /// exception's message when there is one.
        /// </summary>
        protected virtual async Task<OssToken> GetOssToken(List<string> formatFileNames, string apiToken)
        {

            OssAuthorizationsRequest request = new OssAuthorizationsRequest() { filenames = formatFileNames };

            string OssTokenServerUrl = this.GetOssTokenServerUrl();


            try
            {
                Response response = await OssTokenServer.GetOssAuthorization(apiToken, request, OssTokenServerUrl);

                if (response != null && response.status == 200)
                {
                    OssToken ossToken = JsonConvert.DeserializeObject<OssToken>(response.data.ToString());
                    //使用服务器DateTime对齐授权时间
                    ossToken.server_time = HttpHelper.LastEffectiveResponseDateTime;
                    if (ossToken != null)
                    {
                        return ossToken;
                    }
                }
                else
                {
                    if (response != null)
                    {
                        throw ExceptionFactory.CreateException(ErrorCode.GetTokenFaild, response.message, "", "");
                    }
                    else
                    {
                        throw ExceptionFactory.CreateException(ErrorCode.GetTokenFaild, "Unkown server error.", "", "");
                    }

                }

            }
            catch (Exception e1)
            {
                if (e1.InnerException != null)
                {
                    throw ExceptionFactory.CreateException(ErrorCode.GetTokenFaild, "Request token faild. " + e1.InnerException.Message, "", "", e1.InnerException);
                }

                throw ExceptionFactory.CreateException(ErrorCode.GetTokenFaild, "Request token faild. " + e1.Message, "", "", e1);
            }

            return null;


        }
        #endregion

        #region 私有函数
        /// <summary>
        /// Receives the uploader's whole-part byte total, which OnProgressChanged adds to the SDK's
        /// in-part count.
        /// </summary>
        private void TransferredBytesChanged(long transferredBytes)
        {
            this.transferredBytes = transferredBytes;
        }

        /// <summary>
        /// Example: a 120 MB file with one 50 MB part done and the SDK reporting 10 MB of the
        /// current part gives 60/120, which is 50%. The event is raised only when the whole
        /// percentage rises, so repeated readings within one percent are dropped.
        /// </summary>
        private void OnProgressChanged(object sender, StreamTransferProgressArgs args)
        {
            if (this.progressArgs == null)
            {
                this.progressArgs = new ProgressArgs();
            }

            if (this.ProgressChanged != null)
            {
                this.progressArgs.TotalBytes = this.totalBytes;
                this.progressArgs.ProcessedBytes = this.transferredBytes + args.TransferredBytes;
                this.progressArgs.ProgressPercentage = (int)((double)this.progressArgs.ProcessedBytes / this.progressArgs.TotalBytes * 100);

                if (this.progressArgs.ProgressPercentage > this.lastUploadProgressPercentage)
                {
                    this.lastUploadProgressPercentage = this.progressArgs.ProgressPercentage;
                    this.ProgressChanged?.Invoke(this, this.progressArgs);
                }
            }
        }


        /// <summary>
        /// Returns the hash as 32 lowercase hex characters, or an empty string when the file is
        /// missing or reading fails.
        /// </summary>
        private string ComputeFileMD5(string filePath)
        {

            if (!File.Exists(filePath))
            {
                return "";
            }

            try
            {
                using (var stream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                {
                    var md5 = MD5.Create();

                    var retVal = md5.ComputeHash(stream);
                    md5.Clear();
                    var sb = new StringBuilder();
                    for (var i = 0; i < retVal.Length; i++)
                    {
                        sb.Append(retVal[i].ToString("x2"));
                    }
                    return sb.ToString();
                }
            }
            catch
            {
                return "";
            }
        }

        #endregion

        /// <summary>
        /// 文件唯一id标记
        /// </summary>
        public class FileResourceID
        {
            /// <summary>
            /// 文件存储后标记id
            /// </summary>
            public ResourceData ID { get; set; }

            /// <summary>
            /// 创建的时间
            /// </summary>
            public DateTime CreateTime { get; set; }
        }
    }
}
