/*
 * Creation reply for an accompaniment task; only task_id is read.
 */
namespace Zenvitor.CommUtilities.Services.Media
{
    public class AccompanimentResponseData
    {
        public string task_id { get; set; }
    }
}
