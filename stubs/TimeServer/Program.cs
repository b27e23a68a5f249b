// Stand-in for the network time server that TimeCheck.BackgroundCheck asks (SNTP, RFC 4330).
// Usage: TimeServer.exe PORT OFFSETSECONDS. Answers each SNTP request on UDP 127.0.0.1:PORT with this
// machine's clock plus OFFSETSECONDS (which may be negative or fractional), as a stratum 1 server.
using System;
using System.Globalization;
using System.Net;
using System.Net.Sockets;

class Program
{
    static void Main(string[] args)
    {
        var offset = TimeSpan.FromSeconds(double.Parse(args[1], CultureInfo.InvariantCulture));
        var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, int.Parse(args[0])));
        while (true)
        {
            var from = new IPEndPoint(IPAddress.Any, 0);
            var req = udp.Receive(ref from);
            if (req.Length < 48) continue;
            var received = DateTime.UtcNow + offset;
            var res = new byte[48];
            res[0] = (byte)((req[0] & 0x38) | 4); // leap 0, the client's version, mode 4 (server)
            res[1] = 1;
            res[3] = 0xEC; // precision about 1/1000 s
            Array.Copy(new byte[] { (byte)'L', (byte)'O', (byte)'C', (byte)'L' }, 0, res, 12, 4);
            Write(res, 16, received);
            Array.Copy(req, 40, res, 24, 8); // originate = the client's transmit time
            Write(res, 32, received);
            Write(res, 40, DateTime.UtcNow + offset);
            udp.Send(res, res.Length, from);
        }
    }

    // NTP timestamp: seconds since 1900-01-01 UTC (32 bits) and fraction (32 bits), big-endian.
    static void Write(byte[] b, int at, DateTime utc)
    {
        var ticks = (utc - new DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).Ticks;
        var seconds = (ulong)(ticks / TimeSpan.TicksPerSecond);
        var fraction = (ulong)(ticks % TimeSpan.TicksPerSecond) * 0x100000000UL / TimeSpan.TicksPerSecond;
        var v = seconds << 32 | fraction;
        for (int i = 7; i >= 0; i--) { b[at + i] = (byte)v; v >>= 8; }
    }
}
