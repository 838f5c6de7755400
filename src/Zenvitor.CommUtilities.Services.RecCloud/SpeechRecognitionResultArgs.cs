/*
 * Speech recognition result: the base status and message plus a list of result details.
 */
using Zenvitor.CommUtilities.Services.RecCloud;
using System.Collections.Generic;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class SpeechRecognitionResultArgs : ResultArgsBase
    {
        public List<ResultDetail> ResultDetiels { get; set; }
    }
}
