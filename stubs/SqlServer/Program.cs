// Stand-in for Microsoft SQL Server: listens for TDS 7.4 on 127.0.0.1, accepts any login, and runs each
// SQL batch, sp_executesql call and transaction request on MariaDB through MySqlConnector (one MariaDB
// connection per TDS connection), answering with TDS tokens. T-SQL is rewritten by TSql.cs.
//   mono SqlServerStandIn.exe PORT MARIADBPORT                 serves TDS
//   mono SqlServerStandIn.exe apply FILE MARIADBPORT DATABASE  runs a T-SQL file (batches split at GO lines)
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using MySqlConnector;

namespace SqlServerStandIn
{
    class TdsWriter : MemoryStream
    {
        public TdsWriter B(int v) { WriteByte((byte)v); return this; }
        public TdsWriter U16(int v) { return B(v).B(v >> 8); }
        public TdsWriter U32(long v) { return U16((int)v).U16((int)(v >> 16)); }
        public TdsWriter U64(long v) { return U32(v).U32(v >> 32); }
        public TdsWriter Raw(byte[] b) { Write(b, 0, b.Length); return this; }
        public TdsWriter BV(string s) { return B(s.Length).Raw(Encoding.Unicode.GetBytes(s)); }
        public TdsWriter US(string s) { return U16(s.Length).Raw(Encoding.Unicode.GetBytes(s)); }
        public TdsWriter Token(int token, TdsWriter body) { return B(token).U16((int)body.Length).Raw(body.ToArray()); }
    }

    class Session
    {
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        static readonly Encoding Ansi = Encoding.GetEncoding(1252);
        const int More = 1, Error = 2, Count = 0x10;
        readonly Stream net;
        MySqlConnection db;
        int packetSize = 4096;
        long tranId;
        bool inTran, fmtOnly, browse, noCount;
        public string LastError;

        public Session(Stream s) { net = s; }

