/*
 * Creation reply for a synthesis task; only task_id is read.
 */
namespace Zenvitor.CommUtilities.Services.Media
{
    public class SpeechSynthesisResponseData
    {
        public string task_id { get; set; }
    }
}
