// A stand-in for Microsoft SQL Server used only for running the project here.
// Tds.cs: one client connection speaking TDS 7.x without TLS: PRELOGIN, LOGIN7, SQL batches, RPC
// (sp_executesql), attention; results as COLMETADATA / ROW / NBCROW / DONE tokens, errors as ERROR tokens.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>Builds a token stream (little-endian, as TDS wants it).</summary>
sealed class Buf
{
    readonly MemoryStream ms = new();
    public int Length => (int)ms.Length;
    public byte[] ToArray() => ms.ToArray();
    public void U8(int v) => ms.WriteByte((byte)v);
    public void U16(int v) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, (ushort)v); ms.Write(b); }
    public void I32(int v) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(b, v); ms.Write(b); }
    public void U32(uint v) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteUInt32LittleEndian(b, v); ms.Write(b); }
    public void I64(long v) { Span<byte> b = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(b, v); ms.Write(b); }
    public void F64(double v) => I64(BitConverter.DoubleToInt64Bits(v));
    public void Bytes(ReadOnlySpan<byte> b) => ms.Write(b);
    public void BVarChar(string s) { U8(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
}

/// <summary>Reads a client message.</summary>
sealed class Rd
{
    readonly byte[] b; public int Pos;
    public Rd(byte[] data, int pos = 0) { b = data; Pos = pos; }
    public bool More => Pos < b.Length;
    public byte U8() => b[Pos++];
    public ushort U16() { var v = BinaryPrimitives.ReadUInt16LittleEndian(b.AsSpan(Pos)); Pos += 2; return v; }
    public short I16() => (short)U16();
    public int I32() { var v = BinaryPrimitives.ReadInt32LittleEndian(b.AsSpan(Pos)); Pos += 4; return v; }
    public uint U32() => (uint)I32();
    public long I64() { var v = BinaryPrimitives.ReadInt64LittleEndian(b.AsSpan(Pos)); Pos += 8; return v; }
    public byte[] Bytes(int n) { var r = b.AsSpan(Pos, n).ToArray(); Pos += n; return r; }
    public string Chars(int n) { var s = Encoding.Unicode.GetString(b, Pos, n * 2); Pos += n * 2; return s; }
    public string BVarChar() => Chars(U8());
}

sealed class Session
{
    const string ServerName = "SQLSTANDIN";
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    static readonly Encoding Latin = Encoding.GetEncoding(1252);
    const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
    const int DoneMore = 0x1, DoneError = 0x2, DoneCount = 0x10, DoneAttn = 0x20;

    readonly TcpClient client;
    readonly NetworkStream ns;
    int packetSize = 4096;
    byte packetId;
    uint tdsVersion = 0x74000004;
    Database db;
    SqliteConnection conn;

    public Session(TcpClient c) { client = c; ns = c.GetStream(); }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, payload) = ReadMessage();
                if (payload == null) break;
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: if (!Login(payload)) return; break;
                    case 0x01: Batch(payload); break;
                    case 0x03: Rpc(payload); break;
                    case 0x06: { var b = new Buf(); Done(b, DONE, DoneAttn, 0, 0); Send(b); break; }
                    // SqlClient sends a transaction manager request for BeginTransaction, Commit
                    // and Rollback. This stub always answers it with an error, unlike SQL Server,
                    // which begins, commits or rolls back the transaction.
                    case 0x0E:
                        {
                            var b = new Buf();
                            Error(b, SqlError.Unsupported("A transaction manager request"));
                            Done(b, DONE, DoneError, 0, 0); Send(b); break;
                        }
                    default: return;
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        catch (ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine("sqlserver stand-in: connection ended: " + e); }
        finally { conn?.Dispose(); client.Dispose(); }
    }

    // ---- packets ----
    (byte type, byte[] payload) ReadMessage()
    {
        var data = new MemoryStream();
        byte type = 0;
        var head = new byte[8];
        while (true)
        {
            if (!ReadFull(head)) return (0, null);
            type = head[0];
            int len = BinaryPrimitives.ReadUInt16BigEndian(head.AsSpan(2));
            var body = new byte[len - 8];
            if (!ReadFull(body)) return (0, null);
            data.Write(body);
            if ((head[1] & 0x01) != 0) return (type, data.ToArray()); // end of message
        }
    }

    bool ReadFull(byte[] b)
    {
        int got = 0;
        while (got < b.Length)
        {
            int n = ns.Read(b, got, b.Length - got);
            if (n <= 0) return false;
            got += n;
        }
        return true;
    }

    void Send(Buf b, byte type = 0x04)
    {
        var data = b.ToArray();
        int max = packetSize - 8, off = 0;
        var pkt = new byte[packetSize];
        do
        {
            int n = Math.Min(max, data.Length - off);
            pkt[0] = type;
            pkt[1] = (byte)(off + n >= data.Length ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(pkt.AsSpan(2), (ushort)(n + 8));
            pkt[4] = 0; pkt[5] = 0x33; // SPID
            pkt[6] = ++packetId; pkt[7] = 0;
            Array.Copy(data, off, pkt, 8, n);
            ns.Write(pkt, 0, n + 8);
            off += n;
        } while (off < data.Length);
    }

    // ---- login ----
    void PreLogin()
    {
        // options: VERSION, ENCRYPTION (NOT_SUP: no TLS at all), INSTOPT (instance matches), THREADID, MARS (off)
        var opts = new (byte id, byte[] data)[]
        {
            (0x00, new byte[] { 16, 0, 0x03, 0xE8, 0, 0 }),
            (0x01, new byte[] { 0x02 }),
            (0x02, new byte[] { 0x00 }),
            (0x03, Array.Empty<byte>()),
            (0x04, new byte[] { 0x00 }),
        };
        var b = new Buf();
        int off = opts.Length * 5 + 1;
        foreach (var (id, data) in opts)
        {
            b.U8(id); b.U8(off >> 8); b.U8(off); b.U8(data.Length >> 8); b.U8(data.Length);
            off += data.Length;
        }
        b.U8(0xFF);
        foreach (var (_, data) in opts) b.Bytes(data);
        Send(b);
    }

    /// <summary>
    /// This stub accepts any user name and password without a check, unlike SQL Server, which
    /// authenticates the login and fails it with error 18456 on bad credentials.
    /// </summary>
    bool Login(byte[] p)
    {
        uint ver = BinaryPrimitives.ReadUInt32LittleEndian(p.AsSpan(4));
        tdsVersion = Math.Min(ver, 0x74000004); // TDS 7.2 .. 7.4
        int ps = (int)BinaryPrimitives.ReadUInt32LittleEndian(p.AsSpan(8));
        bool extension = (p[27] & 0x10) != 0;
        int dbOff = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(68)), dbLen = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(70));
        var dbName = Encoding.Unicode.GetString(p, dbOff, dbLen * 2);
        if (dbName.Length == 0) dbName = Program.DefaultDatabase;

        var b = new Buf();
        try
        {
            db = Database.Get(dbName);
            conn = db.Connect();
        }
        catch (Exception e)
        {
            Console.Error.WriteLine($"sqlserver stand-in: cannot open database '{dbName}': {e.Message}");
            Error(b, new SqlError(4060, $"Cannot open database \"{dbName}\" requested by the login. The login failed."));
            Done(b, DONE, DoneError, 0, 0);
            Send(b);
            return false;
        }
        EnvChange(b, 1, dbName, "master");
        var env = new Buf(); env.U8(7); env.U8(5); env.Bytes(Collation); env.U8(0);
        b.U8(0xE3); b.U16(env.Length); b.Bytes(env.ToArray());
        var ack = new Buf();
        ack.U8(1); // SQL_TSQL
        ack.U8((int)(tdsVersion >> 24)); ack.U8((int)(tdsVersion >> 16)); ack.U8((int)(tdsVersion >> 8)); ack.U8((int)tdsVersion);
        ack.BVarChar("Microsoft SQL Server");
        ack.Bytes(new byte[] { 16, 0, 0x03, 0xE8 });
        b.U8(0xAD); b.U16(ack.Length); b.Bytes(ack.ToArray());
        int newSize = ps <= 0 ? 4096 : Math.Clamp(ps, 512, 32767);
        EnvChange(b, 4, newSize.ToString(), packetSize.ToString());
        if (extension) { b.U8(0xAE); b.U8(0xFF); } // FEATUREEXTACK: no features acknowledged
        Done(b, DONE, 0, 0, 0);
        Send(b);
        packetSize = newSize;
        return true;
    }

    static void EnvChange(Buf b, int type, string nv, string ov)
    {
        var e = new Buf(); e.U8(type); e.BVarChar(nv); e.BVarChar(ov);
        b.U8(0xE3); b.U16(e.Length); b.Bytes(e.ToArray());
    }

    static void Done(Buf b, byte token, int status, int curCmd, long rows)
    {
        b.U8(token); b.U16(status); b.U16(curCmd); b.I64(rows);
    }

    static void Error(Buf b, SqlError e)
    {
        var m = new Buf();
        m.I32(e.Number); m.U8(1); m.U8(16);
        m.UsVarChar(e.Message.Length > 4000 ? e.Message[..4000] : e.Message);
        m.BVarChar(ServerName); m.BVarChar(""); m.I32(1);
        b.U8(0xAA); b.U16(m.Length); b.Bytes(m.ToArray());
    }

    // ---- requests ----
    int SkipAllHeaders(byte[] p) => tdsVersion >= 0x72000000 && p.Length >= 4 ? BinaryPrimitives.ReadInt32LittleEndian(p) : 0;

    void Batch(byte[] p)
    {
        int start = SkipAllHeaders(p);
        Execute(Encoding.Unicode.GetString(p, start, p.Length - start), new(), false);
    }

    void Rpc(byte[] p)
    {
        var r = new Rd(p, SkipAllHeaders(p));
        string proc;
        int nameLen = r.U16();
        if (nameLen == 0xFFFF) { int id = r.U16(); proc = id == 10 ? "sp_executesql" : "procedure id " + id; }
        else proc = r.Chars(nameLen);
        r.U16(); // option flags
        var args = new List<(string name, object val, SqlT t)>();
        var b = new Buf();
        try
        {
            // Only the first RPC of a request is read. The loop stops at a batch separator and any
            // later RPCs are dropped, unlike SQL Server, which runs each RPC in the request.
            while (r.More && p[r.Pos] != 0x80 && p[r.Pos] != 0xFF && p[r.Pos] != 0xFE)
            {
                var name = r.BVarChar();
                // The by-reference flag is ignored, so output parameters never come back in a
                // RETURNVALUE token, unlike SQL Server, which returns their values.
                r.U8(); // status flags
                var (val, t) = ReadValue(r);
                args.Add((name, val, t));
            }
        }
        catch (SqlError e)
        {
            Error(b, e); Done(b, DONEPROC, DoneError, 0, 0); Send(b); return;
        }
        var pname = proc.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) ? proc[4..] : proc;
        if (pname.Equals("sp_reset_connection", StringComparison.OrdinalIgnoreCase))
        {
            // This answers success but resets nothing, so the open database and SQLite connection
            // stay as they were. SQL Server instead resets session state such as temp tables, SET
            // options and database context.
            b.U8(0x79); b.I32(0); Done(b, DONEPROC, 0, 0, 0); Send(b); return;
        }
        // Only sp_executesql runs. Every other procedure gets error 2812, including numbered
        // system procedures such as sp_prepare or sp_prepexec, unlike SQL Server, which executes
        // them.
        if (!pname.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            Error(b, new SqlError(2812, $"Could not find stored procedure '{proc}'."));
            Done(b, DONEPROC, DoneError, 0, 0); Send(b); return;
        }
        if (args.Count == 0 || args[0].val is not string sql)
        {
            Error(b, new SqlError(214, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'."));
            Done(b, DONEPROC, DoneError, 0, 0); Send(b); return;
        }
        var pars = new Dictionary<string, (object, SqlT)>();
        // The second argument, the parameter declaration string, is skipped, so each parameter
        // takes its type from its wire value. SQL Server instead types parameters by that
        // declaration.
        foreach (var a in args.Skip(2))
        {
            var n = a.name.StartsWith('@') ? a.name : "@" + a.name;
            pars[n.ToLowerInvariant()] = (a.val, a.t);
        }
        Execute(sql, pars, true);
    }

    /// <summary>Runs the statements of a batch (or of sp_executesql) one by one and sends all their results.</summary>
    void Execute(string sql, Dictionary<string, (object val, SqlT t)> pars, bool rpc)
    {
        var b = new Buf();
        byte doneTok = rpc ? DONEINPROC : DONE;
        bool failed = false;
        List<Stmt> stmts = null;
        try { stmts = Parser.ParseBatch(sql); }
        catch (SqlError e) { Error(b, e); failed = true; }
        if (!failed)
        {
            var types = pars.ToDictionary(x => x.Key, x => x.Value.t);
            lock (db.Lock)
            {
                // The first failing statement ends the whole batch here, unlike SQL Server, which
                // goes on to the next statement after most statement-level errors.
                for (int k = 0; k < stmts.Count && !failed; k++)
                {
                    int more = rpc || k < stmts.Count - 1 ? DoneMore : 0;
                    try
                    {
                        var plan = new Emitter(db.Schema(conn), types).Emit(stmts[k]);
                        using var cmd = conn.CreateCommand();
                        cmd.CommandText = plan.Sql;
                        foreach (var (name, (val, t)) in pars)
                            if (Regex.IsMatch(plan.Sql, Regex.Escape(name) + @"(?![\w@#$])"))
                                cmd.Parameters.AddWithValue(name, val ?? DBNull.Value);
                        if (plan.Kind == PlanKind.Select)
                        {
                            var rs = Database.Query(cmd, plan);
                            var rb = new Buf();
                            WriteResult(rb, rs);
                            b.Bytes(rb.ToArray());
                            Done(b, doneTok, more | DoneCount, plan.CurCmd, rs.Rows.Count);
                        }
                        else
                        {
                            int n = cmd.ExecuteNonQuery();
                            if (plan.Kind == PlanKind.Ddl) { db.SchemaChanged(); Done(b, doneTok, more, plan.CurCmd, 0); }
                            else Done(b, doneTok, more | DoneCount, plan.CurCmd, n);
                        }
                    }
                    catch (SqlError e) { Error(b, e); failed = true; }
                    catch (SqliteException e) { Error(b, FromSqlite(e)); failed = true; }
                    catch (Exception e) when (e is OverflowException or ArgumentException or InvalidOperationException or FormatException)
                    {
                        Error(b, new SqlError(50000, e.Message)); failed = true;
                    }
                }
            }
        }
        if (rpc)
        {
            if (failed) Done(b, DONEINPROC, DoneMore | DoneError, 0, 0);
            b.U8(0x79); b.I32(failed ? -6 : 0); // RETURNSTATUS
            Done(b, DONEPROC, failed ? DoneError : 0, 0, 0);
        }
        else if (failed || stmts.Count == 0) Done(b, DONE, failed ? DoneError : 0, 0, 0);
        Send(b);
    }

    /// <summary>A SQLite error as the SQL Server error a client would see for the same mistake.</summary>
    static SqlError FromSqlite(SqliteException e)
    {
        var m = e.Message;
        int a = m.IndexOf('\''), z = m.LastIndexOf('\'');
        if (m.StartsWith("SQLite Error") && a >= 0 && z > a) m = m[(a + 1)..z];
        if (m.StartsWith("no such table: ")) return new SqlError(208, $"Invalid object name '{m[15..]}'.");
        if (m.StartsWith("no such column: ")) return new SqlError(207, $"Invalid column name '{m[16..]}'.");
        if (m.StartsWith("NOT NULL constraint failed: "))
            return new SqlError(515, $"Cannot insert the value NULL into column '{m[28..]}'; column does not allow nulls. INSERT fails.");
        // errors raised inside the stand-in's SQLite functions (conversions) keep their SQL Server text
        return new SqlError(m.StartsWith("Conversion failed") ? 245 : m.StartsWith("Error converting") ? 8114 : 50000, m);
    }

    // ---- result sets ----
    void WriteResult(Buf b, ResultSet rs)
    {
        int n = rs.Cols.Count;
        var plp = new bool[n];
        b.U8(0x81); b.U16(n);
        for (int i = 0; i < n; i++)
        {
            var (name, t) = rs.Cols[i];
            b.U32(0);       // user type
            // Every column is described as nullable with user type 0, unlike SQL Server, which
            // marks NOT NULL columns as not nullable.
            b.U16(0x0001);  // nullable
            switch (t.Kind)
            {
                case K.Bit: b.U8(0x68); b.U8(1); break;
                case K.TinyInt: b.U8(0x26); b.U8(1); break;
                case K.SmallInt: b.U8(0x26); b.U8(2); break;
                case K.Int: b.U8(0x26); b.U8(4); break;
                case K.BigInt: b.U8(0x26); b.U8(8); break;
                case K.Float: b.U8(0x6D); b.U8(8); break;
                case K.Money: b.U8(0x6E); b.U8(8); break;
                case K.Decimal: b.U8(0x6A); b.U8(DecLen(t.P)); b.U8(t.P); b.U8(t.S); break;
                case K.DateTime: b.U8(0x6F); b.U8(8); break;
                // Binary and other columns are described as varbinary(8000) or nvarchar(4000),
                // whatever their declared type and length. They become the max types when some
                // value is longer. SQL Server instead reports each column's own type and length.
                case K.VarBinary:
                    plp[i] = rs.Rows.Any(r => r[i] is byte[] v && v.Length > 8000);
                    b.U8(0xA5); b.U16(plp[i] ? 0xFFFF : 8000); break;
                default:
                    plp[i] = rs.Rows.Any(r => r[i] is string v && v.Length > 4000);
                    b.U8(0xE7); b.U16(plp[i] ? 0xFFFF : 8000); b.Bytes(Collation); break;
            }
            b.BVarChar(name.Length > 128 ? name[..128] : name);
        }
        foreach (var row in rs.Rows)
        {
            bool anyNull = row.Any(v => v == null);
            if (anyNull)
            {
                b.U8(0xD2); // NBCROW: a bitmap of the NULL columns, then the others
                var bits = new byte[(n + 7) / 8];
                for (int i = 0; i < n; i++) if (row[i] == null) bits[i / 8] |= (byte)(1 << (i % 8));
                b.Bytes(bits);
            }
            else b.U8(0xD1);
            for (int i = 0; i < n; i++)
                if (row[i] != null) WriteValue(b, row[i], rs.Cols[i].T, plp[i]);
        }
    }

    static int DecLen(int p) => p <= 9 ? 5 : p <= 19 ? 9 : p <= 28 ? 13 : 17;

    static void WriteValue(Buf b, object v, SqlT t, bool plp)
    {
        switch (t.Kind)
        {
            case K.Bit: b.U8(1); b.U8((bool)v ? 1 : 0); break;
            case K.TinyInt: b.U8(1); b.U8((int)(long)v); break;
            case K.SmallInt: b.U8(2); b.U16((int)(long)v); break;
            case K.Int: b.U8(4); b.I32((int)(long)v); break;
            case K.BigInt: b.U8(8); b.I64((long)v); break;
            case K.Float: b.U8(8); b.F64((double)v); break;
            case K.Money:
                {
                    long m = (long)((decimal)v * 10000m);
                    b.U8(8); b.I32((int)(m >> 32)); b.U32((uint)m); break;
                }
            case K.Decimal:
                {
                    var d = (decimal)v; int len = DecLen(t.P);
                    var mag = Conv.Unscaled(d, t.S).ToByteArray(isUnsigned: true);
                    if (mag.Length > len - 1) throw new SqlError(8115, "Arithmetic overflow error converting expression to data type numeric.");
                    b.U8(len); b.U8(d < 0 ? 0 : 1);
                    var buf = new byte[len - 1]; mag.CopyTo(buf, 0); b.Bytes(buf); break;
                }
            case K.DateTime:
                {
                    var dt = (DateTime)v;
                    int days = (dt.Date - new DateTime(1900, 1, 1)).Days;
                    long ticks = (long)Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3);
                    if (ticks >= 25920000) { days++; ticks -= 25920000; }
                    b.U8(8); b.I32(days); b.U32((uint)ticks); break;
                }
            case K.VarBinary: Var(b, (byte[])v, plp); break;
            default: Var(b, Encoding.Unicode.GetBytes((string)v), plp); break;
        }
    }

    static void Var(Buf b, byte[] data, bool plp)
    {
        if (!plp) { b.U16(data.Length); b.Bytes(data); return; }
        b.I64(data.Length);
        if (data.Length > 0) { b.I32(data.Length); b.Bytes(data); }
        b.I32(0);
    }

    // ---- RPC parameter values ----
    static (object, SqlT) ReadValue(Rd r)
    {
        byte type = r.U8();
        switch (type)
        {
            case 0x1F: return (null, SqlT.Null);
            case 0x30: return ((long)r.U8(), new SqlT(K.TinyInt));
            case 0x32: return (r.U8() != 0 ? 1L : 0L, SqlT.Bit);
            case 0x34: return ((long)r.I16(), new SqlT(K.SmallInt));
            case 0x38: return ((long)r.I32(), SqlT.Int);
            case 0x7F: return (r.I64(), SqlT.BigInt);
            case 0x3B: return ((double)BitConverter.Int32BitsToSingle(r.I32()), SqlT.Float);
            case 0x3E: return (BitConverter.Int64BitsToDouble(r.I64()), SqlT.Float);
            case 0x3C: return (Money8(r), SqlT.Money);
            case 0x7A: return (r.I32() / 10000.0, SqlT.Money);
            case 0x3D: return (DateTime8(r), SqlT.DateTime);
            case 0x3A: return (SmallDateTime(r), SqlT.DateTime);
            case 0x26:
                {
                    int max = r.U8(), len = r.U8();
                    var t = max switch { 1 => new SqlT(K.TinyInt), 2 => new SqlT(K.SmallInt), 4 => SqlT.Int, _ => SqlT.BigInt };
                    object v = len switch { 0 => null, 1 => (long)r.U8(), 2 => (long)r.I16(), 4 => (long)r.I32(), _ => r.I64() };
                    return (v, t);
                }
            case 0x68: { r.U8(); int len = r.U8(); return (len == 0 ? null : r.U8() != 0 ? 1L : 0L, SqlT.Bit); }
            case 0x6D:
                {
                    r.U8(); int len = r.U8();
                    object v = len switch { 0 => null, 4 => (double)BitConverter.Int32BitsToSingle(r.I32()), _ => BitConverter.Int64BitsToDouble(r.I64()) };
                    return (v, SqlT.Float);
                }
            case 0x6E: { r.U8(); int len = r.U8(); return (len == 0 ? null : len == 4 ? r.I32() / 10000.0 : Money8(r), SqlT.Money); }
            case 0x6F: { r.U8(); int len = r.U8(); return (len == 0 ? null : len == 4 ? SmallDateTime(r) : DateTime8(r), SqlT.DateTime); }
            case 0x6A: case 0x6C:
                {
                    r.U8(); int prec = r.U8(), scale = r.U8(), len = r.U8();
                    if (len == 0) return (null, SqlT.Dec(prec, scale));
                    bool pos = r.U8() == 1;
                    var mag = new BigInteger(r.Bytes(len - 1), isUnsigned: true);
                    // A decimal parameter is kept as a double, so digits beyond about 15
                    // significant ones can change, unlike SQL Server, which keeps up to 38 exact
                    // digits.
                    double v = (double)mag / Math.Pow(10, scale);
                    if (mag < new BigInteger(decimal.MaxValue)) v = (double)((decimal)mag / Conv.Pow10(scale));
                    return (pos ? v : -v, SqlT.Dec(prec, scale));
                }
            case 0x28:
                {
                    int len = r.U8();
                    if (len == 0) return (null, SqlT.DateTime);
                    return (Conv.Canon(Date3(r)), SqlT.DateTime);
                }
            case 0x29: case 0x2A:
                {
                    int scale = r.U8(), len = r.U8();
                    if (len == 0) return (null, SqlT.DateTime);
                    int tlen = type == 0x29 ? len : len - 3;
                    long units = 0;
                    var tb = r.Bytes(tlen);
                    for (int i = tlen - 1; i >= 0; i--) units = units * 256 + tb[i];
                    long ticks = units * (long)Math.Pow(10, 7 - scale);
                    var day = type == 0x29 ? new DateTime(1900, 1, 1) : Date3(r);
                    return (Conv.Canon(day.AddTicks(ticks)), SqlT.DateTime);
                }
            case 0x24:
                {
                    r.U8(); int len = r.U8();
                    return (len == 0 ? null : new Guid(r.Bytes(len)).ToString().ToUpperInvariant(), SqlT.Str);
                }
            case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                {
                    int max = r.U16(); r.Bytes(5);
                    var data = max == 0xFFFF ? Plp(r) : Short(r);
                    if (data == null) return (null, SqlT.Str);
                    return (type is 0xE7 or 0xEF ? Encoding.Unicode.GetString(data) : Latin.GetString(data), SqlT.Str);
                }
            case 0xA5: case 0xAD:
                {
                    int max = r.U16();
                    return (max == 0xFFFF ? Plp(r) : Short(r), SqlT.Bin);
                }
            case 0x22: case 0x23: case 0x63:
                {
                    r.I32();
                    if (type != 0x22) r.Bytes(5);
                    int len = r.I32();
                    if (len == -1) return (null, type == 0x22 ? SqlT.Bin : SqlT.Str);
                    var data = r.Bytes(len);
                    return type switch { 0x22 => (data, SqlT.Bin), 0x23 => (Latin.GetString(data), SqlT.Str), _ => (Encoding.Unicode.GetString(data), SqlT.Str) };
                }
        }
        // Any other parameter type, such as datetimeoffset, xml, sql_variant or a table-valued
        // parameter, is refused here, though SQL Server accepts them.
        throw SqlError.Unsupported($"Parameter type 0x{type:X2}");
    }

    static byte[] Short(Rd r) { int len = r.U16(); return len == 0xFFFF ? null : r.Bytes(len); }

    static byte[] Plp(Rd r)
    {
        long total = r.I64();
        if (total == -1) return null;
        var ms = new MemoryStream();
        while (true)
        {
            int chunk = r.I32();
            if (chunk == 0) break;
            ms.Write(r.Bytes(chunk));
        }
        return ms.ToArray();
    }

    static double Money8(Rd r) { long hi = r.I32(); uint lo = r.U32(); return (double)(((hi << 32) | lo) / 10000m); }

    static string DateTime8(Rd r)
    {
        int days = r.I32(); uint t = r.U32();
        return Conv.Canon(new DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(t * 10 / 3.0)));
    }

    static string SmallDateTime(Rd r) { int days = r.U16(), mins = r.U16(); return Conv.Canon(new DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins)); }

    static DateTime Date3(Rd r) { var d = r.Bytes(3); return new DateTime(1, 1, 1).AddDays(d[0] | d[1] << 8 | d[2] << 16); }
}
