// Stand-in for PubNub publish and subscribe, in the small HTTP protocol that PubnubSl.Subscription speaks.
// Each channel keeps its messages; a channel's timetoken is the number of messages published on it so far.
//   POST /publish/{channel} with a JSON message: adds it to the channel, answers {"t":N} (the new timetoken).
//   GET /subscribe/{channel}: answers at once {"t":N,"m":[]}, the channel's timetoken now.
//   GET /subscribe/{channel}?t=N: answers {"t":N2,"m":[...]} with the messages after timetoken N,
//     waiting up to 20 s for one when there are none yet (long poll).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

static class PubNub
{
    static readonly Dictionary<string, List<string>> Channels = new Dictionary<string, List<string>>();

    public static (int, string) Handle(HttpListenerRequest req, string body)
    {
        var p = Program.PathParts(req);
        if (p.Length != 2) return Program.Error(404, "Unrecognized request URL");
        lock (Channels)
        {
            if (!Channels.TryGetValue(p[1], out var channel)) Channels[p[1]] = channel = new List<string>();
            if (req.HttpMethod == "POST" && p[0] == "publish")
            {
                try { body = JToken.Parse(body).ToString(Formatting.None); }
                catch (JsonException) { return Program.Error(400, "The message is not JSON"); }
                channel.Add(body);
                Monitor.PulseAll(Channels);
                return (200, "{\"t\":" + channel.Count + "}");
            }
            if (req.HttpMethod != "GET" || p[0] != "subscribe") return Program.Error(404, "Unrecognized request URL");
            if (req.QueryString["t"] == null) return (200, "{\"t\":" + channel.Count + ",\"m\":[]}");
            if (!int.TryParse(req.QueryString["t"], out var from)) return Program.Error(400, "t is not a timetoken");
            var until = DateTime.UtcNow.AddSeconds(20);
            while (channel.Count <= from && DateTime.UtcNow < until)
                Monitor.Wait(Channels, TimeSpan.FromMilliseconds(Math.Max(1, (until - DateTime.UtcNow).TotalMilliseconds)));
            return (200, "{\"t\":" + channel.Count + ",\"m\":[" + string.Join(",", channel.Skip(from)) + "]}");
        }
    }
}
