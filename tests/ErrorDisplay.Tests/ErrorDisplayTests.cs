using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace ErrorDisplay.Tests
{
    /// <summary>Runs ErrorDisplay.exe under Mono on the X display (xvfb-run) and answers its box with xdotool.</summary>
    public class ErrorDisplayTests
    {
        static string Run(string file, string args)
        {
            var p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true });
            var output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output.Trim();
        }

        [Fact]
        public void OkOnTheErrorRunsTheUninstallScript()
        {
            var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ErrorDisplay" + Path.GetRandomFileName())).FullName;
            var marker = Path.Combine(dir, "ran.txt");
            var script = Path.Combine(dir, "unstall40.bat");
            File.WriteAllText(script, "#!/bin/sh\necho ran > ran.txt\n");
            Run("chmod", "+x " + script);

            var exe = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "ErrorDisplay.exe");
            var app = Process.Start(new ProcessStartInfo("mono", $"\"{exe}\" the disk is full") { WorkingDirectory = dir, UseShellExecute = false });
            try
            {
                var window = "";
                for (int i = 0; i < 120 && window == ""; i++)
                {
                    Thread.Sleep(250);
                    window = Run("xdotool", "search --name ^Error$");
                }
                Assert.NotEqual("", window);
                Assert.False(File.Exists(marker));

                Run("xdotool", "key --window " + window.Split('\n')[0] + " Return");
                Assert.True(app.WaitForExit(20000));
                Assert.True(File.Exists(marker));
            }
            finally
            {
                if (!app.HasExited) app.Kill();
            }
        }
    }
}
