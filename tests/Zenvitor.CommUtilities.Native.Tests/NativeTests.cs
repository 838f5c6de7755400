using System;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace Zenvitor.CommUtilities.Native.Tests
{
    // Lang is one table for the whole process, so its tests run in this one class, in turn.
    public class LangTests
    {
        /// <summary>
        /// As 005 and 012 Localization do: Init on the program's Lang folder, then the user's
        /// language; their LangEx.Get falls back to English, 025's LanguageProcessor.Get does not.
        /// </summary>
        [Fact]
        public void TablesSwitchAndMissingTextsFallBackToEnglishOnlyWhenAsked()
        {
            string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            File.WriteAllText(Path.Combine(dir, "English.xml"),
                "<Language LangName=\"English\"><String name=\"Save\">Save</String><String name=\"Only\">Only in English</String></Language>");
            File.WriteAllText(Path.Combine(dir, "German.xml"), "<Language LangName=\"Deutsch\"><String name=\"Save\">Speichern</String></Language>");

            Lang.Init(dir, null, "");
            Lang.CurrentLanguageName = "German";

            Assert.Contains("Deutsch", Lang.LangInfos.Select(i => i.DisplayName));
            Assert.Equal("Speichern", Lang.Get("Save"));
            Assert.Equal("Only in English", Lang.Get("Only", false, true));
            Assert.Equal("#Only#", Lang.Get("Only", false, false));
            Lang.CurrentLanguageName = "English";
            Assert.Equal("Save", Lang.Get("Save"));
        }

        /// <summary>
        /// As 025 does: the Lang folder shipped beside the program plus the tables embedded in the
        /// calling library, those it supports; 020's trial reminder reads its texts from them.
        /// </summary>
        [Fact]
        public void ShippedAndEmbeddedTablesAreKeptToTheSupportedLanguages()
        {
            Lang.Init("", new[] { "English", "French" }, "Zenvitor.CommUtilities.Native.Tests.Lang");
            Lang.CurrentLanguageName = "French";

            Assert.DoesNotContain(Lang.LangInfos, i => i.LanguageName == "ChineseSimplified");
            Assert.Equal("Enregistrer", Lang.Get("Save"));
            Assert.Equal("TrialLogin", Lang.GetCommLangTable("English")["TrialLogin"]);
            Assert.Equal("Trial title none", Lang.GetCommLangTable("English")["TrialTitleNone"]);
        }

        /// <summary>
        /// As a hosted part does after its host (012 or 025 inside 005): a later Init adds its
        /// tables to those loaded, drops none and leaves the host's language.
        /// </summary>
        [Fact]
        public void ALaterInitKeepsTheLoadedTablesAndLanguage()
        {
            string host = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            string part = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            File.WriteAllText(Path.Combine(host, "English.xml"), "<Language LangName=\"English\"><String name=\"HostKey\">Host</String></Language>");
            File.WriteAllText(Path.Combine(host, "Italian.xml"), "<Language LangName=\"Italiano\"><String name=\"HostKey\">Ospite</String></Language>");
            File.WriteAllText(Path.Combine(part, "English.xml"), "<Language LangName=\"English\"><String name=\"HostKey\">Part</String><String name=\"PartKey\">Part only</String></Language>");
            File.WriteAllText(Path.Combine(part, "Korean.xml"), "<Language LangName=\"Korean\"><String name=\"PartKey\">K</String></Language>");

            Lang.Init(host, null, "");
            Lang.CurrentLanguageName = "Italian";
            Lang.Init(part, new[] { "English" }, "");

            Assert.Equal("Ospite", Lang.Get("HostKey"));
            Assert.Equal("Part only", Lang.Get("PartKey", false, true));
            Assert.Equal("Host", Lang.GetCommLangTable("English")["HostKey"]);
            Assert.DoesNotContain(Lang.LangInfos, i => i.LanguageName == "Korean");
        }
    }

    public class ConfigTests
    {
        [Fact]
        public void LogAndSettingsFoldersAreMadeInTheUsersZenvitorFolder()
        {
            string zenvitor = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zenvitor");

            Assert.Equal(zenvitor, Path.GetDirectoryName(Config.UserAppDataPath));
            Assert.True(Directory.Exists(Config.UserAppDataDir));
            Assert.Equal(Path.Combine(Config.UserAppDataPath, "log"), Config.UserAppLogDir);
            Assert.True(Directory.Exists(Config.UserAppLogDir));
        }
    }

    public class ServiceTests
    {
        /// <summary>
        /// 005 and 012 UploadUserBehaviorData: the saved usage file is sent, and the completion
        /// event brings the server's answer.
        /// </summary>
        [Fact]
        public void UsageFileIsSentAndCompletionReported()
        {
            CloudApiServer.CloudApiServer unused = CloudApiServer.CloudApiServer.Shared;
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "{\"items\":[{\"event\":\"start\"},{\"event\":\"stop\"}]}");
            string status = null, reply = null;
            SubmitUserBehaviorService.OnSubmitUserBehaviorDataCompleted += (s, r) => { status = s; reply = r; };

            SubmitUserBehaviorService.SubmitUserBehaviorData(file, false);

            Assert.Equal("200", status);
            Assert.Contains("\"count\":2", reply);
            Assert.True(File.Exists(file));
        }

        /// <summary>
        /// 012's audio and 005's plug-in downloads: the file is saved with progress to 100, and a
        /// failed download reports its error and leaves no file.
        /// </summary>
        [Fact]
        public void DownloadSavesTheFileAndReportsFailures()
        {
            byte[] data = Enumerable.Range(0, 200000).Select(i => (byte)i).ToArray();
            string url = CloudApiServer.CloudApiServer.Shared.Store(data, "voice.mp3");
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            int progress = 0;
            EasyHttp.CompletedEventArgs done = null, failed = null;
            var finished = new CountdownEvent(2);

            new EasyHttp().DownloadFileAsync(url, (s, e) => progress = e.ProgressPercentage, (s, e) => { done = e; finished.Signal(); }, true, path);
            new EasyHttp().DownloadFileAsync(url + "x", null, (s, e) => { failed = e; finished.Signal(); }, true, path + "x");
            Assert.True(finished.Wait(30000));

            Assert.Null(done.Error);
            Assert.Equal(data, File.ReadAllBytes(done.FileName));
            Assert.Equal(100, progress);
            Assert.NotNull(failed.Error);
            Assert.False(File.Exists(path + "x"));
        }
    }
}
