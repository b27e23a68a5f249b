// Stand-ins for the three outside services that the ZeroTouch service's Stripe checkout monitor calls, one
// listener each on http://127.0.0.1:PORT/: the Stripe API (Stripe.cs), PubNub publish and subscribe (PubNub.cs)
// and the short-URL Lambda (Lambda.cs). Usage: Checkout.exe STRIPEPORT PUBNUBPORT LAMBDAPORT. Answers are JSON.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

static class Program
{
    static void Main(string[] args)
    {
        Listen(args[0], Stripe.Handle);
        Listen(args[1], PubNub.Handle);
        Listen(args[2], Lambda.Handle);
        Console.WriteLine("Stripe on " + args[0] + ", PubNub on " + args[1] + ", Lambda on " + args[2]);
        Thread.Sleep(Timeout.Infinite);
    }

    static void Listen(string port, Func<HttpListenerRequest, string, (int, string)> handle)
    {
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        listener.Start();
        new Thread(() =>
        {
            while (true)
            {
                var ctx = listener.GetContext();
                // Each request on its own thread: a PubNub subscribe waits for messages.
                ThreadPool.QueueUserWorkItem(_ => Serve(ctx, handle));
            }
        }).Start();
    }

    static void Serve(HttpListenerContext ctx, Func<HttpListenerRequest, string, (int, string)> handle)
    {
        (int status, string json) answer;
        try { answer = handle(ctx.Request, new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()); }
        catch (Exception e) { answer = Error(400, e.Message); } // a body that is not the JSON asked for
        Console.WriteLine(ctx.Request.HttpMethod + " " + ctx.Request.Url.PathAndQuery + " -> " + answer.status);
        try
        {
            ctx.Response.StatusCode = answer.status;
            ctx.Response.ContentType = "application/json";
            var bytes = Encoding.UTF8.GetBytes(answer.json);
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }
        catch (Exception e) { Console.WriteLine(e.Message); ctx.Response.Abort(); } // the client went away
    }

    public static string[] PathParts(HttpListenerRequest req) => req.Url.AbsolutePath.Trim('/').Split('/');

    public static (int, string) Error(int status, string message) =>
        (status, new Newtonsoft.Json.Linq.JObject { ["error"] = new Newtonsoft.Json.Linq.JObject { ["message"] = message, ["type"] = "invalid_request_error" } }.ToString());
}
