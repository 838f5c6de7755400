using System.IO;
using System.Threading;
using Xunit;
using Zenvitor.CommUtilities.Screenshot;

namespace Zenvitor.ScreenRecorderPro3.Tests
{
    /// <summary>Sharing a screenshot: the image goes to the site (the local stand-in) and its page comes back.</summary>
    public class ScreenshotUploadTests
    {
        private static readonly CloudApiServer.CloudApiServer Server = CloudApiServer.CloudApiServer.Shared;

        private static UploadCompletedEventArgs Upload(ImageInfo info, int[] lastProgress)
        {
            var done = new ManualResetEventSlim();
            UploadCompletedEventArgs result = null;
            var uploader = new ScreenshotUploader(info);
            uploader.OnUploadProgressChanged += (s, e) => lastProgress[0] = e.ProgressPercentage;
            uploader.OnUploadFileCompleted += (s, e) => { result = e; done.Set(); };
            uploader.StartUpload();
            Assert.True(done.Wait(30000));
            return result;
        }

        [Fact]
        public void AnImageIsUploadedAndItsPageComesBack()
        {
            Assert.NotNull(Server);
            string file = Path.Combine(Path.GetTempPath(), "005-shot-" + Path.GetRandomFileName() + ".png");
            File.WriteAllBytes(file, new byte[] { 0x89, 0x50, 0x4E, 0x47, 1, 2, 3, 4 });
            try
            {
                var progress = new int[1];
                var result = Upload(new ImageInfo { FileName = file, Title = "Shot" }, progress);
                Assert.Null(result.Error);
                Assert.False(string.IsNullOrEmpty(result.Url));
                Assert.Equal(100, progress[0]);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void AMissingFileEndsWithAnError()
        {
            Assert.NotNull(Server);
            var result = Upload(new ImageInfo { FileName = Path.Combine(Path.GetTempPath(), "005-no-such-shot.png") }, new int[1]);
            Assert.NotNull(result.Error);
            Assert.Null(result.Url);
        }
    }
}
