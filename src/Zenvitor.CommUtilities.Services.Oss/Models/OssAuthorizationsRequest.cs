/*
 * Request body for the token service, listing the formatted file names to be authorized.
 */
using Zenvitor.CommUtilities.Services.Http.Helpers;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.Oss.Models
{
    internal class OssAuthorizationsRequest
    {
        public List<string> filenames { get; set; }
    }
}
