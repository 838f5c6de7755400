using System;
using System.IO;
using System.Net;

namespace Zenvitor.CommUtilities.Services.Http
{
    public static class Extensions
    {
        /// <summary>
        /// Get RequestStream with Specified timeout
        /// </summary>
        /// <param name="request"></param>
        /// <param name="millisecondsTimeout">If use default ,please null ,else specified timeout with milliseconds</param>
        /// <returns></returns>
        public static Stream GetRequestStreamWithTimeout(this WebRequest request, int? millisecondsTimeout = null)
        {
            var begin = new Func<AsyncCallback, object, IAsyncResult>(request.BeginGetRequestStream);
            var end = new Func<IAsyncResult, Stream>(request.EndGetRequestStream);
            return AsyncToSyncWithTimeout(request, begin, end, millisecondsTimeout ?? request.Timeout);
        }

        /// <summary>
        /// Get Response stream with specified timeout
        /// </summary>
        /// <param name="request"></param>
        /// <param name="millisecondsTimeout">If use default ,please null ,else specified timeout with milliseconds</param>
        /// <returns></returns>
        public static WebResponse GetResponseWithTimeout(this HttpWebRequest request, int? millisecondsTimeout = null)
        {
            var begin = new Func<AsyncCallback, object, IAsyncResult>(request.BeginGetResponse);
            var end = new Func<IAsyncResult, WebResponse>(request.EndGetResponse);
            return AsyncToSyncWithTimeout(request, begin, end, millisecondsTimeout ?? request.Timeout);
        }

        /// <summary>
        /// A request that does not finish in time is aborted, so its connection and pending
        /// response are not held until the request's own timeout.
        /// </summary>
        private static T AsyncToSyncWithTimeout<T>(WebRequest request, Func<AsyncCallback, object, IAsyncResult> begin, Func<IAsyncResult, T> end, int millisecondsTimeout)
        {
            var asyncResult = begin(null, null);
            if (!asyncResult.AsyncWaitHandle.WaitOne(millisecondsTimeout))
            {
                request.Abort();
                var timeoutException = new TimeoutException();
                throw new WebException(timeoutException.Message, timeoutException, WebExceptionStatus.Timeout, null);
            }
            return end(asyncResult);
        }
    }
}
