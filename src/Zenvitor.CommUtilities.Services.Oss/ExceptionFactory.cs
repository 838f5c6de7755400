/*
 * Builds OssServicesException instances that carry an ErrorCode plus the request and host
 * identifiers. The four-argument overload forwards to the five-argument one with no inner
 * exception.
 */
using System;

namespace Zenvitor.CommUtilities.Services.Oss
{
    /// <summary>
    /// Ex异常工厂
    /// </summary>
    public class ExceptionFactory
    {
        public static OssServicesException CreateException(ErrorCode errorCode, string message, string requestId, string hostId)
        {
            return CreateException(errorCode, message, requestId, hostId, null);
        }

        public static OssServicesException CreateException(ErrorCode errorCode, string message, string requestId, string hostId, Exception innerException)
        {
            // The message-only constructor is used when innerException is null, so InnerException
            // is left unset in that case.
            OssServicesException exception = innerException != null ? new OssServicesException(message, innerException) : new OssServicesException(message);
            exception.RequestId = requestId;
            exception.HostId = hostId;
            exception.ErrorCode = errorCode;
            return exception;
        }
    }
}
