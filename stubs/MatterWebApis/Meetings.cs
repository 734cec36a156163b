// Part of the matter web APIs stand-in: the online meetings API under /api/Meetings (DNSConfig's ObvoLioIntegratorURL),
// for the calls an appointment's Video Conference makes: a meeting made from the request (organiser, matter, title,
// details, locations, attendees, schedule) is kept with a new id, a provider meeting id and a meeting URL of the provider
// (an https link under a zoom host that nothing calls, ending in the provider meeting id); PUT {id} updates it, DELETE
// {id} removes it. Each change is printed, so a run shows what the stand-in holds.
using System;
using System.Collections.Concurrent;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace MatterWebApis
{
    public sealed class Meetings
    {
        private long _nextProviderMeetingId = 84000000000;

        /// <summary>The meetings held, by id: the request's fields with id, provider, providerMeetingId and meetingUrl.</summary>
        public ConcurrentDictionary<string, JObject> Held { get; } = new ConcurrentDictionary<string, JObject>();

        /// <summary>Answers a call to the path under api/Meetings: the status and the JSON to send, or null for no route.</summary>
        public Tuple<int, JToken> Handle(string method, string path, byte[] body)
        {
            var m = Regex.Match(path, "^api/Meetings(?:/([^/]+))?$");
            if (!m.Success) return null;
            var id = m.Groups[1].Success ? m.Groups[1].Value : null;
            JObject meeting;
            if (method == "POST" && id == null)
            {
                meeting = Parse(body);
                var providerMeetingId = Interlocked.Increment(ref _nextProviderMeetingId).ToString();
                meeting["id"] = Guid.NewGuid().ToString();
                meeting["provider"] = "zoom";
                meeting["providerMeetingId"] = providerMeetingId;
                meeting["meetingUrl"] = "https://zoom.meetings.invalid/j/" + providerMeetingId;
                Held[(string)meeting["id"]] = meeting;
                return Changed("made", meeting, new JObject { ["id"] = meeting["id"], ["meetingUrl"] = meeting["meetingUrl"], ["provider"] = meeting["provider"], ["providerMeetingId"] = meeting["providerMeetingId"] });
            }
            if (id == null || !Held.TryGetValue(id, out meeting))
                return Tuple.Create(404, (JToken)new JObject { ["message"] = "No meeting " + id });
            if (method == "PUT")
            {
                lock (meeting)
                    meeting.Merge(Parse(body), new JsonMergeSettings { MergeArrayHandling = MergeArrayHandling.Replace });
                return Changed("updated", meeting, new JObject { ["id"] = meeting["id"], ["meetingUrl"] = meeting["meetingUrl"] });
            }
            if (method == "DELETE" && Held.TryRemove(id, out meeting))
                return Changed("deleted", meeting, new JObject { ["id"] = meeting["id"], ["meetingUrl"] = meeting["meetingUrl"], ["provider"] = meeting["provider"], ["providerMeetingId"] = meeting["providerMeetingId"] });
            return null;
        }

        /// <summary>The request's JSON, its dates kept as the strings sent.</summary>
        private static JObject Parse(byte[] body) =>
            JsonConvert.DeserializeObject<JObject>(Encoding.UTF8.GetString(body), new JsonSerializerSettings { DateParseHandling = DateParseHandling.None });

        private static Tuple<int, JToken> Changed(string what, JObject meeting, JObject answer)
        {
            Console.WriteLine($"meeting {what}: {meeting.ToString(Formatting.None)}");
            return Tuple.Create(200, (JToken)answer);
        }
    }
}
