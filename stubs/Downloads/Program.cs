// Stand-in for the download server that the ZeroTouch Updater reads ZTVersion.txt and ZTSetup.msi from.
// Usage: Downloads.exe PORT FOLDER. Serves FOLDER over HTTP on http://127.0.0.1:PORT/: GET /a/b answers
// with the bytes of FOLDER/a/b, or 404 when there is no such file.
using System;
using System.IO;
using System.Net;

class Program
{
    static void Main(string[] args)
    {
        var root = Path.GetFullPath(args[1]);
        Directory.CreateDirectory(root);
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
        listener.Start();
        while (true)
        {
            var ctx = listener.GetContext();
            try
            {
                var file = Path.GetFullPath(Path.Combine(root, Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath).TrimStart('/')));
                if (!file.StartsWith(root) || !File.Exists(file)) ctx.Response.StatusCode = 404;
                else
                {
                    var bytes = File.ReadAllBytes(file);
                    ctx.Response.ContentLength64 = bytes.Length;
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                }
            }
            catch (Exception ex) { Console.Error.WriteLine(ex); ctx.Response.StatusCode = 500; }
            ctx.Response.Close();
        }
    }
}
