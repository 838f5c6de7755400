/*
 * Static helpers that fetch a page of cloud materials and a download link for one material from
 * RecCloudMaterialServer. Each unwraps the same status-and-data reply: on status 200 the data is
 * deserialized, and any other outcome is logged and becomes null. Because of this, callers cannot
 * tell a server error from a thrown exception or an empty payload.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud.Services
{
    public class RecCloudMaterialService
    {
        #region Methods
        /// <summary>
        /// 获取云素材
        /// </summary>
        public static async Task<MaterialData> GetCloudMaterialInfo(string apiToken,int perPage,int page)
        {
            try
            {
                // perPage and page are passed through unchecked, and the fourth argument is always
                // an empty string.
                var res = await RecCloudMaterialServer.GetCloudMaterial(apiToken, perPage, page, "");
                if (res != null && res.status == 200)
                {
                    // A listing with no items still deserializes to a non-null MaterialData, so an
                    // empty page is returned rather than null.
                    var data = JsonConvert.DeserializeObject<MaterialData>(res.data.ToString());
                    if (data != null)
                    {
                        return data;
                    }
                }
                else
                {
                    if (res != null)
                    {
                        LogHelper.Log.e(res.message);
                    }
                    else
                    {
                        LogHelper.Log.e("GetCloudMaterial empty");
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Returns the url field of the reply. That can itself be null when the payload omits it,
        /// even though the request succeeded.
        /// </summary>
        public static async Task<string> GetCloudMaterialDownloadUrl(string apiToken, string uniqid)
        {
            try
            {
                var res = await RecCloudMaterialServer.GetCloudMaterialDownload(apiToken, uniqid);
                if (res != null && res.status == 200)
                {
                    var data = JsonConvert.DeserializeObject<MaterialDownload>(res.data.ToString());
                    if (data != null)
                    {
                        return data.url;
                    }
                }
                else
                {
                    if (res != null)
                    {
                        LogHelper.Log.e(res.message);
                    }
                    else
                    {
                        LogHelper.Log.e("GetCloudMaterialDownload empty");
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
            }
            return null;
        }
        #endregion
    }
}
