using System;
using System.Collections.Generic;
using Snowplow.Tracker;
using Snowplow.Tracker.Models;
using Snowplow.Tracker.Models.Contexts;

namespace Mitavan.Lib.Analytics
{
    /// <summary>
    /// Sends self-describing events with their contexts to the collector. With processLocal they
    /// stay on this machine: each event is one JSON line in a file in the temp folder, whose path
    /// GetEndPoint gives.
    /// </summary>
    public class Snowplow : IDisposable
    {
        private const string collector = "https://collector.analytics.example";
        private const string testCollector = "https://collector-test.analytics.example";
        private readonly string endPoint;
        private Tracker tracker;

        public Snowplow(string appName, bool processLocal, bool useRemoteTestServer)
        {
            if (processLocal)
            {
                endPoint = string.Format("{0}\\{1} analytics.json", PMPointer.GetTempFolder(), appName);
            }
            else
            {
                endPoint = useRemoteTestServer ? testCollector : collector;
            }
            tracker = new Tracker(endPoint, appName);
        }

        public string GetEndPoint()
        {
            return endPoint;
        }

        public bool SubmitBOM(string dataId, SelfDescribingJson header, List<IContext> contexts)
        {
            return Submit(header, contexts, dataId);
        }

        /// <summary>
        /// False when the event could not be written or sent. An empty dataId gives a new event id.
        /// </summary>
        public bool Submit(SelfDescribingJson header, List<IContext> contexts, string dataId = "")
        {
            try
            {
                tracker.Track(header, contexts, dataId);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public void Dispose()
        {
            if (tracker != null)
            {
                tracker.Dispose();
                tracker = null;
            }
        }
    }
}
