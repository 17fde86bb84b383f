// Stand-in for the Snowplow.Tracker package (not served): self-describing events with contexts, sent as JSON to an http(s) collector or appended as one line to a local file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using Snowplow.Tracker.Models;
using Snowplow.Tracker.Models.Contexts;

namespace Snowplow.Tracker.Models
{
    public class SelfDescribingJson
    {
        public SelfDescribingJson(string schema, object data)
        {
            Schema = schema;
            Data = data;
        }

        [JsonProperty("schema")]
        public string Schema { get; }

        [JsonProperty("data")]
        public object Data { get; }
    }
}

namespace Snowplow.Tracker.Models.Contexts
{
    public interface IContext
    {
        SelfDescribingJson GetJson();
    }

    public class GenericContext : IContext
    {
        private string schema;
        private readonly Dictionary<string, object> data = new Dictionary<string, object>();

        public GenericContext SetSchema(string schema)
        {
            this.schema = schema;
            return this;
        }

        public GenericContext Add(string key, object value)
        {
            data[key] = value;
            return this;
        }

        public GenericContext Build()
        {
            if (string.IsNullOrEmpty(schema))
            {
                throw new ArgumentException("A context needs a schema.");
            }
            return this;
        }

        public SelfDescribingJson GetJson()
        {
            return new SelfDescribingJson(schema, data);
        }
    }
}

namespace Snowplow.Tracker
{
    public class Tracker : IDisposable
    {
        private readonly string endpoint;
        private readonly string appId;

        /// <summary>
        /// An http(s) endpoint is a collector; anything else is the path of a local file.
        /// </summary>
        public Tracker(string endpoint, string appId)
        {
            this.endpoint = endpoint;
            this.appId = appId;
        }

        /// <summary>
        /// Sends one event at once; a failed send throws.
        /// </summary>
        public void Track(SelfDescribingJson eventData, List<IContext> contexts, string eventId = "")
        {
            string json = JsonConvert.SerializeObject(new
            {
                app_id = appId,
                event_id = eventId == "" ? Guid.NewGuid().ToString() : eventId,
                timestamp = DateTime.UtcNow,
                @event = eventData,
                contexts = contexts.Select(c => c.GetJson())
            });
            if (endpoint.StartsWith("http://") || endpoint.StartsWith("https://"))
            {
                using (var client = new WebClient())
                {
                    client.Headers[HttpRequestHeader.ContentType] = "application/json";
                    client.UploadString(endpoint, json);
                }
            }
            else
            {
                File.AppendAllText(endpoint, json + Environment.NewLine);
            }
        }

        public void Dispose()
        {
        }
    }
}
