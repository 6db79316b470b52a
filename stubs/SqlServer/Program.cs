// The stand-in for Microsoft SQL Server: a small TDS 7.4 server on 127.0.0.1 that hands each SQL batch,
// its few T-SQL forms rewritten (TSql.cs), to PostgreSQL through Npgsql, one PostgreSQL session per client
// connection, and sends the results back as SQL Server would. It serves what System.Data.SqlClient sends:
// PRELOGIN (no encryption), LOGIN7 (its database is the PostgreSQL database of that name, lowercased; no
// authentication), SQL batches, sp_executesql RPCs (a command with parameters), transaction begin/commit/rollback,
// the reset flag of a pooled connection and attention. Port: first argument, else SQLSERVER_PORT, else 14330.
// PostgreSQL: host PGHOST (default /var/run/postgresql), role "practice".
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using Npgsql;

int port = args.Length > 0 ? int.Parse(args[0])
    : int.TryParse(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), out var p) ? p : 14330;
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
int spid = 50;
while (true)
{
    var session = new Session(listener.AcceptTcpClient(), ++spid);
    new Thread(session.Run) { IsBackground = true }.Start();
}

sealed class Session(TcpClient client, int spid)
{
    /// <summary>
    /// Every column and the collation change report this one collation, unlike SQL Server, which
    /// reports each column's own collation.
    /// </summary>
    static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34]; // Latin1_General_CI_AS
    static readonly Encoding U = Encoding.Unicode;
    readonly NetworkStream net = client.GetStream();
    readonly MemoryStream buf = new();
    BinaryWriter o;
    NpgsqlConnection pg;
    int packetSize = 4096;
    long tran, tranCount; // current transaction descriptor (0: none)
    List<NpgsqlParameter> args; // the values of the sp_executesql being run (null: none); DONE tokens are then DONEINPROC

    enum Kind { Int, Bit, Flt, Dec, Dt, NVar, Plp }
    record Col(string Name, Kind Kind, int Len, byte Prec, byte Scale);

    public void Run()
    {
        o = new BinaryWriter(buf, U);
        client.NoDelay = true;
        try
        {
            while (Read() is var (type, status, data))
            {
                if (type == 0x12) PreLogin();
                else if (type == 0x10) { if (!Login(data)) { Flush(); return; } }
                else if (type == 0x06) Done(0x20, 0, 0);
                else if (type is 0x01 or 0x03 or 0x0E)
                {
                    // The headers, including the transaction descriptor, are skipped unread. A
                    // connection has one PostgreSQL session, unlike SQL Server, which checks the
                    // descriptor.
                    int skip = BitConverter.ToInt32(data, 0); // ALL_HEADERS
                    if ((status & 0x18) != 0) Reset(status);
                    if (type == 0x01) Batch(U.GetString(data, skip, data.Length - skip));
                    else if (type == 0x03) Rpc(data, skip);
                    else Transaction(data, skip);
                }
                else { Error(50000, 16, $"request type {type} not supported"); Done(2, 0, 0); }
                Flush();
            }
        }
        catch (Exception e) when (e is IOException or SocketException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { pg?.Dispose(); client.Dispose(); }
    }

    // ---- packets
    (byte, byte, byte[])? Read()
    {
        var msg = new MemoryStream();
        var h = new byte[8];
        byte type = 0, status = 0;
        for (bool first = true; ; first = false)
        {
            if (!Fill(h)) return null;
            var body = new byte[((h[2] << 8) | h[3]) - 8];
            if (!Fill(body)) return null;
            if (first) (type, status) = (h[0], h[1]);
            msg.Write(body);
            if ((h[1] & 1) != 0) return (type, status, msg.ToArray());
        }
    }

    bool Fill(byte[] b)
    {
        for (int n = 0, r; n < b.Length; n += r)
            if ((r = net.Read(b, n, b.Length - n)) == 0) return false;
        return true;
    }

    void Flush()
    {
        var data = buf.ToArray();
        buf.SetLength(0);
        byte id = 1;
        int off = 0;
        do
        {
            int n = Math.Min(packetSize - 8, data.Length - off);
            bool last = off + n == data.Length;
            net.Write([4, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), (byte)(spid >> 8), (byte)spid, id++, 0]);
            net.Write(data, off, n);
            off += n;
        } while (off < data.Length);
    }

    // ---- requests
    void PreLogin()
    {
        // options VERSION, ENCRYPTION (2 = not supported), INSTOPT, MARS; 4 * 5 header bytes + terminator
        byte[][] opts = [[13, 0, 0x0F, 0xA0, 0, 0], [2], [0], [0]];
        int off = opts.Length * 5 + 1;
        for (int i = 0; i < opts.Length; off += opts[i].Length, i++)
            o.Write([(byte)i, (byte)(off >> 8), (byte)off, 0, (byte)opts[i].Length]);
        o.Write((byte)0xFF);
        foreach (var opt in opts) o.Write(opt);
    }

    bool Login(byte[] d)
    {
        packetSize = BitConverter.ToInt32(d, 8) is > 0 and var size ? Math.Clamp(size, 512, 32767) : 4096;
        string db = U.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2).ToLowerInvariant();
        if (db == "") db = "postgres";
        try
        {
            var host = Environment.GetEnvironmentVariable("PGHOST") is { Length: > 0 } h ? h : "/var/run/postgresql";
            pg = new NpgsqlConnection($"Host={host};Username=practice;Database={db};Pooling=false;Command Timeout=0");
            pg.Open();
        }
        catch (Exception e)
        {
            Error(4060, 11, $"Cannot open database \"{db}\" requested by the login: {e.Message}");
            Done(2, 0, 0);
            return false;
        }
        EnvChange(1, w => { BVarchar(w, db); BVarchar(w, "master"); });
        EnvChange(7, w => { w.Write((byte)5); w.Write(Collation); w.Write((byte)0); });
        Token(0xAD, w =>
        {
            w.Write([1, 0x74, 0, 0, 4]); // interface SQL, TDS 7.4
            BVarchar(w, "Microsoft SQL Server");
            w.Write([13, 0, 0x0F, 0xA0]);
        });
        EnvChange(4, w => { BVarchar(w, packetSize.ToString()); BVarchar(w, "4096"); });
        Done(0, 0, 0);
        return true;
    }

    void Reset(byte status)
    {
        if ((status & 0x08) != 0) { Exec("ROLLBACK"); Exec("DISCARD ALL"); tran = 0; }
        else Exec("DISCARD TEMP"); // reset, keeping the transaction
        EnvChange(18, w => w.Write((short)0));
    }

    void Transaction(byte[] d, int at)
    {
        int req = BitConverter.ToUInt16(d, at);
        try
        {
            if (req == 5)
            {
                Exec("BEGIN");
                tran = ++tranCount;
                EnvChange(8, w => { w.Write((byte)8); w.Write(tran); w.Write((byte)0); });
            }
            else if (req is 7 or 8)
            {
                var old = tran;
                tran = 0;
                Exec(req == 7 ? "COMMIT" : "ROLLBACK");
                EnvChange((byte)(req == 7 ? 9 : 10), w => { w.Write((byte)0); w.Write((byte)8); w.Write(old); });
            }
            else throw new NotSupportedException($"transaction request {req} not supported");
            Done(0, 0, 0);
        }
        catch (Exception e) { Error(50000, 16, e.Message); Done(2, 0, 0); }
    }

    void Exec(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, pg);
        cmd.ExecuteNonQuery();
    }

    // sp_executesql (ProcID 10 or by name): @stmt, @params (unused: each value brings its type), then the values,
    // run as a batch with them as named parameters; strings and NULLs go as PostgreSQL's "unknown", as literals do.
    void Rpc(byte[] d, int at)
    {
        var r = new BinaryReader(new MemoryStream(d, at, d.Length - at));
        int n = r.ReadUInt16();
        bool sp = n == 0xFFFF ? r.ReadUInt16() == 10 : U.GetString(r.ReadBytes(n * 2)).Equals("sp_executesql", StringComparison.OrdinalIgnoreCase);
        r.ReadUInt16(); // option flags
        string stmt = null;
        var list = new List<NpgsqlParameter>();
        try
        {
            // Any other stored procedure is refused, while SQL Server would run it.
            if (!sp) throw new NotSupportedException("only sp_executesql is supported");
            for (int i = 0; r.BaseStream.Position < r.BaseStream.Length; i++)
            {
                string name = U.GetString(r.ReadBytes(r.ReadByte() * 2));
                r.ReadByte(); // status flags
                byte t = r.ReadByte();
                long max = t switch { 0xE7 => r.ReadUInt16(), 0x63 => r.ReadUInt32(), 0x2A => 0, 0x26 or 0x68 or 0x6D or 0x6A or 0x6C or 0x6F => r.ReadByte(),
                    _ => throw new NotSupportedException($"parameter type 0x{t:X2} not supported") };
                byte scale = t is 0x6A or 0x6C ? r.ReadBytes(2)[1] : t == 0x2A ? r.ReadByte() : (byte)0;
                if (t is 0xE7 or 0x63) r.ReadBytes(5); // collation
                object v = DBNull.Value;
                if (t == 0xE7 && max == 0xFFFF) // PLP: total length, then chunks up to a zero length
                {
                    var s = new MemoryStream();
                    if (r.ReadUInt64() != ulong.MaxValue) { for (int c; (c = r.ReadInt32()) > 0;) s.Write(r.ReadBytes(c)); v = U.GetString(s.ToArray()); }
                }
                else if ((t == 0xE7 ? r.ReadUInt16() : t == 0x63 ? r.ReadUInt32() : r.ReadByte()) is var len && len != (t == 0xE7 ? 0xFFFF : t == 0x63 ? uint.MaxValue : 0))
                {
                    var b = r.ReadBytes((int)len);
                    v = t switch
                    {
                        0x26 => len switch { 1 => (short)b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
                        0x68 => b[0] != 0,
                        0x6D => len == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                        0x6A or 0x6C => new decimal(BitConverter.ToInt32(b, 1), len > 5 ? BitConverter.ToInt32(b, 5) : 0, len > 9 ? BitConverter.ToInt32(b, 9) : 0, b[0] == 0, scale),
                        0x6F => new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks((long)Math.Round(BitConverter.ToUInt32(b, 4) * 1e7 / 300)),
                        0x2A => DateTime.MinValue.AddDays((int)new BigInteger(b.AsSpan((int)len - 3), true))
                            .AddTicks((long)new BigInteger(b.AsSpan(0, (int)len - 3), true) * (long)Math.Pow(10, 7 - scale)),
                        _ => U.GetString(b),
                    };
                }
                if (i == 0) stmt = v as string;
                else if (i > 1) list.Add(v is string or DBNull ? new(name, NpgsqlTypes.NpgsqlDbType.Unknown) { Value = v } : new(name, v));
            }
        }
        catch (Exception e) when (e is NotSupportedException or EndOfStreamException) { Error(50000, 16, e.Message); Done(2, 0, 0); return; }
        args = list;
        try { Batch(stmt ?? ""); }
        finally { args = null; }
        // The return status is always 0.
        o.Write((byte)0x79); o.Write(0); // RETURNSTATUS
        Done(0, 0xE0, 0, 0xFE); // DONEPROC
    }

    void Batch(string sql)
    {
        var statements = TSql.Statements(sql);
        for (int i = 0; i < statements.Count; i++)
        {
            ushort more = (ushort)(i < statements.Count - 1 ? 1 : 0);
            try { Statement(statements[i], more); }
            catch (Exception e)
            {
                Error(50000, 16, e is PostgresException pe ? $"{pe.MessageText} (SQLSTATE {pe.SqlState})" : e.Message);
                Done(2, 0, 0);
                if (pg.FullState.HasFlag(System.Data.ConnectionState.Broken)) { Flush(); throw new IOException("PostgreSQL session lost"); }
                return;
            }
        }
        if (statements.Count == 0) Done(0, 0, 0);
    }

    void Statement(string sql, ushort more)
    {
        using var batch = new NpgsqlBatch(pg) { BatchCommands = { new NpgsqlBatchCommand(sql) } };
        if (args != null) batch.BatchCommands[0].Parameters.AddRange(args.Select(a => a.Clone()).ToArray());
        var cols = new List<Col>();
        var rows = new List<object[]>();
        using (var r = batch.ExecuteReader())
        {
            for (int i = 0; i < r.FieldCount; i++) cols.Add(Describe(r.GetName(i), r.GetFieldType(i), r.GetDataTypeName(i)));
            while (r.Read())
            {
                var row = new object[r.FieldCount];
                r.GetValues(row);
                rows.Add(row);
            }
        }
        var bc = batch.BatchCommands[0];
        if (cols.Count > 0)
        {
            for (int i = 0; i < cols.Count; i++) // scale of an unconstrained numeric: the largest among its values
                if (cols[i] is { Kind: Kind.Dec, Prec: 0 })
                    cols[i] = cols[i] with { Prec = 38, Scale = (byte)rows.Select(v => v[i] is decimal m ? m.Scale : 0).DefaultIfEmpty(0).Max() };
            ColMetadata(cols);
            foreach (var row in rows) Row(cols, row);
            Done((ushort)(0x10 | more), 0xC1, rows.Count);
        }
        else if (bc.StatementType is StatementType.Insert or StatementType.Update or StatementType.Delete)
            Done((ushort)(0x10 | more), bc.StatementType switch { StatementType.Insert => 0xC3, StatementType.Delete => 0xC4, _ => 0xC5 }, (long)bc.RecordsAffected);
        else Done(more, 0, 0);
    }

    static Col Describe(string name, Type t, string pgType)
    {
        var mod = System.Text.RegularExpressions.Regex.Match(pgType, @"\((\d+)(?:,(\d+))?\)");
        int n = mod.Success ? int.Parse(mod.Groups[1].Value) : 0;
        if (t == typeof(short) || t == typeof(int) || t == typeof(long)) return new(name, Kind.Int, Type.GetTypeCode(t) switch { TypeCode.Int16 => 2, TypeCode.Int32 => 4, _ => 8 }, 0, 0);
        if (t == typeof(bool)) return new(name, Kind.Bit, 1, 0, 0);
        if (t == typeof(float) || t == typeof(double)) return new(name, Kind.Flt, t == typeof(float) ? 4 : 8, 0, 0);
        if (t == typeof(decimal)) return new(name, Kind.Dec, 17, (byte)n, (byte)(mod.Groups[2].Success ? int.Parse(mod.Groups[2].Value) : 0));
        if (t == typeof(DateTime) || t == typeof(DateOnly)) return new(name, Kind.Dt, 8, 0, 0);
        // All text goes out as UTF-16 nvarchar, or nvarchar(max) when longer than 4000 or unsized.
        // SQL Server sends varchar columns as varchar in their collation's code page.
        return n is > 0 and <= 4000 && t == typeof(string) ? new(name, Kind.NVar, n * 2, 0, 0) : new(name, Kind.Plp, 0, 0, 0);
    }

    // ---- tokens
    void ColMetadata(List<Col> cols)
    {
        o.Write((byte)0x81);
        o.Write((ushort)cols.Count);
        foreach (var c in cols)
        {
            o.Write(0); // user type
            o.Write((ushort)1); // nullable
            switch (c.Kind)
            {
                case Kind.Int: o.Write([0x26, (byte)c.Len]); break;
                case Kind.Bit: o.Write([0x68, 1]); break;
                case Kind.Flt: o.Write([0x6D, (byte)c.Len]); break;
                case Kind.Dec: o.Write([0x6A, 17, c.Prec, c.Scale]); break;
                // Dates and timestamps all go out as datetime with 1/300-second ticks, unlike SQL
                // Server, which sends date and datetime2 columns as their own types.
                case Kind.Dt: o.Write([0x6F, 8]); break;
                default: o.Write((byte)0xE7); o.Write((ushort)(c.Kind == Kind.Plp ? 0xFFFF : c.Len)); o.Write(Collation); break;
            }
            BVarchar(o, c.Name);
        }
    }

    void Row(List<Col> cols, object[] row)
    {
        o.Write((byte)0xD1);
        for (int i = 0; i < cols.Count; i++)
        {
            var (c, v) = (cols[i], row[i]);
            if (v is DBNull) { if (c.Kind == Kind.Plp) o.Write(ulong.MaxValue); else if (c.Kind == Kind.NVar) o.Write((ushort)0xFFFF); else o.Write((byte)0); continue; }
            switch (c.Kind)
            {
                case Kind.Int: o.Write((byte)c.Len); if (c.Len == 2) o.Write((short)v); else if (c.Len == 4) o.Write((int)v); else o.Write((long)v); break;
                case Kind.Bit: o.Write([1, (byte)((bool)v ? 1 : 0)]); break;
                case Kind.Flt: o.Write((byte)c.Len); if (c.Len == 4) o.Write((float)v); else o.Write((double)v); break;
                case Kind.Dec:
                    var m = decimal.Round((decimal)v, c.Scale);
                    var bits = decimal.GetBits(m);
                    var u = ((BigInteger)(uint)bits[2] << 64 | (BigInteger)(uint)bits[1] << 32 | (uint)bits[0]) * BigInteger.Pow(10, c.Scale - m.Scale);
                    var mag = new byte[16];
                    u.ToByteArray(true).CopyTo(mag, 0);
                    o.Write([17, (byte)(m < 0 ? 0 : 1)]);
                    o.Write(mag);
                    break;
                case Kind.Dt:
                    var dt = v is DateOnly date ? date.ToDateTime(TimeOnly.MinValue) : (DateTime)v;
                    if (dt.Kind == DateTimeKind.Utc) dt = dt.ToLocalTime();
                    int days = (dt.Date - new DateTime(1900, 1, 1)).Days;
                    long t = (long)Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                    if (t >= 300L * 86400) { days++; t = 0; }
                    o.Write((byte)8); o.Write(days); o.Write((uint)t);
                    break;
                default:
                    var s = U.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture));
                    if (c.Kind == Kind.NVar) o.Write((ushort)s.Length);
                    else { o.Write((ulong)s.Length); if (s.Length > 0) o.Write(s.Length); }
                    o.Write(s);
                    if (c.Kind == Kind.Plp) o.Write(0);
                    break;
            }
        }
    }

    void Done(ushort status, ushort cmd, long count, byte token = 0xFD)
    {
        if (token == 0xFD && args != null) (token, status) = (0xFF, (ushort)(status | 1)); // DONEINPROC, more to come
        o.Write(token); o.Write(status); o.Write(cmd); o.Write(count);
    }

    void Error(int number, byte cls, string msg) => Token(0xAA, w =>
    {
        w.Write(number);
        w.Write([1, cls]);
        w.Write((ushort)msg.Length); w.Write(U.GetBytes(msg));
        BVarchar(w, "SqlServerStandIn");
        BVarchar(w, "");
        w.Write(1);
    });

    void EnvChange(byte type, Action<BinaryWriter> values) => Token(0xE3, w => { w.Write(type); values(w); });

    void Token(byte token, Action<BinaryWriter> body)
    {
        var ms = new MemoryStream();
        body(new BinaryWriter(ms));
        o.Write(token);
        o.Write((ushort)ms.Length);
        o.Write(ms.ToArray());
    }

    static void BVarchar(BinaryWriter w, string s) { w.Write((byte)s.Length); w.Write(U.GetBytes(s)); }
}
