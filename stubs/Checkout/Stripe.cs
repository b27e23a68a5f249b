// Stand-in for the Stripe API as Stripe.net calls it from StripeSl.PaymentMethod: GET /v1/setup_intents/{id},
// GET /v1/payment_intents/{id} (expand[]=payment_method and latest_charge) and GET /v1/payment_methods/{id}.
// Objects are kept per secret key (Authorization: Bearer), as Stripe keeps them per account.
// A test or a person makes them with POST /standin/{setup_intents|payment_intents|payment_methods} and a JSON body,
// under the same key; the answer is the object as kept, with its new id:
//   a nested "payment_method" object is kept as a payment method of its own and replaced by its id;
//   a payment intent with an "amount" (cents) succeeds with a new charge of that amount ("latest_charge").
// e.g. {"amount":5000,"payment_method":{"card":{"brand":"visa","last4":"4242","exp_month":12,"exp_year":2030}}}
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using Newtonsoft.Json.Linq;

static class Stripe
{
    static readonly Dictionary<string, string> Prefixes = new Dictionary<string, string>
    { ["setup_intents"] = "seti", ["payment_intents"] = "pi", ["payment_methods"] = "pm", ["charges"] = "ch" };
    static readonly Dictionary<string, JObject> Objects = new Dictionary<string, JObject>();

    public static (int, string) Handle(HttpListenerRequest req, string body)
    {
        var auth = req.Headers["Authorization"] ?? "";
        if (!auth.StartsWith("Bearer ") || auth.Length == 7) return Program.Error(401, "No API key provided");
        var key = auth.Substring(7);
        var p = Program.PathParts(req);
        if (p.Length < 2 || !Prefixes.ContainsKey(p[1]) || p[1] == "charges") return Program.Error(404, "Unrecognized request URL");
        lock (Objects)
        {
            if (req.HttpMethod == "POST" && p.Length == 2 && p[0] == "standin")
                return (200, Create(key, p[1], JObject.Parse(body)).ToString());
            if (req.HttpMethod != "GET" || p.Length != 3 || p[0] != "v1") return Program.Error(404, "Unrecognized request URL");
            var kind = p[1].TrimEnd('s');
            if (!Objects.TryGetValue(key + " " + p[2], out var o) || (string)o["object"] != kind)
                return Program.Error(404, "No such " + kind + ": '" + p[2] + "'");
            o = (JObject)o.DeepClone();
            foreach (var field in Expands(req.Url.Query))
                if (o[field]?.Type == JTokenType.String && Objects.TryGetValue(key + " " + o[field], out var inner))
                    o[field] = inner;
            return (200, o.ToString());
        }
    }

    static JObject Create(string key, string kind, JObject o)
    {
        if (o["id"] == null) o["id"] = Prefixes[kind] + "_" + Guid.NewGuid().ToString("N").Substring(0, 24);
        o["object"] = kind.TrimEnd('s');
        o["created"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
        if (o["payment_method"] is JObject pm) o["payment_method"] = Create(key, "payment_methods", pm)["id"];
        if (kind == "setup_intents") o["status"] = "succeeded";
        if (kind == "payment_intents" && o["amount"] != null)
        {
            o["status"] = "succeeded";
            o["amount_received"] = o["amount"];
            o["latest_charge"] = Create(key, "charges", new JObject
            {
                ["amount"] = o["amount"], ["payment_intent"] = o["id"], ["payment_method"] = o["payment_method"],
                ["paid"] = true, ["status"] = "succeeded"
            })["id"];
        }
        Objects[key + " " + o["id"]] = o;
        return o;
    }

    // expand[0]=payment_method&expand[1]=latest_charge, the brackets escaped or not
    static IEnumerable<string> Expands(string query) =>
        query.TrimStart('?').Split('&').Select(Uri.UnescapeDataString)
            .Where(kv => kv.StartsWith("expand[")).Select(kv => kv.Substring(kv.IndexOf('=') + 1));
}
