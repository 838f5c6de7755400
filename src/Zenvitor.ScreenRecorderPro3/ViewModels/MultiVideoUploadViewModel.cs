using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Zenvitor.ScreenRecorderPro3.Models;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    /// <summary>
    /// MutiVideoUploadWindow's view model: uploads several recordings into one new cloud playlist
    /// through MutiVideoUploader; the window starts it once it has rendered.
    /// </summary>
    internal class MultiVideoUploadViewModel : DialogViewModel
    {
        private readonly MultiVideoUploadModel[] files;

        public string PlayListTitle { get; }
        public int FileCount => files.Length;

        private int uploadedCount;
        public int UploadedCount { get { return uploadedCount; } private set { Set(ref uploadedCount, value); } }

        private string playListUrl = "";
        /// <summary>The playlist's link once every file is in it.</summary>
        public string PlayListUrl { get { return playListUrl; } private set { Set(ref playListUrl, value); } }

        public MultiVideoUploadViewModel(string playListTitle, params string[] filePaths)
        {
            PlayListTitle = playListTitle;
            files = filePaths.Select(path => new MultiVideoUploadModel(Path.GetFileNameWithoutExtension(path), path)
            {
                UploadStateChanged = (model, state) => UploadedCount = files.Count(f => f.FileUploadState == MultiVideoUploadModel.UploadState.Success)
            }).ToArray();
        }

        public async Task UploadStart()
        {
            string lang = Lang.GetLangCode(AppSettings.Language);
            var result = await new MutiVideoUploader().DoMutiVideoUpload(Account.ApiToken, Account.Uid, lang, files, new CreatePlayListRequest(PlayListTitle, lang));
            PlayListUrl = result.ResultStatue == ResultStatue.Success ? result.PlayListInfo.open_url : "";
        }
    }
}
