// Stand-in for Microsoft SQL Server: the TDS 7.4 protocol (PRELOGIN, LOGIN7, SQL batch, RPC) over TCP.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using MySqlConnector;

namespace SqlServerStandIn;

/// <summary>
/// Serves one client connection speaking SQL Server's tabular data stream protocol. Run reads each
/// whole message and dispatches it to a handler. The handlers write tokens into outBuf, which Flush
/// sends back as one reply split into packets of packetSize. Login opens a MariaDB connection with
/// the client's credentials and builds the Engine. Batch and Rpc use that engine, which calls back
/// through Columns, Row, Done, Error and Info to emit result tokens.
/// </summary>
public sealed class TdsSession : IResults
{
    readonly NetworkStream net; readonly string mariaDb;
    MemoryStream outBuf = new();
    int packetSize = 4096;
    Engine engine;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public TdsSession(TcpClient c, string mariaDb) { net = c.GetStream(); this.mariaDb = mariaDb; }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, data) = ReadMessage();
                if (data == null) break;
                try
                {
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: if (!Login(data)) return; break;
                        case 0x01: Batch(data); break;
                        case 0x03: Rpc(data); break;
                        // An attention gets an immediate DONE with the attention bit set. Each
                        // request runs to completion before the next message is read, so nothing
                        // is cancelled here, unlike SQL Server, which stops the running batch.
                        case 0x06: Final(0x20); break;
                        // A transaction manager request gets a plain DONE and its contents are
                        // ignored, unlike SQL Server, which begins, commits or rolls back the
                        // transaction it names.
                        case 0x0E: Final(0); break;
                        default: Error(4014, "Unsupported TDS message " + type, 20, null); Final(2); break;
                    }
                }
                catch (Exception e) when (e is not IOException)
                {
                    Console.Error.WriteLine(e);
                    // Exceptions reaching here are reported as error 50000, class 16, rather than
                    // under the number SQL Server would give.
                    Error(50000, e.Message, 16, null); Final(2);
                }
                Flush(4);
            }
        }
        catch (IOException) { }
        finally { engine?.Conn.Dispose(); net.Dispose(); }
    }

    (byte, byte[]) ReadMessage()
    {
        var ms = new MemoryStream(); byte type = 0; var head = new byte[8];
        while (true)
        {
            if (!ReadFull(head)) return (0, null);
            type = head[0];
            int len = BinaryPrimitives.ReadUInt16BigEndian(head.AsSpan(2));
            var body = new byte[len - 8];
            if (!ReadFull(body)) return (0, null);
            ms.Write(body);
            // Only the end-of-message bit of the status byte is read. The reset-connection bits
            // that make SQL Server reset the session are ignored, so nothing is reset here.
            if ((head[1] & 1) != 0) return (type, ms.ToArray());
        }
    }

    bool ReadFull(byte[] b)
    {
        int n = 0;
        while (n < b.Length) { int r = net.Read(b, n, b.Length - n); if (r == 0) return false; n += r; }
        return true;
    }

    void Flush(byte type)
    {
        var data = outBuf.ToArray(); outBuf = new MemoryStream();
        int max = packetSize - 8, off = 0; byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off);
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(off + n >= data.Length ? 1 : 0);
            BinaryPrimitives.WriteUInt16BigEndian(p.AsSpan(2), (ushort)(n + 8));
            p[6] = id++;
            Array.Copy(data, off, p, 8, n);
            net.Write(p);
            off += n;
        } while (off < data.Length);
    }

    // ---- writers ----
    void B(byte b) => outBuf.WriteByte(b);
    void U16(int v) { Span<byte> s = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(s, (ushort)v); outBuf.Write(s); }
    void I32(int v) { Span<byte> s = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(s, v); outBuf.Write(s); }
    void I64(long v) { Span<byte> s = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(s, v); outBuf.Write(s); }
    void Bytes(byte[] b) => outBuf.Write(b);
    void BVar(string s) { B((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    void USVar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    void Token(byte token, Action body)
    {
        var saved = outBuf; outBuf = new MemoryStream(); body(); var b = outBuf.ToArray(); outBuf = saved;
        B(token); U16(b.Length); Bytes(b);
    }

    void PreLogin()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
        var opts = new (byte, byte[])[] { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[4]), (4, new byte[] { 0 }) };
        int off = opts.Length * 5 + 1;
        foreach (var (t, d) in opts) { B(t); B((byte)(off >> 8)); B((byte)off); B(0); B((byte)d.Length); off += d.Length; }
        B(0xFF);
        foreach (var (_, d) in opts) Bytes(d);
    }

    static string LoginString(byte[] d, int at, bool password = false)
    {
        int off = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(at)), len = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(at + 2));
        var b = d.AsSpan(off, len * 2).ToArray();
        if (password) for (int i = 0; i < b.Length; i++) { int x = b[i] ^ 0xA5; b[i] = (byte)(((x & 0x0F) << 4) | (x >> 4)); }
        return Encoding.Unicode.GetString(b);
    }

    bool Login(byte[] d)
    {
        int requested = BinaryPrimitives.ReadInt32LittleEndian(d.AsSpan(8));
        string user = LoginString(d, 40), pass = LoginString(d, 44, true), db = LoginString(d, 68);
        if (db == "") db = "master";
        // Authentication is left to MariaDB: the LOGIN7 user name and password become the MariaDB
        // credentials, and the database master maps to no default database.
        var cs = new MySqlConnectionStringBuilder(mariaDb) { UserID = user, Password = pass, Database = db == "master" ? "" : db, AllowUserVariables = true, ConvertZeroDateTime = true, NoBackslashEscapes = true, AllowLoadLocalInfile = false, Pooling = false };
        var conn = new MySqlConnection(cs.ConnectionString);
        try { conn.Open(); }
        catch (MySqlException e)
        {
            if (e.Number == 1049) Error(4060, $"Cannot open database \"{db}\" requested by the login. The login failed.", 11, null);
            Error(18456, $"Login failed for user '{user}'.", 14, null);
            Final(2); Flush(4);
            return false;
        }
        engine = new Engine(conn, db) { Out = this };
        if (requested >= 512 && requested <= 32767) packetSize = requested;
        Token(0xE3, () => { B(1); BVar(db); BVar("master"); });
        Token(0xE3, () => { B(7); B(5); Bytes(Collation); B(0); });
        Token(0xE3, () => { B(4); BVar(packetSize.ToString()); BVar("4096"); });
        // The LOGINACK reports a fixed product version whatever MariaDB server stands behind it.
        Token(0xAD, () => { B(1); Bytes(new byte[] { 0x74, 0, 0, 4 }); BVar("Microsoft SQL Server"); Bytes(new byte[] { 15, 0, 0x07, 0xD0 }); });
        Final(0);
        return true;
    }

    static int SkipHeaders(byte[] d) => d.Length >= 4 ? BinaryPrimitives.ReadInt32LittleEndian(d) : 0;

    void Batch(byte[] d)
    {
        int h = SkipHeaders(d);
        var sql = Encoding.Unicode.GetString(d, h, d.Length - h);
        engine.Batch(sql);
        Final(0);
    }

    // ---- RPC ----
    sealed class Param { public string Name; public byte Status; public byte Type; public byte[] TypeInfo; public object Value; }

    void Rpc(byte[] d)
    {
        int p = SkipHeaders(d);
        string proc; int nameLen = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(p)); p += 2;
        // Of the well-known procedure ids only 10 is mapped, to sp_executesql. Others, such as
        // sp_prepare or sp_execute, are passed on under the name proc#id.
        if (nameLen == 0xFFFF) { int id = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(p)); p += 2; proc = id == 10 ? "sp_executesql" : "proc#" + id; }
        else { proc = Encoding.Unicode.GetString(d, p, nameLen * 2); p += nameLen * 2; }
        p += 2; // option flags
        var ps = new List<Param>();
        // Parameters are read only up to the first batch or no-exec flag, so further RPCs packed
        // into the same request are not run, unlike SQL Server.
        while (p < d.Length && d[p] != 0x80 && d[p] != 0xFF)
        {
            var prm = new Param { Name = Encoding.Unicode.GetString(d, p + 1, d[p] * 2) }; p += 1 + d[p] * 2;
            prm.Status = d[p++];
            int tStart = p; prm.Type = d[p++];
            prm.Value = ReadValue(d, ref p, prm.Type, tStart, out var ti);
            prm.TypeInfo = ti;
            ps.Add(prm);
        }
        try
        {
            if (proc == "sp_executesql")
            {
                string sql = (string)ps[0].Value;
                var decl = ps.Count > 1 ? (string)ps[1].Value ?? "" : "";
                var types = Lexer.Lex(decl);
                foreach (var prm in ps.Skip(2))
                {
                    int at = types.FindIndex(x => x.Kind == K.Var && x.Text.Equals(prm.Name, StringComparison.OrdinalIgnoreCase));
                    engine.Declare(prm.Name, at >= 0 && at + 1 < types.Count ? types[at + 1].Text : "");
                    engine.SetVar(prm.Name, prm.Value);
                }
                engine.Batch(sql);
                Final(0);
                return;
            }
            var args = ps.Where(x => x.Name != "@RETURN_VALUE").Select(x => (x.Name == "" ? null : x.Name, x.Value, (x.Status & 1) != 0)).ToList();
            var (status, outputs) = engine.CallProc(proc, args);
            TokenWithoutLength(0x79, () => I32(status));
            foreach (var o in outputs)
            {
                var prm = ps.FirstOrDefault(x => x.Name.Equals(o.name, StringComparison.OrdinalIgnoreCase) && (x.Status & 1) != 0);
                if (prm == null) continue;
                B(0xAC); U16(ps.IndexOf(prm)); BVar(prm.Name); B(1); I32(0); U16(0);
                Bytes(prm.TypeInfo);
                WriteTyped(prm.Type, prm.TypeInfo, o.value);
            }
            DoneToken(0xFE, 0, 0, 0);
        }
        catch (SqlError e) { Error(e.Number, e.Message, e.Class, proc); DoneToken(0xFE, 2, 0, 0); }
    }

    void TokenWithoutLength(byte t, Action a) { B(t); a(); }

    object ReadValue(byte[] d, ref int p, byte type, int tStart, out byte[] typeInfo)
    {
        object v = null;
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    p++; typeInfo = d[tStart..p]; int len = d[p++];
                    if (len > 0)
                    {
                        var s = d.AsSpan(p, len);
                        v = type switch
                        {
                            0x26 => len switch { 1 => (object)(int)s[0], 2 => (int)BinaryPrimitives.ReadInt16LittleEndian(s), 4 => BinaryPrimitives.ReadInt32LittleEndian(s), _ => BinaryPrimitives.ReadInt64LittleEndian(s) },
                            0x68 => s[0] != 0,
                            0x6D => len == 4 ? (object)(double)BitConverter.ToSingle(s) : BitConverter.ToDouble(s),
                            0x6E => len == 4 ? BinaryPrimitives.ReadInt32LittleEndian(s) / 10000m : (((long)BinaryPrimitives.ReadInt32LittleEndian(s) << 32) | BinaryPrimitives.ReadUInt32LittleEndian(s[4..])) / 10000m,
                            0x6F => len == 4 ? new DateTime(1900, 1, 1).AddDays(BinaryPrimitives.ReadUInt16LittleEndian(s)).AddMinutes(BinaryPrimitives.ReadUInt16LittleEndian(s[2..]))
                                             : new DateTime(1900, 1, 1).AddDays(BinaryPrimitives.ReadInt32LittleEndian(s)).AddMilliseconds(Math.Round(BinaryPrimitives.ReadInt32LittleEndian(s[4..]) * 10 / 3.0)),
                            _ => new Guid(s).ToString()
                        };
                    }
                    p += len; return v;
                }
            case 0x6A: case 0x6C:
                {
                    p += 3; typeInfo = d[tStart..p]; byte scale = d[p - 1]; int len = d[p++];
                    if (len > 0)
                    {
                        var mag = new BigInteger(d.AsSpan(p + 1, len - 1), isUnsigned: true);
                        decimal m = (decimal)mag; for (int i = 0; i < scale; i++) m /= 10;
                        v = d[p] == 1 ? m : -m;
                    }
                    p += len; return v;
                }
            case 0x28: { typeInfo = d[tStart..p]; int len = d[p++]; if (len > 0) v = new DateTime(1, 1, 1).AddDays(d[p] | d[p + 1] << 8 | d[p + 2] << 16); p += len; return v; }
            case 0x2A:
                {
                    byte scale = d[p++]; typeInfo = d[tStart..p]; int len = d[p++];
                    if (len > 0)
                    {
                        int tl = len - 3; long units = 0; for (int i = tl - 1; i >= 0; i--) units = units << 8 | d[p + i];
                        int days = d[p + tl] | d[p + tl + 1] << 8 | d[p + tl + 2] << 16;
                        v = new DateTime(1, 1, 1).AddDays(days).AddTicks(units * (long)Math.Pow(10, 7 - scale));
                    }
                    p += len; return v;
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(p)); p += 2;
                    bool text = type != 0xA5 && type != 0xAD; if (text) p += 5;
                    typeInfo = d[tStart..p];
                    byte[] raw = null;
                    if (max == 0xFFFF)
                    {
                        ulong total = BinaryPrimitives.ReadUInt64LittleEndian(d.AsSpan(p)); p += 8;
                        if (total != ulong.MaxValue)
                        {
                            var ms = new MemoryStream();
                            while (true) { int cl = BinaryPrimitives.ReadInt32LittleEndian(d.AsSpan(p)); p += 4; if (cl == 0) break; ms.Write(d, p, cl); p += cl; }
                            raw = ms.ToArray();
                        }
                    }
                    else
                    {
                        int len = BinaryPrimitives.ReadUInt16LittleEndian(d.AsSpan(p)); p += 2;
                        if (len != 0xFFFF) { raw = d[p..(p + len)]; p += len; }
                    }
                    if (raw == null) return null;
                    return type is 0xE7 or 0xEF ? Encoding.Unicode.GetString(raw) : type is 0xA7 or 0xAF ? Encoding.Latin1.GetString(raw) : raw;
                }
            default:
                {
                    // fixed-length types
                    int len = type switch { 0x30 => 1, 0x32 => 1, 0x34 => 2, 0x38 => 4, 0x7F => 8, 0x3B => 4, 0x3E => 8, 0x3D => 8, 0x3A => 4, 0x3C => 8, 0x7A => 4, _ => throw new NotSupportedException("TDS type 0x" + type.ToString("X2")) };
                    typeInfo = d[tStart..p];
                    var s = d.AsSpan(p, len); p += len;
                    return type switch { 0x30 => (object)(int)s[0], 0x32 => s[0] != 0, 0x34 => (int)BinaryPrimitives.ReadInt16LittleEndian(s), 0x38 => BinaryPrimitives.ReadInt32LittleEndian(s), 0x7F => BinaryPrimitives.ReadInt64LittleEndian(s), 0x3B => (double)BitConverter.ToSingle(s), 0x3E => BitConverter.ToDouble(s), _ => null };
                }
        }
    }

    // ---- results ----

    sealed class Meta { public byte Type; public int Len; public byte Prec, Scale; }
    List<Meta> meta;

    public void Columns(List<Column> cols)
    {
        meta = new List<Meta>();
        B(0x81); U16(cols.Count);
        foreach (var c in cols)
        {
            var m = MetaFor(c); meta.Add(m);
            // Every column is flagged nullable, whatever its source column allows.
            I32(0); U16(0x0001 | 0x0008);
            B(m.Type);
            switch (m.Type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6F: B((byte)m.Len); break;
                case 0x6A: B(17); B(m.Prec); B(m.Scale); break;
                case 0xE7: U16(m.Len); Bytes(Collation); break;
                case 0xA5: U16(0xFFFF); break;
            }
            BVar(c.Name ?? "");
        }
    }

    static Meta MetaFor(Column c)
    {
        var t = c.Type;
        if (t == typeof(bool)) return new Meta { Type = 0x68, Len = 1 };
        if (t == typeof(byte) || t == typeof(sbyte)) return new Meta { Type = 0x26, Len = 1 };
        if (t == typeof(short)) return new Meta { Type = 0x26, Len = 2 };
        if (t == typeof(int) || t == typeof(ushort)) return new Meta { Type = 0x26, Len = 4 };
        if (t == typeof(long) || t == typeof(uint) || t == typeof(ulong)) return new Meta { Type = 0x26, Len = 8 };
        if (t == typeof(float)) return new Meta { Type = 0x6D, Len = 4 };
        if (t == typeof(double)) return new Meta { Type = 0x6D, Len = 8 };
        if (t == typeof(decimal)) { byte p = (byte)Math.Clamp(c.Precision, 1, 38); return new Meta { Type = 0x6A, Prec = p, Scale = (byte)Math.Clamp(c.Scale, 0, p) }; }
        // DateTime and DateOnly both go out as datetime, so a date column reaches the client with
        // a midnight time rather than as the date type.
        if (t == typeof(DateTime) || t == typeof(DateOnly)) return new Meta { Type = 0x6F, Len = 8 };
        if (t == typeof(byte[])) return new Meta { Type = 0xA5, Len = 0xFFFF };
        return new Meta { Type = 0xE7, Len = c.Size > 0 && c.Size <= 4000 ? c.Size * 2 : 0xFFFF };
    }

    public void Row(object[] values)
    {
        B(0xD1);
        for (int i = 0; i < values.Length; i++) WriteValue(meta[i], values[i]);
    }

    void WriteValue(Meta m, object v)
    {
        bool nul = v == null || v is DBNull;
        switch (m.Type)
        {
            case 0x26:
                if (nul) { B(0); return; }
                B((byte)m.Len); long l = Convert.ToInt64(v);
                if (m.Len == 1) B((byte)l); else if (m.Len == 2) U16((int)l); else if (m.Len == 4) I32((int)l); else I64(l);
                return;
            case 0x68: if (nul) { B(0); return; } B(1); B((byte)(Convert.ToBoolean(v) ? 1 : 0)); return;
            case 0x6D:
                if (nul) { B(0); return; }
                B((byte)m.Len); if (m.Len == 4) Bytes(BitConverter.GetBytes(Convert.ToSingle(v))); else Bytes(BitConverter.GetBytes(Convert.ToDouble(v)));
                return;
            case 0x6F:
                {
                    DateTime dt = nul ? default : v is DateOnly dO ? dO.ToDateTime(TimeOnly.MinValue) : v is string s ? DateTime.Parse(s) : Convert.ToDateTime(v);
                    // Values before 1753, outside the datetime range, are sent as NULL.
                    if (nul || dt.Year < 1753) { B(0); return; }
                    B(8); var base0 = new DateTime(1900, 1, 1);
                    I32((dt.Date - base0).Days); I32((int)Math.Round((dt - dt.Date).TotalMilliseconds * 0.3));
                    return;
                }
            case 0x6A:
                {
                    if (nul) { B(0); return; }
                    decimal dv = Math.Round(Convert.ToDecimal(v), m.Scale);
                    var mag = new BigInteger(Math.Abs(dv) * (decimal)Math.Pow(10, m.Scale));
                    var mb = mag.ToByteArray(isUnsigned: true); var b16 = new byte[16]; Array.Copy(mb, b16, Math.Min(16, mb.Length));
                    B(17); B((byte)(dv >= 0 ? 1 : 0)); Bytes(b16);
                    return;
                }
            case 0xA5:
                if (nul) { I64(-1); return; }
                Plp(v as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(v)));
                return;
            default:
                {
                    if (nul) { if (m.Len == 0xFFFF) I64(-1); else U16(0xFFFF); return; }
                    var s = v is byte[] raw ? Encoding.UTF8.GetString(raw) : v is DateTime d ? d.ToString("yyyy-MM-dd HH:mm:ss") : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
                    var b = Encoding.Unicode.GetBytes(s);
                    if (m.Len == 0xFFFF) Plp(b); else { if (b.Length > m.Len) b = b[..m.Len]; U16(b.Length); Bytes(b); }
                    return;
                }
        }
    }

    void Plp(byte[] b) { I64(b.Length); if (b.Length > 0) { I32(b.Length); Bytes(b); } I32(0); }

    // Output parameter value in the type the client declared.
    void WriteTyped(byte type, byte[] typeInfo, object v)
    {
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F: WriteValue(new Meta { Type = type, Len = typeInfo[1] }, v); return;
            case 0x6A: case 0x6C: WriteValue(new Meta { Type = 0x6A, Prec = typeInfo[2], Scale = typeInfo[3] }, v); return;
            case 0xE7: case 0xEF: WriteValue(new Meta { Type = 0xE7, Len = BinaryPrimitives.ReadUInt16LittleEndian(typeInfo.AsSpan(1)) }, v); return;
            case 0xA5: case 0xAD: WriteValue(new Meta { Type = 0xA5, Len = 0xFFFF }, v); return;
            default:
                var l = type switch { 0x30 => 1, 0x32 => 1, 0x34 => 2, 0x38 => 4, 0x7F => 8, _ => 8 };
                long n = v == null || v is DBNull ? 0 : Convert.ToInt64(v);
                for (int i = 0; i < l; i++) B((byte)(n >> (8 * i)));
                return;
        }
    }

    public void Done(int curCmd, long count, bool hasCount, bool inProc) => DoneToken(inProc ? (byte)0xFF : (byte)0xFD, (ushort)(0x0001 | (hasCount ? 0x0010 : 0)), curCmd, count);

    // The DONE that ends a request.
    void Final(int status) => DoneToken(0xFD, (ushort)status, 0, 0);

    void DoneToken(byte token, ushort status, int curCmd, long count) { B(token); U16(status); U16(curCmd); I64(count); }

    public void Error(int number, string message, byte cls, string proc) => Msg(0xAA, number, message, cls, proc);
    public void Info(string message) => Msg(0xAB, 0, message, 0, null);

    /// <summary>
    /// Every message carries state 1, a fixed server name and line number 1, unlike SQL Server,
    /// which reports the line of the batch that raised it.
    /// </summary>
    void Msg(byte token, int number, string message, byte cls, string proc) =>
        Token(token, () => { I32(number); B(1); B(cls); USVar(message ?? ""); BVar("TELRAVEX-SQL"); BVar(proc ?? ""); I32(1); });
}
