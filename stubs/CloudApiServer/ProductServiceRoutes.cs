// Stand-in for the product services that Zenvitor.CommUtilities.Native calls: usage data
// (POST /behavior, a JSON {"items": [...]} or {"data": [...]}, answered with the number of
// records taken) and feedback (POST /feedback, multipart log files, kept in the store and
// answered with their URLs).
using System.Linq;
using Newtonsoft.Json.Linq;

namespace CloudApiServer
{
    public class ProductServiceRoutes : ICloudRoutes
    {
        public void Register(CloudApiServer server)
        {
            server.Map("POST", "/behavior", request =>
            {
                var records = (request.Json["items"] ?? request.Json["data"]) as JArray;
                if (records == null || string.IsNullOrEmpty(request.Query("app_id")) || string.IsNullOrEmpty(request.Query("device_id")))
                    return CloudReply.Fail(400, "items, app_id and device_id are required");
                return CloudReply.Data(new { count = records.Count });
            });
            server.Map("POST", "/feedback", request =>
            {
                var form = request.Form();
                if (!form.ContainsKey("device_id"))
                    return CloudReply.Fail(400, "device_id is required");
                return CloudReply.Data(new { files = form.Where(p => p.Value.Item1 != null).Select(p => server.Store(p.Value.Item2, p.Value.Item1)).ToArray() });
            });
        }
    }
}
