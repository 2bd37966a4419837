// Stand-in for Microsoft SQL Server (TDS over SQLite) used to run the program here; not a real SQL Server.
// TDS 7.4 wire protocol: prelogin (no encryption), login7, SQL batch, RPC, transaction manager, bulk load, attention.
using System.Net.Sockets;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

public enum Kind { Int, BigInt, Bit, Decimal, Float, DateTime, NVarChar, NVarCharMax, VarBinary, VarBinaryMax, Guid }

public class Col
{
    public string Name; public Kind Kind; public byte Precision = 38, Scale;
    public bool Browse, Key, Identity, NotNull; public string Table, BaseName; // SET NO_BROWSETABLE ON: base table and key of each column
    public Col(string name, Kind kind) { Name = name; Kind = kind; }
}

public class Param { public string Name; public object Value; public bool Output; public Col Type; }

public interface ISink
{
    void Result(List<Col> cols, List<object[]> rows);
    void Done(long count, bool hasCount, bool select);
    void Error(int number, string message);
}

class TdsConnection : ISink
{
    /// <summary>
    /// The server always announces this packet size and never reads the size a client asks for in
    /// its login, whereas SQL Server uses the requested size.
    /// </summary>
    const int PacketSize = 4096;
    /// <summary>
    /// Every character column and the login reply carry this one collation, whatever the database
    /// or column declares.
    /// </summary>
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly NetworkStream net;
    readonly TcpClient client;
    Engine engine;
    MemoryStream buf = new();
    BinaryWriter w;
    bool inProc, failed;
    long tranId;

