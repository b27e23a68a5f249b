// Stand-in for the SMTP servers that EmailSms sends emails and SMS through (the SmtpServers rows).
// Usage: SmtpSink.exe PORT FOLDER. Listens on 127.0.0.1:PORT, speaks plain SMTP (HELO/EHLO, MAIL, RCPT,
// DATA, RSET, NOOP, QUIT) and keeps each message it receives as
// FOLDER/<n>.eml: "X-Rcpt-To:" lines with the envelope recipients, then the message as sent.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

/// <summary>
/// Accepts every message it is offered and writes it to a file, never relaying it or refusing a
/// recipient, unlike a delivering SMTP server.
/// </summary>
class Program
{
    static string folder;
    static int count;

    static void Main(string[] args)
    {
        folder = args[1];
        Directory.CreateDirectory(folder);
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)).Start();
        }
    }

    static void Serve(TcpClient client)
    {
        using (client)
        using (var stream = client.GetStream())
        {
            var reader = new StreamReader(stream, Encoding.UTF8);
            var writer = new StreamWriter(stream, new UTF8Encoding(false)) { NewLine = "\r\n", AutoFlush = true };
            writer.WriteLine("220 127.0.0.1 SMTP sink ready");
            var rcpt = new List<string>();
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                var verb = line.Length >= 4 ? line.Substring(0, 4).ToUpperInvariant() : line.ToUpperInvariant();
                switch (verb)
                {
                    case "EHLO": writer.WriteLine("250-127.0.0.1"); writer.WriteLine("250 8BITMIME"); break;
                    case "HELO": writer.WriteLine("250 127.0.0.1"); break;
                    // The sender address on MAIL is dropped, and RCPT is accepted even when no
                    // MAIL came first, whereas RFC 5321 answers commands sent out of sequence with
                    // 503.
                    case "MAIL": rcpt.Clear(); writer.WriteLine("250 OK"); break;
                    case "RCPT": rcpt.Add(Address(line)); writer.WriteLine("250 OK"); break;
                    case "DATA":
                        if (rcpt.Count == 0) { writer.WriteLine("503 no recipients"); break; }
                        writer.WriteLine("354 end with <CRLF>.<CRLF>");
                        var sb = new StringBuilder();
                        foreach (var r in rcpt) sb.Append("X-Rcpt-To: ").Append(r).Append("\r\n");
                        while ((line = reader.ReadLine()) != null && line != ".")
                            sb.Append(line.StartsWith(".") ? line.Substring(1) : line).Append("\r\n");
                        var n = Interlocked.Increment(ref count);
                        File.WriteAllText(Path.Combine(folder, DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") + "-" + n + ".eml"), sb.ToString());
                        rcpt.Clear();
                        writer.WriteLine("250 OK kept as message " + n);
                        break;
                    case "RSET": rcpt.Clear(); writer.WriteLine("250 OK"); break;
                    case "NOOP": writer.WriteLine("250 OK"); break;
                    case "QUIT": writer.WriteLine("221 bye"); return;
                    default: writer.WriteLine("500 unknown command"); break;
                }
            }
        }
    }

    static string Address(string line)
    {
        int a = line.IndexOf('<'), b = line.IndexOf('>');
        return a >= 0 && b > a ? line.Substring(a + 1, b - a - 1) : line.Substring(line.IndexOf(':') + 1).Trim();
    }
}
