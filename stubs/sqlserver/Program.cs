// Stand-in for SQL Server, for this project's programs (their SqlClient connections).
// A small TDS 7.x server on 127.0.0.1: answers PRELOGIN without encryption (ENCRYPT_NOT_SUP), accepts
// any SQL login, keeps one SQLite file per catalog (Initial Catalog, case-insensitive) in the data
// folder, and runs SQL batches and sp_executesql RPCs there after rewriting the T-SQL (Tsql.cs).
// Result sets carry SQL Server column types taken from the declared column types.
//   serve:  SqlServerStub [--port N] [--data DIR]            (defaults: 1433, ./sqldata)
//   load:   SqlServerStub [--data DIR] --load CATALOG FILE.sql (batches split on GO lines)
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;

namespace SqlServerStub;

static class Program
{
    static string dataDir = "sqldata";

    static int Main(string[] args)
    {
        int port = 1433; string cat = null, file = null;
        for (int i = 0; i < args.Length; i++)
            switch (args[i])
            {
                case "--port": port = int.Parse(args[++i]); break;
                case "--data": dataDir = args[++i]; break;
                case "--load": cat = args[++i]; file = args[++i]; break;
            }
        if (cat != null)
        {
            using var db = new Db(dataDir, cat);
            var batches = System.Text.RegularExpressions.Regex.Split(File.ReadAllText(file), @"^[ \t]*GO[ \t]*\r?$",
                System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            foreach (var b in batches)
                try { db.Run(b, new Dictionary<string, object>(), new List<Res>()); }
                catch (Exception e) { Console.Error.WriteLine($"{file}: {e.Message}\n{b.Trim()}"); return 1; }
            return 0;
        }
        var l = new TcpListener(IPAddress.Loopback, port);
        l.Start();
        Console.WriteLine($"SqlServerStub listening on 127.0.0.1:{port}, data in {Path.GetFullPath(dataDir)}");
        while (true)
        {
            var c = l.AcceptTcpClient();
            new Thread(() => Serve(c)) { IsBackground = true }.Start();
        }
    }

    static void Serve(TcpClient c)
    {
        Db db = null;
        try
        {
            c.NoDelay = true;
            var s = c.GetStream();
            while (Read(s) is var (type, data))
            {
                var ms = new MemoryStream(); var w = new BinaryWriter(ms);
                switch (type)
                {
                    case 0x12: w.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF,
                        12, 0, 0x07, 0xD0, 0, 0, 2, 0, 0 }); break; // VERSION, ENCRYPTION=NOT_SUP, INSTOPT, MARS off
                    case 0x10: db?.Dispose(); db = Login(w, data); break;
                    case 0x01: Batch(w, db, Encoding.Unicode.GetString(data, Skip(data), data.Length - Skip(data))); break;
                    case 0x03: Rpc(w, db, data); break;
                    default: Done(w, 0xFD, (ushort)(type == 6 ? 0x20 : 0), 0, 0); break; // attention, others
                }
                Send(s, ms.ToArray());
            }
        }
        catch (Exception e) { Console.Error.WriteLine("connection: " + e.Message); }
        finally { db?.Dispose(); c.Close(); }
    }

    static (byte, byte[])? Read(Stream s)
    {
        var ms = new MemoryStream(); var h = new byte[8];
        while (true)
        {
            if (s.ReadAtLeast(h, 8, false) < 8) return null;
            int len = (h[2] << 8 | h[3]) - 8;
            var b = new byte[len];
            if (s.ReadAtLeast(b, len, false) < len) return null;
            ms.Write(b);
            if ((h[1] & 1) != 0) return (h[0], ms.ToArray());
        }
    }

    static void Send(Stream s, byte[] body)
    {
        int off = 0; byte id = 1;
        do
        {
            int n = Math.Min(4096 - 8, body.Length - off);
            bool last = off + n >= body.Length;
            s.Write(new byte[] { 4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0 });
            s.Write(body, off, n);
            off += n;
        } while (off < body.Length);
        s.Flush();
    }

    // ALL_HEADERS (TDS 7.2+) in front of batch and RPC requests.
    static int Skip(byte[] d) => d.Length >= 4 && BitConverter.ToUInt32(d, 0) is var n && n >= 4 && n <= d.Length ? (int)n : 0;

    static readonly byte[] Coll = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS

    static Db Login(BinaryWriter w, byte[] d)
    {
        string cat = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2);
        if (cat == "") cat = "master";
        var db = new Db(dataDir, cat);
        Env(w, 1, cat, "master");
        w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7); w.Write((byte)5); w.Write(Coll); w.Write((byte)0);
        Env(w, 4, "4096", "4096");
        const string pn = "SqlServerStub";
        w.Write((byte)0xAD); w.Write((ushort)(10 + pn.Length * 2)); w.Write((byte)1);
        w.Write(new byte[] { 0x74, 0, 0, 4 }); BVar(w, pn); w.Write(new byte[] { 12, 0, 0x07, 0xD0 });
        Done(w, 0xFD, 0, 0, 0);
        return db;
    }

    static void Env(BinaryWriter w, byte type, string nv, string ov)
    {
        w.Write((byte)0xE3); w.Write((ushort)(3 + 2 * (nv.Length + ov.Length))); w.Write(type); BVar(w, nv); BVar(w, ov);
    }

    static void BVar(BinaryWriter w, string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    static void Done(BinaryWriter w, byte tok, ushort status, byte cmd, long count)
    {
        w.Write(tok); w.Write(status); w.Write((ushort)cmd); w.Write(count);
    }

    static void Batch(BinaryWriter w, Db db, string sql)
    {
        var rs = new List<Res>(); string err = null;
        try { db.Run(sql, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), rs); }
        catch (Exception e) { err = e.Message; Console.Error.WriteLine($"error: {err}\n  in: {sql}"); }
        Write(w, rs, err, false);
    }

    static void Rpc(BinaryWriter w, Db db, byte[] data)
    {
        var rs = new List<Res>(); string err = null;
        try
        {
            var r = new BinaryReader(new MemoryStream(data, Skip(data), data.Length - Skip(data)));
            int nl = r.ReadUInt16();
            string proc = nl == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(r.ReadBytes(nl * 2));
            r.ReadUInt16();
            if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                throw new Exception($"Could not find stored procedure '{proc}'.");
            var ps = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            string sql = null; int k = 0;
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                int n = r.ReadByte();
                if (n >= 0x80) break;
                string name = Encoding.Unicode.GetString(r.ReadBytes(n * 2));
                byte status = r.ReadByte();
                object v = ReadVal(r);
                if (k++ == 0) sql = v as string;
                else if (k > 2 && (status & 2) == 0) ps[name] = v;
            }
            try { db.Run(sql, ps, rs); }
            catch (Exception e) { Console.Error.WriteLine($"error: {e.Message}\n  in: {sql}"); throw; }
        }
        catch (Exception e) { err = e.Message; }
        Write(w, rs, err, true);
    }

    static void Write(BinaryWriter w, List<Res> rs, string err, bool rpc)
    {
        for (int k = 0; k < rs.Count; k++)
        {
            var r = rs[k];
            if (r.Cols != null) Rows(w, r);
            bool more = rpc || err != null || k < rs.Count - 1;
            Done(w, (byte)(rpc ? 0xFF : 0xFD), (ushort)((r.Cmd != 0 ? 0x10 : 0) | (more ? 1 : 0)), r.Cmd, r.Count);
        }
        if (err != null)
        {
            if (err.Length > 2000) err = err[..2000];
            w.Write((byte)0xAA); w.Write((ushort)(4 + 1 + 1 + 2 + err.Length * 2 + 1 + 8 + 1 + 4));
            w.Write(50000); w.Write((byte)1); w.Write((byte)16);
            w.Write((ushort)err.Length); w.Write(Encoding.Unicode.GetBytes(err));
            BVar(w, "stub"); w.Write((byte)0); w.Write(1);
        }
        if (rpc) { w.Write((byte)0x79); w.Write(0); Done(w, 0xFE, (ushort)(err != null ? 2 : 0), 0, 0); }
        else if (err != null) Done(w, 0xFD, 2, 0, 0);
        else if (rs.Count == 0) Done(w, 0xFD, 0, 0, 0);
    }

    // ---- result sets ----
    static void Rows(BinaryWriter w, Res r)
    {
        w.Write((byte)0x81); w.Write((ushort)r.Cols.Length);
        foreach (var c in r.Cols)
        {
            w.Write(0); w.Write((ushort)1);
            switch (c.T)
            {
                case 'i': w.Write((byte)0x26); w.Write((byte)c.Len); break;
                case 'd': w.Write((byte)0x6A); w.Write((byte)c.Len); w.Write((byte)c.P); w.Write((byte)c.S); break;
                case 'f': w.Write((byte)0x6D); w.Write((byte)c.Len); break;
                case 't': w.Write((byte)0x6F); w.Write((byte)8); break;
                case 'b': w.Write((byte)0x68); w.Write((byte)1); break;
                default: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Coll); break;
            }
            var name = c.Name.Length > 128 ? c.Name[..128] : c.Name;
            BVar(w, name);
        }
        foreach (var row in r.Rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < row.Length; i++) Val(w, r.Cols[i], row[i]);
        }
    }

    static void Val(BinaryWriter w, Col c, object v)
    {
        switch (c.T)
        {
            case 'i':
                if (Conv.ToLong(v) is not long l) { w.Write((byte)0); return; }
                w.Write((byte)c.Len);
                w.Write(BitConverter.GetBytes(l), 0, c.Len);
                return;
            case 'd':
                decimal m;
                try { if (Conv.ToDec(v) is not decimal x) { w.Write((byte)0); return; } m = Math.Round(x, c.S, MidpointRounding.AwayFromZero); }
                catch { w.Write((byte)0); return; }
                w.Write((byte)c.Len); w.Write((byte)(m < 0 ? 0 : 1));
                var bits = decimal.GetBits(m);
                var mag = new BigInteger(bits[0] & 0xFFFFFFFFL) | new BigInteger(bits[1] & 0xFFFFFFFFL) << 32 | new BigInteger(bits[2] & 0xFFFFFFFFL) << 64;
                mag *= BigInteger.Pow(10, c.S - ((bits[3] >> 16) & 0xFF));
                var mb = new byte[c.Len - 1];
                mag.ToByteArray(true).AsSpan(0, Math.Min(mb.Length, mag.GetByteCount(true))).CopyTo(mb);
                w.Write(mb);
                return;
            case 'f':
                if (Conv.ToDbl(v) is not double f) { w.Write((byte)0); return; }
                w.Write((byte)c.Len);
                if (c.Len == 4) w.Write((float)f); else w.Write(f);
                return;
            case 't':
                if (Conv.ToDt(v) is not DateTime t) { w.Write((byte)0); return; }
                var ticks = (long)Math.Round(t.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                int days = (t.Date - new DateTime(1900, 1, 1)).Days;
                if (ticks >= 300L * 86400) { ticks = 0; days++; }
                w.Write((byte)8); w.Write(days); w.Write((uint)ticks);
                return;
            case 'b':
                if (Conv.ToLong(v) is not long b) { w.Write((byte)0); return; }
                w.Write((byte)1); w.Write((byte)(b != 0 ? 1 : 0));
                return;
            default:
                if (v == null) { w.Write(ulong.MaxValue); return; }
                var bs = Encoding.Unicode.GetBytes(Conv.ToStr(v));
                w.Write((ulong)bs.Length);
                if (bs.Length > 0) { w.Write(bs.Length); w.Write(bs); }
                w.Write(0);
                return;
        }
    }

    // ---- RPC parameter values ----
    static object ReadVal(BinaryReader r)
    {
        byte t = r.ReadByte();
        switch (t)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    r.ReadByte(); int l = r.ReadByte();
                    if (l == 0) return null;
                    var b = r.ReadBytes(l);
                    return t switch
                    {
                        0x26 => l == 1 ? b[0] : l == 2 ? BitConverter.ToInt16(b) : l == 4 ? BitConverter.ToInt32(b) : BitConverter.ToInt64(b),
                        0x68 => b[0] != 0,
                        0x6D => l == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                        0x6E => (l == 4 ? BitConverter.ToInt32(b) : ((long)BitConverter.ToInt32(b) << 32 | BitConverter.ToUInt32(b, 4))) / 10000m,
                        0x6F => l == 8 ? Dt300(BitConverter.ToInt32(b), BitConverter.ToUInt32(b, 4))
                                       : new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                        _ => new Guid(b).ToString(),
                    };
                }
            case 0x6A: case 0x6C:
                {
                    r.ReadBytes(2); int sc = r.ReadByte(); int l = r.ReadByte();
                    if (l == 0) return null;
                    int sign = r.ReadByte();
                    var d = (decimal)new BigInteger(r.ReadBytes(l - 1), true) / (decimal)BigInteger.Pow(10, sc);
                    return sign == 1 ? d : -d;
                }
            case 0x30: return r.ReadByte();
            case 0x34: return r.ReadInt16();
            case 0x38: return r.ReadInt32();
            case 0x7F: return r.ReadInt64();
            case 0x32: return r.ReadByte() != 0;
            case 0x3B: return r.ReadSingle();
            case 0x3E: return r.ReadDouble();
            case 0x3D: return Dt300(r.ReadInt32(), r.ReadUInt32());
            case 0x28: case 0x2A:
                {
                    int sc = t == 0x2A ? r.ReadByte() : 0; int l = r.ReadByte();
                    if (l == 0) return null;
                    var b = r.ReadBytes(l); var tb = new byte[8]; Array.Copy(b, tb, l - 3);
                    long units = BitConverter.ToInt64(tb);
                    int days = b[l - 3] | b[l - 2] << 8 | b[l - 1] << 16;
                    return new DateTime(1, 1, 1).AddDays(days).AddTicks(units * (long)Math.Pow(10, 7 - sc));
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = r.ReadUInt16();
                    if (t != 0xA5 && t != 0xAD) r.ReadBytes(5);
                    byte[] b;
                    if (max == 0xFFFF)
                    {
                        if (r.ReadUInt64() == ulong.MaxValue) return null;
                        var ms = new MemoryStream();
                        for (int n; (n = r.ReadInt32()) != 0;) ms.Write(r.ReadBytes(n));
                        b = ms.ToArray();
                    }
                    else { int l = r.ReadUInt16(); if (l == 0xFFFF) return null; b = r.ReadBytes(l); }
                    return t is 0xE7 or 0xEF ? Encoding.Unicode.GetString(b) : t is 0xA7 or 0xAF ? Encoding.Latin1.GetString(b) : b;
                }
            case 0x63: case 0x23: case 0x22:
                {
                    r.ReadInt32(); if (t != 0x22) r.ReadBytes(5);
                    int l = r.ReadInt32();
                    if (l < 0) return null;
                    var b = r.ReadBytes(l);
                    return t == 0x63 ? Encoding.Unicode.GetString(b) : t == 0x23 ? Encoding.Latin1.GetString(b) : b;
                }
            default: throw new Exception($"unsupported parameter type 0x{t:X2}");
        }
    }

    static DateTime Dt300(int days, uint ticks300) =>
        new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks300 * (double)TimeSpan.TicksPerSecond / 300 / 10000) * 10000);
}
