// A stand-in for Microsoft SQL Server used only for running the project here.
// Parser.cs: reads the T-SQL subset the project sends (SELECT, INSERT, UPDATE, DELETE, CREATE TABLE)
// into a small syntax tree. Anything outside that subset is a syntax error, as SQL Server would report it.
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// Turns a T-SQL batch into statement trees in two passes. Lexer.Lex produces a flat token list
/// ending in an End token, and Parser walks that list with an index. ParseBatch reads one statement
/// per loop and skips the semicolons between statements. Expressions are parsed by recursive
/// descent from OR down to primaries, and errors are thrown as SqlError with SQL Server's error
/// numbers.
/// </summary>
enum TK { Word, Quoted, Str, Num, Var, Sym, End }

sealed class Tok
{
    public TK K; public string V; public int Pos;
    public string U => V.ToUpperInvariant();
    public override string ToString() => K == TK.End ? "end of batch" : V;
}

// ---- syntax tree ----
abstract class Stmt { }
sealed class SelectStmt : Stmt
{
    public bool Distinct; public Expr Top; public List<SelItem> Items = new(); public TableSrc From; public Expr Where;
    public List<Expr> GroupBy; public Expr Having; public List<(Expr e, bool desc)> OrderBy;
}
sealed class SelItem { public Expr E; public string Alias; public bool Star; public string StarQual; }
abstract class TableSrc { }
sealed class TableRef : TableSrc { public string Name; public string Alias; }
sealed class Derived : TableSrc { public SelectStmt Q; public string Alias; public string Sql; }
sealed class JoinSrc : TableSrc { public TableSrc L, R; public string Kind; public Expr On; }
sealed class InsertStmt : Stmt { public string Table; public List<string> Cols; public List<List<Expr>> Rows; public SelectStmt Query; }
sealed class UpdateStmt : Stmt { public string Table; public List<(string col, Expr e)> Sets = new(); public Expr Where; }
sealed class DeleteStmt : Stmt { public string Table; public Expr Where; }
sealed class CreateTableStmt : Stmt { public string Table; public List<ColDef> Cols = new(); public List<string> Pk; }
sealed class ColDef { public string Name; public TypeSpec Type; public bool Identity, NotNull, Pk, Unique; public Expr Default; }
sealed class TypeSpec { public string Name; public int Len = -2; public int P = -1, S = -1; } // Len: -2 none, -1 max

abstract class Expr { }
sealed class Lit : Expr { public string Sql; public SqlT T; }
sealed class ColRef : Expr { public List<string> Parts; }
sealed class VarRef : Expr { public string Name; }
sealed class Fn : Expr
{
    public string Name, Schema; public List<Expr> Args = new(); public bool Star, Distinct, Over;
    public List<Expr> PartitionBy; public List<(Expr e, bool desc)> OverOrder;
}
sealed class CastX : Expr { public Expr X; public TypeSpec T; public int Style; }
sealed class CaseX : Expr { public Expr Operand; public List<(Expr w, Expr t)> Whens = new(); public Expr Else; }
sealed class Un : Expr { public string Op; public Expr X; }
sealed class Bin : Expr { public string Op; public Expr L, R; }
sealed class IsNullX : Expr { public Expr X; public bool Not; }
sealed class BetweenX : Expr { public Expr X, Lo, Hi; public bool Not; }
sealed class InX : Expr { public Expr X; public List<Expr> List; public SelectStmt Sub; public bool Not; }
sealed class ExistsX : Expr { public SelectStmt Sub; }
sealed class SubX : Expr { public SelectStmt Sub; }

static class Lexer
{
    static readonly string[] Two = { "<=", ">=", "<>", "!=", "!<", "!>" };

