// Stand-in for Microsoft SQL Server (TDS over SQLite) used to run the program here; not a real SQL Server.
// Value conversions and the T-SQL built-in functions that SQLite lacks, registered on every connection.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

static class Values
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly Regex DateLike = new(@"^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$");
    static readonly string[] Formats = { "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
        "yyyyMMdd", "yyyyMMdd HH:mm:ss", "M/d/yyyy", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "M/d/yyyy H:mm", "yyyy/M/d", "yyyy/M/d H:mm:ss", "MMM d yyyy h:mmtt", "d MMM yyyy" };

    /// <summary>
    /// Dates are written at whole seconds with no fraction, so every value passed through here
    /// loses its milliseconds, which SQL Server's datetime keeps to about a three-hundredth of a
    /// second.
    /// </summary>
    public static string Text(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
    public static bool LooksLikeDate(string s) => DateLike.IsMatch(s);

    public static DateTime? ToDate(object v, int style = 0)
    {
        switch (v)
        {
            case null or DBNull: return null;
            case DateTime d: return d;
            case long or double or decimal: return new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v));
        }
        var s = Regex.Replace(v.ToString().Trim(), @"\b([ap])\.?\s?m\.?$", "$1M", RegexOptions.IgnoreCase); // es-MX "p. m."
        string[] f = style switch { 103 or 3 or 104 or 105 => new[] { "d/M/yyyy", "d/M/yyyy H:mm:ss", "d.M.yyyy", "d-M-yyyy" }, 101 or 1 => new[] { "M/d/yyyy" }, 112 => new[] { "yyyyMMdd" }, _ => Formats };
        if (DateTime.TryParseExact(s, f, Inv, DateTimeStyles.AllowWhiteSpaces, out var r)) return r;
        if (DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out r)) return r;
        throw new FormatException("Conversion failed when converting date and/or time from character string.");
    }

    public static object Number(object v)
    {
        if (v is string s)
        {
            s = s.Trim();
            if (long.TryParse(s, NumberStyles.Integer, Inv, out var l)) return l;
            if (decimal.TryParse(s, NumberStyles.Float, Inv, out var m)) return m;
            throw new FormatException($"Conversion failed when converting the nvarchar value '{s}' to a number.");
        }
        return v is bool b ? (b ? 1L : 0L) : v;
    }

    public static bool TryNumber(object v, out object n)
    {
        n = null;
        try { n = Number(v); return true; } catch (FormatException) { return false; }
    }

    public static string ToText(object v) => v switch
    {
        null or DBNull => null,
        double d => d.ToString("R", Inv),
        float f => f.ToString("R", Inv),
        decimal m => m.ToString(Inv),
        DateTime dt => Text(dt),
        byte[] b => Convert.ToHexString(b),
        _ => Convert.ToString(v, Inv)
    };

    public static byte[] ToBytes(object v) => v as byte[] ?? System.Text.Encoding.UTF8.GetBytes(ToText(v));

    // Turns what came from the client into a value SQLite stores.
    public static object ToDb(object v) => v switch
    {
        null or DBNull => DBNull.Value,
        bool b => b ? 1L : 0L,
        decimal m => (double)m,
        DateTime d => Text(d),
        Guid g => g.ToString().ToUpperInvariant(),
        _ => v
    };
}