    public TdsConnection(TcpClient c) { client = c; net = c.GetStream(); w = new BinaryWriter(buf, Encoding.Unicode); }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, data, reset) = ReadMessage();
                if (data == null) break;
                if (reset) engine?.Reset();
                var r = new BinaryReader(new MemoryStream(data), Encoding.Unicode);
                buf.SetLength(0); failed = false; inProc = false;
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: Login(data); break;
                    case 0x01: SkipHeaders(r); Batch(Encoding.Unicode.GetString(data, (int)r.BaseStream.Position, data.Length - (int)r.BaseStream.Position)); break;
                    case 0x03: SkipHeaders(r); Rpc(r); break;
                    case 0x0E: SkipHeaders(r); Transaction(r); break;
                    case 0x07: Bulk(r); break;
                    // Requests are handled one at a time, so an attention is read only after the
                    // request it targets has run to the end; nothing is cancelled, unlike SQL
                    // Server.
                    case 0x06: DoneToken(0xFD, 0x20, 0); break;
                    default: Error(0, $"TDS message type {type} is not supported"); DoneToken(0xFD, 2, 0); break;
                }
                Send(0x04);
            }
        }
        catch (Exception e) when (e is IOException or EndOfStreamException or SocketException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { engine?.Dispose(); client.Close(); }
    }

    (int, byte[], bool) ReadMessage()
    {
        var ms = new MemoryStream(); int type = 0; var h = new byte[8]; bool reset = false;
        while (true)
        {
            if (!ReadFull(h, 8)) return (0, null, false);
            type = h[0]; reset |= (h[1] & 0x18) != 0;
            int len = (h[2] << 8) | h[3];
            var body = new byte[len - 8];
            if (!ReadFull(body, body.Length)) return (0, null, false);
            ms.Write(body);
            if ((h[1] & 1) != 0) return (type, ms.ToArray(), reset);
        }
    }

    bool ReadFull(byte[] b, int n)
    {
        int off = 0;
        while (off < n) { int k = net.Read(b, off, n - off); if (k <= 0) return false; off += k; }
        return true;
    }

    void Send(byte type)
    {
        var data = buf.ToArray(); int off = 0; byte id = 1;
        do
        {
            int n = Math.Min(PacketSize - 8, data.Length - off);
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(off + n >= data.Length ? 1 : 0);
            // Every packet carries the same fixed session id, where SQL Server gives each
            // connection its own.
            p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[5] = 0x35; p[6] = id++;
            Array.Copy(data, off, p, 8, n);
            net.Write(p); off += n;
        } while (off < data.Length);
        net.Flush();
    }

    static void SkipHeaders(BinaryReader r) { int total = r.ReadInt32(); r.BaseStream.Position = total; }

    /// <summary>
    /// Because encryption is declared unsupported, a client that requires encryption cannot connect
    /// to this stub, though SQL Server offers TLS.
    /// </summary>
    void PreLogin()
    {
        // VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS, terminator
        byte[][] opts = { new byte[] { 16, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
        int off = opts.Length * 5 + 1;
        for (int i = 0; i < opts.Length; i++)
        {
            w.Write((byte)i); w.Write((byte)(off >> 8)); w.Write((byte)off); w.Write((byte)0); w.Write((byte)opts[i].Length);
            off += opts[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (var o in opts) w.Write(o);
    }

    void Login(byte[] d)
    {
        // Only the database name is read from the login record; user name and password are
        // ignored, so every login succeeds, unlike SQL Server, which authenticates it.
        int ib = BitConverter.ToUInt16(d, 68), cch = BitConverter.ToUInt16(d, 70);
        string db = cch > 0 ? Encoding.Unicode.GetString(d, ib, cch * 2) : "master";
        engine = new Engine(db);
        EnvChange(1, db, "master");
        EnvChange(2, "us_english", "");
        EnvChange(4, PacketSize.ToString(), PacketSize.ToString());
        w.Write((byte)0xE3); w.Write((ushort)(3 + Collation.Length)); w.Write((byte)7); w.Write((byte)Collation.Length); w.Write(Collation); w.Write((byte)0);
        var prog = "Microsoft SQL Server";
        w.Write((byte)0xAD); w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
        w.Write((byte)1); w.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(prog); w.Write(new byte[] { 16, 0, 0x07, 0xD0 });
        DoneToken(0xFD, 0, 0);
    }

    void EnvChange(byte type, string nv, string ov)
    {
        w.Write((byte)0xE3); w.Write((ushort)(3 + 2 * (nv.Length + ov.Length))); w.Write(type); BVarChar(nv); BVarChar(ov);
    }

    void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    void DoneToken(byte token, ushort status, long count, bool select = true) { w.Write(token); w.Write(status); w.Write((ushort)(select ? 0xC1 : 0xC3)); w.Write(count); }

    void Batch(string sql)
    {
        engine.ExecuteBatch(sql, null, this);
        DoneToken(0xFD, (ushort)(failed ? 2 : 0), 0);
    }

    void Transaction(BinaryReader r)
    {
        int req = r.ReadUInt16();
        try
        {
            var desc = new byte[8];
            // Only begin, commit and rollback are handled; save points and other transaction
            // manager requests get an error here, though SQL Server supports them.
            if (req == 5) { engine.Begin(); BitConverter.GetBytes(++tranId).CopyTo(desc, 0); TranEnv(8, desc, new byte[0]); }
            else if (req == 7) { engine.Commit(); BitConverter.GetBytes(tranId).CopyTo(desc, 0); TranEnv(9, new byte[0], desc); }
            else if (req == 8) { engine.Rollback(); BitConverter.GetBytes(tranId).CopyTo(desc, 0); TranEnv(10, new byte[0], desc); }
            else Error(0, $"transaction request {req} is not supported");
        }
        catch (Exception e) { Error(3902, e.Message); }
        DoneToken(0xFD, (ushort)(failed ? 2 : 0), 0);
    }

    void TranEnv(byte type, byte[] nv, byte[] ov)
    {
        w.Write((byte)0xE3); w.Write((ushort)(3 + nv.Length + ov.Length)); w.Write(type);
        w.Write((byte)nv.Length); w.Write(nv); w.Write((byte)ov.Length); w.Write(ov);
    }

    void Rpc(BinaryReader r)
    {
        int nameLen = r.ReadUInt16();
        string proc;
        if (nameLen == 0xFFFF)
        {
            int id = r.ReadUInt16();
            proc = id switch { 10 => "sp_executesql", 12 => "sp_prepexec", 13 => "sp_unprepare", _ => "procid" + id };
        }
        else proc = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2));
        r.ReadUInt16();
        var ps = new List<Param>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            var p = new Param { Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)) };
            p.Output = (r.ReadByte() & 1) != 0;
            var ti = ReadTypeInfo(r, false);
            p.Type = ti.Col; p.Value = ReadValue(r, ti);
            ps.Add(p);
        }
        inProc = true;
        int status = engine.ExecuteRpc(proc, ps, this);
        w.Write((byte)0x79); w.Write(status);
        for (int i = 0; i < ps.Count; i++)
        {
            if (!ps[i].Output) continue;
            var c = ps[i].Type;
            w.Write((byte)0xAC); w.Write((ushort)i); BVarChar(ps[i].Name); w.Write((byte)1); w.Write(0); w.Write((ushort)0);
            WriteTypeInfo(c); WriteValue(c, ps[i].Value);
        }
        DoneToken(0xFE, (ushort)(failed ? 2 : 0), 0);
    }

    void Bulk(BinaryReader r)
    {
        var ti = new List<TypeInfo>();
        var rows = new List<object[]>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            byte tok = r.ReadByte();
            if (tok == 0x81)
            {
                int n = r.ReadUInt16();
                for (int i = 0; i < n; i++)
                {
                    r.ReadUInt32(); r.ReadUInt16();
                    var t = ReadTypeInfo(r, true);
                    t.Col.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                    ti.Add(t);
                }
            }
            else if (tok == 0xD1) rows.Add(ti.Select(t => ReadValue(r, t)).ToArray());
            else break;
        }
        engine.BulkInsert(ti.Select(t => t.Col.Name).ToList(), rows, this);
        DoneToken(0xFD, (ushort)(failed ? 2 : 0), 0);
    }

    // ---- ISink: results written as TDS tokens
    public void Result(List<Col> cols, List<object[]> rows)
    {
        w.Write((byte)0x81); w.Write((ushort)cols.Count);
        foreach (var c in cols)
        {
            w.Write(0); w.Write((ushort)(!c.Browse ? 0x09 : (c.NotNull ? 0 : 1) | (c.Table == null ? 0 : c.Identity ? 0x10 : 0x08))); // nullable, updatable (bit 3, as the client reads it) or identity
            WriteTypeInfo(c); BVarChar(c.Name ?? "");
        }
        if (cols.Count > 0 && cols[0].Browse)
        {
            // TABNAME (dbo.table per base table) and COLINFO (table number, expression/key/different-name status per column)
            var tabs = cols.Where(c => c.Table != null).Select(c => c.Table).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            w.Write((byte)0xA4); w.Write((ushort)tabs.Sum(t => 1 + 2 + 6 + 2 + 2 * t.Length));
            foreach (var t in tabs) { w.Write((byte)2); UsVarChar("dbo"); UsVarChar(t); }
            bool Diff(Col c) => c.Table != null && c.BaseName != c.Name;
            w.Write((byte)0xA5); w.Write((ushort)cols.Sum(c => 3 + (Diff(c) ? 1 + 2 * c.BaseName.Length : 0)));
            for (int i = 0; i < cols.Count; i++)
            {
                var c = cols[i]; int tn = c.Table == null ? 0 : tabs.FindIndex(t => t.Equals(c.Table, StringComparison.OrdinalIgnoreCase)) + 1;
                w.Write((byte)(i + 1)); w.Write((byte)tn); w.Write((byte)((tn == 0 ? 0x04 : 0) | (c.Key ? 0x08 : 0) | (Diff(c) ? 0x20 : 0)));
                if (Diff(c)) BVarChar(c.BaseName);
            }
        }
        foreach (var row in rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < cols.Count; i++) WriteValue(cols[i], row[i]);
        }
    }

    public void Done(long count, bool hasCount, bool select) => DoneToken(inProc ? (byte)0xFF : (byte)0xFD, (ushort)(1 | (hasCount ? 0x10 : 0)), count, select);

    public void Error(int number, string message)
    {
        failed = true;
        string server = "SQLSTANDIN";
        w.Write((byte)0xAA); w.Write((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4));
        // Every error goes out with severity 16 and state 1, and number 0 becomes 50000; SQL
        // Server sends each error's own number, severity and state.
        w.Write(number == 0 ? 50000 : number); w.Write((byte)1); w.Write((byte)16); UsVarChar(message); BVarChar(server); BVarChar(""); w.Write(1);
    }

    // ---- types
    // A NOT NULL column goes out as the fixed-length type, as SQL Server sends it (the client reads it so).
    static byte? Fixed(Col c) => !c.NotNull ? null : c.Kind switch { Kind.Int => 0x38, Kind.BigInt => 0x7F, Kind.Bit => 0x32, Kind.Float => 0x3E, Kind.DateTime => 0x3D, _ => null };

    void WriteTypeInfo(Col c)
    {
        if (Fixed(c) is byte f) { w.Write(f); return; }
        switch (c.Kind)
        {
            case Kind.Int: w.Write((byte)0x26); w.Write((byte)4); break;
            case Kind.BigInt: w.Write((byte)0x26); w.Write((byte)8); break;
            case Kind.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
            case Kind.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
            case Kind.DateTime: w.Write((byte)0x6F); w.Write((byte)8); break;
            case Kind.Guid: w.Write((byte)0x24); w.Write((byte)16); break;
            case Kind.Decimal: w.Write((byte)0x6A); w.Write((byte)17); w.Write(c.Precision); w.Write(c.Scale); break;
            // Character columns always announce a maximum of 8000 bytes rather than their declared
            // length as SQL Server does.
            case Kind.NVarChar: w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(Collation); break;
            case Kind.NVarCharMax: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); break;
            case Kind.VarBinary: w.Write((byte)0xA5); w.Write((ushort)8000); break;
            case Kind.VarBinaryMax: w.Write((byte)0xA5); w.Write((ushort)0xFFFF); break;
        }
    }

    void WriteValue(Col c, object v)
    {
        if (v is DBNull) v = null;
        if (v != null && Fixed(c) != null)
        {
            var start = buf.Position; WriteValue(new Col(null, c.Kind) { Precision = c.Precision, Scale = c.Scale }, v);
            var b = buf.ToArray()[(int)start..]; buf.SetLength(start); buf.Position = start; w.Write(b, 1, b.Length - 1); return; // without the length byte
        }
        switch (c.Kind)
        {
            case Kind.Int: if (v == null) w.Write((byte)0); else { w.Write((byte)4); w.Write((int)Convert.ToInt64(Values.Number(v))); } break;
            case Kind.BigInt: if (v == null) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToInt64(Values.Number(v))); } break;
            case Kind.Bit: if (v == null) w.Write((byte)0); else { w.Write((byte)1); w.Write((byte)(Convert.ToDouble(Values.Number(v)) != 0 ? 1 : 0)); } break;
            case Kind.Float: if (v == null) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToDouble(Values.Number(v))); } break;
            case Kind.DateTime:
                var dt = v == null ? (DateTime?)null : Values.ToDate(v);
                if (dt == null) { w.Write((byte)0); break; }
                w.Write((byte)8); w.Write((int)(dt.Value.Date - new DateTime(1900, 1, 1)).TotalDays);
                w.Write((uint)Math.Round(dt.Value.TimeOfDay.TotalMilliseconds * 0.3)); break;
            case Kind.Guid:
                if (v == null) { w.Write((byte)0); break; }
                w.Write((byte)16); w.Write(v is byte[] gb && gb.Length == 16 ? gb : Guid.Parse(v.ToString()).ToByteArray()); break;
            case Kind.Decimal:
                if (v == null) { w.Write((byte)0); break; }
                decimal d = Math.Round(Convert.ToDecimal(Values.Number(v)), c.Scale);
                var mag = new BigInteger(Math.Abs(d) * (decimal)Math.Pow(10, c.Scale));
                var mb = mag.ToByteArray(); var m16 = new byte[16]; Array.Copy(mb, m16, Math.Min(16, mb.Length));
                w.Write((byte)17); w.Write((byte)(d < 0 ? 0 : 1)); w.Write(m16); break;
            case Kind.NVarChar:
                if (v == null) { w.Write((ushort)0xFFFF); break; }
                var sb = Encoding.Unicode.GetBytes(Values.ToText(v)); w.Write((ushort)sb.Length); w.Write(sb); break;
            case Kind.VarBinary:
                if (v == null) { w.Write((ushort)0xFFFF); break; }
                var bb = Values.ToBytes(v); w.Write((ushort)bb.Length); w.Write(bb); break;
            case Kind.NVarCharMax: case Kind.VarBinaryMax:
                if (v == null) { w.Write(ulong.MaxValue); break; }
                var pb = c.Kind == Kind.VarBinaryMax ? Values.ToBytes(v) : Encoding.Unicode.GetBytes(Values.ToText(v));
                w.Write((ulong)pb.Length); if (pb.Length > 0) { w.Write(pb.Length); w.Write(pb); } w.Write(0); break;
        }
    }

    class TypeInfo { public byte Type; public int Len; public Col Col; public string TvpType; public List<TypeInfo> TvpCols; }

    static TypeInfo ReadTypeInfo(BinaryReader r, bool colMeta)
    {
        var t = new TypeInfo { Type = r.ReadByte() };
        Kind k = Kind.NVarChar; byte prec = 38, scale = 0;
        switch (t.Type)
        {
            case 0x30: case 0x34: case 0x38: t.Len = -(t.Type == 0x30 ? 1 : t.Type == 0x34 ? 2 : 4); k = Kind.Int; break;
            case 0x7F: t.Len = -8; k = Kind.BigInt; break;
            case 0x32: t.Len = -1; k = Kind.Bit; break;
            case 0x3B: t.Len = -4; k = Kind.Float; break;
            case 0x3E: t.Len = -8; k = Kind.Float; break;
            case 0x3C: t.Len = -8; k = Kind.Decimal; scale = 4; break;
            case 0x7A: t.Len = -4; k = Kind.Decimal; scale = 4; break;
            case 0x3D: t.Len = -8; k = Kind.DateTime; break;
            case 0x3A: t.Len = -4; k = Kind.DateTime; break;
            case 0x26: t.Len = r.ReadByte(); k = t.Len == 8 ? Kind.BigInt : Kind.Int; break;
            case 0x68: t.Len = r.ReadByte(); k = Kind.Bit; break;
            case 0x6D: t.Len = r.ReadByte(); k = Kind.Float; break;
            case 0x6E: t.Len = r.ReadByte(); k = Kind.Decimal; scale = 4; break;
            case 0x6F: t.Len = r.ReadByte(); k = Kind.DateTime; break;
            case 0x24: t.Len = r.ReadByte(); k = Kind.Guid; break;
            case 0x6A: case 0x6C: t.Len = r.ReadByte(); prec = r.ReadByte(); scale = r.ReadByte(); k = Kind.Decimal; break;
            case 0x28: k = Kind.DateTime; break;
            case 0x29: case 0x2A: case 0x2B: t.Len = r.ReadByte(); k = t.Type == 0x29 ? Kind.NVarChar : Kind.DateTime; break;
            case 0xA5: case 0xAD: t.Len = r.ReadUInt16(); k = t.Len == 0xFFFF ? Kind.VarBinaryMax : Kind.VarBinary; break;
            case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                t.Len = r.ReadUInt16(); r.ReadBytes(5); k = t.Len == 0xFFFF ? Kind.NVarCharMax : Kind.NVarChar; break;
            case 0x22: case 0x23: case 0x63:
                t.Len = r.ReadInt32(); if (t.Type != 0x22) r.ReadBytes(5);
                if (colMeta) { int parts = r.ReadByte(); for (int i = 0; i < parts; i++) r.ReadBytes(r.ReadUInt16() * 2); }
                k = t.Type == 0x22 ? Kind.VarBinaryMax : Kind.NVarCharMax; break;
            case 0xF1: if (r.ReadByte() != 0) { r.ReadBytes(r.ReadByte() * 2); r.ReadBytes(r.ReadByte() * 2); r.ReadBytes(r.ReadUInt16() * 2); } t.Len = 0xFFFF; k = Kind.NVarCharMax; break;
            case 0xF3: // table-valued parameter: type name, column types, optional ordering tokens
                r.ReadBytes(r.ReadByte() * 2); r.ReadBytes(r.ReadByte() * 2); t.TvpType = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                t.TvpCols = new(); int nc = r.ReadUInt16();
                for (int i = 0; nc != 0xFFFF && i < nc; i++) { r.ReadUInt32(); r.ReadUInt16(); t.TvpCols.Add(ReadTypeInfo(r, false)); r.ReadBytes(r.ReadByte() * 2); }
                for (byte tok; (tok = r.ReadByte()) != 0;) r.ReadBytes(r.ReadUInt16() * (tok == 0x10 ? 3 : 2));
                break;
            default: throw new NotSupportedException($"TDS type 0x{t.Type:X2}");
        }
        t.Col = new Col(null, k) { Precision = prec, Scale = scale };
        return t;
    }

    static object ReadValue(BinaryReader r, TypeInfo t)
    {
        byte ty = t.Type;
        if (t.TvpCols != null)
        {
            var rows = new List<object[]>();
            while (r.ReadByte() == 0x01) rows.Add(t.TvpCols.Select(c => ReadValue(r, c)).ToArray());
            return new TableValue(t.TvpType, rows);
        }
        bool plp = t.Len == 0xFFFF && (ty is 0xA5 or 0xA7 or 0xE7 or 0xF1 or 0xAD or 0xAF or 0xEF);
        byte[] raw;
        if (plp)
        {
            ulong total = r.ReadUInt64();
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            for (int n; (n = r.ReadInt32()) != 0;) ms.Write(r.ReadBytes(n));
            raw = ms.ToArray();
        }
        else if (t.Len < 0) raw = r.ReadBytes(-t.Len);
        else if (ty is 0xA5 or 0xA7 or 0xAD or 0xAF or 0xE7 or 0xEF) { int n = r.ReadUInt16(); if (n == 0xFFFF) return null; raw = r.ReadBytes(n); }
        else if (ty is 0x22 or 0x23 or 0x63)
        {
            int n = r.ReadInt32(); if (n == -1) return null; raw = r.ReadBytes(n);
        }
        else { int n = r.ReadByte(); if (n == 0) return null; raw = r.ReadBytes(n); }
        switch (ty)
        {
            case 0x30: return (long)raw[0];
            case 0x34: return (long)BitConverter.ToInt16(raw);
            case 0x38: return (long)BitConverter.ToInt32(raw);
            case 0x7F: return BitConverter.ToInt64(raw);
            case 0x26: return raw.Length switch { 1 => (long)raw[0], 2 => BitConverter.ToInt16(raw), 4 => BitConverter.ToInt32(raw), _ => BitConverter.ToInt64(raw) };
            case 0x32: case 0x68: return (long)raw[0];
            case 0x3B: case 0x3E: case 0x6D: return raw.Length == 4 ? BitConverter.ToSingle(raw) : BitConverter.ToDouble(raw);
            case 0x3C: case 0x7A: case 0x6E:
                long money = raw.Length == 4 ? BitConverter.ToInt32(raw) : ((long)BitConverter.ToInt32(raw, 0) << 32) | BitConverter.ToUInt32(raw, 4);
                return money / 10000m;
            // Incoming date values become text at whole seconds, so fractions sent by the client
            // are lost here and in the datetime2 branch below.
            case 0x3D: case 0x3A: case 0x6F:
                if (raw.Length == 4) return Values.Text(new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(raw)).AddMinutes(BitConverter.ToUInt16(raw, 2)));
                return Values.Text(new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(raw)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(raw, 4) / 0.3)));
            case 0x24: return new Guid(raw).ToString().ToUpperInvariant();
            case 0x6A: case 0x6C:
                var mag = new BigInteger(raw.AsSpan(1), isUnsigned: true);
                decimal dv = (decimal)mag / (decimal)Math.Pow(10, t.Col.Scale);
                return raw[0] == 1 ? dv : -dv;
            case 0x28: case 0x2A: case 0x2B:
                {
                    int dlen = ty == 0x28 ? 0 : raw.Length - 3 - (ty == 0x2B ? 2 : 0);
                    int days = raw[dlen] | raw[dlen + 1] << 8 | raw[dlen + 2] << 16;
                    long ticks = 0; for (int i = dlen - 1; i >= 0; i--) ticks = ticks << 8 | raw[i];
                    for (int i = t.Len; i < 7; i++) ticks *= 10;
                    return Values.Text(new DateTime(1, 1, 1).AddDays(days).AddTicks(ticks));
                }
            case 0xA5: case 0xAD: case 0x22: return raw;
            // Non-Unicode text is decoded as Latin-1 whatever collation the client declared; SQL
            // Server uses the code page of the collation.
            case 0xA7: case 0xAF: case 0x23: return Encoding.Latin1.GetString(raw);
            default: return Encoding.Unicode.GetString(raw);
        }
    }
}