        public static void Main(string[] a)
        {
            Port = int.Parse(a[a[0] == "apply" ? 2 : 1]);
            if (a[0] == "apply")
            {
                var s = new Session(null);
                s.Open(a[3]);
                foreach (var batch in Regex.Split(File.ReadAllText(a[1]), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                {
                    s.Run(batch, new TdsWriter());
                    if (s.LastError != null) { Console.Error.WriteLine(s.LastError); Environment.Exit(1); }
                }
                return;
            }
            var l = new TcpListener(IPAddress.Loopback, int.Parse(a[0]));
            l.Start();
            while (true)
            {
                var c = l.AcceptTcpClient();
                new Thread(() => { try { new Session(c.GetStream()).Serve(); } catch (Exception e) { Console.WriteLine(e.Message); } finally { c.Close(); } }) { IsBackground = true }.Start();
            }
        }
        static int Port;

        void Open(string database)
        {
            var cs = new MySqlConnectionStringBuilder { Server = "127.0.0.1", Port = (uint)Port, UserID = "root", GuidFormat = MySqlGuidFormat.Char36, IgnoreCommandTransaction = true, DefaultCommandTimeout = 120 };
            if (database != "" && !database.Equals("master", StringComparison.OrdinalIgnoreCase)) cs.Database = database;
            db = new MySqlConnection(cs.ConnectionString);
            db.Open();
            new MySqlCommand("SET SESSION innodb_strict_mode = 0", db).ExecuteNonQuery();
        }

        void Serve()
        {
            try
            {
                byte type, status;
                byte[] m;
                while ((m = Read(out type, out status)) != null)
                {
                    var o = new TdsWriter();
                    // A reset only rolls back an open transaction and clears the three options
                    // tracked here, while SQL Server's reset also restores its other session
                    // settings and drops temporary objects.
                    if ((status & 8) != 0 && inTran) { Sql("ROLLBACK"); inTran = false; } // reset-connection flags
                    if ((status & 0x18) != 0) fmtOnly = browse = noCount = false;
                    if (type == 18) PreLogin(o);
                    else if (type == 16) Login(m, o);
                    else if (type == 1) { int h = BitConverter.ToInt32(m, 0); Run(Encoding.Unicode.GetString(m, h, m.Length - h), o); }
                    else if (type == 3) { Rpc(new BinaryReader(new MemoryStream(m)), o); fmtOnly = browse = false; } // Mono's SqlClient sends no reset after FillSchema's RPC
                    else if (type == 14) Tran(new BinaryReader(new MemoryStream(m)), o);
                    else if (type == 6) Done(o, 0xFD, 0x20, 0, 0);
                    else Done(o, 0xFD, Error, 0, 0);
                    Send(o);
                }
            }
            finally { if (db != null) db.Dispose(); }
        }

        byte[] Read(out byte type, out byte status)
        {
            var ms = new MemoryStream();
            type = status = 0;
            for (bool first = true; ; first = false)
            {
                byte[] h = Full(8), body = h == null ? null : Full((h[2] << 8 | h[3]) - 8);
                if (body == null) return null;
                if (first) { type = h[0]; status = h[1]; }
                ms.Write(body, 0, body.Length);
                if ((h[1] & 1) != 0) return ms.ToArray();
            }
        }

        byte[] Full(int n)
        {
            var b = new byte[n];
            for (int r = 0, k; r < n; r += k) if ((k = net.Read(b, r, n - r)) <= 0) return null;
            return b;
        }

        void Send(TdsWriter o)
        {
            var data = o.ToArray(); 
            int pos = 0, max = packetSize - 8;
            byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - pos);
                bool last = pos + n == data.Length;
                // Every response packet carries session id 51 in its header on every connection,
                // while SQL Server reports each session's own id.
                net.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 51, id++, 0 }, 0, 8);
                net.Write(data, pos, n);
                pos += n;
            } while (pos < data.Length);
            net.Flush();
        }

        // PRELOGIN answer: VERSION 11.0.2100, ENCRYPTION = NOT_SUP (no TLS), INSTOPT, MARS off.
        static void PreLogin(TdsWriter o) { o.Raw(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 11, 0, 0x08, 0x34, 0, 0, 2, 0, 0 }); }

        void Login(byte[] m, TdsWriter o)
        {
            // Only the packet size and database are read from the login record. The user name and
            // password are never checked and MariaDB is always opened as root, whereas SQL Server
            // rejects bad credentials.
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            string database = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), 2 * BitConverter.ToUInt16(m, 70));
            try { Open(database); }
            catch (Exception e) { Err(o, 4060, e.Message); Done(o, 0xFD, Error, 0, 0); return; }
            if (database == "") database = "master";
            o.Token(0xE3, new TdsWriter().B(1).BV(database).BV("master"));
            o.Token(0xE3, new TdsWriter().B(7).B(5).Raw(Collation).B(0));
            o.Token(0xE3, new TdsWriter().B(4).BV(packetSize.ToString()).BV("4096"));
            o.Token(0xAD, new TdsWriter().B(1).B(0x74).B(0).B(0).B(4).BV("Microsoft SQL Server").B(11).B(0).B(0x08).B(0x34));
            Done(o, 0xFD, 0, 0, 0);
        }

        // Transaction manager request: BeginTransaction, Commit, Rollback of SqlConnection.
        void Tran(BinaryReader r, TdsWriter o)
        {
            r.BaseStream.Position = r.ReadInt32();
            int kind = r.ReadUInt16();
            try
            {
                // Only begin, commit and rollback have an effect. The isolation level and
                // transaction name in the request are not read, and any other request kind, such
                // as a save point, just gets a DONE, while SQL Server carries it out.
                if (kind == 5) { Sql("START TRANSACTION"); inTran = true; o.Token(0xE3, new TdsWriter().B(8).B(8).U64(++tranId).B(0)); }
                else if (kind == 7 || kind == 8)
                {
                    Sql(kind == 7 ? "COMMIT" : "ROLLBACK");
                    inTran = false;
                    o.Token(0xE3, new TdsWriter().B(kind == 7 ? 9 : 10).B(0).B(8).U64(tranId));
                }
                Done(o, 0xFD, 0, 0, 0);
            }
            catch (MySqlException e) { Err(o, e.Number, e.Message); Done(o, 0xFD, Error, 0, 0); }
        }

        void Sql(string s) { new MySqlCommand(s, db).ExecuteNonQuery(); }

        // RPC: sp_executesql (statement, parameter declarations, parameters) and sp_reset_connection.
        void Rpc(BinaryReader r, TdsWriter o)
        {
            r.BaseStream.Position = r.ReadInt32();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                int len = r.ReadUInt16();
                // Only procedure id 10 is recognised. Any other stored procedure except
                // sp_executesql and sp_reset_connection gets error 2812, whereas SQL Server runs
                // them.
                string proc = len == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(r.ReadBytes(2 * len));
                r.ReadUInt16();
                var ps = new List<MySqlParameter>();
                for (int b; (b = r.BaseStream.ReadByte()) >= 0; )
                {
                    if (b == 0x80 || b >= 0xFE) break; // next RPC of the same request
                    string name = Encoding.Unicode.GetString(r.ReadBytes(2 * b));
                    // The parameter status byte is skipped, so output parameters are never sent
                    // back, and the return status written later is always 0. SQL Server returns
                    // RETURNVALUE tokens and the procedure's own status.
                    r.ReadByte();
                    ps.Add(new MySqlParameter(name, Value(r)));
                }
                if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) && ps.Count > 0)
                    Run((string)ps[0].Value, o, true, ps.Skip(2));
                else if (proc.Equals("sp_reset_connection", StringComparison.OrdinalIgnoreCase)) { o.B(0x79).U32(0); Done(o, 0xFE, 0, 0, 0); }
                else { Err(o, 2812, "Could not find stored procedure '" + proc + "'."); Done(o, 0xFE, Error, 0, 0); }
            }
        }

        // Reads one RPC parameter value (TYPE_INFO then data) as a .NET value.
        static object Value(BinaryReader r)
        {
            int t = r.ReadByte(), scale = 0, len;
            if (t == 0x1F) return DBNull.Value;
            bool lng = t == 0x22 || t == 0x23 || t == 0x63, uni = t == 0xE7 || t == 0xEF || t == 0x63;
            bool chars = uni || t == 0xA7 || t == 0xAF || t == 0x23;
            byte[] d;
            if (lng || chars || t == 0xA5 || t == 0xAD) // text, ntext, image, (n)(var)char, (var)binary
            {
                int max = lng ? r.ReadInt32() : r.ReadUInt16();
                if (chars) r.ReadBytes(5); // collation
                if (max == 0xFFFF && !lng)
                {
                    if (r.ReadUInt64() == ulong.MaxValue) return DBNull.Value;
                    var ms = new MemoryStream();
                    for (int k; (k = r.ReadInt32()) > 0;) ms.Write(r.ReadBytes(k), 0, k);
                    d = ms.ToArray();
                }
                else
                {
                    len = lng ? r.ReadInt32() : r.ReadUInt16();
                    if (len == -1 || len == 0xFFFF && !lng) return DBNull.Value;
                    d = r.ReadBytes(len);
                }
                return !chars ? (object)d : (uni ? Encoding.Unicode : Ansi).GetString(d);
            }
            int f = "\x30\x32\x34\x38\x3B\x3A\x7A\x3E\x3D\x3C\x7F".IndexOf((char)t);
            if (f >= 0) d = r.ReadBytes(len = f < 2 ? 1 : f < 3 ? 2 : f < 7 ? 4 : 8); // fixed-length types
            else
            {
                if (t >= 0x29 && t <= 0x2B) scale = r.ReadByte(); // time, datetime2, datetimeoffset: scale only
                else if (t != 0x28) r.ReadByte(); // max length (date has none)
                if (t == 0x6A || t == 0x6C) { r.ReadByte(); scale = r.ReadByte(); }
                if ((len = r.ReadByte()) == 0) return DBNull.Value;
                d = r.ReadBytes(len);
            }
            switch (t)
            {
                case 0x24: return new Guid(d);
                case 0x32: case 0x68: return d[0] != 0;
                case 0x30: case 0x34: case 0x38: case 0x7F: case 0x26:
                    return len == 1 ? d[0] : len == 2 ? BitConverter.ToInt16(d, 0) : len == 4 ? BitConverter.ToInt32(d, 0) : (object)BitConverter.ToInt64(d, 0);
                case 0x3B: case 0x3E: case 0x6D: return len == 4 ? BitConverter.ToSingle(d, 0) : (object)BitConverter.ToDouble(d, 0);
                case 0x3C: case 0x7A: case 0x6E:
                    return (len == 4 ? BitConverter.ToInt32(d, 0) : (long)BitConverter.ToInt32(d, 0) << 32 | BitConverter.ToUInt32(d, 4)) / 10000m;
                case 0x3D: case 0x3A: case 0x6F:
                    return len == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                        : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds((int)(BitConverter.ToUInt32(d, 4) / 0.3 + 0.5));
                case 0x6A: case 0x6C:
                    decimal v = (decimal)new BigInteger(d.Skip(1).Concat(new byte[1]).ToArray()) / (decimal)BigInteger.Pow(10, scale);
                    return d[0] == 1 ? v : -v;
                default: // date, time, datetime2, datetimeoffset
                    int tl = t == 0x28 ? 0 : scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    long ticks = (long)(new BigInteger(d.Take(tl).Concat(new byte[1]).ToArray()) * BigInteger.Pow(10, 7 - scale));
                    if (t == 0x29) return new TimeSpan(ticks);
                    var dt = new DateTime(1, 1, 1).AddDays(d[tl] | d[tl + 1] << 8 | d[tl + 2] << 16).AddTicks(ticks);
                    return t == 0x2B ? dt.AddMinutes(BitConverter.ToInt16(d, tl + 3)) : dt;
            }
        }

        // Runs a batch (or the statement of sp_executesql) and writes its results, counts and errors.
        void Run(string batch, TdsWriter o, bool proc = false, IEnumerable<MySqlParameter> ps = null)
        {
            int doneTok = proc ? 0xFF : 0xFD;
            LastError = null;
            try
            {
                foreach (var st in TSql.Statements(batch))
                {
                    Console.WriteLine(st);
                    var set = Regex.Match(st, @"^SET\s+(\w+)\s*(\w*)", RegexOptions.IgnoreCase);
                    if (set.Success && !set.Groups[1].Value.Equals("TRANSACTION", StringComparison.OrdinalIgnoreCase))
                    {
                        bool on = set.Groups[2].Value.Equals("ON", StringComparison.OrdinalIgnoreCase);
                        switch (set.Groups[1].Value.ToUpperInvariant()) { case "FMTONLY": fmtOnly = on; break; case "NO_BROWSETABLE": browse = on; break; case "NOCOUNT": noCount = on; break; }
                        continue; // other SET options of SQL Server have no MariaDB meaning here
                    }
                    string verb = Regex.Match(st, @"^\w+").Value.ToUpperInvariant();
                    // Under FMTONLY the other statements are skipped, but a SELECT really runs and
                    // Result drops its rows, while SQL Server executes nothing and returns
                    // metadata only.
                    if (fmtOnly && verb != "SELECT") continue;
                    var cmd = new MySqlCommand(st, db);
                    foreach (var p in ps ?? new MySqlParameter[0]) cmd.Parameters.Add(new MySqlParameter(p.ParameterName, p.Value));
                    using (var rd = cmd.ExecuteReader())
                    {
                        bool rows = false;
                        do if (rd.FieldCount > 0) { rows = true; Done(o, doneTok, More | (noCount ? 0 : Count), 0xC1, Result(rd, o)); }
                        while (rd.NextResult());
                        int cur = verb == "INSERT" ? 0xC3 : verb == "DELETE" ? 0xC4 : verb == "UPDATE" ? 0xC5 : 0;
                        if (!rows) Done(o, doneTok, More | (cur != 0 && !noCount ? Count : 0), cur, rd.RecordsAffected);
                    }
                    if (verb == "START") inTran = true;
                    else if (verb == "COMMIT" || verb == "ROLLBACK") inTran = false;
                    else if (inTran && Regex.IsMatch(verb, "^(CREATE|DROP|ALTER|TRUNCATE|RENAME)$")) Sql("START TRANSACTION"); // MariaDB committed implicitly
                }
            }
            catch (Exception e)
            {
                LastError = e.Message;
                Console.WriteLine("error: " + e.Message);
                Err(o, e is MySqlException me ? me.Number : 50000, e.Message);
                if (proc) { o.B(0x79).U32(0); Done(o, 0xFE, Error, 0, 0); } else Done(o, 0xFD, Error, 0, 0);
                return;
            }
            if (proc) { o.B(0x79).U32(0); Done(o, 0xFE, 0, 0, 0); } else Done(o, 0xFD, 0, 0, 0);
        }

        static void Done(TdsWriter o, int token, int status, int cmd, long rows) { o.B(token).U16(status).U16(cmd).U64(Math.Max(0, rows)); }

        void Err(TdsWriter o, int number, string msg) { o.Token(0xAA, new TdsWriter().U32(number).B(1).B(16).US(msg).BV("StandIn").BV("").U32(1)); }

        // Column kinds: uniqueidentifier, bit, tinyint, smallint, int, bigint, float, real, datetime (with their
        // nullable and fixed TDS types and lengths), then 'd' decimal, 'x' varbinary, 'n' nvarchar.
        const string Kinds = "gbtsilfrw";
        static readonly int[] NType = { 0x24, 0x68, 0x26, 0x26, 0x26, 0x26, 0x6D, 0x6D, 0x6F }, Len = { 16, 1, 1, 2, 4, 8, 8, 4, 8 }, FType = { 0, 0x32, 0x30, 0x34, 0x38, 0x7F, 0x3E, 0x3B, 0x3D };
        static readonly Dictionary<Type, char> KindOf = new Dictionary<Type, char> { { typeof(Guid), 'g' }, { typeof(bool), 'b' }, { typeof(byte), 't' },
            { typeof(sbyte), 's' }, { typeof(short), 's' }, { typeof(ushort), 'i' }, { typeof(int), 'i' }, { typeof(uint), 'l' }, { typeof(long), 'l' }, { typeof(ulong), 'l' },
            { typeof(double), 'f' }, { typeof(float), 'r' }, { typeof(DateTime), 'w' }, { typeof(decimal), 'd' }, { typeof(byte[]), 'x' } };

        // Writes COLMETADATA (and, in browse mode, TABNAME and COLINFO for key information) and the rows.
        int Result(MySqlDataReader rd, TdsWriter o)
        {
            var schema = rd.GetSchemaTable();
            int n = rd.FieldCount;
            var rows = new List<object[]>();
            while (rd.Read()) { var v = new object[n]; rd.GetValues(v); if (!fmtOnly) rows.Add(v); }
            var kinds = new char[n];
            var sizes = new int[n];
            var fixd = new bool[n];
            var tables = new List<string>();
            o.B(0x81).U16(n);
            for (int i = 0; i < n; i++)
            {
                var c = schema.Rows[i];
                string table = c["BaseTableName"] as string ?? "";
                if (table != "" && !tables.Contains(table)) tables.Add(table);
                int size = c["ColumnSize"] is int cs ? cs : 0;
                char k = KindOf.TryGetValue(rd.GetFieldType(i), out k) ? k : 'n';
                // Column types follow the reader's .NET types, and a BIGINT with no base table is
                // narrowed to int when every value fits, whereas SQL Server types a column by its
                // declaration.
                if (k == 'l' && table == "" && rows.All(v => v[i] is DBNull || (long)v[i] == (int)(long)v[i])) k = 'i'; // COUNT(*) is int in SQL Server
                bool nullable = !(c["AllowDBNull"] is bool nul && !nul) || rows.Any(v => v[i] is DBNull);
                int j = Kinds.IndexOf(k);
                kinds[i] = k;
                fixd[i] = j > 0 && !nullable; // SqlClient reads a column not flagged nullable as its fixed-length type
                o.U32(0).U16((nullable ? 1 : 0) | 0x08 | (c["IsAutoIncrement"] is bool ai && ai ? 0x10 : 0));
                if (j >= 0) { if (fixd[i]) o.B(FType[j]); else o.B(NType[j]).B(Len[j]); }
                else if (k == 'd')
                {
                    int scale = sizes[i] = Math.Min(28, c["NumericScale"] is int sc ? sc : 0);
                    o.B(0x6A).B(17).B(Math.Max(scale + 1, Math.Min(38, c["NumericPrecision"] is int pr ? pr : 38))).B(scale);
                }
                else if (k == 'x') o.B(0xA5).U16(sizes[i] = size > 0 && size <= 8000 ? size : 0xFFFF);
                else o.B(0xE7).U16(sizes[i] = size > 0 && size <= 4000 ? size * 2 : 0xFFFF).Raw(Collation);
                o.BV(rd.GetName(i));
            }
            if (browse)
            {
                var tn = new TdsWriter();
                foreach (var t in tables) tn.B(1).US(t);
                o.Token(0xA4, tn);
                var ci = new TdsWriter();
                for (int i = 0; i < n; i++)
                {
                    var c = schema.Rows[i];
                    string table = c["BaseTableName"] as string ?? "", bcol = c["BaseColumnName"] as string ?? "";
                    bool diff = bcol != "" && bcol != rd.GetName(i);
                    ci.B(i + 1).B(tables.IndexOf(table) + 1).B((table == "" ? 4 : 0) | (c["IsKey"] is bool key && key ? 8 : 0) | (diff ? 0x20 : 0));
                    if (diff) ci.BV(bcol);
                }
                o.Token(0xA5, ci);
            }
            foreach (var v in rows)
            {
                o.B(0xD1);
                for (int i = 0; i < n; i++) Cell(o, kinds[i], sizes[i], fixd[i], v[i]);
            }
            return rows.Count;
        }

        static void Cell(TdsWriter o, char k, int size, bool fixd, object v)
        {
            int j = Kinds.IndexOf(k);
            if (v is DBNull) { if (size == 0xFFFF) o.U64(-1); else if (k == 'x' || k == 'n') o.U16(0xFFFF); else o.B(0); return; }
            if (j >= 0 && !fixd) o.B(Len[j]); // nullable types carry their length
            switch (k)
            {
                case 'g': o.Raw(((Guid)v).ToByteArray()); break;
                case 'b': case 't': o.B(Convert.ToByte(v)); break;
                case 's': o.U16(Convert.ToInt16(v)); break;
                case 'i': o.U32(Convert.ToInt32(v)); break;
                case 'l': o.U64(Convert.ToInt64(v)); break;
                case 'f': o.Raw(BitConverter.GetBytes(Convert.ToDouble(v))); break;
                case 'r': o.Raw(BitConverter.GetBytes(Convert.ToSingle(v))); break;
                case 'w':
                    var dt = (DateTime)v;
                    int days = (int)(dt.Date - new DateTime(1900, 1, 1)).TotalDays, ticks = (int)(dt.TimeOfDay.Ticks / 10000 * 0.3 + 0.5);
                    if (ticks >= 300 * 86400) { days++; ticks = 0; }
                    o.U32(days).U32(ticks);
                    break;
                case 'd':
                    var m = decimal.Round((decimal)v, size);
                    int[] bits = decimal.GetBits(m);
                    var mant = (new BigInteger((uint)bits[2]) << 64 | new BigInteger((uint)bits[1]) << 32 | (uint)bits[0]) * BigInteger.Pow(10, size - (bits[3] >> 16 & 0xFF));
                    o.B(17).B(m < 0 ? 0 : 1).Raw(mant.ToByteArray().Concat(new byte[16]).Take(16).ToArray());
                    break;
                default:
                    var b = k == 'x' ? (byte[])v : Encoding.Unicode.GetBytes(Convert.ToString(v));
                    if (size != 0xFFFF) { o.U16(b.Length).Raw(b); break; }
                    o.U64(b.Length);
                    if (b.Length > 0) o.U32(b.Length).Raw(b);
                    o.U32(0);
                    break;
            }
        }
    }
}
