// Stands in for SQL Server: the T-SQL built-in functions that SQLite lacks, registered on each SQLite connection,
// and the date form the stand-in stores (yyyy-MM-dd HH:mm:ss.fff, so that comparisons and ORDER BY work).
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>
/// Gives SQLite connections T-SQL built-ins as tsql_ functions, working on SQLite's long, double,
/// text and blob values and keeping dates as ISO text.
/// </summary>
static class Functions
{
    public const string IsoFormat = "yyyy-MM-dd HH:mm:ss.fff";
    static readonly CultureInfo Us = CultureInfo.GetCultureInfo("en-US");
    static readonly string[] Formats =
    {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss",
        "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm", "M/d/yyyy", "M/d/yyyy h:mm:sstt", "M/d/yyyy h:mmtt",
        "MMM d yyyy h:mmtt", "MMM d yyyy h:mm tt", "MMM d yyyy", "d MMM yyyy", "M/d/yyyy H:mm:ss.FFFFFFF",
    };

    public static DateTime? ParseDate(object v)
    {
        switch (v)
        {
            case null: return null;
            case DateTime d: return d;
            case string s:
                s = s.Trim();
                if (DateTime.TryParseExact(s, Formats, Us, DateTimeStyles.AllowWhiteSpaces, out var t)) return t;
                if (DateTime.TryParse(s, Us, DateTimeStyles.AllowWhiteSpaces, out t)) return t;
                return null;
            case long l: return new DateTime(1900, 1, 1).AddDays(l);
            case double x: return new DateTime(1900, 1, 1).AddDays(x);
        }
        return null;
    }

    // A string given to a datetime column: '' is 1900-01-01, as in SQL Server; what is no date fails.
    static string StoredDate(string s)
    {
        if (s.Trim().Length == 0) return Iso(new DateTime(1900, 1, 1));
        return ToIso(s) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
    }

    public static string Iso(DateTime d) => d.ToString(IsoFormat, CultureInfo.InvariantCulture);

    public static string ToIso(object v) { var d = ParseDate(v); return d.HasValue ? Iso(d.Value) : null; }

    static object Db(object v) => v ?? DBNull.Value;
    static bool Null(object v) => v == null || v is DBNull;

    public static string Text(object v)
    {
        switch (v)
        {
            case null: return null;
            case DBNull: return null;
            case string s: return s;
            case double d: return d.ToString("0.###############", CultureInfo.InvariantCulture);
            case byte[] b: return System.Text.Encoding.Unicode.GetString(b);
            default: return Convert.ToString(v, CultureInfo.InvariantCulture);
        }
    }

    static bool IsNumber(object v) => v is long || v is double || v is int;

