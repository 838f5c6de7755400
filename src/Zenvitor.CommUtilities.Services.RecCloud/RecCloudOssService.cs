/*
 * Token URL for the upload service, built from RecCloudServiceConfig.RecCloudUseEndPoint rather
 * than from the general endpoint setting.
 */
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.RecCloud.Models;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    internal class RecCloudOssService : OssServiceBase<ReccloudOssResourceData>
    {
        protected override string GetOssTokenServerUrl()
        {
            return "https://"+ RecCloudServiceConfig.RecCloudUseEndPoint + "/authorizations/oss";
        }
    }
}
