/*
 * Plain EventArgs-derived IResultArgs that ServiceBase fills with status and message for
 * subclasses.
 */
using System;

namespace Zenvitor.CommUtilities.Services.Base
{
    public class ResultArgsBase : EventArgs, IResultArgs
    {
        public ResultStatue ResultStatue { get; set; }
        public string Message { get; set; }
    }
}
