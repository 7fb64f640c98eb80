// A stand-in for Microsoft SQL Server used only for running the project here.
// Types.cs: the SQL Server data types the stand-in reports, the errors it raises, and value conversions
// shared by the SQLite helper functions and the TDS result writer.
using System.Globalization;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

/// <summary>An error reported to the client as a TDS ERROR token (class 16).</summary>
public sealed class SqlError : Exception
{
    public int Number { get; }
    public SqlError(int number, string message) : base(message) { Number = number; }
    public static SqlError Unsupported(string what) => new(50000, what + " is not supported by the SQL Server stand-in.");
}

/// <summary>SQL Server type kinds, in increasing type precedence from Bit to DateTime.</summary>
public enum K { Unknown, Null, VarBinary, NVarChar, Bit, TinyInt, SmallInt, Int, BigInt, Money, Decimal, Float, DateTime }

public readonly record struct SqlT(K Kind, int P = 0, int S = 0)
{
    public static readonly SqlT Unknown = new(K.Unknown), Null = new(K.Null), Int = new(K.Int), BigInt = new(K.BigInt),
        Bit = new(K.Bit), Float = new(K.Float), Money = new(K.Money), DateTime = new(K.DateTime), Str = new(K.NVarChar), Bin = new(K.VarBinary);
    public static SqlT Dec(int p, int s) => new(K.Decimal, p, s);
    public bool Known => Kind != K.Unknown && Kind != K.Null;
    public bool IsNumeric => Kind >= K.Bit && Kind <= K.Float;
    public bool IsIntegral => Kind >= K.Bit && Kind <= K.BigInt;
    public (int p, int s) AsDecimal => Kind switch
    {
        K.Bit => (1, 0), K.TinyInt => (3, 0), K.SmallInt => (5, 0), K.Int => (P > 0 ? P : 10, 0), K.BigInt => (19, 0),
        K.Money => (19, 4), K.Decimal => (P, S), _ => (38, 10),
    };

    /// <summary>Maps a SQLite declared column type (as written by the stand-in's CREATE TABLE) back to SQL Server's type.</summary>
    public static SqlT FromDecl(string decl)
    {
        var d = (decl ?? "").Trim().ToLowerInvariant();
        if (d == "integer" || d.StartsWith("int")) return Int;
        if (d.StartsWith("bigint")) return BigInt;
        if (d.StartsWith("smallint")) return new SqlT(K.SmallInt);
        if (d.StartsWith("tinyint")) return new SqlT(K.TinyInt);
        if (d.StartsWith("bit")) return Bit;
        if (d.StartsWith("money") || d.StartsWith("smallmoney")) return Money;
        if (d.StartsWith("decimal") || d.StartsWith("numeric"))
        {
            var m = Regex.Match(d, @"\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)");
            return m.Success ? Dec(int.Parse(m.Groups[1].Value), m.Groups[2].Success ? int.Parse(m.Groups[2].Value) : 0) : Dec(18, 0);
        }
        if (d.StartsWith("float") || d.StartsWith("real") || d.StartsWith("double")) return Float;
        // date and smalldatetime both become datetime here, while SQL Server keeps them as
        // distinct types with their own ranges and precision; in the same way, real folds into
        // float and smallmoney into money above.
        if (d.StartsWith("date") || d.StartsWith("smalldatetime")) return DateTime;
        if (d.Contains("char") || d.Contains("text") || d.Contains("clob")) return Str;
        if (d.Contains("binary") || d.Contains("blob") || d.Contains("image")) return Bin;
        return Unknown;
    }
}

