// Stand-in for the analytics reporter Zenvitor.CommUtilities.Report, whose events go to a hosted
// log service that is not rebuilt. Nothing is sent: each event is written to the trace as one
// line (event, app, endpoint/log store, then the fields as key=value pairs).
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Zenvitor.CommUtilities
{
    public static class Report
    {
        public static void TrackEvent(string eventName, Dictionary<object, object> data, short appId, string appName, string endpoint, string logStore)
        {
            Trace.WriteLine(string.Format("Report.TrackEvent {0} app={1} {2} {3}/{4} {5}", eventName, appId, appName, endpoint, logStore,
                string.Join("&", data.Select(p => p.Key + "=" + p.Value))));
        }

        /// <summary>A usage record (JSON) of the product appId, written to the trace as one line.</summary>
        public static void SubmitUserBehaviorData(string json, int appId)
        {
            Trace.WriteLine(string.Format("Report.SubmitUserBehaviorData app={0} {1}", appId, json));
        }
    }
}
