// A stand-in for Microsoft SQL Server used only for running the project here.
// Emitter.cs: turns a parsed T-SQL statement into SQLite SQL, resolving names against the database's tables
// and working out the SQL Server type of every expression (for '+' as concatenation, for implicit conversions
// in comparisons, and for the column types reported to the client).
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// Translates a parsed statement tree into a single SQLite statement, plus the SQL Server type of
/// each result column for SELECT. Emit dispatches by statement kind. Select builds a Scope from the
/// FROM clause through Collect and From. Each expression goes through E, which returns its SQL text
/// with its SqlT so that callers can wrap operands in ts_ conversion calls where SQL Server would
/// convert implicitly. Scopes chain through Parent so subqueries can resolve outer columns, and the
/// ORDER BY scope adds the select-list aliases.
/// </summary>
public sealed class ColInfo { public string Name; public SqlT T; public bool Identity; }
public sealed class TableInfo { public string Name; public List<ColInfo> Cols = new(); }

public enum PlanKind { Select, Insert, Update, Delete, Ddl }

public sealed class Plan
{
    public PlanKind Kind; public string Sql; public List<(string Name, SqlT T)> Cols;
    public ushort CurCmd => Kind switch { PlanKind.Select => 0xC1, PlanKind.Insert => 0xC3, PlanKind.Delete => 0xC4, PlanKind.Update => 0xC5, _ => 0xC6 };
}

sealed class Source { public string Name, Q; public List<ColInfo> Cols; }
sealed class Scope { public Scope Parent; public List<Source> Src = new(); public List<(string Name, SqlT T)> Aliases; }

sealed class Emitter
{
    readonly Dictionary<string, TableInfo> tables;   // by lower-case name
    readonly Dictionary<string, SqlT> vars;          // by lower-case "@name"

    public Emitter(Dictionary<string, TableInfo> tables, Dictionary<string, SqlT> vars) { this.tables = tables; this.vars = vars; }