    static object Number(string s)
    {
        s = s.Trim();
        if (long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out long l)) return l;
        if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out double d)) return d;
        throw new SqlError(245, "Conversion failed when converting the varchar value '" + s + "' to data type int.");
    }

    public static object Add(object a, object b)
    {
        if (Null(a) || Null(b)) return DBNull.Value;
        if (a is string || b is string) return Text(a) + Text(b);
        if (a is byte[] x && b is byte[] y) return x.Concat(y).ToArray();
        if (a is long la && b is long lb)
        {
            // A bigint sum that overflows becomes a double here, unlike SQL Server, which raises
            // an arithmetic overflow error.
            try { return checked(la + lb); } catch (OverflowException) { return (double)la + lb; }
        }
        return Convert.ToDouble(a, CultureInfo.InvariantCulture) + Convert.ToDouble(b, CultureInfo.InvariantCulture);
    }

    public static object ConvertTo(string type, object v, object style)
    {
        if (Null(v)) return DBNull.Value;
        type = type.Replace(" ", "").ToLowerInvariant();
        string bare = type.Contains('(') ? type.Substring(0, type.IndexOf('(')) : type;
        int length = -1;
        if (type.Contains('('))
        {
            string inner = type.Substring(type.IndexOf('(') + 1).TrimEnd(')').Split(',')[0];
            if (!int.TryParse(inner, out length)) length = -1;
        }
        int st = Null(style) ? -1 : Convert.ToInt32(style, CultureInfo.InvariantCulture);
        switch (bare)
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                // A string such as '1.5' is truncated to 1 here, unlike SQL Server, where
                // converting it to int fails.
                if (v is string s) { var num = Number(s); return num is double dd ? (long)Math.Truncate(dd) : num; }
                if (v is double dv) return (long)Math.Truncate(dv);
                return v;
            case "bit":
                if (v is string bs) return bs.Equals("true", StringComparison.OrdinalIgnoreCase) ? 1L : bs.Equals("false", StringComparison.OrdinalIgnoreCase) ? 0L : (Convert.ToDouble(Number(bs)) != 0 ? 1L : 0L);
                return Convert.ToDouble(v, CultureInfo.InvariantCulture) != 0 ? 1L : 0L;
            case "float": case "real": case "decimal": case "numeric": case "money": case "smallmoney":
                {
                    double d = v is string s2 ? Convert.ToDouble(Number(s2)) : Convert.ToDouble(v, CultureInfo.InvariantCulture);
                    // Math.Round rounds halves to even (2.5 gives 2), unlike SQL Server, whose
                    // conversion to decimal rounds 2.5 to 3.
                    if ((bare == "decimal" || bare == "numeric") && type.Contains(','))
                        d = Math.Round(d, int.Parse(type.Substring(type.IndexOf(',') + 1).TrimEnd(')')));
                    else if (bare == "decimal" || bare == "numeric") d = Math.Round(d);
                    return d;
                }
            case "datetime": case "smalldatetime": case "datetime2": case "date":
                {
                    DateTime? t = v is string s3 && st == 103 && DateTime.TryParseExact(s3.Trim(), new[] { "d/M/yyyy", "d/M/yyyy H:mm:ss" }, Us, DateTimeStyles.None, out var e) ? e : ParseDate(v);
                    if (t == null) throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
                    return Iso(bare == "date" ? t.Value.Date : t.Value);
                }
            case "varchar": case "nvarchar": case "char": case "nchar": case "text": case "ntext": case "sysname":
                {
                    string s4;
                    if (v is string sv && st >= 0 && sv.Length >= 10 && ParseDate(sv) is DateTime dt) s4 = DateText(dt, st);
                    else s4 = Text(v);
                    if (length < 0 && (bare == "varchar" || bare == "nvarchar" || bare == "char" || bare == "nchar") && !type.Contains('(')) length = 30;
                    if (length > 0 && s4.Length > length) s4 = s4.Substring(0, length);
                    return s4;
                }
            case "uniqueidentifier": return Text(v).ToUpperInvariant();
            case "varbinary": case "binary": case "image":
                return v is byte[] ? v : System.Text.Encoding.Unicode.GetBytes(Text(v));
        }
        return v;
    }

    static string DateText(DateTime d, int style)
    {
        string f = style switch
        {
            1 => "MM/dd/yy", 101 => "MM/dd/yyyy", 3 => "dd/MM/yy", 103 => "dd/MM/yyyy", 104 => "dd.MM.yyyy", 111 => "yyyy/MM/dd",
            112 => "yyyyMMdd", 108 => "HH:mm:ss", 120 => "yyyy-MM-dd HH:mm:ss", 121 => "yyyy-MM-dd HH:mm:ss.fff",
            126 => "yyyy-MM-ddTHH:mm:ss.fff", 23 => "yyyy-MM-dd", 110 => "MM-dd-yyyy", _ => "MMM d yyyy h:mmtt",
        };
        return d.ToString(f, Us);
    }

    static string Part(string p)
    {
        p = p.Trim().Trim('\'').ToLowerInvariant();
        return p switch
        {
            "yy" or "yyyy" or "year" => "year", "qq" or "q" or "quarter" => "quarter", "mm" or "m" or "month" => "month",
            "dy" or "y" or "dayofyear" => "dayofyear", "dd" or "d" or "day" => "day", "wk" or "ww" or "week" => "week",
            "dw" or "weekday" => "weekday", "hh" or "hour" => "hour", "mi" or "n" or "minute" => "minute",
            "ss" or "s" or "second" => "second", "ms" or "millisecond" => "millisecond", _ => p,
        };
    }

    static object DateAdd(string part, object n, object d)
    {
        if (Null(n) || Null(d)) return DBNull.Value;
        var t = ParseDate(d) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        double k = Convert.ToDouble(n is string s ? Number(s) : n, CultureInfo.InvariantCulture);
        int i = (int)Math.Truncate(k);
        DateTime r = Part(part) switch
        {
            "year" => t.AddYears(i), "quarter" => t.AddMonths(3 * i), "month" => t.AddMonths(i), "week" => t.AddDays(7 * i),
            "hour" => t.AddHours(i), "minute" => t.AddMinutes(i), "second" => t.AddSeconds(i), "millisecond" => t.AddMilliseconds(i),
            _ => t.AddDays(i),
        };
        return Iso(r);
    }

    static object DateDiff(string part, object a, object b)
    {
        if (Null(a) || Null(b)) return DBNull.Value;
        var x = ParseDate(a).Value; var y = ParseDate(b).Value;
        // Week and hour here count whole elapsed weeks and hours, unlike SQL Server, which counts
        // boundaries crossed: from 10:59 to 11:01 SQL Server gives one hour, this gives zero.
        return Part(part) switch
        {
            "year" => (long)(y.Year - x.Year), "quarter" => (long)((y.Year - x.Year) * 4 + (y.Month - 1) / 3 - (x.Month - 1) / 3),
            "month" => (long)((y.Year - x.Year) * 12 + y.Month - x.Month), "week" => (long)Math.Floor((y.Date - x.Date).TotalDays / 7),
            "hour" => (long)Math.Floor((y - x).TotalHours + 1e-9) , "minute" => (long)((y.Ticks / TimeSpan.TicksPerMinute) - (x.Ticks / TimeSpan.TicksPerMinute)),
            "second" => (long)((y.Ticks / TimeSpan.TicksPerSecond) - (x.Ticks / TimeSpan.TicksPerSecond)), "millisecond" => (long)(y - x).TotalMilliseconds,
            _ => (long)(y.Date - x.Date).TotalDays,
        };
    }

    static object DatePart(string part, object d)
    {
        if (Null(d)) return DBNull.Value;
        var t = ParseDate(d).Value;
        return Part(part) switch
        {
            "year" => (long)t.Year, "quarter" => (long)((t.Month - 1) / 3 + 1), "month" => (long)t.Month, "dayofyear" => (long)t.DayOfYear,
            "week" => (long)Us.Calendar.GetWeekOfYear(t, CalendarWeekRule.FirstDay, DayOfWeek.Sunday), "weekday" => (long)t.DayOfWeek + 1,
            "hour" => (long)t.Hour, "minute" => (long)t.Minute, "second" => (long)t.Second, "millisecond" => (long)t.Millisecond,
            _ => (long)t.Day,
        };
    }

    public static void Register(SqliteConnection c)
    {
        c.CreateFunction("tsql_add", (object a, object b) => Add(a, b), true);
        c.CreateFunction("tsql_len", (object a) => Null(a) ? DBNull.Value : (object)(long)Text(a).TrimEnd(' ').Length, true);
        // Every string counts two bytes a character and every number eight here, unlike SQL
        // Server, where varchar counts one byte a character and int four.
        c.CreateFunction("tsql_datalength", (object a) => Null(a) ? DBNull.Value : a is byte[] b ? b.Length : a is string s ? (object)(long)(s.Length * 2) : 8L, true);
        c.CreateFunction("tsql_left", (object a, object n) => Null(a) || Null(n) ? DBNull.Value : (object)Left(Text(a), Convert.ToInt32(n)), true);
        c.CreateFunction("tsql_right", (object a, object n) => Null(a) || Null(n) ? DBNull.Value : (object)Right(Text(a), Convert.ToInt32(n)), true);
        c.CreateFunction("tsql_charindex", (object[] a) => CharIndex(a), true);
        c.CreateFunction("reverse", (object a) => Null(a) ? DBNull.Value : (object)new string(Text(a).Reverse().ToArray()), true);
        c.CreateFunction("tsql_replace", (object a, object f, object t) => Null(a) || Null(f) || Null(t) ? DBNull.Value
            : (object)(Text(f).Length == 0 ? Text(a) : Text(a).Replace(Text(f), Text(t), StringComparison.OrdinalIgnoreCase)), true);
        c.CreateFunction("tsql_getdate", () => Iso(DateTime.Now), false);
        c.CreateFunction("tsql_getutcdate", () => Iso(DateTime.UtcNow), false);
        c.CreateFunction("tsql_newid", () => Guid.NewGuid().ToString().ToUpperInvariant(), false);
        c.CreateFunction("tsql_convert", (object[] a) => ConvertTo(Text(a[0]), a[1], a.Length > 2 ? a[2] : null), true);
        c.CreateFunction("tsql_dateadd", (object p, object n, object d) => DateAdd(Text(p), n, d), true);
        c.CreateFunction("tsql_datediff", (object p, object a, object b) => DateDiff(Text(p), a, b), true);
        c.CreateFunction("tsql_datepart", (object p, object d) => DatePart(Text(p), d), true);
        c.CreateFunction("tsql_datename", (object p, object d) => Null(d) ? DBNull.Value : Part(Text(p)) == "month" ? ParseDate(d).Value.ToString("MMMM", Us)
            : Part(Text(p)) == "weekday" ? ParseDate(d).Value.DayOfWeek.ToString() : (object)Text(DatePart(Text(p), d)), true);
        c.CreateFunction("tsql_year", (object d) => DatePart("year", d), true);
        c.CreateFunction("tsql_month", (object d) => DatePart("month", d), true);
        c.CreateFunction("tsql_day", (object d) => DatePart("day", d), true);
        c.CreateFunction("tsql_ceiling", (object a) => Null(a) ? DBNull.Value : a is long ? a : (object)Math.Ceiling(Convert.ToDouble(a)), true);
        c.CreateFunction("tsql_floor", (object a) => Null(a) ? DBNull.Value : a is long ? a : (object)Math.Floor(Convert.ToDouble(a)), true);
        // An integer comes back unchanged whatever the length, unlike SQL Server, where ROUND(125,
        // -1) gives 130.
        c.CreateFunction("tsql_round", (object[] a) => Null(a[0]) ? DBNull.Value : a[0] is long ? a[0] : (object)Math.Round(Convert.ToDouble(a[0]), a.Length > 1 ? Convert.ToInt32(a[1]) : 0, MidpointRounding.AwayFromZero), true);
        c.CreateFunction("tsql_power", (object a, object b) => Null(a) || Null(b) ? DBNull.Value : (object)Math.Pow(Convert.ToDouble(a), Convert.ToDouble(b)), true);
        c.CreateFunction("tsql_square", (object a) => Null(a) ? DBNull.Value : (object)(Convert.ToDouble(a) * Convert.ToDouble(a)), true);
        c.CreateFunction("tsql_space", (object n) => Null(n) ? DBNull.Value : (object)new string(' ', Math.Max(0, Convert.ToInt32(n))), true);
        c.CreateFunction("tsql_replicate", (object s, object n) => Null(s) || Null(n) ? DBNull.Value : (object)string.Concat(Enumerable.Repeat(Text(s), Math.Max(0, Convert.ToInt32(n)))), true);
        // A number wider than the length comes back whole here, unlike SQL Server, which returns
        // asterisks.
        c.CreateFunction("tsql_str", (object[] a) => Null(a[0]) ? DBNull.Value : (object)Math.Round(Convert.ToDouble(a[0]), a.Length > 2 ? Convert.ToInt32(a[2]) : 0).ToString(CultureInfo.InvariantCulture).PadLeft(a.Length > 1 ? Convert.ToInt32(a[1]) : 10), true);
        // Only invariant float text counts here, unlike SQL Server, whose ISNUMERIC also accepts
        // currency signs such as '$12'.
        c.CreateFunction("tsql_isnumeric", (object a) => IsNumber(a) || (a is string s && double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out _)) ? 1L : 0L, true);
        c.CreateFunction("tsql_plainname", (object a) => Null(a) ? DBNull.Value : (object)Session.PlainName(Text(a)), true);
        c.CreateFunction("tsql_date", (object a) => a is string s ? (object)StoredDate(s) : Db(a is DBNull ? null : a), true);
        // Text that is no number gives 0 here, unlike SQL Server, where converting 'abc' to bit
        // fails.
        c.CreateFunction("tsql_bit", (object a) => Null(a) ? DBNull.Value : a is string s ? (object)(s.Equals("true", StringComparison.OrdinalIgnoreCase) || (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) && d != 0) ? 1L : 0L)
            : Convert.ToDouble(a, CultureInfo.InvariantCulture) != 0 ? 1L : 0L, true);
    }

    static string Left(string s, int n)
    {
        if (n < 0) throw new SqlError(536, "Invalid length parameter passed to the left function.");
        return n >= s.Length ? s : s.Substring(0, n);
    }

    static string Right(string s, int n)
    {
        if (n < 0) throw new SqlError(536, "Invalid length parameter passed to the right function.");
        return n >= s.Length ? s : s.Substring(s.Length - n);
    }

    static object CharIndex(object[] a)
    {
        if (Null(a[0]) || Null(a[1])) return DBNull.Value;
        string find = Text(a[0]), s = Text(a[1]);
        int start = a.Length > 2 && !Null(a[2]) ? Math.Max(1, Convert.ToInt32(a[2])) : 1;
        if (find.Length == 0 || start > s.Length) return 0L;
        return (long)(s.IndexOf(find, start - 1, StringComparison.OrdinalIgnoreCase) + 1);
    }
}
