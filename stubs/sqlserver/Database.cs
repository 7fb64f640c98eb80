// A stand-in for Microsoft SQL Server used only for running the project here.
// Database.cs: one SQLite file per database name, created from db/schema.sql on first use; the SQLite
// functions that carry the T-SQL built-ins; running a translated statement and shaping its result set.
using System.Globalization;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public sealed class ResultSet
{
    public List<(string Name, SqlT T)> Cols;
    public List<object[]> Rows = new();
}

public sealed class Database
{
    public static string DataDir, SchemaPath;
    static readonly Dictionary<string, Database> Open = new();

    public readonly string Name, FilePath;
    public readonly object Lock = new();   // statements on one database file run one at a time
    Dictionary<string, TableInfo> schema;

    Database(string name, string path) { Name = name; FilePath = path; }

    /// <summary>The database for a name (case-insensitive, like SQL Server's), created from the schema script if new.</summary>
    public static Database Get(string name)
    {
        Database db;
        lock (Open)
        {
            var key = name.ToLowerInvariant();
            if (!Open.TryGetValue(key, out db))
            {
                var file = Regex.Replace(key, @"[^\p{L}\p{N}_.-]", "_") + ".sqlite";
                Open[key] = db = new Database(name, Path.Combine(DataDir, file));
            }
        }
        lock (db.Lock)
        {
            if (!File.Exists(db.FilePath)) db.CreateFromSchema();
        }
        return db;
    }

    void CreateFromSchema()
    {
        var script = File.ReadAllText(SchemaPath);
        try
        {
            using var c = Connect();
            using var tx = c.BeginTransaction();
            foreach (var batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                var code = Regex.Replace(batch, @"--[^\n]*|/\*.*?\*/", "", RegexOptions.Singleline).Trim();
                if (code.Length == 0) continue;
                // T-SQL procedural bodies cannot run here: CREATE FUNCTION batches are skipped and their
                // functions are registered as SQLite functions instead (see Functions.Register).
                if (Regex.IsMatch(code, @"^CREATE\s+(OR\s+ALTER\s+)?FUNCTION\b", RegexOptions.IgnoreCase)) continue;
                foreach (var stmt in Parser.ParseBatch(batch))
                {
                    var plan = new Emitter(LoadSchema(c), new()).Emit(stmt);
                    using var cmd = c.CreateCommand();
                    cmd.Transaction = tx;
                    cmd.CommandText = plan.Sql;
                    cmd.ExecuteNonQuery();
                }
            }
            tx.Commit();
        }
        catch
        {
            File.Delete(FilePath);
            throw;
        }
        schema = null;
    }

    public SqliteConnection Connect()
    {
        var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = FilePath, Pooling = false }.ToString());
        c.Open();
        Functions.Register(c);
        return c;
    }

    /// <summary>The tables and their SQL Server column types, read from SQLite's declared types. Call under Lock.</summary>
    public Dictionary<string, TableInfo> Schema(SqliteConnection c) => schema ??= LoadSchema(c);
    public void SchemaChanged() => schema = null;

    static Dictionary<string, TableInfo> LoadSchema(SqliteConnection c)
    {
        var r = new Dictionary<string, TableInfo>();
        var names = new List<string>();
        using (var cmd = c.CreateCommand())
        {
            cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'";
            using var rd = cmd.ExecuteReader();
            while (rd.Read()) names.Add(rd.GetString(0));
        }
        foreach (var n in names)
        {
            var ti = new TableInfo { Name = n };
            using var cmd = c.CreateCommand();
            cmd.CommandText = $"PRAGMA table_info({Emitter.Q(n)})";
            using var rd = cmd.ExecuteReader();
            while (rd.Read())
            {
                var decl = rd.GetString(2);
                ti.Cols.Add(new ColInfo { Name = rd.GetString(1), T = SqlT.FromDecl(decl), Identity = decl.Equals("INTEGER", StringComparison.OrdinalIgnoreCase) && rd.GetInt32(5) == 1 });
            }
            r[n.ToLowerInvariant()] = ti;
        }
        return r;
    }

    /// <summary>Runs a SELECT and returns its rows with the SQL Server types the client is told about.</summary>
    public static ResultSet Query(SqliteCommand cmd, Plan plan)
    {
        var rs = new ResultSet();
        using (var rd = cmd.ExecuteReader())
        {
            while (rd.Read())
            {
                var row = new object[rd.FieldCount];
                rd.GetValues(row);
                rs.Rows.Add(row);
            }
        }
        rs.Cols = new();
        for (int i = 0; i < plan.Cols.Count; i++)
        {
            var (name, t) = plan.Cols[i];
            if (!t.Known) t = FromValues(rs.Rows, i);
            if (t.Kind == K.Int && rs.Rows.Any(r => r[i] is long l && (l > int.MaxValue || l < int.MinValue))) t = SqlT.BigInt;
            foreach (var r in rs.Rows) r[i] = Conv.Out(r[i], t);
            rs.Cols.Add((name, t));
        }
        return rs;
    }

    /// <summary>The type of a result column that has no SQL Server type of its own (NULL or an untyped expression): from its values.</summary>
    static SqlT FromValues(List<object[]> rows, int i)
    {
        bool s = false, b = false, f = false;
        foreach (var r in rows)
            switch (r[i]) { case string: s = true; break; case byte[]: b = true; break; case double: f = true; break; }
        return s ? SqlT.Str : b ? SqlT.Bin : f ? SqlT.Float : SqlT.Int;
    }
}

