// Stand-in for Microsoft SQL Server: SQL Server data types and their conversions (DATEFORMAT dmy, styles 103/108),
// and the helper functions registered on every SQLite connection.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

// A SQL Server type: K = i int, l bigint, x bit, f float, d decimal(P,S), t datetime, s (n)varchar(Len, -1 = max), b varbinary, n unknown.
class T
{
    public char K; public int P, S, Len = -1;
    public static readonly T Int = new() { K = 'i' }, BigInt = new() { K = 'l' }, Bit = new() { K = 'x' }, Float = new() { K = 'f' },
        DateTime = new() { K = 't' }, Bin = new() { K = 'b' }, Null = new() { K = 'n' };
    public static T Str(int len) => new() { K = 's', Len = len };
    public static T Dec(int p, int s) => new() { K = 'd', P = p, S = s };
    public bool Num => "ilxfd".Contains(K);
    public string Code => K == 'd' ? "d" + S : K.ToString();
    static int Rank(char k) => "nbsxildft".IndexOf(k);

    // The type of higher precedence (as SQL Server picks for CASE, UNION, arithmetic).
    public static T Max(T a, T b)
    {
        if (a.K == 'n') return b; if (b.K == 'n') return a;
        if (a.K == 's' && b.K == 's') return Str(a.Len < 0 || b.Len < 0 ? -1 : Math.Max(a.Len, b.Len));
        if (a.K == 'd' && b.K == 'd') { int s = Math.Max(a.S, b.S); return Dec(Math.Min(38, Math.Max(a.P - a.S, b.P - b.S) + s), s); }
        if (a.K == 'd' && (b.K == 'i' || b.K == 'l' || b.K == 'x')) return a;
        if (b.K == 'd' && (a.K == 'i' || a.K == 'l' || a.K == 'x')) return b;
        return Rank(a.K) >= Rank(b.K) ? a : b;
    }

    // Parses a T-SQL type name as written: NUMERIC(18,2), VARCHAR(MAX), DATETIME...
    public static T Parse(string s)
    {
        var m = Regex.Match(s ?? "", @"^\s*\[?(\w+)\]?\s*(?:\(\s*(-?\w+)\s*(?:,\s*(\d+)\s*)?\))?", RegexOptions.IgnoreCase);
        var n = m.Groups[1].Value.ToUpperInvariant();
        int a = m.Groups[2].Success ? (m.Groups[2].Value.Equals("MAX", StringComparison.OrdinalIgnoreCase) ? -1 : Math.Max(-1, int.Parse(m.Groups[2].Value))) : -2;
        int b = m.Groups[3].Success ? int.Parse(m.Groups[3].Value) : 0;
        switch (n)
        {
            // SMALLINT and TINYINT share Int here, and no range check follows anywhere in Conv, so
            // 300 passes as a TINYINT value, while SQL Server raises an arithmetic overflow error
            // for it.
            case "INT": case "INTEGER": case "SMALLINT": case "TINYINT": return Int;
            case "BIGINT": return BigInt;
            case "BIT": return Bit;
            case "FLOAT": case "REAL": return Float;
            case "NUMERIC": case "DECIMAL": return Dec(a == -2 ? 18 : a, b);
            case "MONEY": case "SMALLMONEY": return Dec(19, 4);
            case "DATETIME": case "DATE": case "SMALLDATETIME": case "DATETIME2": case "TIME": return DateTime;
            case "VARBINARY": case "BINARY": case "IMAGE": return Bin;
            // With no length given, VARCHAR and NVARCHAR always get 30 and CHAR and NCHAR always
            // get 1. SQL Server instead uses 1 in declarations and 30 in CAST and CONVERT, so a
            // declared VARCHAR without a length keeps 30 characters here where SQL Server keeps
            // one.
            case "VARCHAR": case "NVARCHAR": case "CHAR": case "NCHAR": return Str(a == -2 ? (n.EndsWith("CHAR") && !n.Contains("VAR") ? 1 : 30) : a);
            case "TEXT": case "NTEXT": case "XML": case "SYSNAME": return Str(-1);
            default: return Str(-1);
        }
    }
}

class Var { public T Type; public object Value; }

class SqlError : Exception { public int Number; public SqlError(string m, int n = 50000) : base(m) { Number = n; } }

