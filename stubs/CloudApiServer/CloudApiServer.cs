// Stand-in for the cloud API servers (tech gateway, portal gateway, OSS, file hosts) that the
// services call. Not the real service: an HttpListener on 127.0.0.1 (any free port) that does the
// work on each request itself. HttpHelper sends every request here when the environment variable
// ZENVITOR_SERVER holds BaseAddress; the request's host is dropped, its path and query kept.
// Tests and examples start it in-process (CloudApiServer.Shared also sets ZENVITOR_SERVER); as an
// exe it takes an optional port, mono CloudApiServer.exe [port], and serves until it is ended.
//
// Adding routes: put a class implementing ICloudRoutes in a file of this project; every server
// calls its Register at start. A route is a method and a regular expression that must match the
// end of the path (repeated slashes collapsed), e.g. "/tasks/audio/speech/(?<id>[^/]+)"; the
// first registered route that matches answers, so a file registers its specific paths first.
// Replies: CloudReply.Data (the {status, message, data} envelope), Envelope, Fail, Bytes, Text.
// Server helpers: Store (keep bytes, get their URL), StartTask/TaskReply/TaskStatus (background
// tasks), Handle (answer a request in-process). Sign-in, account, purchase and licence routes answer
// "not logged in / not paid / refused".
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CloudApiServer
{
    /// <summary>A file that adds routes to the server.</summary>
    public interface ICloudRoutes
    {
        void Register(CloudApiServer server);
    }

    public class CloudApiServer : IDisposable
    {
        private static CloudApiServer shared;
        private readonly HttpListener listener = new HttpListener();
        private readonly List<Tuple<string, Regex, Func<CloudRequest, CloudReply>>> routes = new List<Tuple<string, Regex, Func<CloudRequest, CloudReply>>>();
        private readonly ConcurrentDictionary<string, TaskInfo> tasks = new ConcurrentDictionary<string, TaskInfo>();

        /// <summary>e.g. http://127.0.0.1:5123/</summary>
        public string BaseAddress { get; }

        /// <summary>Folder holding what was uploaded or produced, served under /files/.</summary>
        public string StoreFolder { get; } = Path.Combine(Path.GetTempPath(), "CloudApiServer", Guid.NewGuid().ToString("N"));

        public CloudApiServer(int port = 0)
        {
            if (port == 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            BaseAddress = "http://127.0.0.1:" + port + "/";
            Directory.CreateDirectory(StoreFolder);
            Map("GET", "/files/(?<id>[^/]+)/(?<name>[^/]+)", request =>
            {
                var path = Path.Combine(StoreFolder, request["id"], request["name"]);
                return File.Exists(path) ? CloudReply.Bytes(File.ReadAllBytes(path)) : CloudReply.Fail(404, "no such file");
            });
            foreach (var type in typeof(CloudApiServer).Assembly.GetTypes().Where(t => typeof(ICloudRoutes).IsAssignableFrom(t) && t.IsClass && !t.IsAbstract))
                ((ICloudRoutes)Activator.CreateInstance(type)).Register(this);
            listener.Prefixes.Add(BaseAddress);
            listener.Start();
            Task.Run(Listen);
        }

        /// <summary>One server for the whole process, with ZENVITOR_SERVER pointing at it.</summary>
        public static CloudApiServer Shared
        {
            get
            {
                lock (typeof(CloudApiServer))
                {
                    if (shared == null)
                    {
                        shared = new CloudApiServer();
                        Environment.SetEnvironmentVariable("ZENVITOR_SERVER", shared.BaseAddress);
                        AppDomain.CurrentDomain.ProcessExit += (s, e) => shared.Dispose();
                    }
                    return shared;
                }
            }
        }

        public static void Main(string[] args)
        {
            using (var server = new CloudApiServer(args.Length > 0 ? int.Parse(args[0]) : 0))
            {
                Console.WriteLine("Listening on " + server.BaseAddress + " (set ZENVITOR_SERVER to it) until the process is ended.");
                // Input is not read: run in the background it has none, or reading would stop it.
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
        }

        /// <summary>Adds a route; the first one registered that matches answers.</summary>
        public void Map(string method, string pathPattern, Func<CloudRequest, CloudReply> handler)
        {
            lock (routes)
                routes.Add(Tuple.Create(method, new Regex(pathPattern + "$"), handler));
        }

        /// <summary>Saves data and gives the URL it is served at.</summary>
        public string Store(byte[] data, string fileName)
        {
            var id = Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(Path.Combine(StoreFolder, id));
            File.WriteAllBytes(Path.Combine(StoreFolder, id, fileName), data);
            return BaseAddress + "files/" + id + "/" + Uri.EscapeDataString(fileName);
        }

        /// <summary>
        /// Runs work in the background as a task (state 2 while running, 1 done with the object
        /// it returns merged into the task's reply; -1, or a TaskFailedException's state, when it
        /// throws) and gives the task id.
        /// </summary>
        public string StartTask(Func<object> work)
        {
            var task = new TaskInfo { Id = Guid.NewGuid().ToString("N") };
            tasks[task.Id] = task;
            Task.Run(() =>
            {
                try
                {
                    task.Result = JObject.FromObject(work());
                    task.Progress = 100;
                    task.State = 1;
                }
                catch (Exception e)
                {
                    task.Result = new JObject { ["message"] = e.Message };
                    task.State = (e as TaskFailedException)?.State ?? -1;
                }
            });
            return task.Id;
        }

        /// <summary>The task's reply {task_id, state, progress, ...result}, or null for an unknown id.</summary>
        public JObject TaskReply(string id)
        {
            if (!tasks.TryGetValue(id, out var task))
                return null;
            var reply = new JObject { ["task_id"] = task.Id, ["state"] = task.State, ["progress"] = task.Progress };
            if (task.Result != null)
                reply.Merge(task.Result);
            return reply;
        }

        /// <summary>A route's answer for the task named by its pattern's id group: TaskReply, or 404 for an unknown id.</summary>
        public CloudReply TaskStatus(CloudRequest request)
        {
            var reply = TaskReply(request["id"]);
            return reply == null ? CloudReply.Fail(404, "no such task") : CloudReply.Data(reply);
        }

        public void Dispose()
        {
            listener.Close();
            Directory.Delete(StoreFolder, true);
        }

        private async Task Listen()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = await listener.GetContextAsync();
                }
                catch (Exception)
                {
                    return;
                }
                var _ = Task.Run(() => Answer(context));
            }
        }

        /// <summary>Answers a request with the first route that matches it.</summary>
        public CloudReply Handle(CloudRequest request)
        {
            try
            {
                var path = Regex.Replace(request.Url.AbsolutePath, "/{2,}", "/");
                Tuple<string, Regex, Func<CloudRequest, CloudReply>>[] table;
                lock (routes)
                    table = routes.ToArray();
                foreach (var route in table)
                {
                    request.Match = route.Item2.Match(path);
                    if (route.Item1 == request.Method && request.Match.Success)
                        return route.Item3(request);
                }
                return CloudReply.Fail(404, "no route for " + request.Method + " " + path);
            }
            catch (Exception e)
            {
                return CloudReply.Fail(500, e.Message);
            }
        }

        private void Answer(HttpListenerContext context)
        {
            CloudReply reply;
            using (var body = new MemoryStream())
            {
                context.Request.InputStream.CopyTo(body);
                reply = Handle(new CloudRequest(context.Request.HttpMethod, context.Request.Url, context.Request.Headers, body.ToArray()));
            }
            var response = context.Response;
            try
            {
                response.StatusCode = reply.Code;
                response.ContentType = reply.ContentType;
                response.Headers["Date"] = DateTime.UtcNow.ToString("r");
                foreach (var header in reply.Headers)
                    response.Headers[header.Key] = header.Value;
                response.ContentLength64 = reply.Body.Length;
                response.OutputStream.Write(reply.Body, 0, reply.Body.Length);
                response.Close();
            }
            catch (Exception)
            {
                response.Abort();
            }
        }

        private class TaskInfo
        {
            public string Id;
            public volatile int State = 2;
            public int Progress = 50;
            public JObject Result;
        }
    }

    /// <summary>Ends a task with the given (negative) state.</summary>
    public class TaskFailedException : Exception
    {
        public TaskFailedException(int state, string message) : base(message)
        {
            State = state;
        }

        public int State { get; }
    }

    /// <summary>A request as the routes see it.</summary>
    public class CloudRequest
    {
        public CloudRequest(string method, Uri url, NameValueCollection headers, byte[] body)
        {
            Method = method;
            Url = url;
            Headers = headers;
            Body = body;
        }

        public string Method { get; }

        public Uri Url { get; }

        public NameValueCollection Headers { get; }

        public byte[] Body { get; }

        public string ContentType => Headers["Content-Type"];

        internal Match Match { get; set; }

        public string Text => Encoding.UTF8.GetString(Body);

        public JObject Json => JObject.Parse(Text);

        /// <summary>A named group of the route's pattern.</summary>
        public string this[string group] => Uri.UnescapeDataString(Match.Groups[group].Value);

        public string Query(string name) => HttpUtility.ParseQueryString(Url.Query)[name];

        public string Header(string name) => Headers[name];

        /// <summary>The multipart/form-data parts by field name: (file name or null, content).</summary>
        public Dictionary<string, Tuple<string, byte[]>> Form()
        {
            var content = new ByteArrayContent(Body);
            content.Headers.ContentType = MediaTypeHeaderValue.Parse(ContentType);
            var parts = new Dictionary<string, Tuple<string, byte[]>>();
            foreach (var part in content.ReadAsMultipartAsync().Result.Contents)
                parts[part.Headers.ContentDisposition.Name.Trim('"')] =
                    Tuple.Create(part.Headers.ContentDisposition.FileName?.Trim('"'), part.ReadAsByteArrayAsync().Result);
            return parts;
        }
    }

    /// <summary>A reply: status code, content type and body.</summary>
    public class CloudReply
    {
        public int Code = 200;
        public string ContentType = "application/json; charset=utf-8";
        public byte[] Body;
        public readonly Dictionary<string, string> Headers = new Dictionary<string, string>();

        /// <summary>The services' envelope {status, message, data}.</summary>
        public static CloudReply Envelope(int status, string message, object data, int code = 200) => new CloudReply
        {
            Code = code,
            Body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { status, message, data })),
        };

        public static CloudReply Data(object data) => Envelope(200, "success", data);

        public static CloudReply Fail(int code, string message) => Envelope(code, message, null, code);

        public static CloudReply Bytes(byte[] body, string contentType = "application/octet-stream") =>
            new CloudReply { Body = body, ContentType = contentType };

        public static CloudReply Text(string text, string contentType = "text/plain; charset=utf-8") =>
            Bytes(Encoding.UTF8.GetBytes(text), contentType);
    }
}
