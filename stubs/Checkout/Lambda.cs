// Stand-in for the short-URL Lambda that keeps the short links sent to patients for a Stripe checkout.
//   POST /urls with {"url":"..."}: keeps it under a new key, answers {"key":K,"url":"..."}.
//   GET /urls: lists them, {"K":"url",...}.
//   DELETE /urls/{key}: deletes one (404 when there is none), as StripeSl.Lambda.DeleteShortUrl asks.
using System;
using System.Collections.Generic;
using System.Net;
using Newtonsoft.Json.Linq;

static class Lambda
{
    static readonly Dictionary<string, string> Urls = new Dictionary<string, string>();

    public static (int, string) Handle(HttpListenerRequest req, string body)
    {
        var p = Program.PathParts(req);
        if (p[0] != "urls") return Program.Error(404, "Unrecognized request URL");
        lock (Urls)
        {
            if (req.HttpMethod == "GET" && p.Length == 1) return (200, JObject.FromObject(Urls).ToString());
            if (req.HttpMethod == "POST" && p.Length == 1)
            {
                var url = (string)JObject.Parse(body)["url"];
                if (string.IsNullOrEmpty(url)) return Program.Error(400, "url is missing");
                var key = Guid.NewGuid().ToString("N").Substring(0, 8);
                Urls[key] = url;
                return (200, new JObject { ["key"] = key, ["url"] = url }.ToString());
            }
            if (req.HttpMethod == "DELETE" && p.Length == 2)
                return Urls.Remove(p[1]) ? (200, new JObject { ["deleted"] = p[1] }.ToString()) : Program.Error(404, "No short url " + p[1]);
        }
        return Program.Error(404, "Unrecognized request URL");
    }
}
