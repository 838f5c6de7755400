using System;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;
using Zenvitor.Infrastructure.Extension;

namespace Zenvitor.Infrastructure.Tests
{
    public class InfrastructureTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "infra-" + Guid.NewGuid().ToString("N"));

        public InfrastructureTests() { Directory.CreateDirectory(_dir); }

        public void Dispose() { Directory.Delete(_dir, true); }

        private FileInfo Write(string name, byte[] bytes)
        {
            var path = Path.Combine(_dir, name);
            File.WriteAllBytes(path, bytes);
            return new FileInfo(path);
        }

        [Fact]
        public void GuessTextEncodingDetectsUtf8AndFallsBack()
        {
            var text = string.Concat(Enumerable.Repeat("字幕文件的第一行，第二行。Subtitle line ", 20));
            var file = Write("a.srt", new UTF8Encoding(false).GetBytes(text));
            Assert.Equal(Encoding.UTF8.WebName, file.GuessTextEncoding(Encoding.ASCII).WebName);

            var unicode = Write("b.srt", Encoding.Unicode.GetPreamble().Concat(Encoding.Unicode.GetBytes(text)).ToArray());
            Assert.Equal(Encoding.Unicode.WebName, unicode.GuessTextEncoding(Encoding.ASCII).WebName);

            // A file that cannot be read, and bytes no charset fits, both give the default.
            Assert.Same(Encoding.ASCII, new FileInfo(Path.Combine(_dir, "missing.srt")).GuessTextEncoding(Encoding.ASCII));
            Assert.Same(Encoding.ASCII, Write("empty.srt", new byte[0]).GuessTextEncoding(Encoding.ASCII));
        }

        [Fact]
        public void FileLockIsSharedUntilLastRelease()
        {
            var file = Write("lock.bin", new byte[] { 1 });
            var first = file.AcquireFileLock();
            Assert.Same(first, new FileInfo(file.FullName).AcquireFileLock());
            Assert.Same(first, file.ReleaseFileLock());
            Assert.Null(file.ReleaseFileLock());
            Assert.False(first.CanRead);

            var again = file.AcquireFileLock();
            Assert.NotSame(first, again);
            Assert.Null(file.ReleaseFileLock(destroy: true));
            Assert.False(again.CanRead);
        }

        [Fact]
        public void ClampAndRangeRulesTakeBoundsInEitherOrder()
        {
            Assert.Equal(10, 15.Clamp(10, 5));
            Assert.Equal(5, 3.Clamp(10, 5));
            Assert.Equal(7.5, 7.5.Clamp(0, 10));
            Assert.True(6.IsClampNeq(10, 5));
            Assert.False(5.IsClampNeq(5, 10));
            Assert.True(1000f.ApproxEquals(1000.0001f));
            Assert.False(double.NaN.ApproxEquals(0d));
            Assert.False(0.1.ApproxEquals(0.1000001));
        }

        [Fact]
        public void CropGivesTheCallerTheCentredRegionOfTheRatio()
        {
            var rect = new System.Drawing.Rectangle();
            Assert.Equal(0, rect.Crop(new System.Drawing.Size(1920, 1080), 4.0 / 3));
            Assert.Equal(new System.Drawing.Rectangle(240, 0, 1440, 1080), rect);
        }
    }
}
