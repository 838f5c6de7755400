/*
 * Implements IUpload by opening the video site's page in the browser through
 * FileManager.OpenWebUrl and reporting success; it sends no data, raises no events, and its
 * properties stay unset.
 */
using Zenvitor.ScreenRecorderPro3.Utilities;

namespace Zenvitor.ScreenRecorderPro3.Models
{
  internal class VideoFileToYOUKUUpload : IUpload
  {
    public string FilePath { get; }

    public bool CanUploadInWebpage { get; }

    public string WebpageToUpload { get; }

    public event UploadingProgressChangedHandler UploadingProgressChanged = (a) => {};

    public event UploadingResultGotHandler UploadingResultGot = (a) => {};

    public bool StartUploading()
    {
      FileManager.OpenWebUrl("http://sc.youku.com");
      return true;
    }

    public void StopUploading()
    {
    }
  }
}
