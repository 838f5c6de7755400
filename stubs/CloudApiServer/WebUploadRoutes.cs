// Stand-in for the web server that 004 Zenvitor.Net.Upload's WebServer upload posts a file to
// (WebClient.UploadFile: multipart/form-data, field "file"): it stores the file and answers
// with where it is served, its name and size.
using System.Linq;

namespace CloudApiServer
{
    public class WebUploadRoutes : ICloudRoutes
    {
        public void Register(CloudApiServer server)
        {
            server.Map("POST", "/web/upload", request =>
            {
                var file = request.Form().Values.FirstOrDefault(part => part.Item1 != null);
                if (file == null)
                    return CloudReply.Fail(400, "no file");
                return CloudReply.Data(new { url = server.Store(file.Item2, file.Item1), name = file.Item1, size = file.Item2.Length });
            });
        }
    }
}
