using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Http;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.RecCloud.Models
{
    /// <summary>
    /// Like OssAuthorizationsRequest, plus task_type for the Gartaren interface.
    /// </summary>
    internal class GartarenOssAuthorizationsRequest
    {
        public List<string> filenames { get; set; }
        public string task_type { get; set; }
    }
}
