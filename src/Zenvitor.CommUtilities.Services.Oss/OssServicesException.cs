/*
 * Exception raised by the OSS upload service, carrying an ErrorCode plus request and host
 * identifiers. These three can be set only inside this assembly, as ExceptionFactory does. The
 * serialization constructor and GetObjectData only pass through to the base Exception, so the
 * three properties are not written into serialized data.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Zenvitor.CommUtilities.Services.Oss
{
    [Serializable]
    public class OssServicesException : Exception
    {
        public virtual ErrorCode ErrorCode { get; internal set; }

        public virtual string RequestId { get; internal set; }

        public virtual string HostId { get; internal set; }

        public OssServicesException()
        {
        }

        public OssServicesException(string message)
            : base(message)
        {
        }

        protected OssServicesException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        public OssServicesException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
        }
    }
}
