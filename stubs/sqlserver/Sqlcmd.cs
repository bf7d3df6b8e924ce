// Stand-in for SQL Server: xp_cmdshell. No shell runs here; the one command form sent through it,
// sqlcmd (-S -d -i -o -b -E -U -P), is carried out by the stand-in itself as sqlcmd would: the input
// file's GO-separated batches run on the -d database in a session of their own, and what sqlcmd
// prints (messages, errors, result sets, rows affected) goes to the -o file. Other commands fail.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

sealed partial class Session
{
    /// <summary>xp_cmdshell: the command's output lines as a result set ended by a NULL row; 0 on success, 1 on failure.</summary>
    int CommandShell(string commandLine)
    {
        var output = new List<string>();
        var words = CommandWords(commandLine);
        string program = words.Count == 0 ? "" : Path.GetFileNameWithoutExtension(words[0].Replace('\\', '/'));
        int exitCode;
        if (program.Equals("sqlcmd", StringComparison.OrdinalIgnoreCase)) exitCode = Sqlcmd(words.Skip(1).ToList(), output);
        else
        {
            output.Add($"'{(words.Count == 0 ? "" : words[0])}' is not recognized as an internal or external command,");
            output.Add("operable program or batch file.");
            exitCode = 1;
        }
        var columns = new List<ResultColumn> { new("output", TypeInfo.NVarChar with { Length = 510 }) };
        SendResult(new ResultSet(columns, output.Select(line => new object[] { line }).Append(new object[] { DBNull.Value }).ToList()), new Scope { Nested = true });
        return exitCode == 0 ? 0 : 1;
    }

    /// <summary>A command line split as cmd.exe splits it: at blanks outside double quotes, the quotes removed.</summary>
    static List<string> CommandWords(string commandLine)
    {
        var words = new List<string>();
        var word = new StringBuilder();
        bool quoted = false, inWord = false;
        foreach (char c in commandLine ?? "")
        {
            if (c == '"') { quoted = !quoted; inWord = true; }
            else if (char.IsWhiteSpace(c) && !quoted)
            {
                if (inWord) words.Add(word.ToString());
                word.Clear();
                inWord = false;
            }
            else { word.Append(c); inWord = true; }
        }
        if (inWord) words.Add(word.ToString());
        return words;
    }

    /// <summary>sqlcmd: returns its exit code; what it prints goes to the -o file, else to the output lines.</summary>
    int Sqlcmd(List<string> arguments, List<string> output)
    {
        var values = new Dictionary<char, string>();
        bool abortOnError = false;
        for (int i = 0; i < arguments.Count; i++)
        {
            string argument = arguments[i];
            if (argument.Length < 2 || argument[0] != '-' && argument[0] != '/')
            {
                output.Add($"Sqlcmd: '{argument}': Unexpected argument. Enter '-?' for help.");
                return 1;
            }
            char option = argument[1];
            switch (option)
            {
                case 'b': abortOnError = true; break;
                case 'E': break;
                case 'S': case 'd': case 'i': case 'o': case 'U': case 'P':
                    if (argument.Length > 2) values[option] = argument[2..];
                    else if (i + 1 < arguments.Count) values[option] = arguments[++i];
                    else
                    {
                        output.Add($"Sqlcmd: '{argument}': Missing argument. Enter '-?' for help.");
                        return 1;
                    }
                    break;
                // Options outside this list, such as -Q or -v, end with "Unknown Option" in this
                // stub, unlike real sqlcmd, which accepts them.
                default:
                    output.Add($"Sqlcmd: '{argument}': Unknown Option. Enter '-?' for help.");
                    return 1;
            }
        }
        StreamWriter file = null;
        if (values.TryGetValue('o', out var outFile))
        {
            try { file = new StreamWriter(Server.MapPath(outFile), false, new UTF8Encoding(false)); }
            catch (Exception e) when (e is IOException or UnauthorizedAccessException)
            {
                output.Add($"Sqlcmd: Error: Error occurred while opening or operating on file {outFile} (Reason: {e.Message}).");
                return 1;
            }
        }
        var printed = new List<string>();
        try { return SqlcmdRun(values, abortOnError, printed); }
        finally
        {
            if (file == null) output.AddRange(printed);
            else using (file) foreach (var line in printed) file.WriteLine(line);
        }
    }

    int SqlcmdRun(Dictionary<char, string> values, bool abortOnError, List<string> printed)
    {
        const string Driver = "Sqlcmd: Error: Microsoft ODBC Driver 17 for SQL Server : ";
        string script = null;
        if (values.TryGetValue('i', out var inFile))
        {
            string path = Server.MapPath(inFile);
            if (!File.Exists(path))
            {
                printed.Add($"Sqlcmd: '{inFile}': Invalid filename.");
                return 1;
            }
            script = File.ReadAllText(path);
        }
        // Any -S naming another machine fails here, unlike real sqlcmd, which can connect to
        // remote servers.
        if (!IsThisServer(values.GetValueOrDefault('S')))
        {
            printed.Add(Driver + "A network-related or instance-specific error has occurred while establishing a connection to SQL Server. " +
                "Server is not found or not accessible. Check if instance name is correct and if SQL Server is configured to allow remote connections.");
            return 1;
        }
        // The -U login is taken as given and the -P password is never checked, unlike SQL Server,
        // which rejects a login whose password does not match.
        string user = values.GetValueOrDefault('U') ?? Environment.MachineName + "\\" + Environment.UserName;
        string database = values.GetValueOrDefault('d') ?? "master";
        if (Server.Find(database) == null)
        {
            printed.Add(Driver + $"Cannot open database \"{database}\" requested by the login. The login failed..");
            printed.Add(Driver + $"Login failed for user '{user}'..");
            return 1;
        }
        if (script == null) return 0;
        using var session = new Session(Server, Server.NewSpid(), user, Environment.MachineName, "SQLCMD", Server.Get(database).Name);
        var writer = new SqlcmdWriter(printed);
        session.Output = writer;
        bool failed = false;
        foreach (var (batch, count) in SqlcmdBatches(script))
        {
            for (int run = 0; run < count; run++)
            {
                try { session.ExecuteBatch(batch); }
                catch (Exception e)
                {
                    var error = e as SqlError ?? new SqlError(50000, e.Message);
                    // The error's line is always reported as 1 here, unlike SQL Server, which
                    // reports the line within the batch where the error was raised.
                    writer.Message(true, error.Number, error.State, error.Class, error.Message, session.ErrorProcedure, 1);
                    failed = true;
                }
                finally
                {
                    session.ErrorProcedure = null;
                    writer.Flush();
                }
                if (failed && abortOnError) return 1;
            }
        }
        return 0;
    }

