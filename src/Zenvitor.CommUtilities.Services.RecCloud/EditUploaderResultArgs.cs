/*
 * Carries the outcome of an editor upload: a status, a message and the page URL to open.
 */
using System;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class EditUploaderResultArgs:EventArgs
    {
        public ResultStatue ResultStatue { get; set; }
        public string Message { get; set; }
        public string JumpUrl { get; set; }
    }
}