static class Functions
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly string[] Months = CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedMonthNames;

    public static int Compare(string a, string b) =>
        string.Compare(a?.TrimEnd(' '), b?.TrimEnd(' '), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase);

    public static string ObjName(string s) => s?.Split('.').Last().Trim('[', ']', '"');

    public static void Register(SqliteConnection c)
    {
        c.CreateCollation("CI", Compare);
        c.CreateFunction("tsql_add", (object a, object b) => Add(a, b));
        c.CreateFunction("tsql_convert", (string type, object v, object style) => ConvertTo(type, v, style == null ? 0 : Convert.ToInt32(style)));
        c.CreateFunction("tsql_datepart", (string part, object d) => DatePart(part, d));
        c.CreateFunction("tsql_datename", (string part, object d) => DateName(part, d));
        c.CreateFunction("tsql_dateadd", (string part, long n, object d) => d == null ? null : Values.Text(DateAdd(part, n, Values.ToDate(d).Value)));
        c.CreateFunction("tsql_datediff", (string part, object a, object b) => a == null || b == null ? (object)null : DateDiff(part, Values.ToDate(a).Value, Values.ToDate(b).Value));
        // GETDATE in SQL Server carries milliseconds; this result stops at whole seconds because
        // it goes through Values.Text.
        c.CreateFunction("tsql_now", () => Values.Text(DateTime.Now));
        // A negative length gives an empty string here and in tsql_left below, where SQL Server
        // raises an invalid length error.
        c.CreateFunction("tsql_right", (string s, long n) => s == null ? null : n >= s.Length ? s : s.Substring(s.Length - (int)Math.Max(0, n)));
        c.CreateFunction("tsql_left", (string s, long n) => s == null ? null : n >= s.Length ? s : s.Substring(0, (int)Math.Max(0, n)));
        c.CreateFunction("tsql_len", (object s) => s == null ? (object)null : (long)Values.ToText(s).TrimEnd(' ').Length);
        c.CreateFunction("tsql_charindex", (string f, string s, object start) =>
            f == null || s == null ? (object)null : (long)(s.IndexOf(f, Math.Max(0, (int)Convert.ToInt64(start ?? 1L) - 1), StringComparison.OrdinalIgnoreCase) + 1));
        c.CreateFunction("tsql_replicate", (string s, long n) => s == null || n < 0 ? null : string.Concat(Enumerable.Repeat(s, (int)n)));
        c.CreateFunction("tsql_str", (object x, object len, object dec) =>
        {
            if (x == null) return null;
            int l = (int)Convert.ToInt64(len ?? 10L), d = (int)Convert.ToInt64(dec ?? 0L);
            var s = Math.Round(Convert.ToDouble(Values.Number(x)), d, MidpointRounding.AwayFromZero).ToString("F" + d, Inv);
            return s.Length > l ? new string('*', l) : s.PadLeft(l);
        });
        c.CreateFunction("tsql_stuff", (string s, long start, long n, string r) =>
            s == null || start < 1 || start > s.Length ? null : s.Remove((int)start - 1, (int)Math.Min(Math.Max(n, 0), s.Length - start + 1)).Insert((int)start - 1, r ?? ""));
        c.CreateFunction("tsql_patindex", (string p, string s) =>
        {
            if (p == null || s == null) return (object)null;
            bool any = p.StartsWith('%'), open = p.EndsWith('%') && p.Length > 1;
            var core = Regex.Replace(p.Substring(any ? 1 : 0, p.Length - (any ? 1 : 0) - (open ? 1 : 0)), @"\[[^\]]*\]|%|_|[^\[%_]+",
                m => m.Value == "%" ? ".*?" : m.Value == "_" ? "." : m.Value.StartsWith('[') ? m.Value : Regex.Escape(m.Value));
            var r = Regex.Match(s, (any ? "" : "^") + core + (open ? "" : "$"), RegexOptions.IgnoreCase | RegexOptions.Singleline);
            return (long)(r.Success ? r.Index + 1 : 0);
        });
        c.CreateFunction("tsql_newid", () => Guid.NewGuid().ToString().ToUpperInvariant());
        c.CreateFunction("tsql_objname", (string s) => ObjName(s));
        c.CreateFunction("tsql_round", (object x, long n, object f) =>
        {
            if (x == null) return null;
            var m = Convert.ToDecimal(Values.Number(x));
            if (f != null && Convert.ToInt64(f) != 0) { var p = (decimal)Math.Pow(10, n); return (object)(double)(Math.Truncate(m * p) / p); }
            if (n < 0) { var p = (decimal)Math.Pow(10, -n); return (double)(Math.Round(m / p, MidpointRounding.AwayFromZero) * p); }
            return x is long ? x : (double)Math.Round(m, (int)n, MidpointRounding.AwayFromZero);
        });
        c.CreateFunction("tsql_ceiling", (object x) => x == null ? (object)null : Math.Ceiling(Convert.ToDouble(Values.Number(x))));
        c.CreateFunction("tsql_floor", (object x) => x == null ? (object)null : Math.Floor(Convert.ToDouble(Values.Number(x))));
        c.CreateFunction("tsql_power", (object x, object y) => x == null || y == null ? (object)null : Math.Pow(Convert.ToDouble(Values.Number(x)), Convert.ToDouble(Values.Number(y))));
        c.CreateFunction("tsql_sqrt", (object x) => x == null ? (object)null : Math.Sqrt(Convert.ToDouble(Values.Number(x))));
        c.CreateFunction("tsql_concat", (object[] a) => string.Concat(a.Select(x => Values.ToText(x) ?? "")));
        // Only plain integers and decimals count as numeric here; SQL Server's ISNUMERIC also
        // returns 1 for some other strings, such as a currency symbol alone.
        c.CreateFunction("tsql_isnumeric", (object x) => x != null && Values.TryNumber(x, out _) ? 1L : 0L);
        c.CreateFunction("tsql_isdate", (object x) => { try { return Values.ToDate(x) != null ? 1L : 0L; } catch (FormatException) { return 0L; } });
        c.CreateFunction("tsql_format", (object v, string f) =>
        {
            if (v == null) return null;
            if (v is string s && Values.LooksLikeDate(s)) return Values.ToDate(s).Value.ToString(f, CultureInfo.CurrentCulture);
            return Convert.ToDecimal(Values.Number(v)).ToString(f, CultureInfo.CurrentCulture);
        });
    }

    public static object Add(object a, object b)
    {
        if (a == null || b == null) return null;
        if (a is string sa && b is string sb) return sa + sb;
        if (a is string ds && Values.LooksLikeDate(ds) && b is long or double) return Values.Text(Values.ToDate(ds).Value.AddDays(Convert.ToDouble(b)));
        if (a is string || b is string)
        {
            if (Values.TryNumber(a, out var na) && Values.TryNumber(b, out var nb)) return Add(na, nb);
            // A string that is not a number is joined to the number as text here, whereas SQL
            // Server converts the string to the numeric type and raises a conversion error.
            return Values.ToText(a) + Values.ToText(b);
        }
        if (a is long la && b is long lb) return la + lb;
        return Convert.ToDouble(a) + Convert.ToDouble(b);
    }

    public static object ConvertTo(string type, object v, int style)
    {
        if (v == null) return null;
        type = Regex.Replace(type.ToLowerInvariant(), @"[\s\[\]]|^(sys|dbo)\.", "");
        var m = Regex.Match(type, @"^(\w+)(?:\((max|\d+)(?:,(\d+))?\))?$");
        string name = m.Groups[1].Value switch { "integer" => "int", "dec" => "decimal", "doubleprecision" => "float", var x => x };
        switch (name)
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                var n = Values.Number(v);
                // A string such as '2.7' parses as a decimal in Values.Number and is truncated to
                // 2 here, where SQL Server refuses to convert it to an integer type.
                return n is long ? n : (long)Math.Truncate(Convert.ToDouble(n));
            case "bit": return Convert.ToDouble(Values.Number(v)) != 0 ? 1L : 0L;
            case "decimal": case "numeric": case "money": case "smallmoney":
                int scale = name.EndsWith("money") ? 4 : m.Groups[3].Success ? int.Parse(m.Groups[3].Value) : 0;
                var d = Math.Round(Convert.ToDecimal(Values.Number(v)), scale, MidpointRounding.AwayFromZero);
                // The result is a 64-bit integer when whole and a double otherwise, not an exact
                // decimal of the declared precision and scale as SQL Server returns.
                return d == Math.Truncate(d) && Math.Abs(d) < long.MaxValue ? (object)(long)d : (double)d;
            case "float": case "real": return Convert.ToDouble(Values.Number(v));
            case "datetime" or "smalldatetime" or "datetime2" or "date" when v is string e && e.Trim() == "": return "1900-01-01 00:00:00";
            case "datetime": case "smalldatetime": case "datetime2": return Values.Text(Values.ToDate(v, style).Value);
            // The text keeps a 00:00:00 time part, whereas SQL Server's date type carries no time
            // at all.
            case "date": return Values.Text(Values.ToDate(v, style).Value.Date);
            case "uniqueidentifier": return Values.ToText(v).ToUpperInvariant();
            case "varbinary": case "binary": case "image": return Values.ToBytes(v);
        }
        string s;
        if (style != 0 && v is string ds && Values.LooksLikeDate(ds) || v is DateTime)
        {
            var dt = Values.ToDate(v).Value;
            s = style switch
            {
                1 => dt.ToString("MM/dd/yy", Inv), 101 => dt.ToString("MM/dd/yyyy", Inv),
                3 => dt.ToString("dd/MM/yy", Inv), 103 => dt.ToString("dd/MM/yyyy", Inv),
                104 => dt.ToString("dd.MM.yyyy", Inv), 105 => dt.ToString("dd-MM-yyyy", Inv),
                6 => dt.ToString("dd ", Inv) + Months[dt.Month - 1] + dt.ToString(" yy", Inv),
                106 => dt.ToString("dd ", Inv) + Months[dt.Month - 1] + dt.ToString(" yyyy", Inv),
                108 or 8 => dt.ToString("HH:mm:ss", Inv), 111 => dt.ToString("yyyy/MM/dd", Inv), 112 => dt.ToString("yyyyMMdd", Inv),
                23 => dt.ToString("yyyy-MM-dd", Inv), 120 or 20 => dt.ToString("yyyy-MM-dd HH:mm:ss", Inv),
                121 or 21 or 126 => dt.ToString(style == 126 ? "yyyy-MM-ddTHH:mm:ss.fff" : "yyyy-MM-dd HH:mm:ss.fff", Inv),
                _ => Months[dt.Month - 1] + dt.ToString(" d yyyy h:mmtt", Inv).Replace(" ", dt.Day < 10 ? "  " : " ").Trim()
            };
        }
        else s = Values.ToText(v);
        int len = m.Groups[2].Success ? (m.Groups[2].Value == "max" ? int.MaxValue : int.Parse(m.Groups[2].Value)) : 30;
        return s.Length > len ? s.Substring(0, len) : s;
    }

    static string Part(string p) => p.ToLowerInvariant() switch
    {
        "yy" or "yyyy" or "year" => "year", "mm" or "m" or "month" => "month", "dd" or "d" or "day" => "day",
        "hh" or "hour" => "hour", "mi" or "n" or "minute" => "minute", "ss" or "s" or "second" => "second",
        "ms" or "millisecond" => "millisecond", "dw" or "weekday" => "weekday", "dy" or "y" or "dayofyear" => "dayofyear",
        "qq" or "q" or "quarter" => "quarter", "wk" or "ww" or "week" => "week", var x => x
    };

    static object DatePart(string part, object v)
    {
        if (v == null) return null;
        var d = Values.ToDate(v).Value;
        // Weekday is fixed with Sunday as 1, the us_english default; SQL Server's result follows
        // SET DATEFIRST, which this stub never reads.
        return (long)(Part(part) switch
        {
            "year" => d.Year, "month" => d.Month, "day" => d.Day, "hour" => d.Hour, "minute" => d.Minute, "second" => d.Second,
            "millisecond" => d.Millisecond, "weekday" => (int)d.DayOfWeek + 1, "dayofyear" => d.DayOfYear, "quarter" => (d.Month + 2) / 3,
            "week" => (d.DayOfYear + (int)new DateTime(d.Year, 1, 1).DayOfWeek + 6) / 7,
            _ => throw new ArgumentException($"'{part}' is not a recognized datepart option.")
        });
    }

    static object DateName(string part, object v)
    {
        if (v == null) return null;
        var d = Values.ToDate(v).Value;
        return Part(part) switch
        {
            "month" => CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(d.Month),
            "weekday" => CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(d.DayOfWeek),
            _ => DatePart(part, v).ToString()
        };
    }

    static DateTime DateAdd(string part, long n, DateTime d) => Part(part) switch
    {
        "year" => d.AddYears((int)n), "quarter" => d.AddMonths(3 * (int)n), "month" => d.AddMonths((int)n),
        "day" or "dayofyear" or "weekday" => d.AddDays(n), "week" => d.AddDays(7 * n), "hour" => d.AddHours(n),
        "minute" => d.AddMinutes(n), "second" => d.AddSeconds(n), "millisecond" => d.AddMilliseconds(n),
        _ => throw new ArgumentException($"'{part}' is not a recognized dateadd option.")
    };

    /// <summary>
    /// Millisecond and any part name not matched above both reach the last arm, so an unknown part
    /// yields a millisecond count instead of the error SQL Server raises.
    /// </summary>
    static long DateDiff(string part, DateTime a, DateTime b) => Part(part) switch
    {
        "year" => b.Year - a.Year, "quarter" => (b.Year * 4 + (b.Month - 1) / 3) - (a.Year * 4 + (a.Month - 1) / 3),
        "month" => (b.Year * 12 + b.Month) - (a.Year * 12 + a.Month), "day" or "dayofyear" or "weekday" => (long)(b.Date - a.Date).TotalDays,
        "week" => (long)Math.Floor((b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7),
        "hour" => (Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)) / TimeSpan.TicksPerHour,
        "minute" => (Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)) / TimeSpan.TicksPerMinute,
        "second" => (Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)) / TimeSpan.TicksPerSecond,
        _ => (long)(b - a).TotalMilliseconds
    };

    static long Trunc(DateTime d, long unit) => d.Ticks / unit * unit;
}
