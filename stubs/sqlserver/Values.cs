// Stand-in for SQL Server: T-SQL types, value conversions between SQLite storage and the wire, and
// the T-SQL functions registered on every SQLite connection.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>A T-SQL type name such as nvarchar(50) or decimal(10,2).</summary>
sealed record SqlTypeName(string Name, int Length, int Precision, int Scale)
{
    static readonly Regex Pattern = new(@"^\s*(?:\[?(?:dbo|sys)\]?\.)?\[?(?<name>[a-z_0-9 ]+?)\]?\s*(?:\(\s*(?<a>max|-?\d+)\s*(?:,\s*(?<b>\d+)\s*)?\))?\s*$",
        RegexOptions.IgnoreCase);

    public static SqlTypeName Parse(string text)
    {
        var match = Pattern.Match(text);
        if (!match.Success) throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {text}.");
        string name = match.Groups["name"].Value.ToLowerInvariant().Trim();
        string a = match.Groups["a"].Value, b = match.Groups["b"].Value;
        int first = a.Length == 0 ? 0 : a.Equals("max", StringComparison.OrdinalIgnoreCase) ? -1 : int.Parse(a);
        int second = b.Length == 0 ? 0 : int.Parse(b);
        return name switch
        {
            "decimal" or "numeric" => new SqlTypeName("decimal", 0, a.Length == 0 ? 18 : first, second),
            "money" => new SqlTypeName("decimal", 0, 19, 4),
            "smallmoney" => new SqlTypeName("decimal", 0, 10, 4),
            "sysname" => new SqlTypeName("nvarchar", 128, 0, 0),
            "integer" => new SqlTypeName("int", 0, 0, 0),
            "double precision" => new SqlTypeName("float", 0, 0, 0),
            _ => new SqlTypeName(name, first, 0, 0),
        };
    }

    public SqlType Kind => Name switch
    {
        "int" => SqlType.Int,
        "bigint" => SqlType.BigInt,
        "smallint" => SqlType.SmallInt,
        "tinyint" => SqlType.TinyInt,
        "bit" => SqlType.Bit,
        "decimal" => SqlType.Decimal,
        "float" or "real" => SqlType.Float,
        "uniqueidentifier" => SqlType.Guid,
        "datetime" or "smalldatetime" or "date" or "datetime2" or "datetimeoffset" => SqlType.DateTime,
        "binary" or "varbinary" or "image" or "timestamp" or "rowversion" => SqlType.VarBinary,
        "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "xml" or "time" or "sql_variant" or "cursor" => SqlType.NVarChar,
        _ => throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {Name}."),
    };

    public TypeInfo Info => Kind switch
    {
        SqlType.Decimal => new TypeInfo(SqlType.Decimal, (byte)Precision, (byte)Scale),
        SqlType.NVarChar or SqlType.VarBinary => new TypeInfo(Kind, Length: Length > 0 ? Length * (Name.StartsWith('n') ? 2 : 1) : -1),
        _ => new TypeInfo(Kind),
    };

    /// <summary>The declared type a SQLite column gets: the T-SQL name, and TEXT where text affinity is needed.</summary>
    public string Declaration => Kind switch
    {
        SqlType.Guid => "UNIQUEIDENTIFIER TEXT",
        SqlType.DateTime => Name == "date" ? "DATE TEXT" : "DATETIME TEXT",
        SqlType.Decimal => $"DECIMAL({Precision},{Scale})",
        SqlType.NVarChar => Name is "text" or "ntext" or "xml" || Length < 0 ? "NVARCHAR" : $"{Name.ToUpperInvariant()}({(Length == 0 ? 1 : Length)})",
        SqlType.VarBinary => "VARBINARY",
        _ => Name.ToUpperInvariant(),
    };

    public bool IsText => Kind is SqlType.NVarChar or SqlType.Guid;
}

static class Values
{
    public static bool IsNull(object value) => value == null || value is DBNull;