static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static string Iso(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    // Text to a date as SQL Server reads it with DATEFORMAT dmy (also ISO and yyyymmdd).
    public static DateTime? ParseDate(string s)
    {
        s = s.Trim();
        if (s.Length == 0) return new DateTime(1900, 1, 1);
        var m = Regex.Match(s, @"^(\d{4})-(\d{1,2})-(\d{1,2})(?:[ T](\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:\.(\d+))?)?)?$");
        if (!m.Success) m = Regex.Match(s, @"^(\d{4})(\d{2})(\d{2})(?: (\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:\.(\d+))?)?)?$");
        int y, mo, d;
        if (m.Success) { y = int.Parse(m.Groups[1].Value); mo = int.Parse(m.Groups[2].Value); d = int.Parse(m.Groups[3].Value); }
        else
        {
            m = Regex.Match(s, @"^(\d{1,2})[/.-](\d{1,2})[/.-](\d{2,4})(?:\s+(\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:[.:](\d+))?)?\s*([AaPp]\.?\s?[Mm]\.?)?)?$");
            if (!m.Success)
            {
                if (System.DateTime.TryParse(s, Inv, DateTimeStyles.None, out var r)) return r;
                if (System.DateTime.TryParse(s, new CultureInfo("es-ES"), DateTimeStyles.None, out r)) return r;
                return null;
            }
            d = int.Parse(m.Groups[1].Value); mo = int.Parse(m.Groups[2].Value); y = int.Parse(m.Groups[3].Value); if (y < 100) y += y < 50 ? 2000 : 1900;
        }
        int h = m.Groups[4].Success ? int.Parse(m.Groups[4].Value) : 0, mi = m.Groups[5].Success ? int.Parse(m.Groups[5].Value) : 0,
            sec = m.Groups[6].Success ? int.Parse(m.Groups[6].Value) : 0;
        double ms = m.Groups[7].Success ? double.Parse("0." + m.Groups[7].Value, Inv) * 1000 : 0;
        if (m.Groups.Count > 8 && m.Groups[8].Success) { var pm = char.ToUpper(m.Groups[8].Value[0]) == 'P'; if (pm && h < 12) h += 12; if (!pm && h == 12) h = 0; }
        try { return new DateTime(y, mo, d, h, mi, sec).AddMilliseconds(ms); } catch { return null; }
    }

    public static DateTime Date(object v)
    {
        if (v is DateTime dt) return dt;
        if (v is long or double) return new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v));
        return ParseDate(Convert.ToString(v, Inv)) ?? throw new SqlError("Conversion failed when converting date and/or time from character string.", 241);
    }

    public static object Num(object v, bool integer = false)
    {
        if (v is null) return null;
        if (v is long || v is double) return integer && v is double dd ? (object)(long)Math.Truncate(dd) : v;
        if (v is bool bo) return bo ? 1L : 0L;
        var s = (v is byte[] b ? "" : Convert.ToString(v, Inv)).Trim();
        // An empty or blank string gives 0 for every numeric target, including decimal. SQL Server
        // gives 0 only for int and float targets and raises error 8114 when converting '' to
        // decimal.
        if (s.Length == 0 || (integer && s is "-" or "+")) return 0L;
        if (long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, out var l)) return l;
        if (double.TryParse(s, NumberStyles.Float, Inv, out var d)) return integer ? (long)Math.Truncate(d) : d;
        throw new SqlError($"Error converting data type varchar to numeric. ('{s}')", 8114);
    }

    // A value as text, the way SQL Server converts it to varchar (kind: T.Code of the source, style as in CONVERT).
    public static string Str(object v, string kind, int style = 0)
    {
        if (v is null) return null;
        if (v is byte[] b) return System.Text.Encoding.UTF8.GetString(b);
        if (kind == "t" || v is DateTime)
        {
            var d = Date(v);
            switch (style)
            {
                case 103: return d.ToString("dd/MM/yyyy", Inv);
                case 3: return d.ToString("dd/MM/yy", Inv);
                case 108: case 8: case 24: return d.ToString("HH:mm:ss", Inv);
                case 101: return d.ToString("MM/dd/yyyy", Inv);
                case 104: return d.ToString("dd.MM.yyyy", Inv);
                case 105: return d.ToString("dd-MM-yyyy", Inv);
                case 112: return d.ToString("yyyyMMdd", Inv);
                case 120: return d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
                case 121: case 23: return style == 23 ? d.ToString("yyyy-MM-dd", Inv) : Iso(d);
                default: return d.ToString("MMM", Inv) + d.Day.ToString().PadLeft(3) + " " + d.Year + d.ToString("%h", Inv).PadLeft(3) + d.ToString(":mmtt", Inv);
            }
        }
        if (kind.StartsWith("d") && kind.Length > 1 && !(v is string))
            return Math.Round(Convert.ToDecimal(v, Inv), int.Parse(kind[1..]), MidpointRounding.AwayFromZero).ToString("F" + kind[1..], Inv);
        if (v is double f) return kind == "i" || kind == "l" ? ((long)f).ToString(Inv) : f.ToString("0.###############", Inv);
        return Convert.ToString(v, Inv);
    }

    // Storage form (long, double, string, byte[], ISO-text dates) of a value converted to type t.
    public static object To(object v, T from, T t)
    {
        if (v is null || v is DBNull) return null;
        switch (t.K)
        {
            case 'i': case 'l': case 'x': return Num(v, true);
            case 'f': return Convert.ToDouble(Num(v), Inv);
            case 'd':
                var n = Num(v);
                if (t.S == 0) return n is double dd ? (long)Math.Round(dd, MidpointRounding.AwayFromZero) : n;
                return Math.Round(Convert.ToDouble(n, Inv), t.S, MidpointRounding.AwayFromZero);
            case 't': return Iso(Date(v));
            case 's':
                var s = v is string str ? str : Str(v, from?.Code ?? "n");
                return t.Len > 0 && s.Length > t.Len ? s[..t.Len] : s;
            default: return v;
        }
    }

    // The .NET value sent to the client for a stored value of type t.
    public static object Out(object v, T t)
    {
        if (v is null || v is DBNull) return null;
        switch (t.K)
        {
            case 'i': return (int)Convert.ToInt64(Num(v, true), Inv);
            case 'l': return Convert.ToInt64(Num(v, true), Inv);
            case 'x': return Convert.ToInt64(Num(v, true), Inv) != 0;
            case 'f': return Convert.ToDouble(Num(v), Inv);
            // A decimal value stored as a whole number reaches the client as a long, and other
            // values pass through double first. A SQL Server client always reads a decimal column
            // as decimal, with no loss through double.
            case 'd': var n = Num(v); return n is long l ? l : (decimal)(double)n;
            case 't': return Date(v);
            case 'b': return v as byte[] ?? System.Text.Encoding.UTF8.GetBytes(Convert.ToString(v, Inv));
            default: return v is string s ? s : Str(v, "n");
        }
    }

    static string Replicate(string s, long n) => s == null || n < 0 ? null : string.Concat(Enumerable.Repeat(s, (int)n));

    static string StrFn(object v, long len, long dec)
    {
        if (v == null) return null;
        var s = Math.Round(Convert.ToDouble(Num(v), Inv), (int)dec, MidpointRounding.AwayFromZero).ToString("F" + dec, Inv);
        return s.Length > len ? new string('*', (int)len) : s.PadLeft((int)len);
    }

    static object DPart(string p, object v)
    {
        if (v == null) return null;
        var d = Date(v);
        return (long)(p switch { "year" => d.Year, "month" => d.Month, "day" => d.Day, "hour" => d.Hour, "minute" => d.Minute, "second" => d.Second, "weekday" => (int)d.DayOfWeek + 1, _ => d.DayOfYear });
    }

    public static int CompareCI(string a, string b) =>
        string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase);

    public static void Register(SqliteConnection c)
    {
        c.CreateCollation("CI", CompareCI);
        c.CreateFunction<object, string, long, string>("tostr", (object v, string k, long st) => Str(v, k, (int)st));
        c.CreateFunction<object, string>("todt", (object v) => v == null ? null : Iso(Date(v)));
        c.CreateFunction<object, object>("tonum", (object v) => Num(v));
        c.CreateFunction<object, object>("toint", (object v) => Num(v, true));
        c.CreateFunction<string, object, object>("dpart", (string p, object v) => DPart(p, v));
        c.CreateFunction<string>("getdate", () => Iso(System.DateTime.Now));
        c.CreateFunction<string, object, string>("replicate", (string s, object n) => n == null ? null : Replicate(s, Convert.ToInt64(Num(n, true))));
        c.CreateFunction<object, long, long, string>("strfn", (object v, long l, long d) => StrFn(v, l, d));
        c.CreateFunction<object, long, object>("rnd", (object v, long d) => v == null ? null : Num(v) is long l ? l : Math.Round((double)Num(v), (int)d, MidpointRounding.AwayFromZero));
        c.CreateFunction<string, string, object>("charindex", (string a, string b) => a == null || b == null ? null : (object)(long)(b.IndexOf(a, StringComparison.OrdinalIgnoreCase) + 1));
        c.CreateFunction<string, object, object, string>("substr2", (string s, object st, object n) =>
        {
            if (s == null || st == null || n == null) return null;
            // A negative length makes e smaller than a, so the result is an empty string. SQL
            // Server raises an invalid length parameter error for a negative length in SUBSTRING.
            long a = Convert.ToInt64(Num(st, true)), l = Convert.ToInt64(Num(n, true)), e = a + l;
            if (a < 1) a = 1; if (e > s.Length + 1) e = s.Length + 1;
            return e <= a ? "" : s.Substring((int)a - 1, (int)(e - a));
        });
    }
}
