/*
 * Base event data that pairs a RecCloud result status with a message.
 */
using System;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class ResultArgsBase : EventArgs
    {
        public RecCloudResultStatue ResultStatue { get; set; }
        public string Message { get; set; }
    }
}
