using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using Xunit;
using Zenvitor.CommUtilities.Services.Http;

namespace Zenvitor.CommUtilities.Services.Tests
{
    /// <summary>The HTTP client's contract with its callers: ZENVITOR_SERVER, and errors that come back instead of throwing.</summary>
    public class HttpHelperTests
    {
        private static readonly CloudApiServer.CloudApiServer Server = new CloudApiServer.CloudApiServer();

        [Fact]
        public async Task AnErrorReplyGoesToTheLocalServerAndComesBackWithoutThrowing()
        {
            Environment.SetEnvironmentVariable(HttpHelper.ServerVariable, Server.BaseAddress);
            var headers = new HttpHeaders();
            headers.Add("X-API-KEY", null);

            using (var result = await HttpHelper.JsonPost("https://gw.service.example/tech//tasks/audio/speech", "{\"text\":\"\"}", headers))
            {
                Assert.Equal(HttpStatusCode.BadRequest, result.Status);
                Assert.Contains("invalid text", result.Html);
                Assert.Equal(WebExceptionStatus.ProtocolError, Assert.IsType<WebException>(result.Exception).Status);
                Assert.InRange(HttpHelper.LastEffectiveResponseDateTime, DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 60, DateTimeOffset.UtcNow.ToUnixTimeSeconds() + 60);
            }
        }

        [Fact]
        public async Task NoServerGivesNoStatusAndTheException()
        {
            Environment.SetEnvironmentVariable(HttpHelper.ServerVariable, "http://127.0.0.1:1/");

            using (var result = await HttpHelper.Get("https://gw.service.example/tech/", null, false))
            {
                Assert.Equal((HttpStatusCode)0, result.Status);
                Assert.Null(result.Html);
                Assert.Equal(WebExceptionStatus.ConnectFailure, Assert.IsType<WebException>(result.Exception).Status);
            }
        }

        [Fact]
        public async Task ARequestThatTimesOutIsAbortedAndFreesItsConnection()
        {
            // A server that takes the request and never answers.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                var request = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/");
                var accepted = listener.AcceptTcpClientAsync();

                Assert.Equal(WebExceptionStatus.Timeout, Assert.Throws<WebException>(() => request.GetResponseWithTimeout(500)).Status);
                using (var client = await accepted)
                {
                    var stream = client.GetStream();
                    var closed = Task.Run(() =>
                    {
                        try
                        {
                            while (stream.Read(new byte[4096], 0, 4096) > 0) { }
                        }
                        catch (IOException) { }
                    });
                    Assert.True(closed == await Task.WhenAny(closed, Task.Delay(5000)), "the timed-out request still holds its connection");
                }
            }
            finally
            {
                listener.Stop();
            }
        }
    }
}
