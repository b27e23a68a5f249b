// Stand-in for the PayWay credit card gateway (the HTTPS service that Fendador.PayWay.PayWayAPI posts to).
// Usage: PayWay.exe PORT CERTFILE. Makes its own 2048-bit RSA key pair and writes a self-signed X.509
// certificate (DER) to CERTFILE for the client's certificateFile parameter; listens on http://127.0.0.1:PORT/.
// For each POST it decrypts the X-Signature with its private key and compares it with the SHA-1 digest of the body.
// Rules, answered form-encoded as response.summaryCode/responseCode/text/receiptNo/transactionDate/settlementDate:
//   missing or wrong signature           -> summaryCode 3, responseCode QS (rejected)
//   card.PAN not 12-19 digits or not Luhn -> summaryCode 1, responseCode 14 (declined)
//   card.expiryYear/expiryMonth past      -> summaryCode 1, responseCode 54 (declined)
//   order.amount (cents) not above 0      -> summaryCode 1, responseCode 13 (declined)
//   order.amount above 1000000            -> summaryCode 1, responseCode 51 (declined)
//   otherwise                             -> summaryCode 0, responseCode 08 with a new receiptNo (approved)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;

class Program
{
    static RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(2048);
    static int receiptNo = 1000000;

    static void Main(string[] args)
    {
        File.WriteAllBytes(args[1], Certificate("CN=PayWay stand-in"));
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
        listener.Start();
        Console.WriteLine("PayWay stand-in on port " + args[0] + ", certificate " + args[1]);
        while (true)
        {
            var ctx = listener.GetContext();
            try
            {
                var body = new MemoryStream();
                ctx.Request.InputStream.CopyTo(body);
                var answer = Answer(body.ToArray(), ctx.Request.Headers["X-Signature"]);
                Console.WriteLine(answer);
                var bytes = Encoding.UTF8.GetBytes(answer);
                ctx.Response.ContentType = "application/x-www-form-urlencoded; charset=utf-8";
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            }
            catch (Exception e) { Console.WriteLine(e); ctx.Response.StatusCode = 500; }
            ctx.Response.Close();
        }
    }

    static string Answer(byte[] body, string signature)
    {
        if (!SignatureOk(body, signature))
            return Reply("3", "QS", "Invalid signature", null);
        var p = new Dictionary<string, string>();
        foreach (var pair in Encoding.UTF8.GetString(body).Split('&'))
        {
            var kv = pair.Split(new[] { '=' }, 2);
            p[Decode(kv[0])] = kv.Length > 1 ? Decode(kv[1]) : "";
        }
        string pan = Get(p, "card.PAN"), year = Get(p, "card.expiryYear"), month = Get(p, "card.expiryMonth");
        int y, m;
        long amount;
        if (!Luhn(pan))
            return Reply("1", "14", "Invalid card number", null);
        if (!int.TryParse(year, out y) || !int.TryParse(month, out m) || m < 1 || m > 12
            || (y < 100 ? 2000 + y : y) * 12 + m < DateTime.Now.Year * 12 + DateTime.Now.Month)
            return Reply("1", "54", "Expired card", null);
        if (!long.TryParse(Get(p, "order.amount"), out amount) || amount <= 0)
            return Reply("1", "13", "Invalid amount", null);
        if (amount > 1000000)
            return Reply("1", "51", "Insufficient funds", null);
        return Reply("0", "08", "Honour with identification", (++receiptNo).ToString());
    }

    static bool SignatureOk(byte[] body, string signature)
    {
        try
        {
            // the client drops a leading zero byte, so put it back to the key's length
            var sig = Convert.FromBase64String(signature);
            var full = new byte[256];
            Buffer.BlockCopy(sig, 0, full, full.Length - sig.Length, sig.Length);
            return rsa.Decrypt(full, false).SequenceEqual(SHA1.Create().ComputeHash(body));
        }
        catch (Exception) { return false; }
    }

    static string Reply(string summary, string code, string text, string receipt)
    {
        var now = DateTime.Now;
        var s = "response.summaryCode=" + summary + "&response.responseCode=" + code
            + "&response.text=" + Uri.EscapeDataString(text)
            + "&response.transactionDate=" + Uri.EscapeDataString(now.ToString("dd-MMM-yyyy HH:mm:ss").ToUpper());
        if (receipt != null)
            s += "&response.receiptNo=" + receipt + "&response.settlementDate=" + now.ToString("yyyyMMdd");
        return s;
    }

    static string Get(Dictionary<string, string> p, string key) { string v; return p.TryGetValue(key, out v) ? v : ""; }

    static string Decode(string s) { return Uri.UnescapeDataString(s.Replace('+', ' ')); }

    static bool Luhn(string pan)
    {
        if (pan.Length < 12 || pan.Length > 19 || !pan.All(char.IsDigit)) return false;
        int sum = 0;
        for (int i = 0; i < pan.Length; i++)
        {
            int d = pan[pan.Length - 1 - i] - '0';
            if (i % 2 == 1) d = d * 2 > 9 ? d * 2 - 9 : d * 2;
            sum += d;
        }
        return sum % 10 == 0;
    }

    // A self-signed X.509 v1 certificate holding the public key, in DER, signed with SHA-256 and RSA.
    static byte[] Certificate(string cn)
    {
        var k = rsa.ExportParameters(false);
        var name = Der(0x30, Der(0x31, Der(0x30, Der(0x06, 0x55, 0x04, 0x03), Der(0x0C, Encoding.UTF8.GetBytes(cn.Substring(3))))));
        var sha256Rsa = Der(0x30, Der(0x06, 0x2A, 0x86, 0x48, 0x86, 0xF7, 0x0D, 0x01, 0x01, 0x0B), Der(0x05, new byte[0]));
        var rsaKey = Der(0x30, Der(0x06, 0x2A, 0x86, 0x48, 0x86, 0xF7, 0x0D, 0x01, 0x01, 0x01), Der(0x05, new byte[0]));
        var publicKey = Der(0x30, Int(k.Modulus), Int(k.Exponent));
        var validity = Der(0x30, Time(DateTime.UtcNow.AddDays(-1)), Time(DateTime.UtcNow.AddYears(10)));
        var tbs = Der(0x30, Int(new byte[] { 1 }), sha256Rsa, name, validity, name,
            Der(0x30, rsaKey, Der(0x03, new byte[] { 0 }.Concat(publicKey).ToArray())));
        var signature = rsa.SignData(tbs, "SHA256");
        return Der(0x30, tbs, sha256Rsa, Der(0x03, new byte[] { 0 }.Concat(signature).ToArray()));
    }

    static byte[] Time(DateTime t) { return Der(0x17, Encoding.ASCII.GetBytes(t.ToString("yyMMddHHmmss") + "Z")); }

    static byte[] Int(byte[] v) { return Der(0x02, v[0] >= 0x80 ? new byte[] { 0 }.Concat(v).ToArray() : v); }

    static byte[] Der(byte tag, params byte[] content)
    {
        var len = content.Length < 0x80 ? new[] { (byte)content.Length }
            : content.Length < 0x100 ? new byte[] { 0x81, (byte)content.Length }
            : new byte[] { 0x82, (byte)(content.Length >> 8), (byte)content.Length };
        return new[] { tag }.Concat(len).Concat(content).ToArray();
    }

    static byte[] Der(byte tag, params byte[][] parts) { return Der(tag, parts.SelectMany(x => x).ToArray()); }
}
