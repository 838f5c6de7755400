/*
 * Request body listing only the file names to authorize; the Gartaren variant adds task_type.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    internal class OssAuthorizationsRequest
    {
        public List<string> filenames { get; set; }
    }
}
