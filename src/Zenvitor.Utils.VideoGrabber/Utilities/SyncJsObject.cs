using System;
using System.Windows.Forms;
using CefSharp.WinForms;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.UserControlLibrary.Forms;

namespace Zenvitor.Utils.VideoGrabber.Utilities
{
    /// <summary>
    /// What page script reaches as CSharpObject, called on the browser's thread. The library
    /// page's website list asks it for the add and edit dialog.
    /// </summary>
    internal class SyncJsObject
    {
        private readonly ChromiumWebBrowser _browser;

        /// <summary>"detect" or "library": the page that holds this object.</summary>
        public string Mode { get; }

        public SyncJsObject(ChromiumWebBrowser browser, string mode)
        {
            _browser = browser;
            Mode = mode;
        }

        /// <summary>Asks for a new website: {"Title","Url"} as JSON, or null when cancelled.</summary>
        public string AddWebsite()
        {
            return ShowWebsiteEditor(true, null, null);
        }

        /// <summary>Edits a website: the changed {"Title","Url"} as JSON, or null when cancelled.</summary>
        public string EditWebsite(string title, string url)
        {
            return ShowWebsiteEditor(false, title, url);
        }

        private string ShowWebsiteEditor(bool modeAdd, string title, string url)
        {
            Func<string> show = () =>
            {
                using (var form = new FormWebsiteEditor(modeAdd) { Title = title, Url = url })
                {
                    return form.ShowDialog(_browser.FindForm()) == DialogResult.OK
                        ? form.ToJson(new[] { nameof(form.Title), nameof(form.Url) })
                        : null;
                }
            };
            return _browser.InvokeRequired ? (string)_browser.Invoke(show) : show();
        }
    }
}