    static bool Eq(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
    public static string Q(string id) => "\"" + id.Replace("\"", "\"\"") + "\"";

    TableInfo Table(string name) =>
        tables.TryGetValue(name.ToLowerInvariant(), out var ti) ? ti : throw new SqlError(208, $"Invalid object name '{name}'.");

    public Plan Emit(Stmt s)
    {
        switch (s)
        {
            case SelectStmt q:
                var (sql, cols) = Select(q, null);
                return new Plan { Kind = PlanKind.Select, Sql = sql, Cols = cols };
            case InsertStmt ins: return Insert(ins);
            case UpdateStmt up:
                {
                    var ti = Table(up.Table);
                    var sc = TableScope(ti);
                    var sets = up.Sets.Select(x =>
                    {
                        var ci = Column(ti, x.col);
                        if (ci.Identity) throw new SqlError(8102, $"Cannot update identity column '{ci.Name}'.");
                        var (v, t) = E(x.e, sc);
                        return Q(ci.Name) + " = " + Store(v, t, ci.T);
                    });
                    var sql2 = $"UPDATE {Q(ti.Name)} SET {string.Join(", ", sets)}" + (up.Where != null ? " WHERE " + E(up.Where, sc).sql : "");
                    return new Plan { Kind = PlanKind.Update, Sql = sql2 };
                }
            case DeleteStmt del:
                {
                    var ti = Table(del.Table);
                    var sql2 = $"DELETE FROM {Q(ti.Name)}" + (del.Where != null ? " WHERE " + E(del.Where, TableScope(ti)).sql : "");
                    return new Plan { Kind = PlanKind.Delete, Sql = sql2 };
                }
            case CreateTableStmt ct: return new Plan { Kind = PlanKind.Ddl, Sql = CreateTable(ct) };
        }
        throw SqlError.Unsupported(s.GetType().Name);
    }

    static Scope TableScope(TableInfo ti)
    {
        var sc = new Scope();
        sc.Src.Add(new Source { Name = ti.Name, Q = Q(ti.Name), Cols = ti.Cols });
        return sc;
    }

    static ColInfo Column(TableInfo ti, string name) =>
        ti.Cols.Find(c => Eq(c.Name, name)) ?? throw new SqlError(207, $"Invalid column name '{name}'.");

    /// <summary>The implicit conversion SQL Server applies when a value of type 'from' is stored in a column of type 'to'.</summary>
    static string Store(string v, SqlT from, SqlT to)
    {
        if (to.Kind == K.DateTime && from.Known && from.Kind != K.DateTime) return $"ts_cast_dt({v}, 0)";
        if (to.IsIntegral && to.Kind != K.Bit && (from.Kind is K.Float or K.Decimal or K.Money or K.NVarChar)) return $"ts_cast_int({v})";
        if (to.Kind == K.Bit && from.Known && from.Kind != K.Bit) return $"ts_cast_bit({v})";
        return v;
    }

    Plan Insert(InsertStmt s)
    {
        var ti = Table(s.Table);
        var cols = s.Cols != null ? s.Cols.Select(c => Column(ti, c)).ToList() : ti.Cols.Where(c => !c.Identity).ToList();
        string head = $"INSERT INTO {Q(ti.Name)}";
        if (cols.Count == 0) return new Plan { Kind = PlanKind.Insert, Sql = head + " DEFAULT VALUES" };
        head += " (" + string.Join(", ", cols.Select(c => Q(c.Name))) + ")";
        if (s.Query != null)
        {
            var (q, qc) = Select(s.Query, null);
            if (qc.Count != cols.Count) throw new SqlError(120, "The select list for the INSERT statement contains a different number of items than the insert list.");
            // Rows from the SELECT are inserted as they come, without the Store conversions that
            // the VALUES path applies, whereas SQL Server converts each selected value to the type
            // of its target column.
            return new Plan { Kind = PlanKind.Insert, Sql = head + " " + q };
        }
        var rows = new List<string>();
        foreach (var r in s.Rows)
        {
            const string tail = " specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.";
            if (r.Count > cols.Count) throw new SqlError(110, "There are fewer columns in the INSERT statement than values" + tail);
            if (r.Count < cols.Count) throw new SqlError(109, "There are more columns in the INSERT statement than values" + tail);
            rows.Add("(" + string.Join(", ", r.Select((e, k) => { var (v, t) = E(e, null); return Store(v, t, cols[k].T); })) + ")");
        }
        return new Plan { Kind = PlanKind.Insert, Sql = head + " VALUES " + string.Join(", ", rows) };
    }

    string CreateTable(CreateTableStmt s)
    {
        var parts = new List<string>();
        string idCol = null;
        foreach (var c in s.Cols)
        {
            var sb = new StringBuilder(Q(c.Name) + " ");
            var (decl, t) = Decl(c.Type);
            if (c.Identity)
            {
                bool pk = c.Pk || (s.Pk?.Count == 1 && Eq(s.Pk[0], c.Name));
                // SQL Server accepts IDENTITY on any tinyint, smallint, int, bigint or scale-0
                // decimal column, whether or not it is a key. Here only an integer single-column
                // primary key maps to SQLite's INTEGER PRIMARY KEY AUTOINCREMENT, and anything
                // else is refused.
                if (!t.IsIntegral || t.Kind == K.Bit || !pk) throw SqlError.Unsupported("An IDENTITY column that is not an integer primary key");
                sb.Append("INTEGER PRIMARY KEY AUTOINCREMENT");
                idCol = c.Name;
            }
            else
            {
                sb.Append(decl);
                if (c.Pk) sb.Append(" PRIMARY KEY");
                if (c.NotNull) sb.Append(" NOT NULL");
            }
            if (c.Unique) sb.Append(" UNIQUE");
            if (c.Default != null) { var (v, dt) = E(c.Default, null); sb.Append(" DEFAULT (" + Store(v, dt, t) + ")"); }
            // SQLite's NOCASE folds only ASCII letters, so non-ASCII text still compares
            // case-sensitively here, unlike a case-insensitive SQL Server collation.
            if (t.Kind == K.NVarChar) sb.Append(" COLLATE NOCASE"); // SQL Server's default collation is case-insensitive
            parts.Add(sb.ToString());
        }
        if (s.Pk != null && !(s.Pk.Count == 1 && Eq(s.Pk[0], idCol)))
            parts.Add("PRIMARY KEY (" + string.Join(", ", s.Pk.Select(Q)) + ")");
        return $"CREATE TABLE {Q(s.Table)} ({string.Join(", ", parts)})";
    }

    /// <summary>SQLite declared type for a T-SQL column type: names chosen so SQLite's affinity fits and SqlT.FromDecl reads them back.</summary>
    static (string decl, SqlT t) Decl(TypeSpec ts)
    {
        // Declared lengths are dropped, so a string longer than a varchar(n) or nvarchar(n) column
        // is stored whole, whereas SQL Server rejects it by default. datetime2, smalldatetime and
        // date columns all get one declared type, and so one SqlT.
        string d = ts.Name switch
        {
            "int" or "bigint" or "smallint" or "tinyint" or "bit" => ts.Name,
            "money" or "smallmoney" => "money real",
            "decimal" or "numeric" => $"decimal real({(ts.P < 0 ? 18 : ts.P)},{(ts.S < 0 ? 0 : ts.S)})",
            "float" or "real" => "float",
            "datetime" or "datetime2" or "smalldatetime" or "date" => "datetime text",
            "varchar" or "nvarchar" or "char" or "nchar" or "text" or "ntext" => "nvarchar",
            "varbinary" or "binary" or "image" => "varbinary blob",
            _ => throw SqlError.Unsupported($"Column type '{ts.Name}'"),
        };
        return (d, SqlT.FromDecl(d));
    }

    // ---- SELECT ----
    (string sql, List<(string Name, SqlT T)> cols) Select(SelectStmt s, Scope parent)
    {
        var sc = new Scope { Parent = parent };
        string from = null;
        if (s.From != null) { Collect(s.From, sc); from = From(s.From, sc); }
        var items = new List<string>();
        var cols = new List<(string Name, SqlT T)>();
        foreach (var it in s.Items)
        {
            if (it.Star)
            {
                var srcs = it.StarQual == null ? sc.Src : sc.Src.Where(x => Eq(x.Name, it.StarQual)).ToList();
                if (srcs.Count == 0)
                    throw it.StarQual == null ? new SqlError(263, "Must specify table to select from.")
                        : new SqlError(4104, $"The multi-part identifier \"{it.StarQual}\" could not be bound.");
                foreach (var src in srcs)
                    foreach (var c in src.Cols) { items.Add($"{src.Q}.{Q(c.Name)} AS {Q(c.Name)}"); cols.Add((c.Name, c.T)); }
                continue;
            }
            var (x, t) = E(it.E, sc);
            var name = it.Alias ?? (it.E is ColRef cr ? cr.Parts[^1] : "");
            items.Add(name.Length > 0 ? $"{x} AS {Q(name)}" : x);
            cols.Add((name, t));
        }
        var sb = new StringBuilder("SELECT ");
        if (s.Distinct) sb.Append("DISTINCT ");
        sb.Append(string.Join(", ", items));
        if (from != null) sb.Append(" FROM ").Append(from);
        if (s.Where != null) sb.Append(" WHERE ").Append(E(s.Where, sc).sql);
        if (s.GroupBy != null) sb.Append(" GROUP BY ").Append(string.Join(", ", s.GroupBy.Select(g => E(g, sc).sql)));
        if (s.Having != null) sb.Append(" HAVING ").Append(E(s.Having, sc).sql);
        if (s.OrderBy != null)
        {
            var osc = new Scope { Parent = sc.Parent, Src = sc.Src, Aliases = cols };
            sb.Append(" ORDER BY ").Append(string.Join(", ", s.OrderBy.Select(o => E(o.e, osc).sql + (o.desc ? " DESC" : ""))));
        }
        if (s.Top != null) sb.Append(" LIMIT ").Append(E(s.Top, sc).sql);
        return (sb.ToString(), cols);
    }

    void Collect(TableSrc t, Scope sc)
    {
        switch (t)
        {
            case TableRef r:
                var ti = Table(r.Name);
                sc.Src.Add(new Source { Name = r.Alias ?? r.Name, Q = Q(r.Alias ?? ti.Name), Cols = ti.Cols });
                break;
            case Derived d:
                var (sql, cols) = Select(d.Q, sc.Parent);
                d.Sql = sql;
                sc.Src.Add(new Source { Name = d.Alias, Q = Q(d.Alias), Cols = cols.Select(c => new ColInfo { Name = c.Name, T = c.T }).ToList() });
                break;
            case JoinSrc j: Collect(j.L, sc); Collect(j.R, sc); break;
        }
    }

    string From(TableSrc t, Scope sc) => t switch
    {
        TableRef r => Q(Table(r.Name).Name) + (r.Alias != null ? " AS " + Q(r.Alias) : ""),
        Derived d => $"({d.Sql}) AS {Q(d.Alias)}",
        JoinSrc j => From(j.L, sc) + (j.Kind == "INNER" ? " JOIN " : j.Kind == "CROSS" ? " CROSS JOIN " : $" {j.Kind} OUTER JOIN ")
                     + (j.R is JoinSrc ? "(" + From(j.R, sc) + ")" : From(j.R, sc)) + (j.On != null ? " ON " + E(j.On, sc).sql : ""),
        _ => throw new InvalidOperationException(),
    };

    // ---- expressions ----
    (string sql, SqlT t) E(Expr e, Scope sc)
    {
        switch (e)
        {
            case Lit l: return (l.Sql, l.T);
            case VarRef v:
                return vars.TryGetValue(v.Name, out var vt) ? (v.Name, vt) : throw new SqlError(137, $"Must declare the scalar variable \"{v.Name}\".");
            case ColRef c: return Resolve(c, sc);
            case SubX sq: { var (q, cols) = Select(sq.Sub, sc); return ($"({q})", cols[0].T); }
            case ExistsX ex: return ($"(EXISTS ({Select(ex.Sub, sc).sql}))", SqlT.Bit);
            case Un u:
                {
                    var (x, t) = E(u.X, sc);
                    return u.Op == "NOT" ? ($"(NOT {x})", SqlT.Bit) : ($"(-{x})", t);
                }
            case IsNullX n: return ($"({E(n.X, sc).sql} IS {(n.Not ? "NOT " : "")}NULL)", SqlT.Bit);
            case BetweenX b:
                {
                    var (x, xt) = E(b.X, sc); var (lo, lt) = E(b.Lo, sc); var (hi, ht) = E(b.Hi, sc);
                    return ($"({Conv(x, xt, lt)} {(b.Not ? "NOT " : "")}BETWEEN {Conv(lo, lt, xt)} AND {Conv(hi, ht, xt)})", SqlT.Bit);
                }
            case InX inx:
                {
                    var (x, xt) = E(inx.X, sc);
                    string list = inx.Sub != null ? Select(inx.Sub, sc).sql
                        : string.Join(", ", inx.List.Select(a => { var (v, t) = E(a, sc); return Conv(v, t, xt); }));
                    return ($"({x} {(inx.Not ? "NOT " : "")}IN ({list}))", SqlT.Bit);
                }
            case Bin b: return Binary(b, sc);
            case CaseX c: return Case(c, sc);
            case CastX c: return Cast(c, sc);
            case Fn f: return Func(f, sc);
        }
        throw SqlError.Unsupported(e.GetType().Name);
    }

    (string, SqlT) Resolve(ColRef c, Scope sc)
    {
        var p = c.Parts;
        string col = p[^1], qual = p.Count >= 2 ? p[^2] : null;
        if (p.Count > 3 || (p.Count == 3 && !Eq(p[0], "dbo")))
            throw new SqlError(4104, $"The multi-part identifier \"{string.Join(".", p)}\" could not be bound.");
        for (var s = sc; s != null; s = s.Parent)
        {
            if (qual == null && s.Aliases != null)
                foreach (var a in s.Aliases)
                    if (Eq(a.Name, col)) return (Q(a.Name), a.T);
            Source found = null; ColInfo fc = null;
            foreach (var src in s.Src)
            {
                if (qual != null && !Eq(src.Name, qual)) continue;
                var ci = src.Cols.Find(x => Eq(x.Name, col));
                if (ci == null)
                {
                    if (qual != null) throw new SqlError(207, $"Invalid column name '{col}'.");
                    continue;
                }
                if (found != null) throw new SqlError(209, $"Ambiguous column name '{col}'.");
                found = src; fc = ci;
            }
            if (found != null) return ($"{found.Q}.{Q(fc.Name)}", fc.T);
        }
        if (qual != null) throw new SqlError(4104, $"The multi-part identifier \"{string.Join(".", p)}\" could not be bound.");
        throw new SqlError(207, $"Invalid column name '{col}'.");
    }

    /// <summary>SQL Server converts the lower-precedence operand of a comparison: text to datetime or to a number.</summary>
    static string Conv(string v, SqlT from, SqlT other)
    {
        if (from.Kind != K.NVarChar) return v;
        if (other.Kind == K.DateTime) return $"ts_cast_dt({v}, 0)";
        if (other.IsNumeric) return $"ts_cast_num({v})";
        return v;
    }

    static bool IsStringish(SqlT t) => t.Kind == K.NVarChar;

    (string, SqlT) Binary(Bin b, Scope sc)
    {
        var (l, lt) = E(b.L, sc);
        var (r, rt) = E(b.R, sc);
        switch (b.Op)
        {
            case "AND": case "OR": return ($"({l} {b.Op} {r})", SqlT.Bit);
            case "LIKE": case "NOT LIKE": return ($"({l} {b.Op} {r})", SqlT.Bit);
            case "=": case "<>": case "<": case ">": case "<=": case ">=":
                return ($"({Conv(l, lt, rt)} {b.Op} {Conv(r, rt, lt)})", SqlT.Bit);
        }
        // '+' joins strings when neither operand is a number or a datetime (SQL Server would convert the string otherwise)
        if (b.Op == "+" && (IsStringish(lt) || IsStringish(rt)) && !lt.IsNumeric && !rt.IsNumeric && lt.Kind != K.DateTime && rt.Kind != K.DateTime)
            return ($"({l} || {r})", SqlT.Str);
        if (lt.Kind == K.DateTime || rt.Kind == K.DateTime) throw SqlError.Unsupported("Arithmetic on datetime values");
        if (lt.Kind == K.VarBinary || rt.Kind == K.VarBinary) throw SqlError.Unsupported("Arithmetic on varbinary values");
        if (lt.IsNumeric && rt.Kind == K.NVarChar) r = $"ts_cast_num({r})";
        if (rt.IsNumeric && lt.Kind == K.NVarChar) l = $"ts_cast_num({l})";
        return ($"({l} {b.Op} {r})", Arith(b.Op, lt, rt));
    }

    static SqlT Arith(string op, SqlT a, SqlT b)
    {
        if (!a.IsNumeric && !b.IsNumeric) return a.Known ? a : b.Known ? b : SqlT.Unknown;
        if (!a.IsNumeric) return b.Kind == K.Bit ? SqlT.Int : b;
        if (!b.IsNumeric) return a.Kind == K.Bit ? SqlT.Int : a;
        var hi = a.Kind >= b.Kind ? a : b;
        if (hi.Kind == K.Bit) return SqlT.Int;
        if (hi.Kind != K.Decimal) return new SqlT(hi.Kind);
        var (p1, s1) = a.AsDecimal; var (p2, s2) = b.AsDecimal;
        int p, s;
        switch (op)
        {
            case "*": p = p1 + p2 + 1; s = s1 + s2; break;
            case "/": s = Math.Max(6, s1 + p2 + 1); p = p1 - s1 + s2 + s; break;
            case "%": s = Math.Max(s1, s2); p = Math.Min(p1 - s1, p2 - s2) + s; break;
            default: s = Math.Max(s1, s2); p = Math.Max(p1 - s1, p2 - s2) + s + 1; break;
        }
        if (p > 38) { s = Math.Max(Math.Min(s, 6), s - (p - 38)); p = 38; }
        return SqlT.Dec(p, s);
    }

    /// <summary>The result type of CASE / ISNULL-like expressions: the branch type with the highest precedence.</summary>
    static SqlT Common(IEnumerable<SqlT> ts)
    {
        var known = ts.Where(t => t.Known).ToList();
        if (known.Count == 0) return ts.Any(t => t.Kind == K.Null) ? SqlT.Null : SqlT.Unknown;
        var hi = known.MaxBy(t => (int)t.Kind);
        if (hi.Kind != K.Decimal) return new SqlT(hi.Kind);
        var decs = known.Where(t => t.IsNumeric).Select(t => t.AsDecimal).ToList();
        int s = decs.Max(d => d.s), ip = decs.Max(d => d.p - d.s);
        return SqlT.Dec(Math.Min(38, ip + s), s);
    }

    (string, SqlT) Case(CaseX c, Scope sc)
    {
        var sb = new StringBuilder("CASE");
        string op = null; SqlT opT = default;
        if (c.Operand != null) { (op, opT) = E(c.Operand, sc); sb.Append(' ').Append(op); }
        var results = c.Whens.Select(w => E(w.t, sc)).ToList();
        var els = c.Else != null ? E(c.Else, sc) : ("NULL", SqlT.Null);
        var type = Common(results.Select(r => r.t).Append(els.Item2));
        string Res((string sql, SqlT t) r) => type.Kind == K.DateTime && r.t.Kind == K.NVarChar ? $"ts_cast_dt({r.sql}, 0)" : r.sql;
        for (int k = 0; k < c.Whens.Count; k++)
        {
            var (w, wt) = E(c.Whens[k].w, sc);
            if (op != null) w = Conv(w, wt, opT);
            sb.Append(" WHEN ").Append(w).Append(" THEN ").Append(Res(results[k]));
        }
        if (c.Else != null) sb.Append(" ELSE ").Append(Res(els));
        sb.Append(" END");
        return (sb.ToString(), type);
    }

    static string SrcKind(SqlT t) => t.Kind switch
    {
        K.DateTime => "d", K.Money => "m", K.Decimal => "n", K.Float => "f", _ => "",
    };

    (string, SqlT) Cast(CastX c, Scope sc)
    {
        var (x, xt) = E(c.X, sc);
        var ts = c.T;
        switch (ts.Name)
        {
            case "int": return ($"ts_cast_int({x})", SqlT.Int);
            case "bigint": return ($"ts_cast_int({x})", SqlT.BigInt);
            case "smallint": return ($"ts_cast_int({x})", new SqlT(K.SmallInt));
            case "tinyint": return ($"ts_cast_int({x})", new SqlT(K.TinyInt));
            case "bit": return ($"ts_cast_bit({x})", SqlT.Bit);
            case "decimal": case "numeric":
                {
                    int p = ts.P < 0 ? 18 : ts.P, s = ts.S < 0 ? 0 : ts.S;
                    if (p < 1 || p > 38 || s > p) throw new SqlError(2750, $"Column or parameter has an invalid precision or scale.");
                    return ($"ts_cast_dec({x}, {s})", SqlT.Dec(p, s));
                }
            case "money": case "smallmoney": return ($"ts_cast_dec({x}, 4)", SqlT.Money);
            case "float": case "real": return ($"ts_cast_float({x})", SqlT.Float);
            case "datetime": case "datetime2": case "smalldatetime": return ($"ts_cast_dt({x}, 0)", SqlT.DateTime);
            // CAST AS date is typed datetime here, while in SQL Server the result type is date.
            case "date": return ($"ts_cast_dt({x}, 1)", SqlT.DateTime);
            case "varchar": case "nvarchar": case "char": case "nchar":
                {
                    int len = ts.Len == -2 ? 30 : ts.Len == -1 ? 0 : ts.Len;
                    if (c.Style != 0 && xt.Kind == K.DateTime && c.Style is not (100 or 20 or 120 or 21 or 121 or 23 or 126))
                        throw SqlError.Unsupported($"CONVERT style {c.Style}");
                    return ($"ts_cast_str({x}, {c.Style}, {len}, '{SrcKind(xt)}', {(xt.Kind == K.Decimal ? xt.S : 0)})", SqlT.Str);
                }
            case "varbinary": case "binary": return ($"ts_cast_bin({x})", SqlT.Bin);
        }
        throw SqlError.Unsupported($"Conversion to '{ts.Name}'");
    }

    static readonly HashSet<string> Aggregates = new() { "count", "sum", "max", "min" };

    (string, SqlT) Func(Fn f, Scope sc)
    {
        var n = f.Name;
        if (f.Schema != null && !Eq(f.Schema, "dbo")) throw new SqlError(4121, $"Cannot find either column \"{f.Schema}\" or the user-defined function or aggregate \"{f.Schema}.{f.Name}\", or the name is ambiguous.");
        if (n == "fun_del_chinese" && f.Schema == null) throw new SqlError(195, $"'{f.Name}' is not a recognized built-in function name.");
        var a = f.Args.Select(x => E(x, sc)).ToList();
        void Argc(int k) { if (a.Count != k || f.Star) throw new SqlError(174, $"The {n} function requires {k} argument(s)."); }
        if (f.Over && n != "row_number") throw SqlError.Unsupported($"{n}() OVER");
        if (f.Distinct && !Aggregates.Contains(n)) throw new SqlError(102, "Incorrect syntax near 'DISTINCT'.");
        string dist = f.Distinct ? "DISTINCT " : "";
        switch (n)
        {
            case "isnull":
                {
                    Argc(2);
                    var t = a[0].t.Known ? a[0].t : a[1].t;
                    var b = a[1].t.Kind == K.NVarChar && t.Kind == K.DateTime ? $"ts_cast_dt({a[1].sql}, 0)" : a[1].sql;
                    return ($"ifnull({a[0].sql}, {b})", t);
                }
            case "getdate": Argc(0); return ("ts_getdate()", SqlT.DateTime);
            // SQLite's last_insert_rowid gives the rowid of the connection's latest insert into
            // any rowid table, or 0 if there was none. SCOPE_IDENTITY gives the last identity
            // value inserted in the current scope, or NULL when there is none.
            case "scope_identity": Argc(0); return ("last_insert_rowid()", SqlT.Dec(38, 0));
            case "datalength":
                {
                    Argc(1);
                    int size = a[0].t.Kind switch { K.Bit or K.TinyInt => 1, K.SmallInt => 2, K.Int => 4, K.BigInt or K.Money or K.Float or K.DateTime => 8, K.Decimal => 17, _ => 0 };
                    return ($"ts_datalength({a[0].sql}, {size})", SqlT.Int);
                }
            case "isdate": Argc(1); return ($"ts_isdate({a[0].sql})", SqlT.Int);
            case "json_value": Argc(2); return ($"ts_json_value({a[0].sql}, {a[1].sql})", SqlT.Str);
            case "abs": Argc(1); return ($"abs({a[0].sql})", a[0].t);
            // Only the two-argument form is accepted. SQL Server also takes ROUND(x, n, f), which
            // truncates instead of rounding when f is nonzero.
            case "round": Argc(2); return ($"ts_round({a[0].sql}, {a[1].sql})", a[0].t.Kind == K.NVarChar ? SqlT.Float : a[0].t);
            case "fun_del_chinese": Argc(1); return ($"fun_del_chinese({a[0].sql})", SqlT.Str);
            case "count":
                if (f.Star) return ("count(*)", SqlT.Int);
                Argc(1); return ($"count({dist}{a[0].sql})", SqlT.Int);
            case "sum":
                {
                    Argc(1);
                    var t = a[0].t;
                    if (t.Kind is K.NVarChar or K.DateTime or K.VarBinary or K.Bit)
                        throw new SqlError(8117, $"Operand data type {t.Kind.ToString().ToLowerInvariant()} is invalid for sum operator.");
                    var rt = t.Kind switch { K.TinyInt or K.SmallInt or K.Int => SqlT.Int, K.Decimal => SqlT.Dec(38, t.S), _ => t };
                    return ($"sum({dist}{a[0].sql})", rt);
                }
            case "max": case "min": Argc(1); return ($"{n}({dist}{a[0].sql})", a[0].t);
            case "row_number":
                {
                    Argc(0);
                    if (!f.Over || f.OverOrder == null) throw new SqlError(4112, "The function 'row_number' must have an OVER clause with ORDER BY.");
                    var w = new StringBuilder("row_number() OVER (");
                    if (f.PartitionBy != null) w.Append("PARTITION BY ").Append(string.Join(", ", f.PartitionBy.Select(x => E(x, sc).sql))).Append(' ');
                    w.Append("ORDER BY ").Append(string.Join(", ", f.OverOrder.Select(o => E(o.e, sc).sql + (o.desc ? " DESC" : "")))).Append(')');
                    return (w.ToString(), SqlT.BigInt);
                }
        }
        throw new SqlError(195, $"'{f.Name}' is not a recognized built-in function name.");
    }
}
