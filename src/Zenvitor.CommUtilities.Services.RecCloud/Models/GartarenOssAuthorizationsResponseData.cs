/*
 * Holds the parsed Gartaren OSS authorization answer: the bucket, endpoint and region to upload
 * to, one credential set in GartarenCredentialData and callback settings in GartarenCallbackData.
 */
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    /// <summary>
    /// Gartaren counterpart of OssAuthorizationsResponseData; it uses region where that class uses
    /// region_id and has no location.
    /// </summary>
    internal class GartarenOssAuthorizationsResponseData
    {
        public string bucket
        {
            get;
            set; 
        }

        public GartarenCallbackData callback
        {
            get;
            set;
        }

        /// <summary>
        /// Kept in its own type even though it matches CredentialData field for field, so mapping
        /// between the two means copying each property.
        /// </summary>
        public GartarenCredentialData credential
        {
            get;
            set;
        }

        public string endpoint
        {
            get;
            set;
        }

        public string region
        {
            get;
            set;
        }

        /// <summary>
        /// Typed as object, so nothing here fixes its shape; callers must inspect or convert it.
        /// </summary>
        public object objects
        {
            get;
            set;
        }
    }

    internal class GartarenCallbackData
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

    internal class GartarenCredentialData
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
        /// Kept as text; nothing in these types parses it into a time.
        /// </summary>
        public string expiration
        {
            get;
            set;
        }
    }
}