    public static List<Tok> Lex(string s)
    {
        var r = new List<Tok>();
        int i = 0, n = s.Length;
        while (true)
        {
            while (i < n && char.IsWhiteSpace(s[i])) i++;
            if (i >= n) break;
            char c = s[i]; int start = i;
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*')
            {
                int depth = 0;
                while (i < n)
                {
                    if (i + 1 < n && s[i] == '/' && s[i + 1] == '*') { depth++; i += 2; }
                    else if (i + 1 < n && s[i] == '*' && s[i + 1] == '/') { depth--; i += 2; if (depth == 0) break; }
                    else i++;
                }
                if (depth != 0) throw new SqlError(113, "Missing end comment mark '*/'.");
                continue;
            }
            // The N prefix is dropped, so N'x' and 'x' give the same token, while SQL Server types
            // the first as nvarchar and the second as varchar.
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
            if (c == '\'' || c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : c;
                var sb = new StringBuilder(); i++;
                while (true)
                {
                    if (i >= n) throw new SqlError(105, $"Unclosed quotation mark after the character string '{sb}'.");
                    if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok { K = c == '\'' ? TK.Str : TK.Quoted, V = sb.ToString(), Pos = start });
                continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X')) throw SqlError.Unsupported("A binary literal");
                while (i < n && char.IsDigit(s[i])) i++;
                if (i < n && s[i] == '.') { i++; while (i < n && char.IsDigit(s[i])) i++; }
                if (i < n && (s[i] == 'e' || s[i] == 'E'))
                {
                    int j = i + 1;
                    if (j < n && (s[j] == '+' || s[j] == '-')) j++;
                    if (j < n && char.IsDigit(s[j])) { i = j; while (i < n && char.IsDigit(s[i])) i++; }
                }
                r.Add(new Tok { K = TK.Num, V = s[start..i], Pos = start });
                continue;
            }
            if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
            {
                i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                r.Add(new Tok { K = c == '@' ? TK.Var : TK.Word, V = s[start..i], Pos = start });
                continue;
            }
            if (i + 1 < n && Array.IndexOf(Two, s.Substring(i, 2)) >= 0) { r.Add(new Tok { K = TK.Sym, V = s.Substring(i, 2), Pos = i }); i += 2; continue; }
            if ("(),.;+-*/%=<>~&|^".IndexOf(c) >= 0) { r.Add(new Tok { K = TK.Sym, V = c.ToString(), Pos = i }); i++; continue; }
            throw new SqlError(102, $"Incorrect syntax near '{c}'.");
        }
        r.Add(new Tok { K = TK.End, V = "", Pos = n });
        return r;
    }
}