    static readonly Regex GoLine = new(@"^\s*go(?:\s+(?<count>\d+))?\s*(?:--.*)?$", RegexOptions.IgnoreCase);

    /// <summary>The batches of a script as sqlcmd splits it: at lines reading GO [count]; the last batch runs at the end of the file.</summary>
    static IEnumerable<(string Batch, int Count)> SqlcmdBatches(string script)
    {
        var batch = new StringBuilder();
        foreach (var line in script.Split('\n').Select(l => l.TrimEnd('\r')))
        {
            var go = GoLine.Match(line);
            if (!go.Success)
            {
                batch.Append(line).Append('\n');
                continue;
            }
            if (batch.ToString().Trim().Length > 0) yield return (batch.ToString(), go.Groups["count"].Success ? int.Parse(go.Groups["count"].Value) : 1);
            batch.Clear();
        }
        if (batch.ToString().Trim().Length > 0) yield return (batch.ToString(), 1);
    }

    /// <summary>Whether a sqlcmd -S names this server: a local name, and this server's port if it gives one.</summary>
    bool IsThisServer(string name)
    {
        if (string.IsNullOrEmpty(name)) return true;
        name = Regex.Replace(name.Trim(), "^(tcp|np|lpc):", "", RegexOptions.IgnoreCase);
        int comma = name.IndexOf(','), slash = name.IndexOf('\\');
        string host = name[..(comma >= 0 ? comma : slash >= 0 ? slash : name.Length)];
        if (comma >= 0 && (!int.TryParse(name[(comma + 1)..].Trim(), out int port) || port != Server.Port)) return false;
        return host is "." or "(local)" or "127.0.0.1" or "::1" || host.Equals("localhost", StringComparison.OrdinalIgnoreCase)
            || host.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase);
    }
}

/// <summary>What sqlcmd prints for a session's responses: messages, errors, result sets as text, rows affected.</summary>
sealed class SqlcmdWriter : TdsWriter
{
    readonly List<string> printed;
    IReadOnlyList<ResultColumn> columns;
    readonly List<object[]> rows = new();

    public SqlcmdWriter(List<string> printed) => this.printed = printed;

    public override void Message(bool error, int number, byte state, byte severity, string text, string procedure, int line)
    {
        Flush();
        if (error || severity > 10)
            printed.Add($"Msg {number}, Level {severity}, State {state}, Server {Environment.MachineName}, " +
                $"{(string.IsNullOrEmpty(procedure) ? "" : $"Procedure {procedure}, ")}Line {line}");
        printed.Add(text);
    }

    public override void ColumnMetadata(IReadOnlyList<ResultColumn> columns)
    {
        Flush();
        this.columns = columns;
    }

    public override void Row(IReadOnlyList<ResultColumn> columns, object[] values) => rows.Add(values);

    public override void Done(int token, int status, int command, long count)
    {
        Flush();
        if ((status & 0x10) == 0) return;
        printed.Add("");
        printed.Add(count == 1 ? "(1 row affected)" : $"({count} rows affected)");
    }

    /// <summary>Prints a pending result set: names, dashes, then the rows, each column as wide as its widest value.</summary>
    public void Flush()
    {
        if (columns == null) return;
        var text = rows.Select(row => row.Select(Text).ToArray()).ToList();
        // Each column is as wide as its widest value or its name here, unlike real sqlcmd, which
        // sizes a column from its declared type, so a short value in an nvarchar column still gets
        // the full declared width there.
        var widths = columns.Select((column, i) => text.Select(r => r[i].Length).Append(column.Name.Length).Max()).ToArray();
        bool Right(int i) => columns[i].Type.Type is SqlType.Int or SqlType.BigInt or SqlType.SmallInt or SqlType.TinyInt or SqlType.Decimal or SqlType.Float;
        string Line(IEnumerable<string> cells, bool values) =>
            string.Join(" ", cells.Select((cell, i) => values && Right(i) ? cell.PadLeft(widths[i]) : cell.PadRight(widths[i]))).TrimEnd();
        printed.Add(Line(columns.Select(c => c.Name), false));
        printed.Add(string.Join(" ", widths.Select(w => new string('-', w))));
        printed.AddRange(text.Select(cells => Line(cells, true)));
        columns = null;
        rows.Clear();
    }

    static string Text(object value) => value switch
    {
        null or DBNull => "NULL",
        DateTime date => Values.FormatDate(date),
        bool flag => flag ? "1" : "0",
        byte[] bytes => "0x" + Convert.ToHexString(bytes),
        Guid guid => guid.ToString("D").ToUpperInvariant(),
        double number => number.ToString("R", CultureInfo.InvariantCulture),
        _ => Convert.ToString(value, CultureInfo.InvariantCulture),
    };
}