/// <summary>SQLite functions that carry the T-SQL built-ins the translated statements call.</summary>
static class Functions
{
    static object N(object v) => v is DBNull ? null : v;

    public static void Register(SqliteConnection c)
    {
        c.CreateFunction("ts_getdate", () => Conv.Canon(DateTime.Now));
        c.CreateFunction<object, object>("ts_cast_int", v => N(v) is { } x ? Conv.ToLong(x) : null, true);
        c.CreateFunction<object, object>("ts_cast_float", v => N(v) is { } x ? Conv.ToDouble(x) : null, true);
        c.CreateFunction<object, object>("ts_cast_bit", v => N(v) is { } x ? (Conv.ToBool(x) ? 1L : 0L) : null, true);
        c.CreateFunction<object, long, object>("ts_cast_dec", (v, s) =>
        {
            if (N(v) is not { } x) return null;
            var m = Math.Round(Conv.ToDecimal(x), (int)s, MidpointRounding.AwayFromZero);
            return s == 0 && Math.Abs(m) <= long.MaxValue ? (long)m : (double)m;
        }, true);
        c.CreateFunction<object, long, object>("ts_cast_dt", (v, dateOnly) =>
        {
            if (N(v) is not { } x) return null;
            var d = Conv.ToDate(x);
            return Conv.Canon(dateOnly != 0 ? d.Date : d);
        }, true);
        // text form of a value: style is CONVERT's style, len the target length (0 = max), kind the source type
        c.CreateFunction<object, long, long, string, long, object>("ts_cast_str", (v, style, len, kind, scale) =>
        {
            if (N(v) is not { } x) return null;
            var s = Conv.ToText(x, (int)style, kind, (int)scale);
            return len > 0 && s.Length > len ? s[..(int)len] : s;
        }, true);
        c.CreateFunction<object, object>("ts_cast_bin", v => N(v) is { } x ? Conv.Out(x, SqlT.Bin) : null, true);
        // comparisons of text with a number convert the text, as SQL Server does
        c.CreateFunction<object, object>("ts_cast_num", v => N(v) switch
        {
            null => null,
            string s when long.TryParse(s.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out var l) => l,
            string s when double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var d) => d,
            string s => throw new SqlError(245, $"Conversion failed when converting the nvarchar value '{s}' to data type int."),
            var x => x,
        }, true);
        // ROUND(x, n): half away from zero, n < 0 rounds to tens, hundreds, ...
        c.CreateFunction<object, object, object>("ts_round", (v, n) =>
        {
            if (N(v) is not { } x || N(n) is not { } k) return null;
            int digits = (int)Conv.ToLong(k);
            var m = Conv.ToDecimal(x);
            var f = Conv.Pow10(Math.Min(28, Math.Abs(digits)));
            m = digits >= 0 ? Math.Round(m, Math.Min(28, digits), MidpointRounding.AwayFromZero) : Math.Round(m / f, MidpointRounding.AwayFromZero) * f;
            return x is long ? (long)m : (double)m;
        }, true);
        c.CreateFunction<object, long, object>("ts_datalength", (v, size) => N(v) switch
        {
            null => null,
            string s => 2L * s.Length,
            byte[] b => (long)b.Length,
            _ => size > 0 ? size : 8L,
        }, true);
        c.CreateFunction<object, long>("ts_isdate", v => N(v) is string s && Conv.TryDate(s, out _) ? 1L : 0L, true);
        c.CreateFunction<object, object, object>("ts_json_value", (v, p) => N(v) is string s && N(p) is string path ? JsonValue(s, path) : null, true);
        // Mirrors the schema's T-SQL function dbo.fun_del_chinese: drops the CJK unified ideographs U+4E00..U+9FFF from a text.
        c.CreateFunction<object, object>("fun_del_chinese", v => N(v) switch
        {
            null => null,
            var x => new string(Conv.ToText(x, 0, "", 0).Where(ch => ch < '\u4E00' || ch > '\u9FFF').ToArray()),
        }, true);
    }

    /// <summary>JSON_VALUE in lax mode: the scalar at the path as text; NULL for a missing path, an object or array, or text that is not JSON.</summary>
    static object JsonValue(string json, string path)
    {
        path = path.Trim();
        if (path.StartsWith("lax ", StringComparison.OrdinalIgnoreCase)) path = path[4..].TrimStart();
        else if (path.StartsWith("strict ", StringComparison.OrdinalIgnoreCase)) path = path[7..].TrimStart();
        if (!path.StartsWith('$')) throw new SqlError(13607, "JSON path is not properly formatted.");
        JsonDocument doc;
        try { doc = JsonDocument.Parse(json); } catch (JsonException) { return null; }
        using (doc)
        {
            var e = doc.RootElement;
            foreach (Match m in Regex.Matches(path[1..], @"\.(?:""((?:[^""\\]|\\.)*)""|([^.\[]+))|\[(\d+)\]"))
            {
                if (m.Groups[3].Success)
                {
                    int k = int.Parse(m.Groups[3].Value);
                    if (e.ValueKind != JsonValueKind.Array || k >= e.GetArrayLength()) return null;
                    e = e[k];
                }
                else
                {
                    var key = m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value;
                    if (e.ValueKind != JsonValueKind.Object || !e.TryGetProperty(key, out e)) return null;
                }
            }
            return e.ValueKind switch
            {
                JsonValueKind.String => e.GetString(),
                JsonValueKind.Number => e.GetRawText(),
                JsonValueKind.True => "true",
                JsonValueKind.False => "false",
                _ => null,
            };
        }
    }
}
