// Stand-in for SQL Server: the T-SQL built-in functions and operators that SQLite lacks or reads otherwise, registered on
// each SQLite connection under the tsql_* names that Translator writes.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

static class Functions
{
    static readonly DateTime Base = new(1900, 1, 1);
    /// <summary>
    /// Italian is used for month and weekday names and as the default culture of FORMAT, whatever
    /// the session language, while SQL Server follows the session's language.
    /// </summary>
    static readonly CultureInfo It = new("it-IT");

    static object N(object v) => v is DBNull ? null : v;
    static object Out(object v) => v ?? DBNull.Value;
    static string Str(object v) => v switch { null => null, string s => s, double d => d.ToString("G15", TypeCodec.Inv), byte[] b => Encoding.UTF8.GetString(b), _ => System.Convert.ToString(v, TypeCodec.Inv) };
    static DateTime? D(object v) => TypeCodec.ToDate(v);
    static double? Num(object v) => TypeCodec.ToNumber(v);
    static long? Int(object v) { var n = Num(v); return n == null ? null : (long)Math.Truncate(n.Value); }
    static object Back(double v, object like) => like is long && v == Math.Floor(v) && Math.Abs(v) < 9e18 ? (long)v : v;

    static void F(SqliteConnection c, string name, Func<object[], object> f) =>
        c.CreateFunction<object>(name, args => Out(f(args.Select(N).ToArray())), name is not ("tsql_getdate" or "tsql_newid"));

    public static object Add(object a, object b)
    {
        if (a == null || b == null) return null;
        bool da = TypeCodec.IsCanonicalDate(a), db = TypeCodec.IsCanonicalDate(b);
        if (da && db) return TypeCodec.Dt(Base + (D(a).Value - Base) + (D(b).Value - Base));
        if (da || db)
        {
            var n = Num(da ? b : a);
            if (n != null) return TypeCodec.Dt(D(da ? a : b).Value.AddDays(n.Value));
            // a text added to a datetime is read as a datetime too ('' and ' ' are 1900-01-01)
            var o = Str(da ? b : a);
            var od = o.Trim() == "" ? Base : D(o);
            if (od != null) return TypeCodec.Dt(Base + (D(da ? a : b).Value - Base) + (od.Value - Base));
            return Str(a) + Str(b);
        }
        if (a is byte[] x && b is byte[] y) return x.Concat(y).ToArray();
        if (a is string && b is string) return (string)a + (string)b;
        if (a is string || b is string)
        {
            var na = Num(a); var nb = Num(b);
            if (na == null || nb == null) return Str(a) + Str(b);
            return a is long || b is long ? Back(na.Value + nb.Value, a is string ? b : a) : na.Value + nb.Value;
        }
        if (a is long la && b is long lb) return la + lb;
        return Num(a) + Num(b);
    }

    public static object Sub(object a, object b)
    {
        if (a == null || b == null) return null;
        bool da = TypeCodec.IsCanonicalDate(a), db = TypeCodec.IsCanonicalDate(b);
        if (da && db) return TypeCodec.Dt(Base + (D(a).Value - D(b).Value));
        if (da) return TypeCodec.Dt(D(a).Value.AddDays(-(Num(b) ?? 0)));
        if (a is long la && b is long lb) return la - lb;
        var na = Num(a); var nb = Num(b);
        if (na == null || nb == null) throw new SqlError("Conversion failed in subtraction of '" + Str(a) + "' and '" + Str(b) + "'.");
        return (a is long || a is string) && (b is long || b is string) ? Back(na.Value - nb.Value, 0L) : na.Value - nb.Value;
    }

    public static object Dt(object v)
    {
        if (v == null || TypeCodec.IsCanonicalDate(v)) return v;
        var d = D(v);
        return d == null ? v : TypeCodec.Dt(d.Value);
    }

