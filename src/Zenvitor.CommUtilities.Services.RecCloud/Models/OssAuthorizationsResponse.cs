/*
 * Holds the parsed OSS authorization answer: bucket, endpoint, location and region_id for the
 * upload target, a CredentialData key set and CallbackData settings. The Gartaren types repeat
 * this shape except for the region fields.
 */
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class OssAuthorizationsResponseData
    {
        public string bucket
        {
            get;
            set;
        }

        public CallbackData callback
        {
            get;
            set;
        }

        public CredentialData credential
        {
            get;
            set;
        }

        public string endpoint
        {
            get;
            set;
        }

        public string location
        {
            get;
            set;
        }

        /// <summary>
        /// Typed as object, so its shape is not fixed here and callers must inspect or convert it.
        /// </summary>
        public object objects
        {
            get;
            set;
        }

        public string region_id
        {
            get;
            set;
        }
    }

    internal class CallbackData
    {
        public string url
        {
            get;
            set;
        }

        public string body
        {
            get;
            set;
        }

        public string type
        {
            get;
            set;
        }
    }

    internal class CredentialData
    {
        public string access_key_id
        {
            get;
            set;
        }

        public string access_key_secret
        {
            get;
            set;
        }

        public string security_token
        {
            get;
            set;
        }

        /// <summary>
        /// Stored as text and not parsed by anything in these types.
        /// </summary>
        public string expiration
        {
            get;
            set;
        }
    }
}