sealed class Parser
{
    static readonly HashSet<string> Reserved = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT","FROM","WHERE","GROUP","ORDER","BY","HAVING","JOIN","INNER","LEFT","RIGHT","FULL","OUTER","CROSS","ON","AS",
        "UNION","EXCEPT","INTERSECT","INSERT","UPDATE","DELETE","INTO","VALUES","SET","CREATE","DROP","ALTER","AND","OR","NOT",
        "NULL","IS","IN","LIKE","BETWEEN","CASE","WHEN","THEN","ELSE","END","EXISTS","TOP","DISTINCT","ALL","ASC","DESC",
        "WITH","OVER","GO","BEGIN","COMMIT","ROLLBACK","DECLARE","IF","WHILE","RETURN","EXEC","EXECUTE","OPTION","FOR",
        "PRIMARY","KEY","DEFAULT","IDENTITY","CONSTRAINT","TABLE","USE","TRUNCATE","ESCAPE","COLLATE","UNIQUE",
    };

    readonly List<Tok> t; int i;
    Parser(List<Tok> toks) { t = toks; }

    public static List<Stmt> ParseBatch(string sql)
    {
        var p = new Parser(Lexer.Lex(sql));
        var list = new List<Stmt>();
        while (true)
        {
            while (p.AcceptS(";")) { }
            if (p.P.K == TK.End) return list;
            list.Add(p.ParseStmt());
        }
    }

    Tok P => t[i];
    Tok At(int k) => t[Math.Min(i + k, t.Count - 1)];
    bool IsW(string w, int k = 0) => At(k).K == TK.Word && At(k).U == w;
    bool IsS(string s, int k = 0) => At(k).K == TK.Sym && At(k).V == s;
    bool AcceptW(string w) { if (!IsW(w)) return false; i++; return true; }
    bool AcceptS(string s) { if (!IsS(s)) return false; i++; return true; }
    void ExpectW(string w) { if (!AcceptW(w)) throw Syntax(); }
    void ExpectS(string s) { if (!AcceptS(s)) throw Syntax(); }
    SqlError Syntax() => new(102, P.K == TK.End ? "Incorrect syntax near the end of the batch." : $"Incorrect syntax near '{P.V}'.");

    bool IsName(int k = 0) => At(k).K == TK.Quoted || (At(k).K == TK.Word && !Reserved.Contains(At(k).V));
    string Ident() { if (!IsName()) throw Syntax(); return t[i++].V; }

    /// <summary>A table name, possibly dbo-qualified; returns the bare name.</summary>
    string ObjectName()
    {
        var parts = new List<string> { Ident() };
        while (IsS(".") && IsName(1)) { i++; parts.Add(Ident()); }
        if (parts.Count > 2 || (parts.Count == 2 && !parts[0].Equals("dbo", StringComparison.OrdinalIgnoreCase)))
            throw new SqlError(208, $"Invalid object name '{string.Join(".", parts)}'.");
        return parts[^1];
    }

    Stmt ParseStmt()
    {
        if (IsW("SELECT")) return ParseSelect();
        if (AcceptW("INSERT"))
        {
            AcceptW("INTO");
            var s = new InsertStmt { Table = ObjectName() };
            if (AcceptS("(")) { s.Cols = new(); do s.Cols.Add(Ident()); while (AcceptS(",")); ExpectS(")"); }
            if (AcceptW("VALUES"))
            {
                s.Rows = new();
                do { ExpectS("("); s.Rows.Add(ExprList()); ExpectS(")"); } while (AcceptS(","));
            }
            else if (IsW("SELECT")) s.Query = ParseSelect();
            else if (AcceptW("DEFAULT")) { ExpectW("VALUES"); s.Rows = new() { new() }; s.Cols = new(); }
            else throw Syntax();
            return s;
        }
        if (AcceptW("UPDATE"))
        {
            var s = new UpdateStmt { Table = ObjectName() };
            ExpectW("SET");
            do
            {
                var c = Ident();
                while (AcceptS(".")) c = Ident();
                ExpectS("=");
                s.Sets.Add((c, ParseExpr()));
            } while (AcceptS(","));
            if (IsW("FROM")) throw SqlError.Unsupported("UPDATE ... FROM");
            if (AcceptW("WHERE")) s.Where = ParseExpr();
            return s;
        }
        if (AcceptW("DELETE"))
        {
            AcceptW("FROM");
            var s = new DeleteStmt { Table = ObjectName() };
            if (IsW("FROM")) throw SqlError.Unsupported("DELETE ... FROM ... FROM");
            if (AcceptW("WHERE")) s.Where = ParseExpr();
            return s;
        }
        if (IsW("CREATE") && IsW("TABLE", 1)) { i += 2; return ParseCreateTable(); }
        throw Syntax();
    }

    CreateTableStmt ParseCreateTable()
    {
        var s = new CreateTableStmt { Table = ObjectName() };
        ExpectS("(");
        do
        {
            if (IsS(")")) break;
            if (AcceptW("CONSTRAINT")) Ident();
            if (AcceptW("PRIMARY"))
            {
                ExpectW("KEY"); SkipClustered(); ExpectS("(");
                s.Pk = new(); do { s.Pk.Add(Ident()); AcceptW("ASC"); } while (AcceptS(","));
                ExpectS(")");
                continue;
            }
            var c = new ColDef { Name = Ident(), Type = ParseType() };
            while (true)
            {
                // The IDENTITY seed and increment are parsed and discarded, so numbering follows
                // SQLite's AUTOINCREMENT, which starts at 1 and steps by 1. SQL Server honors the
                // given seed and increment.
                if (AcceptW("IDENTITY")) { if (AcceptS("(")) { ParseExpr(); ExpectS(","); ParseExpr(); ExpectS(")"); } c.Identity = true; }
                else if (AcceptW("NULL")) { }
                else if (IsW("NOT") && IsW("NULL", 1)) { i += 2; c.NotNull = true; }
                else if (AcceptW("PRIMARY")) { ExpectW("KEY"); SkipClustered(); c.Pk = true; }
                else if (AcceptW("UNIQUE")) { SkipClustered(); c.Unique = true; }
                else if (AcceptW("CONSTRAINT")) Ident();
                else if (AcceptW("DEFAULT")) c.Default = ParseUnary();
                else break;
            }
            s.Cols.Add(c);
        } while (AcceptS(","));
        ExpectS(")");
        return s;
    }

    void SkipClustered() { if (IsW("CLUSTERED") || IsW("NONCLUSTERED")) i++; }

    TypeSpec ParseType()
    {
        var ts = new TypeSpec { Name = Ident().ToLowerInvariant() };
        if (AcceptS("("))
        {
            if (AcceptW("MAX")) ts.Len = -1;
            else
            {
                int a = Int(), b = -1;
                if (AcceptS(",")) b = Int();
                ts.Len = a; ts.P = a; ts.S = b < 0 ? 0 : b;
            }
            ExpectS(")");
        }
        return ts;
    }

    int Int()
    {
        if (P.K != TK.Num || !int.TryParse(P.V, NumberStyles.None, CultureInfo.InvariantCulture, out var v)) throw Syntax();
        i++; return v;
    }

    SelectStmt ParseSelect()
    {
        ExpectW("SELECT");
        var s = new SelectStmt();
        if (AcceptW("DISTINCT")) s.Distinct = true; else AcceptW("ALL");
        if (AcceptW("TOP"))
        {
            if (AcceptS("(")) { s.Top = ParseExpr(); ExpectS(")"); }
            else { if (P.K != TK.Num) throw Syntax(); s.Top = NumLit(t[i++].V); }
            if (IsW("PERCENT") || IsW("WITH")) throw SqlError.Unsupported("TOP ... " + P.V.ToUpperInvariant());
        }
        do s.Items.Add(ParseSelItem()); while (AcceptS(","));
        if (IsW("INTO")) throw SqlError.Unsupported("SELECT ... INTO");
        if (AcceptW("FROM")) s.From = ParseFrom();
        if (AcceptW("WHERE")) s.Where = ParseExpr();
        if (IsW("GROUP")) { i++; ExpectW("BY"); s.GroupBy = ExprList(); }
        if (AcceptW("HAVING")) s.Having = ParseExpr();
        // OFFSET ... FETCH after ORDER BY is not handled. The leftover OFFSET makes the next
        // ParseStmt call throw a syntax error, where SQL Server would page the rows.
        if (IsW("ORDER")) { i++; ExpectW("BY"); s.OrderBy = OrderList(); }
        if (IsW("UNION") || IsW("EXCEPT") || IsW("INTERSECT") || IsW("FOR") || IsW("OPTION")) throw SqlError.Unsupported(P.V.ToUpperInvariant());
        return s;
    }

    SelItem ParseSelItem()
    {
        if (AcceptS("*")) return new SelItem { Star = true };
        if (IsName() && IsS(".", 1) && IsS("*", 2)) { var q = Ident(); i += 2; return new SelItem { Star = true, StarQual = q }; }
        if (IsName() && IsS(".", 1) && IsName(2) && IsS(".", 3) && IsS("*", 4)) { i += 2; var q = Ident(); i += 2; return new SelItem { Star = true, StarQual = q }; }
        // The form alias = expression is not recognized. SELECT x = 1 parses as a comparison with
        // an empty column name, whereas SQL Server names the column x.
        var it = new SelItem { E = ParseExpr() };
        if (AcceptW("AS")) it.Alias = Alias();
        else if (IsName() || P.K == TK.Str) it.Alias = Alias();
        return it;
    }

    string Alias() { if (P.K == TK.Str) return t[i++].V; return Ident(); }

    List<Expr> ExprList() { var l = new List<Expr>(); do l.Add(ParseExpr()); while (AcceptS(",")); return l; }

    List<(Expr, bool)> OrderList()
    {
        var l = new List<(Expr, bool)>();
        do { var e = ParseExpr(); bool d = AcceptW("DESC"); if (!d) AcceptW("ASC"); l.Add((e, d)); } while (AcceptS(","));
        return l;
    }

    TableSrc ParseFrom()
    {
        var left = ParseJoined();
        while (AcceptS(",")) left = new JoinSrc { L = left, R = ParseJoined(), Kind = "CROSS" };
        return left;
    }

    TableSrc ParseJoined()
    {
        var left = ParseTablePrimary();
        while (true)
        {
            string kind;
            if (AcceptW("JOIN")) kind = "INNER";
            else if (AcceptW("INNER")) { ExpectW("JOIN"); kind = "INNER"; }
            else if (IsW("LEFT") || IsW("RIGHT") || IsW("FULL")) { kind = t[i++].U; AcceptW("OUTER"); ExpectW("JOIN"); }
            else if (AcceptW("CROSS")) { ExpectW("JOIN"); kind = "CROSS"; }
            else break;
            var j = new JoinSrc { L = left, R = ParseTablePrimary(), Kind = kind };
            if (kind != "CROSS") { ExpectW("ON"); j.On = ParseExpr(); }
            left = j;
        }
        return left;
    }

    TableSrc ParseTablePrimary()
    {
        if (AcceptS("("))
        {
            if (IsW("SELECT"))
            {
                var q = ParseSelect(); ExpectS(")");
                AcceptW("AS");
                return new Derived { Q = q, Alias = Ident() };
            }
            var inner = ParseFrom(); ExpectS(")");
            return inner;
        }
        var r = new TableRef { Name = ObjectName() };
        if (AcceptW("AS")) r.Alias = Ident();
        else if (IsName()) r.Alias = Ident();
        if (IsW("WITH") && IsS("(", 1)) throw SqlError.Unsupported("A table hint");
        return r;
    }

    // ---- expressions, by T-SQL operator precedence ----
    Expr ParseExpr() => ParseOr();

    Expr ParseOr()
    {
        var l = ParseAnd();
        while (AcceptW("OR")) l = new Bin { Op = "OR", L = l, R = ParseAnd() };
        return l;
    }

    Expr ParseAnd()
    {
        var l = ParseNot();
        while (AcceptW("AND")) l = new Bin { Op = "AND", L = l, R = ParseNot() };
        return l;
    }

    Expr ParseNot() => AcceptW("NOT") ? new Un { Op = "NOT", X = ParseNot() } : ParsePred();

    static readonly HashSet<string> Cmp = new() { "=", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>" };

    Expr ParsePred()
    {
        if (AcceptW("EXISTS")) { ExpectS("("); var q = ParseSelect(); ExpectS(")"); return new ExistsX { Sub = q }; }
        var l = ParseAdd();
        if (P.K == TK.Sym && Cmp.Contains(P.V))
        {
            var op = t[i++].V switch { "!=" => "<>", "!<" => ">=", "!>" => "<=", var o => o };
            return new Bin { Op = op, L = l, R = ParseAdd() };
        }
        bool not = false;
        if (IsW("NOT") && (IsW("LIKE", 1) || IsW("IN", 1) || IsW("BETWEEN", 1))) { i++; not = true; }
        if (AcceptW("LIKE"))
        {
            var r = ParseAdd();
            if (IsW("ESCAPE")) throw SqlError.Unsupported("LIKE ... ESCAPE");
            return new Bin { Op = not ? "NOT LIKE" : "LIKE", L = l, R = r };
        }
        if (AcceptW("BETWEEN"))
        {
            var lo = ParseAdd(); ExpectW("AND"); var hi = ParseAdd();
            return new BetweenX { X = l, Lo = lo, Hi = hi, Not = not };
        }
        if (AcceptW("IN"))
        {
            ExpectS("(");
            var x = new InX { X = l, Not = not };
            if (IsW("SELECT")) x.Sub = ParseSelect(); else x.List = ExprList();
            ExpectS(")");
            return x;
        }
        if (not) throw Syntax();
        if (AcceptW("IS")) { bool n = AcceptW("NOT"); ExpectW("NULL"); return new IsNullX { X = l, Not = n }; }
        return l;
    }

    Expr ParseAdd()
    {
        var l = ParseMul();
        while (IsS("+") || IsS("-")) { var op = t[i++].V; l = new Bin { Op = op, L = l, R = ParseMul() }; }
        if (IsS("&") || IsS("|") || IsS("^")) throw SqlError.Unsupported("A bitwise operator");
        return l;
    }

    Expr ParseMul()
    {
        var l = ParseUnary();
        while (IsS("*") || IsS("/") || IsS("%")) { var op = t[i++].V; l = new Bin { Op = op, L = l, R = ParseUnary() }; }
        return l;
    }

    Expr ParseUnary()
    {
        if (AcceptS("-")) return new Un { Op = "-", X = ParseUnary() };
        if (AcceptS("+")) return ParseUnary();
        if (IsS("~")) throw SqlError.Unsupported("The ~ operator");
        var e = ParsePrimary();
        if (IsW("COLLATE")) throw SqlError.Unsupported("COLLATE");
        return e;
    }

    static Lit NumLit(string v)
    {
        if (v.Contains('e') || v.Contains('E')) return new Lit { Sql = v, T = SqlT.Float };
        int dot = v.IndexOf('.');
        if (dot >= 0)
        {
            int s = v.Length - dot - 1, p = Math.Max(v.TrimStart('0').Length - 1, s);
            return new Lit { Sql = v, T = SqlT.Dec(Math.Max(1, Math.Min(38, p)), s) };
        }
        if (long.TryParse(v, NumberStyles.None, CultureInfo.InvariantCulture, out var l))
            return new Lit { Sql = v, T = l <= int.MaxValue ? new SqlT(K.Int, v.TrimStart('0').Length) : SqlT.Dec(Math.Min(38, v.Length), 0) }; // an integer literal counts as decimal(digits, 0) next to decimals
        // Integer literals too long for a long become float here, whereas SQL Server types integer
        // literals of up to 38 digits as decimal.
        return new Lit { Sql = v + ".0", T = SqlT.Float };
    }

    Expr ParsePrimary()
    {
        var tk = P;
        switch (tk.K)
        {
            case TK.Num: i++; return NumLit(tk.V);
            case TK.Str: i++; return new Lit { Sql = "'" + tk.V.Replace("'", "''") + "'", T = SqlT.Str };
            case TK.Var:
                if (tk.V.StartsWith("@@")) throw SqlError.Unsupported(tk.V.ToUpperInvariant());
                i++; return new VarRef { Name = tk.V.ToLowerInvariant() };
            case TK.Sym when tk.V == "(":
                i++;
                if (IsW("SELECT")) { var q = ParseSelect(); ExpectS(")"); return new SubX { Sub = q }; }
                var e = ParseExpr(); ExpectS(")");
                return e;
            case TK.Word when tk.U == "NULL": i++; return new Lit { Sql = "NULL", T = SqlT.Null };
            case TK.Word when tk.U == "CASE": i++; return ParseCase();
            case TK.Word when tk.U == "CAST" && IsS("(", 1):
                {
                    i += 2; var x = ParseExpr(); ExpectW("AS"); var ty = ParseType(); ExpectS(")");
                    return new CastX { X = x, T = ty };
                }
            case TK.Word when tk.U == "CONVERT" && IsS("(", 1):
                {
                    i += 2; var ty = ParseType(); ExpectS(","); var x = ParseExpr(); int style = 0;
                    if (AcceptS(",")) style = Int();
                    ExpectS(")");
                    return new CastX { X = x, T = ty, Style = style };
                }
        }
        // a name: column reference or function call; LEFT/RIGHT are keywords only before JOIN
        if (!(IsName() || (tk.K == TK.Word && (tk.U == "LEFT" || tk.U == "RIGHT") && IsS("(", 1)))) throw Syntax();
        var parts = new List<string> { t[i++].V };
        while (IsS(".") && IsName(1)) { i++; parts.Add(t[i++].V); }
        if (!AcceptS("(")) return new ColRef { Parts = parts };
        var f = new Fn { Name = parts[^1].ToLowerInvariant(), Schema = parts.Count > 1 ? parts[^2] : null };
        if (parts.Count > 2) throw new SqlError(195, $"'{string.Join(".", parts)}' is not a recognized built-in function name.");
        if (AcceptS("*")) f.Star = true;
        else if (!IsS(")"))
        {
            if (AcceptW("DISTINCT")) f.Distinct = true; else AcceptW("ALL");
            f.Args = ExprList();
        }
        ExpectS(")");
        if (AcceptW("OVER"))
        {
            f.Over = true; ExpectS("(");
            if (IsW("PARTITION")) { i++; ExpectW("BY"); f.PartitionBy = ExprList(); }
            if (IsW("ORDER")) { i++; ExpectW("BY"); f.OverOrder = OrderList(); }
            ExpectS(")");
        }
        return f;
    }

    Expr ParseCase()
    {
        var c = new CaseX();
        if (!IsW("WHEN")) c.Operand = ParseExpr();
        while (AcceptW("WHEN")) { var w = ParseExpr(); ExpectW("THEN"); c.Whens.Add((w, ParseExpr())); }
        if (c.Whens.Count == 0) throw Syntax();
        if (AcceptW("ELSE")) c.Else = ParseExpr();
        ExpectW("END");
        return c;
    }
}
