/*
 * Uploads one local file to Aliyun OSS as a multipart upload and returns the callback reply.
 * StartUpload opens the file and a fresh part-tag list, then runs InnerUpload on a thread-pool
 * task. InnerUpload creates the OssClient, starts the upload, sends the parts in order and sends
 * the completion request after the last part. Cancel and ChangeUploadStatue only set flags, which
 * the part loop checks between parts; Cancel also aborts the upload through the shared client
 * while that client is set. The stream and etags fields are created by StartUpload, so InnerUpload
 * depends on it running first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Aliyun.OSS;
using Aliyun.OSS.Common;
using Aliyun.OSS.Model;
using Aliyun.OSS.Util;
using Zenvitor.CommUtilities.Services.Http.Helpers;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    internal class AliyunOss
    {

        OssConfig config;
        Stream stream;
        OssClient client;
        List<PartETag> etags;
        /// <summary>
        /// Sum of the sizes of parts that have finished sending; the caller adds the SDK's in-part
        /// byte count to this value to get overall progress.
        /// </summary>
        long transferBytes = 0;

        long totalBytes = 0;

        /// <summary>
        /// Written by Cancel and ChangeUploadStatue from other threads, and read by the part loop
        /// on the upload task.
        /// </summary>
        bool isCancel;
        bool isPause;

        string fileName;

        internal Action<long> TransferredBytesChanged { get; set; }
        internal EventHandler<StreamTransferProgressArgs> ProgressChanged { get; set; }

        public AliyunOss(OssConfig config, string fileName)
        {
            this.config = config;
            this.fileName = fileName;
        }

        /// <summary>
        /// A nonzero dateTime is passed to the client configuration's SetCustomEpochTicks; 0 leaves
        /// the client on its default clock.
        /// </summary>
        private AliyunUploadResult InnerUpload(long dateTime = 0)
        {
            transferBytes = 0;
            totalBytes = 0;

            isCancel = false;
            isPause = false;

            // Code stays 400 unless the completion step runs for the configured key. A cancel, an
            // empty file or a caught non-OSS exception all leave it at 400, which the caller
            // treats as failure.
            var result = new AliyunUploadResult() { Code = 400 };

            ClientConfiguration conf = new ClientConfiguration();
            conf.Protocol = config.UseHttps ? Protocol.Https : Protocol.Http;
            if (dateTime != 0)
            {
                conf.SetCustomEpochTicks(dateTime);
            }

            client = new OssClient(config.Endpoint, config.AccessKeyId, config.AccessKeySecret, config.SecurityToken, conf);
            ObjectMetadata objmeta = new ObjectMetadata();
            objmeta.ContentType = HttpMimeHelper.GetMimeType(HttpMimeHelper.GetFileExtention(fileName));
            // The creation request gets the callback header only when both URL and body are set;
            // the completion request further down checks only the URL.
            if (!string.IsNullOrEmpty(config.CallbackUrl) && !string.IsNullOrEmpty(config.CallbackBody))
            {
                objmeta.AddHeader("x-oss-callback", new CallbackHeaderBuilder(config.CallbackUrl, config.CallbackBody).Build());
            }
            foreach (var m in config.Meta)
            {
                objmeta.UserMetadata.Add(m.Key.ToString(), m.Value.ToString());
            }

            try
            {
                // 新建Multipart Upload请求
                InitiateMultipartUploadRequest initRequest = new InitiateMultipartUploadRequest(config.BucketName, config.ObjectName, objmeta);

                InitiateMultipartUploadResult ret = client.InitiateMultipartUpload(initRequest);
                // The upload id is kept in the config so that later parts, the completion request
                // and Cancel's abort all address this same upload.
                this.config.OSSUploadId = ret.UploadId;



                // 计算分片数。除了最后一个分片外，其他分片大小都为partSize。
                totalBytes = stream.Length;
                // Example: a 120 MB file with 50 MB parts gives 2 full parts and a 20 MB
                // remainder, so partCount becomes 3. An empty file gives 0 parts, so the loop
                // never runs.
                long partCount = totalBytes / config.UploadPartSize;
                if (totalBytes % config.UploadPartSize != 0)
                {
                    partCount++;
                }



                for (int partIndex = 0; partIndex < partCount; partIndex++)
                {
                    // Cancel is seen only between parts; a part that is already sending runs to
                    // the end.
                    if (isCancel)
                    {
                        result.Error = "Do cancel.";
                        break;
                    }
                    //wait
                    while (isPause)
                    {
                        // Polls every 500 ms while paused. A cancel set during a pause is only
                        // noticed after the upload is resumed.
                        Thread.Sleep(500);
                    }

                    long startPos = config.UploadPartSize * partIndex;
                    // All parts read from the one shared stream, so each part must seek to its own
                    // start before the request reads PartSize bytes.
                    stream.Seek(startPos, SeekOrigin.Begin);
                    // Continuing the example, the third part starts at 100 MB with 20 MB left, so
                    // its size is 20 MB rather than 50 MB.
                    long curPartSize = config.UploadPartSize < totalBytes - startPos ? config.UploadPartSize : totalBytes - startPos;

                    UploadPartRequest uploadPartReq = new UploadPartRequest(config.BucketName, config.ObjectName, config.OSSUploadId);
                    uploadPartReq.StreamTransferProgress = ProgressChanged;
                    uploadPartReq.InputStream = stream;

                    uploadPartReq.PartSize = curPartSize;
                    // OSS part numbers start at 1, so they are the loop index plus one.
                    uploadPartReq.PartNumber = partIndex + 1;
                    UploadPartResult uploadPartResult = client.UploadPart(uploadPartReq);

                    // This is counted only after the part returns, so it never includes bytes that
                    // are still in flight.
                    transferBytes += curPartSize;
                    TransferredBytesChanged?.Invoke(transferBytes);
                    if (uploadPartResult != null)
                    {
                        etags.Add(uploadPartResult.PartETag);
                        // The part whose number equals partCount is the last one. Its arrival
                        // triggers the completion request with every collected tag.
                        if (uploadPartResult.PartNumber == partCount)
                        {
                            // 生成Multipart Upload完成请求
                            CompleteMultipartUploadRequest completeReq = new CompleteMultipartUploadRequest(config.BucketName, config.ObjectName, config.OSSUploadId);
                            foreach (PartETag etag in etags)
                            {
                                completeReq.PartETags.Add(etag);
                            }

                            if (!string.IsNullOrEmpty(config.CallbackUrl))
                            {
                                completeReq.Metadata = new ObjectMetadata();
                                var callbackB = new CallbackHeaderBuilder(config.CallbackUrl, config.CallbackBody);
                                var callbackHeader = callbackB.Build();
                                completeReq.Metadata.AddHeader("x-oss-callback", callbackHeader);
                            }
                            CompleteMultipartUploadResult completeResult = client.CompleteMultipartUpload(completeReq);

                            // The callback reply body is read as UTF-8 text into JsonStr, and only
                            // then does the code become 200.
                            if (completeReq.Key.Equals(config.ObjectName))
                            {
                                //parse response stream.
                                var read = new StreamReader(completeResult.ResponseStream, Encoding.UTF8);
                                result.JsonStr = read.ReadToEnd();

                                result.Code = 200;
                            }
                        }
                    }
                }
            }
            catch (OssException ex)
            {
                // OSS errors are wrapped and thrown out to the caller. Any other exception is only
                // recorded in the result.
                throw new OssException("OssError", ex);
            }
            catch (Exception eex)
            {
                result.Error = eex.Message;
                result.Exception = eex;
            }
            // Clearing the client makes a later Cancel skip the abort once this upload has ended.
            client = null;
            return result;
        }


        /// <summary>
        /// The file is opened read-only, and other readers may share it. Each call starts a new tag
        /// list, runs the upload off the calling thread and disposes the stream once InnerUpload
        /// returns.
        /// </summary>
        internal async Task<AliyunUploadResult> StartUpload(string file, long dateTime = 0)
        {
            stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read);

            etags = new List<PartETag>();

            var result = await Task.Run(() => { return InnerUpload(dateTime); });

            stream.Dispose();

            return result;


        }

        /// <summary>
        /// The cancel flag is set first so the loop stops at the next part; the abort then runs on
        /// a background task. An OssException from the abort reaches the awaiting caller.
        /// </summary>
        internal async Task Cancel()
        {
            isCancel = true;

            if (config != null && client != null)
            {
                AbortMultipartUploadRequest request = new AbortMultipartUploadRequest(config.BucketName, config.ObjectName, config.OSSUploadId);
                await Task.Factory.StartNew(() =>
                {
                    try
                    {
                        client?.AbortMultipartUpload(request);
                    }
                    catch (OssException oex)
                    {
                        throw oex;
                    }
                    return;
                });
            }
        }

        /// <summary>
        /// true pauses before the next part, and false resumes.
        /// </summary>
        internal void ChangeUploadStatue(bool pause)
        {
            isPause = pause;
        }
    }
}