    static readonly Dictionary<int, string> Styles = new()
    {
        [1] = "MM/dd/yy", [2] = "yy.MM.dd", [3] = "dd/MM/yy", [4] = "dd.MM.yy", [5] = "dd-MM-yy", [8] = "HH:mm:ss", [10] = "MM-dd-yy", [11] = "yy/MM/dd",
        [12] = "yyMMdd", [23] = "yyyy-MM-dd", [101] = "MM/dd/yyyy", [102] = "yyyy.MM.dd", [103] = "dd/MM/yyyy", [104] = "dd.MM.yyyy",
        [105] = "dd-MM-yyyy", [108] = "HH:mm:ss", [110] = "MM-dd-yyyy", [111] = "yyyy/MM/dd", [112] = "yyyyMMdd", [114] = "HH:mm:ss:fff",
        [120] = "yyyy-MM-dd HH:mm:ss", [121] = "yyyy-MM-dd HH:mm:ss.fff", [126] = "yyyy-MM-ddTHH:mm:ss.fff",
    };

    public static object Convert(string type, object x, object style)
    {
        if (x == null) return null;
        var bt = Regex.Match(type, "^[a-z0-9]+").Value;
        var nums = Regex.Matches(type, @"\d+").Select(m => int.Parse(m.Value)).ToList();
        int st = (int)(Int(style) ?? 0);
        switch (bt)
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                {
                    if (TypeCodec.IsCanonicalDate(x)) return (long)Math.Round(Num(x).Value);
                    var n = Num(x) ?? throw new SqlError("Conversion failed when converting the value '" + Str(x) + "' to data type " + bt + ".");
                    return (long)Math.Truncate(n);
                }
            case "bit":
                if (x is string bs && bool.TryParse(bs, out var bv)) return bv ? 1L : 0L;
                return (Num(x) ?? throw new SqlError("Conversion failed when converting '" + Str(x) + "' to data type bit.")) != 0 ? 1L : 0L;
            case "float": case "real":
                return Num(x) ?? throw new SqlError("Error converting data type " + Str(x) + " to float.");
            case "decimal": case "numeric": case "money": case "smallmoney":
                {
                    var n = Num(x) ?? throw new SqlError("Error converting data type " + Str(x) + " to numeric.");
                    int scale = bt.EndsWith("money") ? 4 : nums.Count > 1 ? nums[1] : 0;
                    var r = Math.Round((decimal)n, scale, MidpointRounding.AwayFromZero);
                    // A scale above zero comes back as a double, so results can carry binary
                    // rounding error that SQL Server's exact decimals don't have.
                    return scale == 0 ? (long)r : (double)r;
                }
            case "datetime": case "smalldatetime": case "datetime2": case "date": case "time":
                {
                    DateTime? d = null;
                    // Only styles 1, 10, 101 and 110 pick a layout for reading text; for any other
                    // style, such as 103 (day first), the text goes to the same general parsing,
                    // whereas SQL Server reads it in the layout of the given style.
                    if (x is string s && st is 101 or 1 or 110 or 10)
                        d = DateTime.TryParseExact(s.Trim(), new[] { "M/d/yyyy", "M/d/yy", "M-d-yyyy", "M-d-yy", "M/d/yyyy H:mm:ss" }, TypeCodec.Inv, DateTimeStyles.None, out var p) ? p : null;
                    d ??= D(x);
                    if (d == null) throw new SqlError("Conversion failed when converting date and/or time from character string.");
                    if (bt == "date") d = d.Value.Date;
                    if (bt == "time") d = Base + d.Value.TimeOfDay;
                    if (bt == "smalldatetime") d = d.Value.AddSeconds(d.Value.Second >= 30 ? 60 - d.Value.Second : -d.Value.Second).AddMilliseconds(-d.Value.Millisecond);
                    return TypeCodec.Dt(d.Value);
                }
            case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext": case "sysname":
                {
                    string s;
                    if (TypeCodec.IsCanonicalDate(x))
                    {
                        var d = D(x).Value;
                        // A style missing from Styles yields style 0 text, whereas SQL Server has
                        // other layouts for styles such as 9, 13 or 130 and rejects style numbers
                        // it doesn't know.
                        s = Styles.TryGetValue(st, out var f) ? d.ToString(f, TypeCodec.Inv)
                            : d.ToString("MMM", TypeCodec.Inv) + " " + d.Day.ToString().PadLeft(2) + " " + d.Year + " " + (d.Hour % 12 == 0 ? 12 : d.Hour % 12).ToString().PadLeft(2) + d.ToString(":mm", TypeCodec.Inv) + (d.Hour < 12 ? "AM" : "PM");
                    }
                    else if (x is double dv) s = FloatText(dv);
                    else s = Str(x);
                    int len = nums.Count > 0 ? nums[0] : (type.Contains("max") ? int.MaxValue : 30);
                    if (bt is "char" or "nchar" && nums.Count > 0) s = s.PadRight(len);
                    return s.Length > len ? s[..len] : s;
                }
            case "uniqueidentifier": return Str(x).ToUpperInvariant();
            case "varbinary": case "binary": case "image": return x is byte[] ? x : Encoding.UTF8.GetBytes(Str(x));
        }
        return x;
    }

    // A float's text in SQL Server's style 0: at most 6 significant digits, the exponent as e+006.
    static string FloatText(double d)
    {
        var s = d.ToString("G6", TypeCodec.Inv);
        int e = s.IndexOf('E');
        return e < 0 ? s : s[..e] + "e" + s[e + 1] + s[(e + 2)..].PadLeft(3, '0');
    }

    static DateTime Trunc(DateTime d, long ticks) => new(d.Ticks - d.Ticks % ticks);
    static DateTime WeekStart(DateTime d) => d.Date.AddDays(-(int)d.DayOfWeek);

    static object DateAdd(string part, object n, object d)
    {
        var v = D(d); var k = Int(n);
        if (v == null || k == null) return null;
        var x = v.Value; int i = (int)k.Value;
        return TypeCodec.Dt(part switch
        {
            "year" or "yy" or "yyyy" => x.AddYears(i), "quarter" or "qq" or "q" => x.AddMonths(3 * i), "month" or "mm" or "m" => x.AddMonths(i),
            "week" or "wk" or "ww" => x.AddDays(7 * i), "hour" or "hh" => x.AddHours(i), "minute" or "mi" or "n" => x.AddMinutes(i),
            "second" or "ss" or "s" => x.AddSeconds(i), "millisecond" or "ms" => x.AddMilliseconds(i), _ => x.AddDays(i),
        });
    }

    static object DateDiff(string part, object a, object b)
    {
        var x = D(a); var y = D(b);
        if (x == null || y == null) return null;
        DateTime A = x.Value, B = y.Value;
        return part switch
        {
            "year" or "yy" or "yyyy" => (long)(B.Year - A.Year),
            "quarter" or "qq" or "q" => (long)(B.Year * 4 + (B.Month - 1) / 3 - A.Year * 4 - (A.Month - 1) / 3),
            "month" or "mm" or "m" => (long)(B.Year * 12 + B.Month - A.Year * 12 - A.Month),
            "week" or "wk" or "ww" => (long)((WeekStart(B) - WeekStart(A)).Days / 7),
            "hour" or "hh" => (long)(Trunc(B, TimeSpan.TicksPerHour) - Trunc(A, TimeSpan.TicksPerHour)).TotalHours,
            "minute" or "mi" or "n" => (long)(Trunc(B, TimeSpan.TicksPerMinute) - Trunc(A, TimeSpan.TicksPerMinute)).TotalMinutes,
            "second" or "ss" or "s" => (long)(Trunc(B, TimeSpan.TicksPerSecond) - Trunc(A, TimeSpan.TicksPerSecond)).TotalSeconds,
            "millisecond" or "ms" => (long)(B - A).TotalMilliseconds,
            _ => (long)(B.Date - A.Date).Days,
        };
    }

    static object DatePart(string part, object d)
    {
        var v = D(d);
        if (v == null) return null;
        var x = v.Value;
        return (long)(part switch
        {
            "year" or "yy" or "yyyy" => x.Year, "quarter" or "qq" or "q" => (x.Month - 1) / 3 + 1, "month" or "mm" or "m" => x.Month,
            "dayofyear" or "dy" or "y" => x.DayOfYear, "week" or "wk" or "ww" => (x.DayOfYear - 1 + (int)new DateTime(x.Year, 1, 1).DayOfWeek) / 7 + 1,
            "weekday" or "dw" or "w" => (int)x.DayOfWeek + 1, "hour" or "hh" => x.Hour, "minute" or "mi" or "n" => x.Minute,
            "second" or "ss" or "s" => x.Second, "millisecond" or "ms" => x.Millisecond, _ => x.Day,
        });
    }

    static object Round(object x, object n, object f)
    {
        var v = Num(x); var d = (int)(Int(n) ?? 0);
        if (v == null) return null;
        double p = Math.Pow(10, d);
        double r = f != null && Int(f) != 0 ? Math.Truncate(v.Value * p) / p : (double)Math.Round((decimal)v.Value * (decimal)p, MidpointRounding.AwayFromZero) / p;
        return Back(r, x);
    }

    public static void Register(Session s)
    {
        var c = s.Conn;
        F(c, "tsql_add", a => Add(a[0], a[1]));
        F(c, "tsql_sub", a => Sub(a[0], a[1]));
        F(c, "tsql_dt", a => Dt(a[0]));
        F(c, "tsql_text", a => a[0] is double d ? FloatText(d) : a[0]);
        F(c, "tsql_num", a => a[0] is string t && Num(t) is double v ? Back(v, 0L) : a[0]);
        F(c, "tsql_convert", a => Convert(((string)a[0]).ToLowerInvariant(), a[1], a.Length > 2 ? a[2] : null));
        F(c, "tsql_getdate", a => TypeCodec.Dt(DateTime.Now));
        F(c, "tsql_len", a => a[0] == null ? null : (long)Str(a[0]).TrimEnd(' ').Length);
        F(c, "tsql_left", a => { var t = Str(a[0]); var n = Int(a[1]); return t == null || n == null ? null : t[..(int)Math.Min(n.Value, t.Length)]; });
        F(c, "tsql_right", a => { var t = Str(a[0]); var n = Int(a[1]); return t == null || n == null ? null : t[(int)Math.Max(0, t.Length - n.Value)..]; });
        F(c, "tsql_charindex", a =>
        {
            if (a[0] == null || a[1] == null) return null;
            int start = a.Length > 2 && a[2] != null ? Math.Max(0, (int)Int(a[2]).Value - 1) : 0;
            var t = Str(a[1]);
            return start > t.Length ? 0L : (long)(t.IndexOf(Str(a[0]), start, StringComparison.OrdinalIgnoreCase) + 1);
        });
        F(c, "tsql_dateadd", a => DateAdd((string)a[0], a[1], a[2]));
        F(c, "tsql_datediff", a => DateDiff((string)a[0], a[1], a[2]));
        F(c, "tsql_datepart", a => DatePart((string)a[0], a[1]));
        F(c, "tsql_datename", a =>
        {
            var d = D(a[1]);
            if (d == null) return null;
            return (string)a[0] switch { "month" or "mm" or "m" => d.Value.ToString("MMMM", It), "weekday" or "dw" or "w" => d.Value.ToString("dddd", It), _ => Str(DatePart((string)a[0], a[1])) };
        });
        F(c, "tsql_year", a => DatePart("year", a[0]));
        F(c, "tsql_month", a => DatePart("month", a[0]));
        F(c, "tsql_day", a => DatePart("day", a[0]));
        F(c, "tsql_round", a => Round(a[0], a[1], a.Length > 2 ? a[2] : null));
        F(c, "tsql_floor", a => Num(a[0]) is double v ? Back(Math.Floor(v), a[0]) : null);
        F(c, "tsql_ceiling", a => Num(a[0]) is double v ? Back(Math.Ceiling(v), a[0]) : null);
        F(c, "tsql_power", a => Num(a[0]) is double v && Num(a[1]) is double p ? Back(Math.Pow(v, p), a[0]) : null);
        F(c, "tsql_sqrt", a => Num(a[0]) is double v ? Math.Sqrt(v) : null);
        F(c, "tsql_square", a => Num(a[0]) is double v ? v * v : null);
        F(c, "tsql_log", a => Num(a[0]) is double v ? Math.Log(v) : null);
        F(c, "tsql_exp", a => Num(a[0]) is double v ? Math.Exp(v) : null);
        F(c, "tsql_sign", a => Num(a[0]) is double v ? Back(Math.Sign(v), a[0]) : null);
        F(c, "tsql_str", a =>
        {
            var v = Num(a[0]);
            if (v == null) return null;
            int len = (int)(a.Length > 1 ? Int(a[1]) ?? 10 : 10), dec = (int)(a.Length > 2 ? Int(a[2]) ?? 0 : 0);
            var t = Math.Round(v.Value, dec, MidpointRounding.AwayFromZero).ToString("F" + dec, TypeCodec.Inv);
            return t.Length > len ? new string('*', len) : t.PadLeft(len);
        });
        F(c, "tsql_replicate", a => a[0] == null || a[1] == null ? null : string.Concat(Enumerable.Repeat(Str(a[0]), (int)Math.Max(0, Int(a[1]).Value))));
        F(c, "tsql_space", a => a[0] == null ? null : new string(' ', (int)Math.Max(0, Int(a[0]).Value)));
        F(c, "tsql_stuff", a =>
        {
            var t = Str(a[0]);
            if (t == null) return null;
            int st = (int)Int(a[1]).Value - 1, len = (int)Int(a[2]).Value;
            if (st < 0 || st > t.Length) return null;
            return t[..st] + Str(a[3]) + t[Math.Min(t.Length, st + len)..];
        });
        F(c, "tsql_reverse", a => a[0] == null ? null : new string(Str(a[0]).Reverse().ToArray()));
        F(c, "tsql_patindex", a =>
        {
            if (a[0] == null || a[1] == null) return null;
            var rx = "^" + Regex.Escape(Str(a[0])).Replace("%", ".*").Replace("_", ".").Replace(@"\[", "[") + "$";
            var m = Regex.Match(Str(a[1]), rx.TrimStart('^').StartsWith(".*") ? rx[3..].TrimEnd('$').Replace(".*", "") : rx, RegexOptions.IgnoreCase);
            return m.Success ? (long)m.Index + 1 : 0L;
        });
        F(c, "tsql_isnumeric", a => Num(a[0]) != null && !TypeCodec.IsCanonicalDate(a[0]) ? 1L : 0L);
        F(c, "tsql_isdate", a => a[0] != null && D(a[0]) != null && a[0] is string ? 1L : 0L);
        F(c, "tsql_host_name", a => Environment.MachineName);
        // The login and user names are fixed values here, where SQL Server reports those of the
        // actual connection.
        F(c, "tsql_suser_sname", a => "sa");
        F(c, "tsql_user_name", a => "dbo");
        F(c, "tsql_db_name", a => s.DbName);
        F(c, "tsql_ascii", a => string.IsNullOrEmpty(Str(a[0])) ? null : (long)Str(a[0])[0]);
        F(c, "tsql_eomonth", a =>
        {
            var d = D(a[0]);
            if (d == null) return null;
            var m = new DateTime(d.Value.Year, d.Value.Month, 1).AddMonths(1 + (int)(a.Length > 1 ? Int(a[1]) ?? 0 : 0)).AddDays(-1);
            return TypeCodec.Dt(m);
        });
        F(c, "tsql_concat", a => string.Concat(a.Select(x => TypeCodec.IsCanonicalDate(x) ? Str(Convert("nvarchar(max)", x, null)) : Str(x) ?? "")));
        F(c, "tsql_format", a =>
        {
            if (a[0] == null) return null;
            var cult = a.Length > 2 && a[2] != null ? new CultureInfo(Str(a[2])) : It;
            if (TypeCodec.IsCanonicalDate(a[0])) return D(a[0]).Value.ToString(Str(a[1]), cult);
            return Num(a[0]) is double v ? v.ToString(Str(a[1]), cult) : Str(a[0]);
        });
        F(c, "tsql_newid", a => Guid.NewGuid().ToString().ToUpperInvariant());
    }
}