    public static string FormatDate(DateTime value) => value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);

    static readonly string[] DateFormats =
    {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
        "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFF", "yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd",
    };

    public static DateTime ParseDate(object value)
    {
        switch (value)
        {
            case DateTime date: return date;
            case long days: return new DateTime(1900, 1, 1).AddDays(days);
            case double days: return new DateTime(1900, 1, 1).AddDays(days);
            case string text:
                text = text.Trim();
                if (DateTime.TryParseExact(text, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var exact)) return exact;
                if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var loose)) return loose;
                break;
        }
        throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
    }

    /// <summary>A value as it arrives from a client (CLR type) in the form SQLite keeps.</summary>
    public static object ToStorage(object value) => value switch
    {
        null or DBNull => DBNull.Value,
        Guid guid => guid.ToString("D").ToUpperInvariant(),
        DateTime date => FormatDate(date),
        bool flag => flag ? 1L : 0L,
        byte or short or int or long or sbyte or ushort or uint => System.Convert.ToInt64(value),
        decimal number => (double)number,
        float number => (double)number,
        _ => value,
    };

    static string Text(object value) => value switch
    {
        byte[] bytes => Encoding.UTF8.GetString(bytes),
        double number => number.ToString("0.###############", CultureInfo.InvariantCulture),
        _ => System.Convert.ToString(value, CultureInfo.InvariantCulture),
    };

    static string SourceName(object value) => value is string ? "varchar" : value is double ? "float" : value is byte[] ? "varbinary" : "int";

    static long ToInteger(object value, string target)
    {
        switch (value)
        {
            case long number: return number;
            case double number: return (long)Math.Truncate(number);
            case string text when long.TryParse(text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var parsed): return parsed;
            case string text when text.Trim().Length == 0: return 0;
        }
        throw new SqlError(245, $"Conversion failed when converting the {SourceName(value)} value '{Text(value)}' to data type {target}.");
    }

    static double ToDouble(object value, string target)
    {
        switch (value)
        {
            case long number: return number;
            case double number: return number;
            case string text when double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var parsed): return parsed;
        }
        throw new SqlError(8114, $"Error converting data type {SourceName(value)} to {target}.");
    }

    /// <summary>CAST/CONVERT and assignment to a typed variable: storage value in, storage value out.</summary>
    public static object Convert(object value, SqlTypeName type, int style = -1)
    {
        if (IsNull(value)) return DBNull.Value;
        switch (type.Kind)
        {
            case SqlType.Int: case SqlType.BigInt: case SqlType.SmallInt: case SqlType.TinyInt:
                long number = ToInteger(value, type.Name);
                long min = type.Kind switch { SqlType.Int => int.MinValue, SqlType.SmallInt => short.MinValue, SqlType.TinyInt => 0, _ => long.MinValue };
                long max = type.Kind switch { SqlType.Int => int.MaxValue, SqlType.SmallInt => short.MaxValue, SqlType.TinyInt => 255, _ => long.MaxValue };
                if (number < min || number > max) throw new SqlError(8115, $"Arithmetic overflow error converting expression to data type {type.Name}.");
                return number;
            case SqlType.Bit:
                if (value is string flag && bool.TryParse(flag.Trim(), out var parsedFlag)) return parsedFlag ? 1L : 0L;
                return ToDouble(value, "bit") != 0 ? 1L : 0L;
            case SqlType.Decimal:
                // Decimals are held as doubles rounded to the scale, and precision is never
                // checked, so a value too large for the declared precision passes in this stub,
                // while SQL Server stores exact decimals and raises an arithmetic overflow error.
                return Math.Round(ToDouble(value, "numeric"), type.Scale, MidpointRounding.AwayFromZero);
            case SqlType.Float:
                return ToDouble(value, type.Name);
            case SqlType.Guid:
                if (value is byte[] raw && raw.Length == 16) return new Guid(raw).ToString("D").ToUpperInvariant();
                if (Guid.TryParse(Text(value).Trim(), out var guid)) return guid.ToString("D").ToUpperInvariant();
                throw new SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.");
            case SqlType.DateTime:
                var date = ParseDate(value);
                // Milliseconds are dropped from smalldatetime and the seconds are cut off, whereas
                // SQL Server rounds to the nearest minute; every date type also passes through
                // FormatDate, which keeps only three fractional digits.
                return FormatDate(type.Name == "date" ? date.Date : type.Name == "smalldatetime" ? date.AddSeconds(-date.Second).AddMilliseconds(-date.Millisecond) : date);
            case SqlType.VarBinary:
                // Strings become UTF-8 bytes and integers always become eight big-endian bytes in
                // this stub; SQL Server gives UTF-16 bytes for nvarchar and four bytes for an int.
                return value as byte[] ?? (value is string s ? Encoding.UTF8.GetBytes(s) : BitConverter.GetBytes(ToInteger(value, "varbinary")).Reverse().ToArray());
            default:
                string text = style >= 0 && value is string && LooksLikeDate(value as string) ? FormatStyle(ParseDate(value), style) : Text(value);
                if (type.Name == "time" && LooksLikeDate(text)) text = ParseDate(text).ToString("HH:mm:ss.fffffff", CultureInfo.InvariantCulture);
                // Text is cut to the declared length but never padded, so char(n) yields no
                // trailing spaces here, unlike SQL Server, which pads char values with spaces to
                // n.
                return type.Length > 0 && text.Length > type.Length ? text[..type.Length] : text;
        }
    }

    static readonly Regex DatePattern = new(@"^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$");
    static readonly Regex GuidPattern = new(@"^[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12}$");

    public static bool LooksLikeDate(string text) => text != null && DatePattern.IsMatch(text);

    static string FormatStyle(DateTime date, int style) => date.ToString(style switch
    {
        1 => "MM/dd/yy", 101 => "MM/dd/yyyy", 3 => "dd/MM/yy", 103 => "dd/MM/yyyy", 4 => "dd.MM.yy", 104 => "dd.MM.yyyy",
        8 or 108 => "HH:mm:ss", 10 => "MM-dd-yy", 110 => "MM-dd-yyyy", 11 => "yy/MM/dd", 111 => "yyyy/MM/dd", 12 => "yyMMdd", 112 => "yyyyMMdd",
        20 or 120 => "yyyy-MM-dd HH:mm:ss", 21 or 121 => "yyyy-MM-dd HH:mm:ss.fff", 23 => "yyyy-MM-dd", 126 or 127 => "yyyy-MM-ddTHH:mm:ss.fff",
        _ => "MMM d yyyy h:mmtt",
    }, CultureInfo.InvariantCulture);

    /// <summary>The T-SQL type a value written to a column of this declared type is converted to; null where none is needed.</summary>
    public static string StoredType(string declared)
    {
        if (string.IsNullOrEmpty(declared)) return null;
        string upper = declared.ToUpperInvariant();
        if (upper == "INTEGER") return "bigint";
        if (upper.StartsWith("UNIQUEIDENTIFIER")) return "uniqueidentifier";
        if (upper.StartsWith("DATE TEXT")) return "date";
        if (upper.StartsWith("DATE") || upper.StartsWith("SMALLDATETIME")) return "datetime";
        if (upper.StartsWith("DECIMAL")) return declared;
        return upper is "BIT" or "INT" or "BIGINT" or "SMALLINT" or "TINYINT" or "FLOAT" ? upper.ToLowerInvariant() : null;
    }

    /// <summary>The wire type of a SQLite declared column type.</summary>
    public static TypeInfo FromDeclared(string declared)
    {
        if (string.IsNullOrEmpty(declared)) return null;
        string upper = declared.ToUpperInvariant();
        if (upper == "INTEGER") return TypeInfo.Int;
        if (upper.StartsWith("UNIQUEIDENTIFIER")) return TypeInfo.Guid;
        if (upper.StartsWith("DATE") || upper.StartsWith("SMALLDATETIME")) return TypeInfo.DateTime;
        if (upper.StartsWith("VARBINARY") || upper.StartsWith("BLOB")) return TypeInfo.VarBinary;
        if (upper is "REAL" or "NUMERIC") return TypeInfo.Float;
        if (upper == "TEXT") return TypeInfo.NVarChar;
        try { return SqlTypeName.Parse(upper).Info; }
        catch (SqlError) { return TypeInfo.NVarChar; }
    }

    /// <summary>The wire type of an expression column no declaration or hint types: judged from its values.</summary>
    public static TypeInfo Sniff(IEnumerable<object> values)
    {
        var present = values.Where(v => !IsNull(v)).ToList();
        if (present.Count == 0) return TypeInfo.Int;
        if (present.All(v => v is long)) return present.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? TypeInfo.Int : TypeInfo.BigInt;
        if (present.All(v => v is long or double)) return TypeInfo.Float;
        if (present.All(v => v is byte[])) return TypeInfo.VarBinary;
        var texts = present.Select(v => v as string).ToList();
        if (texts.All(t => t != null && GuidPattern.IsMatch(t))) return TypeInfo.Guid;
        if (texts.All(t => t != null && LooksLikeDate(t))) return TypeInfo.DateTime;
        return TypeInfo.NVarChar;
    }

    /// <summary>A storage value in the CLR type the wire type carries.</summary>
    public static object ToClr(object value, TypeInfo type)
    {
        if (IsNull(value)) return DBNull.Value;
        switch (type.Type)
        {
            case SqlType.Int: case SqlType.BigInt: case SqlType.SmallInt: case SqlType.TinyInt:
                return Convert(value, new SqlTypeName(type.Type.ToString().ToLowerInvariant(), 0, 0, 0));
            case SqlType.Bit: return (long)Convert(value, new SqlTypeName("bit", 0, 0, 0)) != 0;
            case SqlType.Decimal: return (decimal)(double)Convert(value, new SqlTypeName("decimal", 0, type.Precision, type.Scale));
            case SqlType.Float: return ToDouble(value, "float");
            case SqlType.Guid: return Guid.Parse((string)Convert(value, new SqlTypeName("uniqueidentifier", 0, 0, 0)));
            case SqlType.DateTime: return ParseDate(value);
            case SqlType.VarBinary: return Convert(value, new SqlTypeName("varbinary", -1, 0, 0));
            default: return value is byte[] bytes ? Encoding.Unicode.GetString(bytes) : Text(value);
        }
    }

    static int Sign(double value) => value < 0 ? -1 : value > 0 ? 1 : 0;

    /// <summary>
    /// Only the parts listed here are known, so names SQL Server accepts, such as microsecond,
    /// nanosecond or iso_week, raise error 155 in this stub.
    /// </summary>
    static string Part(object part) => (part as string ?? "").ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => "year", "quarter" or "qq" or "q" => "quarter", "month" or "mm" or "m" => "month",
        "dayofyear" or "dy" or "y" => "dayofyear", "day" or "dd" or "d" => "day", "week" or "wk" or "ww" => "week",
        "weekday" or "dw" or "w" => "weekday", "hour" or "hh" => "hour", "minute" or "mi" or "n" => "minute",
        "second" or "ss" or "s" => "second", "millisecond" or "ms" => "millisecond",
        var other => throw new SqlError(155, $"'{other}' is not a recognized datepart option."),
    };

    /// <summary>
    /// Week and weekday always count Sunday as the first day in this stub, while SQL Server follows
    /// the SET DATEFIRST setting.
    /// </summary>
    static object DatePart(string part, DateTime date) => (long)(Part(part) switch
    {
        "year" => date.Year, "quarter" => (date.Month - 1) / 3 + 1, "month" => date.Month, "dayofyear" => date.DayOfYear,
        "day" => date.Day, "week" => CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(date, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
        "weekday" => (int)date.DayOfWeek + 1, "hour" => date.Hour, "minute" => date.Minute, "second" => date.Second, _ => date.Millisecond,
    });

    static DateTime DateAdd(string part, long amount, DateTime date) => Part(part) switch
    {
        "year" => date.AddYears((int)amount), "quarter" => date.AddMonths((int)amount * 3), "month" => date.AddMonths((int)amount),
        "week" => date.AddDays(amount * 7), "hour" => date.AddHours(amount), "minute" => date.AddMinutes(amount),
        "second" => date.AddSeconds(amount), "millisecond" => date.AddMilliseconds(amount), _ => date.AddDays(amount),
    };

    static long DateDiff(string part, DateTime start, DateTime end) => Part(part) switch
    {
        "year" => end.Year - start.Year,
        "quarter" => (end.Year - start.Year) * 4 + (end.Month - 1) / 3 - (start.Month - 1) / 3,
        "month" => (end.Year - start.Year) * 12 + end.Month - start.Month,
        "week" => (long)Math.Floor((end.Date.AddDays(-(int)end.DayOfWeek) - start.Date.AddDays(-(int)start.DayOfWeek)).TotalDays / 7),
        "hour" => (long)(end.Date.AddHours(end.Hour) - start.Date.AddHours(start.Hour)).TotalHours,
        "minute" => (long)(new DateTime(end.Year, end.Month, end.Day, end.Hour, end.Minute, 0) - new DateTime(start.Year, start.Month, start.Day, start.Hour, start.Minute, 0)).TotalMinutes,
        "second" => (long)(end.AddTicks(-(end.Ticks % TimeSpan.TicksPerSecond)) - start.AddTicks(-(start.Ticks % TimeSpan.TicksPerSecond))).TotalSeconds,
        "millisecond" => (long)(end - start).TotalMilliseconds,
        _ => (long)(end.Date - start.Date).TotalDays,
    };

    static object Add(object left, object right)
    {
        if (IsNull(left) || IsNull(right)) return DBNull.Value;
        if (left is string a && right is string b) return a + b;
        if (left is string text && !double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out _) && LooksLikeDate(text))
            return FormatDate(ParseDate(text).AddDays(ToDouble(right, "datetime")));
        if (left is long x && right is long y) return x + y;
        if (left is long or double && right is string s1) return left is long l && long.TryParse(s1, out var m) ? l + m : ToDouble(left, "float") + ToDouble(s1, "int");
        return ToDouble(left, "float") + ToDouble(right, "float");
    }

    /// <summary>Registers the T-SQL functions SQLite lacks on a connection.</summary>
    public static void RegisterFunctions(SqliteConnection connection, Session session)
    {
        void Function(string name, Func<object[], object> body) =>
            connection.CreateFunction(name, (object[] args) =>
            {
                try { return body(args.Select(a => a ?? DBNull.Value).ToArray()); }
                catch (SqlError error)
                {
                    session.FunctionError = error;
                    throw;
                }
            }, isDeterministic: false);

        Function("GETDATE", _ => FormatDate(DateTime.Now));
        Function("GETUTCDATE", _ => FormatDate(DateTime.UtcNow));
        // SYSDATETIME and SYSUTCDATETIME are cut to milliseconds by FormatDate, whereas SQL Server
        // returns datetime2 with seven fractional digits.
        Function("SYSDATETIME", _ => FormatDate(DateTime.Now));
        Function("SYSUTCDATETIME", _ => FormatDate(DateTime.UtcNow));
        Function("NEWID", _ => Guid.NewGuid().ToString("D").ToUpperInvariant());
        // A random GUID is returned here, unlike SQL Server, which gives ascending values and
        // allows NEWSEQUENTIALID only in a DEFAULT constraint.
        Function("NEWSEQUENTIALID", _ => Guid.NewGuid().ToString("D").ToUpperInvariant());
        Function("TSQL_ISNULL", a => IsNull(a[0]) ? a[1] : a[0]);
        Function("LEN", a => IsNull(a[0]) ? DBNull.Value : (long)Text(a[0]).TrimEnd(' ').Length);
        // Every string counts two bytes per character here, while SQL Server counts one byte per
        // character for varchar.
        Function("DATALENGTH", a => IsNull(a[0]) ? DBNull.Value : (long)(a[0] is byte[] b ? b.Length : Text(a[0]).Length * 2));
        Function("CHARINDEX", a => IsNull(a[0]) || IsNull(a[1]) ? DBNull.Value
            : (long)Text(a[1]).IndexOf(Text(a[0]), Math.Max(0, a.Length > 2 ? (int)ToInteger(a[2], "int") - 1 : 0), StringComparison.OrdinalIgnoreCase) + 1);
        // A negative length gives an empty string here, where SQL Server raises an invalid length
        // parameter error.
        Function("TSQL_LEFT", a => IsNull(a[0]) ? DBNull.Value : new string(Text(a[0]).Take((int)ToInteger(a[1], "int")).ToArray()));
        Function("TSQL_RIGHT", a => IsNull(a[0]) ? DBNull.Value : Text(a[0])[Math.Max(0, Text(a[0]).Length - (int)ToInteger(a[1], "int"))..]);
        // A negative count throws a .NET exception and NULL raises a conversion error in this
        // stub, while SQL Server's SPACE and REPLICATE return NULL for both.
        Function("SPACE", a => new string(' ', (int)ToInteger(a[0], "int")));
        Function("REPLICATE", a => IsNull(a[0]) ? DBNull.Value : string.Concat(Enumerable.Repeat(Text(a[0]), (int)ToInteger(a[1], "int"))));
        // The number is rounded and padded but never filled with trailing zeros or replaced by
        // asterisks when too long, as SQL Server's STR does; STR(1.5, 10, 2) gives "1.5" padded to
        // ten characters here, not "1.50".
        Function("STR", a => IsNull(a[0]) ? DBNull.Value : Math.Round(ToDouble(a[0], "float"), a.Length > 2 ? (int)ToInteger(a[2], "int") : 0)
            .ToString(CultureInfo.InvariantCulture).PadLeft(a.Length > 1 ? (int)ToInteger(a[1], "int") : 10));
        Function("ISNUMERIC", a => !IsNull(a[0]) && double.TryParse(Text(a[0]), NumberStyles.Any, CultureInfo.InvariantCulture, out _) ? 1L : 0L);
        Function("FLOOR", a => IsNull(a[0]) ? DBNull.Value : a[0] is long ? a[0] : Math.Floor(ToDouble(a[0], "float")));
        Function("CEILING", a => IsNull(a[0]) ? DBNull.Value : a[0] is long ? a[0] : Math.Ceiling(ToDouble(a[0], "float")));
        Function("SIGN", a => IsNull(a[0]) ? DBNull.Value : (long)Sign(ToDouble(a[0], "float")));
        Function("POWER", a => IsNull(a[0]) ? DBNull.Value : Math.Pow(ToDouble(a[0], "float"), ToDouble(a[1], "float")));
        Function("DATEPART", a => IsNull(a[1]) ? DBNull.Value : DatePart((string)a[0], ParseDate(a[1])));
        Function("DATENAME", a => IsNull(a[1]) ? DBNull.Value : Part(a[0]) switch
        {
            "month" => ParseDate(a[1]).ToString("MMMM", CultureInfo.InvariantCulture),
            "weekday" => ParseDate(a[1]).DayOfWeek.ToString(),
            _ => Text(DatePart((string)a[0], ParseDate(a[1]))),
        });
        Function("YEAR", a => IsNull(a[0]) ? DBNull.Value : DatePart("year", ParseDate(a[0])));
        Function("MONTH", a => IsNull(a[0]) ? DBNull.Value : DatePart("month", ParseDate(a[0])));
        Function("DAY", a => IsNull(a[0]) ? DBNull.Value : DatePart("day", ParseDate(a[0])));
        Function("DATEADD", a => IsNull(a[1]) || IsNull(a[2]) ? DBNull.Value : FormatDate(DateAdd((string)a[0], ToInteger(a[1], "int"), ParseDate(a[2]))));
        Function("DATEDIFF", a => IsNull(a[1]) || IsNull(a[2]) ? DBNull.Value : DateDiff((string)a[0], ParseDate(a[1]), ParseDate(a[2])));
        Function("TSQL_CONVERT", a => Convert(a[1], SqlTypeName.Parse((string)a[0]), IsNull(a[2]) ? -1 : (int)ToInteger(a[2], "int")));
        Function("TSQL_TRY_CONVERT", a =>
        {
            try { return Convert(a[1], SqlTypeName.Parse((string)a[0]), IsNull(a[2]) ? -1 : (int)ToInteger(a[2], "int")); }
            catch (SqlError) { return DBNull.Value; }
        });
        Function("TSQL_ADD", a => Add(a[0], a[1]));
        Function("TSQL_DIVIDE", a =>
        {
            if (IsNull(a[0]) || IsNull(a[1])) return DBNull.Value;
            if (ToDouble(a[1], "float") == 0) throw new SqlError(8134, "Divide by zero error encountered.");
            return a[0] is long x && a[1] is long y ? (object)(x / y) : ToDouble(a[0], "float") / ToDouble(a[1], "float");
        });
        Function("TSQL_STORE", a => Convert(a[1], SqlTypeName.Parse((string)a[0])));
        Function("SERVERPROPERTY", a => session.ServerProperty(Text(a[0])));
        Function("DB_NAME", a => a.Length == 0 || IsNull(a[0]) ? session.Database
            : (object)session.Server.Databases().FirstOrDefault(d => d.Id == ToInteger(a[0], "int"))?.Name ?? DBNull.Value);
        Function("DB_ID", a => a.Length == 0 || IsNull(a[0]) ? session.Server.Get(session.Database).Id
            : (object)session.Server.Find(Text(a[0]))?.Id ?? DBNull.Value);
        Function("OBJECT_ID", a => IsNull(a[0]) ? DBNull.Value : session.ObjectId(Text(a[0])));
    }
}