/// <summary>Value conversions with SQL Server's rules (as far as the project needs them).</summary>
public static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly DateTime Base1900 = new(1900, 1, 1);

    public static bool IsNull(object v) => v is null || v is DBNull;

    /// <summary>Datetimes are stored in SQLite as this one text form, so they sort and compare as text.</summary>
    public static string Canon(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    static readonly Regex Ymd = new(@"^(\d{4})[-/.](\d{1,2})[-/.](\d{1,2})(?:(?:\s+|T)(.*))?$", RegexOptions.Compiled);
    static readonly Regex Ymd8 = new(@"^(\d{4})(\d{2})(\d{2})(?:\s+(.*))?$", RegexOptions.Compiled);
    static readonly Regex Mdy = new(@"^(\d{1,2})[-/.](\d{1,2})[-/.](\d{4})(?:\s+(.*))?$", RegexOptions.Compiled);
    static readonly Regex Hms = new(@"^(\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:[.:](\d{1,7}))?)?\s*([AaPp][Mm])?$", RegexOptions.Compiled);

    /// <summary>Parses the date/time strings SQL Server accepts for datetime (us_english, mdy).</summary>
    public static bool TryDate(string s, out DateTime d)
    {
        d = default;
        s = s.Trim();
        int y, mo, da; string time;
        Match m;
        if ((m = Ymd.Match(s)).Success) { y = int.Parse(m.Groups[1].Value); mo = int.Parse(m.Groups[2].Value); da = int.Parse(m.Groups[3].Value); }
        else if ((m = Ymd8.Match(s)).Success) { y = int.Parse(m.Groups[1].Value); mo = int.Parse(m.Groups[2].Value); da = int.Parse(m.Groups[3].Value); }
        else if ((m = Mdy.Match(s)).Success) { mo = int.Parse(m.Groups[1].Value); da = int.Parse(m.Groups[2].Value); y = int.Parse(m.Groups[3].Value); }
        else
        {
            if (!System.DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out d)) return false;
            return d.Year >= 1753;
        }
        time = m.Groups[4].Success ? m.Groups[4].Value.Trim() : "";
        if (y < 1753 || mo < 1 || mo > 12 || da < 1 || da > System.DateTime.DaysInMonth(y, mo)) return false;
        d = new DateTime(y, mo, da);
        if (time.Length == 0) return true;
        var t = Hms.Match(time);
        if (!t.Success) return false;
        int h = int.Parse(t.Groups[1].Value), mi = int.Parse(t.Groups[2].Value), se = t.Groups[3].Success ? int.Parse(t.Groups[3].Value) : 0;
        double frac = t.Groups[4].Success ? double.Parse("0." + t.Groups[4].Value, Inv) : 0;
        if (t.Groups[5].Success)
        {
            if (h < 1 || h > 12) return false;
            bool pm = char.ToUpperInvariant(t.Groups[5].Value[0]) == 'P';
            h = h % 12 + (pm ? 12 : 0);
        }
        if (h > 23 || mi > 59 || se > 59) return false;
        // Milliseconds are rounded to the nearest one, whereas SQL Server's datetime rounds to
        // steps of .000, .003 and .007 seconds, so 12:00:00.001 stays .001 here but becomes .000
        // there.
        d = d.AddHours(h).AddMinutes(mi).AddSeconds(se).AddMilliseconds(Math.Round(frac * 1000));
        return true;
    }

    public static DateTime ToDate(object v)
    {
        switch (v)
        {
            case DateTime dt: return dt;
            case string s when TryDate(s, out var d): return d;
            case long l: return Base1900.AddDays(l);
            case double f: return Base1900.AddDays(f);
            default: throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        }
    }

    public static long ToLong(object v) => v switch
    {
        long l => l,
        double d => (long)Math.Truncate(d),
        decimal m => (long)Math.Truncate(m),
        bool b => b ? 1 : 0,
        string s when long.TryParse(s.Trim(), NumberStyles.AllowLeadingSign, Inv, out var l) => l,
        _ => throw new SqlError(245, $"Conversion failed when converting the {Kind(v)} value '{v}' to data type int."),
    };

    public static double ToDouble(object v) => v switch
    {
        long l => l,
        double d => d,
        decimal m => (double)m,
        bool b => b ? 1 : 0,
        string s when double.TryParse(s.Trim(), NumberStyles.Float, Inv, out var d) => d,
        _ => throw new SqlError(8114, $"Error converting data type {Kind(v)} to float."),
    };

    public static decimal ToDecimal(object v) => v switch
    {
        long l => l,
        double d => (decimal)d,
        decimal m => m,
        bool b => b ? 1 : 0,
        string s when decimal.TryParse(s.Trim(), NumberStyles.Float, Inv, out var m) => m,
        _ => throw new SqlError(8114, $"Error converting data type {Kind(v)} to numeric."),
    };

    public static bool ToBool(object v) => v switch
    {
        string s when s.Trim().Equals("true", StringComparison.OrdinalIgnoreCase) => true,
        string s when s.Trim().Equals("false", StringComparison.OrdinalIgnoreCase) => false,
        _ => ToDouble(v) != 0,
    };

    static string Kind(object v) => v switch { string => "nvarchar", byte[] => "varbinary", double => "float", _ => "int" };

    /// <summary>A value as nvarchar text; kind tells the source type ('d' datetime, 'm' money, 'n' decimal, 'f' float).</summary>
    public static string ToText(object v, int style, string kind, int scale)
    {
        switch (v)
        {
            case string s when kind == "d":
                var d = ToDate(s);
                // Only the listed styles are handled and any other throws, while SQL Server's
                // CONVERT also accepts many more datetime styles, such as 101 or 103.
                return style switch
                {
                    0 or 100 => d.ToString("MMM", Inv) + " " + d.Day.ToString(Inv).PadLeft(2) + " " + d.Year + " "
                        + d.ToString("h:mm", Inv).PadLeft(5) + d.ToString("tt", Inv),
                    23 => d.ToString("yyyy-MM-dd", Inv),
                    20 or 120 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv),
                    21 or 121 => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
                    126 => d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv),
                    _ => throw SqlError.Unsupported($"CONVERT style {style}"),
                };
            case string s: return s;
            case byte[] b: return Encoding.Unicode.GetString(b);
            case long l when kind == "m": return l.ToString("0.00", Inv);
            case long l when kind == "n" && scale > 0: return ((decimal)l).ToString("F" + scale, Inv);
            case long l: return l.ToString(Inv);
            case double f when kind == "m": return Math.Round((decimal)f, 2, MidpointRounding.AwayFromZero).ToString("0.00", Inv);
            case double f when kind == "n": return Math.Round((decimal)f, scale, MidpointRounding.AwayFromZero).ToString("F" + scale, Inv);
            case double f:
                var g = f.ToString("G6", Inv);
                var e = g.IndexOf('E');
                return e < 0 ? g : g[..e] + "e" + g[e + 1] + g[(e + 2)..].PadLeft(3, '0');
            default: return Convert.ToString(v, Inv);
        }
    }

    /// <summary>A SQLite result value converted to the CLR value that the TDS writer sends for kind k.</summary>
    public static object Out(object v, SqlT t)
    {
        if (IsNull(v)) return null;
        switch (t.Kind)
        {
            case K.Bit: return ToBool(v);
            // Tinyint, smallint and int all come back as long with no range check, so a value out
            // of range, such as 300 for tinyint, passes through here, where SQL Server raises an
            // arithmetic overflow error.
            case K.TinyInt: case K.SmallInt: case K.Int: case K.BigInt: return ToLong(v);
            case K.Float: return ToDouble(v);
            case K.Money: return Math.Round(ToDecimal(v), 4, MidpointRounding.AwayFromZero);
            case K.Decimal: return Math.Round(ToDecimal(v), t.S, MidpointRounding.AwayFromZero);
            case K.DateTime: return ToDate(v);
            case K.VarBinary: return v is byte[] b ? b : v is string s ? Encoding.Unicode.GetBytes(s) : throw new SqlError(257, "Implicit conversion to varbinary is not allowed.");
            default: return v is double f ? f.ToString(Inv) : ToText(v, 0, "", 0);
        }
    }

    public static BigInteger Unscaled(decimal m, int scale) => new(Math.Abs(m) * Pow10(scale));
    public static decimal Pow10(int n) { decimal r = 1; for (int i = 0; i < n; i++) r *= 10; return r; }
}
