// Stand-in for SQL Server: one login's session, and the interpreter that runs T-SQL statements
// (parsed by ScriptDom) against the session's SQLite database.
using System.Collections.Concurrent;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

/// <summary>
/// Holds one login's session state (current database, a lazily opened SQLite connection, attached
/// databases, cursors, transaction depth, NOCOUNT) and interprets parsed T-SQL batches and RPC
/// calls statement by statement against that connection. Expressions, predicates and queries go
/// through Translator into SQLite SQL, run via Sql&lt;T&gt;, which turns SqliteException messages
/// into SQL Server error numbers. Results, row counts and messages go to Output when it is set;
/// INSERT … EXEC instead collects result sets through the capture list. A procedure call gets a
/// fresh nested Scope whose parameters Bind fills by name and then by position, and its output
/// values are copied back afterwards. Switching or closing the database drops the connection, and
/// with it the attached databases, the cached declared column types and the transaction count, so
/// the next use of Connection opens the new database afresh.
/// </summary>
sealed class Variable
{
    public SqlTypeName Type;
    public object Value = DBNull.Value;
}

/// <summary>The variables of a batch or a procedure call.</summary>
sealed class Scope
{
    public readonly Dictionary<string, Variable> Variables = new(StringComparer.OrdinalIgnoreCase);
    public bool Nested;
    public string Procedure;
    public int ReturnValue;
    public SqlError Error;

    public Variable Get(string name) =>
        Variables.TryGetValue(name, out var variable) ? variable : throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");

    /// <summary>Declares a variable; a DECLARE run again (in a loop) keeps the value unless it assigns one.</summary>
    public void Declare(string name, SqlTypeName type, object value)
    {
        // SQL Server sets a variable to NULL when its DECLARE has an initializer that yields NULL.
        // Here, a repeated DECLARE keeps the old value whenever the new value is NULL, whether or
        // not an initializer was given.
        if (Variables.TryGetValue(name, out var existing) && Values.IsNull(value)) return;
        Variables[name] = new Variable { Type = type, Value = Values.Convert(value, type) };
    }

    public void Assign(string name, object value)
    {
        var variable = Get(name);
        variable.Value = Values.Convert(value, variable.Type);
    }
}

enum Flow { Normal, Break, Continue, Return }

/// <summary>An argument of a procedure call; output arguments carry the value back.</summary>
sealed class Argument
{
    public string Name;
    public object Value;
    public bool Output;
    public string Target;
}

sealed class Cursor
{
    public SelectStatement Query;
    public List<object[]> Rows;
    public int Position;
}

sealed record ResultSet(List<ResultColumn> Columns, List<object[]> Rows);

sealed partial class Session : IDisposable
{
    public Server Server { get; }
    public int Spid { get; }
    public string User { get; }
    public string Host { get; }
    public string App { get; }
    public string Database { get; private set; }
    public DateTime LoginTime { get; } = DateTime.Now;
    public string Status { get; private set; } = "sleeping";
    public TdsWriter Output;
    public string ErrorProcedure;
    public SqlError FunctionError;

    readonly string loginDatabase;
    SqliteConnection connection;
    readonly HashSet<string> attached = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, Cursor> cursors = new(StringComparer.OrdinalIgnoreCase);
    object lastIdentity = DBNull.Value;
    long rowCount;
    int fetchStatus = -1, transactionCount;
    bool noCount, disposed;

    const int SelectCommand = 0xC1, InsertCommand = 0xC3, DeleteCommand = 0xC4, UpdateCommand = 0xC5;

    public Session(Server server, int spid, string user, string host, string app, string database)
    {
        Server = server;
        Spid = spid;
        User = user;
        Host = host;
        App = app;
        Database = loginDatabase = database;
    }

    public void Dispose()
    {
        disposed = true;
        connection?.Dispose();
        connection = null;
    }

    public bool UsesDatabase(string name) => !disposed && (Database.Equals(name, StringComparison.OrdinalIgnoreCase) || attached.Contains(name));

    SqliteConnection Connection
    {
        get
        {
            if (connection != null) return connection;
            var database = Server.Get(Database);
            if (database.State == 6) throw new SqlError(942, $"Database '{Database}' cannot be opened because it is offline.");
            connection = Server.Open(database.DataFile);
            Values.RegisterFunctions(connection, this);
            return connection;
        }
    }

    void CloseConnection()
    {
        connection?.Dispose();
        connection = null;
        attached.Clear();
        declaredTypes.Clear();
        transactionCount = 0;
    }

    public void CloseDatabase(string name)
    {
        if (!UsesDatabase(name)) return;
        CloseConnection();
        if (Database.Equals(name, StringComparison.OrdinalIgnoreCase)) Database = "master";
    }

    /// <summary>The connection pool reset the session: back to the login database, no open work.</summary>
    public void Reset()
    {
        CloseConnection();
        cursors.Clear();
        noCount = false;
        Database = Server.Find(loginDatabase) != null ? loginDatabase : "master";
    }

    public void Use(string name)
    {
        var database = Server.Get(name);
        if (database.State == 6) throw new SqlError(942, $"Database '{database.Name}' cannot be opened because it is offline.");
        if (database.UserAccess == "SINGLE_USER" && Server.Sessions().Any(s => s != this && s.UsesDatabase(database.Name)))
            throw new SqlError(924, $"Database '{database.Name}' is already open and can only have one user at a time.");
        if (database.Name.Equals(Database, StringComparison.Ordinal)) return;
        CloseConnection();
        string old = Database;
        Database = database.Name;
        Output?.EnvChange(1, Database, old);
        Info(5701, $"Changed database context to '{Database}'.");
    }

    /// <summary>Makes another database reachable from the current connection under its own name.</summary>
    public string Attach(string name)
    {
        var database = Server.Get(name);
        var current = Connection;
        if (attached.Add(database.Name))
            Sqlite.Execute(current, $"ATTACH DATABASE @file AS {Translator.Quote(database.Name)}", ("@file", database.DataFile));
        return database.Name;
    }

    public void Info(int number, string message) => Output?.Message(false, number, 1, 0, message, "", 1);

    // ---- transactions -------------------------------------------------------------------------

    public void BeginTransaction()
    {
        if (transactionCount++ == 0) Sqlite.Execute(Connection, "BEGIN IMMEDIATE");
    }

    public void CommitTransaction()
    {
        if (transactionCount == 0) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--transactionCount == 0) Sqlite.Execute(Connection, "COMMIT");
    }

    public void RollbackTransaction()
    {
        if (transactionCount == 0) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        transactionCount = 0;
        Sqlite.Execute(Connection, "ROLLBACK");
    }

    // ---- entry points -------------------------------------------------------------------------

    static readonly ConcurrentDictionary<string, TSqlScript> Parsed = new();

    public static TSqlScript Parse(string sql)
    {
        if (Parsed.TryGetValue(sql, out var cached)) return cached;
        var parser = new TSql160Parser(true);
        var script = (TSqlScript)parser.Parse(new StringReader(sql), out var errors);
        if (errors.Count > 0) throw new SqlError(102, $"{errors[0].Message} (line {errors[0].Line})", 15);
        if (Parsed.Count > 5000) Parsed.Clear();
        Parsed[sql] = script;
        return script;
    }

    public void ExecuteBatch(string sql)
    {
        Status = "runnable";
        try { ExecuteText(sql, new Scope()); }
        finally { Sleep(); }
    }

    /// <summary>Between requests a session holds only its current database: one it reached by a
    /// three-part name is let go (outside a transaction), so it is not "in use" by this session.</summary>
    void Sleep()
    {
        Status = "sleeping";
        if (transactionCount > 0 || connection == null) return;
        foreach (var name in attached) Sqlite.Execute(connection, $"DETACH DATABASE {Translator.Quote(name)}");
        attached.Clear();
    }

    void ExecuteText(string sql, Scope scope)
    {
        foreach (var batch in Parse(sql).Batches)
            if (Run(batch.Statements, scope) == Flow.Return) return;
    }

    public int ExecuteRpc(RpcCall call)
    {
        Status = "runnable";
        try
        {
            var arguments = call.Parameters.Select(p => new Argument { Name = p.Name, Value = Values.ToStorage(p.Value), Output = p.Output }).ToList();
            int status = CallProcedure(call.Procedure, arguments, new Scope());
            for (int i = 0; i < call.Parameters.Count; i++)
                if (call.Parameters[i].Output) call.Parameters[i].Value = Values.ToClr(arguments[i].Value, call.Parameters[i].Type);
            return status;
        }
        finally { Sleep(); }
    }

    // ---- statements ---------------------------------------------------------------------------

    Flow Run(IEnumerable<TSqlStatement> statements, Scope scope)
    {
        foreach (var statement in statements)
        {
            var flow = Run(statement, scope);
            if (flow != Flow.Normal) return flow;
        }
        return Flow.Normal;
    }

    void Done(Scope scope, int command, long count)
    {
        rowCount = count;
        Output?.Done(scope.Nested ? 0xFF : 0xFD, 0x01 | (noCount ? 0 : 0x10), command, count);
    }

    Flow Run(TSqlStatement statement, Scope scope)
    {
        switch (statement)
        {
            case SelectStatement select: Select(select, scope); break;
            case InsertStatement insert: Insert(insert.InsertSpecification, scope); break;
            case UpdateStatement update: Update(update.UpdateSpecification, scope); break;
            case DeleteStatement delete: Delete(delete.DeleteSpecification, scope); break;
            case DeclareVariableStatement declare:
                foreach (var element in declare.Declarations)
                {
                    var type = SqlTypeName.Parse(Translator.Original(element.DataType));
                    scope.Declare(element.VariableName.Value, type, element.Value == null ? DBNull.Value : Evaluate(element.Value, scope));
                }
                break;
            case SetVariableStatement set:
                scope.Assign(set.Variable.Name, Combine(set.AssignmentKind, scope.Get(set.Variable.Name).Value, Evaluate(set.Expression, scope), set.Variable.Name, scope));
                break;
            case PredicateSetStatement predicate:
                if (predicate.Options.HasFlag(SetOptions.NoCount)) noCount = predicate.IsOn;
                break;
            // This stub accepts and ignores these statements: isolation level, IDENTITY_INSERT,
            // SET ROWCOUNT, SAVE TRANSACTION and the other SET options change nothing. SQL Server
            // acts on each of them.
            case SetTransactionIsolationLevelStatement or SetIdentityInsertStatement or SetRowCountStatement
                or SetCommandStatement or SaveTransactionStatement or SetOnOffStatement:
                break;
            case IfStatement conditional:
                if (Test(conditional.Predicate, scope)) return Run(conditional.ThenStatement, scope);
                if (conditional.ElseStatement != null) return Run(conditional.ElseStatement, scope);
                break;
            case WhileStatement loop:
                while (Test(loop.Predicate, scope))
                {
                    var flow = Run(loop.Statement, scope);
                    if (flow == Flow.Break) break;
                    if (flow == Flow.Return) return flow;
                }
                break;
            case BeginEndBlockStatement block: return Run(block.StatementList.Statements, scope);
            case BreakStatement: return Flow.Break;
            case ContinueStatement: return Flow.Continue;
            case ReturnStatement ret:
                scope.ReturnValue = ret.Expression == null ? 0 : (int)(long)Values.Convert(Evaluate(ret.Expression, scope), SqlTypeName.Parse("int"));
                return Flow.Return;
            case ExecuteStatement execute: Execute(execute.ExecuteSpecification, scope); break;
            case DeclareCursorStatement declare: cursors[declare.Name.Value] = new Cursor { Query = declare.CursorDefinition.Select }; break;
            case OpenCursorStatement open:
            {
                var cursor = FindCursor(open.Cursor.Name.Value);
                var translator = new Translator(this, scope, cursor.Query);
                cursor.Rows = Rows(translator.Emit(cursor.Query.QueryExpression), translator.Parameters);
                cursor.Position = 0;
                break;
            }
            case FetchCursorStatement fetch: Fetch(fetch, scope); break;
            case CloseCursorStatement close: FindCursor(close.Cursor.Name.Value).Rows = null; break;
            case DeallocateCursorStatement deallocate: FindCursor(deallocate.Cursor.Name.Value); cursors.Remove(deallocate.Cursor.Name.Value); break;
            case BeginTransactionStatement: BeginTransaction(); break;
            case CommitTransactionStatement: CommitTransaction(); break;
            case RollbackTransactionStatement: RollbackTransaction(); break;
            case TryCatchStatement tryCatch:
                try { return Run(tryCatch.TryStatements.Statements, scope); }
                catch (SqlError error)
                {
                    // The error stays on the scope after the CATCH block ends, so a later bare
                    // THROW in the same scope rethrows it. SQL Server raises error 10704 for a
                    // THROW without arguments anywhere outside a CATCH block.
                    scope.Error = error;
                    return Run(tryCatch.CatchStatements.Statements, scope);
                }
            case PrintStatement print: Info(0, Convert.ToString(Evaluate(print.Expression, scope))); break;
            case RaiseErrorStatement raise:
            {
                string message = Convert.ToString(Evaluate(raise.FirstParameter, scope));
                var arguments = raise.OptionalParameters.Select(p => Evaluate(p, scope)).ToArray();
                int index = 0;
                // Each %-specifier is replaced by the next argument's plain text, ignoring its
                // flags, width and type letter. A numeric first parameter is used as the message
                // text, and the error number is always 50000. SQL Server formats by the specifier
                // and looks a message number up in sys.messages.
                message = System.Text.RegularExpressions.Regex.Replace(message, "%[-+ 0#]*\\d*[disuxXo]", m => index < arguments.Length ? Convert.ToString(arguments[index++]) : m.Value);
                int severity = (int)Convert.ToInt64(Evaluate(raise.SecondParameter, scope));
                int state = (int)Convert.ToInt64(Evaluate(raise.ThirdParameter, scope));
                if (severity <= 10) Info(50000, message);
                else throw new SqlError(50000, message, (byte)severity, (byte)state);
                break;
            }
            case ThrowStatement throwStatement:
                if (throwStatement.ErrorNumber == null) throw scope.Error ?? new SqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block.");
                throw new SqlError((int)Convert.ToInt64(Evaluate(throwStatement.ErrorNumber, scope)), Convert.ToString(Evaluate(throwStatement.Message, scope)),
                    16, (byte)Convert.ToInt64(Evaluate(throwStatement.State, scope)));
            case UseStatement use: Use(use.DatabaseName.Value); break;
            case WaitForStatement wait when wait.WaitForOption == WaitForOption.Delay:
                Thread.Sleep(TimeSpan.Parse(Convert.ToString(Evaluate(wait.Parameter, scope))));
                break;
            default:
                RunDefinition(statement, scope);
                break;
        }
        return Flow.Normal;
    }

    object Combine(AssignmentKind kind, object current, object value, string name, Scope scope) => kind switch
    {
        AssignmentKind.Equals => value,
        AssignmentKind.AddEquals => Scalar("SELECT TSQL_ADD(@a, @b)", new() { ["@a"] = current, ["@b"] = value }),
        AssignmentKind.SubtractEquals => Scalar("SELECT @a - @b", new() { ["@a"] = current, ["@b"] = value }),
        AssignmentKind.MultiplyEquals => Scalar("SELECT @a * @b", new() { ["@a"] = current, ["@b"] = value }),
        AssignmentKind.DivideEquals => Scalar("SELECT @a / @b", new() { ["@a"] = current, ["@b"] = value }),
        _ => throw new SqlError(102, $"Incorrect syntax near '{name}'."),
    };

    Cursor FindCursor(string name) =>
        cursors.TryGetValue(name, out var cursor) ? cursor : throw new SqlError(16916, $"A cursor with the name '{name}' does not exist.");

    void Fetch(FetchCursorStatement fetch, Scope scope)
    {
        var cursor = FindCursor(fetch.Cursor.Name.Value);
        if (cursor.Rows == null) throw new SqlError(16917, "Cursor is not open.");
        // Every orientation works on every cursor here, because the rows are a list read at OPEN.
        // SQL Server refuses any FETCH other than NEXT on a forward-only cursor, which is its
        // default.
        var orientation = fetch.FetchType?.Orientation ?? FetchOrientation.Next;
        int target = orientation switch
        {
            FetchOrientation.First => 1,
            FetchOrientation.Last => cursor.Rows.Count,
            FetchOrientation.Prior => cursor.Position - 1,
            FetchOrientation.Absolute => (int)Convert.ToInt64(Evaluate(fetch.FetchType.RowOffset, scope)),
            FetchOrientation.Relative => cursor.Position + (int)Convert.ToInt64(Evaluate(fetch.FetchType.RowOffset, scope)),
            _ => cursor.Position + 1,
        };
        cursor.Position = Math.Clamp(target, 0, cursor.Rows.Count + 1);
        if (target < 1 || target > cursor.Rows.Count)
        {
            fetchStatus = -1;
            return;
        }
        fetchStatus = 0;
        var row = cursor.Rows[target - 1];
        for (int i = 0; i < fetch.IntoVariables.Count; i++) scope.Assign(fetch.IntoVariables[i].Name, row[i]);
    }

    // ---- expressions --------------------------------------------------------------------------

    public object Evaluate(ScalarExpression expression, Scope scope)
    {
        switch (expression)
        {
            case null: return DBNull.Value;
            case VariableReference variable: return scope.Get(variable.Name).Value;
            case IntegerLiteral integer: return long.Parse(integer.Value);
            case StringLiteral text: return text.Value;
            case NullLiteral: return DBNull.Value;
        }
        var translator = new Translator(this, scope, expression);
        return Scalar("SELECT " + translator.Emit(expression), translator.Parameters);
    }

    bool Test(BooleanExpression predicate, Scope scope)
    {
        var translator = new Translator(this, scope, predicate);
        return Convert.ToInt64(Scalar($"SELECT CASE WHEN {translator.Emit(predicate)} THEN 1 ELSE 0 END", translator.Parameters)) == 1;
    }

    SqliteCommand Command(string sql, Dictionary<string, object> parameters) =>
        Sqlite.Command(Connection, sql, parameters.Select(p => (p.Key, p.Value)).ToArray());

    /// <summary>Runs SQLite SQL, turning SQLite's errors into the SQL Server errors clients expect.</summary>
    T Sql<T>(Func<T> action)
    {
        try { return action(); }
        catch (SqliteException e)
        {
            if (FunctionError != null)
            {
                var error = FunctionError;
                FunctionError = null;
                throw error;
            }
            string message = e.Message.Replace("SQLite Error " + e.SqliteErrorCode + ": ", "").Trim('\'', ' ', '.');
            var missingTable = System.Text.RegularExpressions.Regex.Match(message, "no such table: (?:\\w+\\.)?(.+)");
            var missingColumn = System.Text.RegularExpressions.Regex.Match(message, "no such column: (.+)");
            var notNull = System.Text.RegularExpressions.Regex.Match(message, "NOT NULL constraint failed: (\\w+)\\.(\\w+)");
            if (missingTable.Success) throw new SqlError(208, $"Invalid object name '{missingTable.Groups[1].Value}'.");
            if (missingColumn.Success) throw new SqlError(207, $"Invalid column name '{missingColumn.Groups[1].Value}'.");
            if (notNull.Success)
                throw new SqlError(515, $"Cannot insert the value NULL into column '{notNull.Groups[2].Value}', table '{Database}.dbo.{notNull.Groups[1].Value}'; column does not allow nulls. INSERT fails.");
            if (message.Contains("UNIQUE constraint failed"))
                throw new SqlError(2627, $"Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. ({message})", 14);
            throw new SqlError(e.SqliteErrorCode == 1 ? 102 : 50000, message);
        }
    }

    object Scalar(string sql, Dictionary<string, object> parameters) => Sql(() =>
    {
        using var command = Command(sql, parameters);
        return command.ExecuteScalar() ?? DBNull.Value;
    });

    int NonQuery(string sql, Dictionary<string, object> parameters) => Sql(() =>
    {
        using var command = Command(sql, parameters);
        return command.ExecuteNonQuery();
    });

    List<object[]> Rows(string sql, Dictionary<string, object> parameters) => Sql(() =>
    {
        using var command = Command(sql, parameters);
        using var reader = command.ExecuteReader();
        return Sqlite.ReadAll(reader);
    });

    /// <summary>Runs a query and types its columns: a hint from the T-SQL, else the column's declared type, else its values.</summary>
    ResultSet Query(string sql, Dictionary<string, object> parameters, IList<TypeInfo> hints, IList<string> names) => Sql(() =>
    {
        using var command = Command(sql, parameters);
        using var reader = command.ExecuteReader();
        int count = reader.FieldCount;
        var declared = new TypeInfo[count];
        var schema = reader.GetSchemaTable();
        for (int i = 0; i < count; i++)
        {
            var row = schema.Rows[i];
            if (row["BaseTableName"] is string table && row["BaseColumnName"] is string column)
                declared[i] = Values.FromDeclared(DeclaredType(row["BaseCatalogName"] as string, table, column));
        }
        var rows = Sqlite.ReadAll(reader);
        var columns = new List<ResultColumn>();
        for (int i = 0; i < count; i++)
        {
            var type = (hints != null && i < hints.Count ? hints[i] : null) ?? declared[i] ?? Values.Sniff(rows.Select(r => r[i]));
            if (type.Type is SqlType.NVarChar or SqlType.VarBinary)
            {
                int longest = rows.Select(r => r[i] is byte[] b ? b.Length : r[i] is string s ? s.Length * 2 : 0).DefaultIfEmpty(0).Max();
                // Text and binary columns are reported with length 8000, or as max when any value
                // exceeds 8000 bytes (a string counts two bytes per character). SQL Server instead
                // sends the column's declared length in its metadata.
                type = type with { Length = longest > 8000 ? -1 : 8000 };
            }
            string name = names != null && i < names.Count && names[i] != null ? names[i] : reader.GetName(i);
            columns.Add(new ResultColumn(name, type));
        }
        foreach (var row in rows)
            for (int i = 0; i < count; i++) row[i] = Values.ToClr(row[i], columns[i].Type);
        return new ResultSet(columns, rows);
    });

    readonly Dictionary<string, string> declaredTypes = new(StringComparer.OrdinalIgnoreCase);

    string DeclaredType(string schema, string table, string column)
    {
        string key = $"{schema}.{table}.{column}";
        if (declaredTypes.TryGetValue(key, out var type)) return type;
        string prefix = string.IsNullOrEmpty(schema) ? "" : Translator.Quote(schema) + ".";
        foreach (var row in Sqlite.Query(Connection, $"PRAGMA {prefix}table_info({Translator.Quote(table)})"))
            declaredTypes[$"{schema}.{table}.{row[1]}"] = row[2] as string;
        if (Convert.ToInt64(Sqlite.Scalar(Connection, $"SELECT COUNT(*) FROM {prefix}sqlite_master WHERE name = '__identity'")) > 0)
            foreach (var row in Sqlite.Query(Connection, $"SELECT columnname, typename FROM {prefix}__identity WHERE tablename = @t", ("@t", table)))
                declaredTypes[$"{schema}.{table}.{row[0]}"] = row[1] as string;
        return declaredTypes.GetValueOrDefault(key);
    }

    void SendResult(ResultSet result, Scope scope)
    {
        if (capture != null)
        {
            capture.Add(result);
            rowCount = result.Rows.Count;
            return;
        }
        Output?.ColumnMetadata(result.Columns);
        foreach (var row in result.Rows) Output?.Row(result.Columns, row);
        Done(scope, SelectCommand, result.Rows.Count);
    }

    // ---- SELECT / INSERT / UPDATE / DELETE ----------------------------------------------------

    static QuerySpecification FirstQuery(QueryExpression query) => query switch
    {
        QuerySpecification specification => specification,
        BinaryQueryExpression binary => FirstQuery(binary.FirstQueryExpression),
        QueryParenthesisExpression parenthesis => FirstQuery(parenthesis.QueryExpression),
        _ => null,
    };

    void Select(SelectStatement select, Scope scope)
    {
        var translator = new Translator(this, scope, select);
        var specification = FirstQuery(select.QueryExpression);
        string sql = (select.WithCtesAndXmlNamespaces != null ? translator.Emit(select.WithCtesAndXmlNamespaces) + " " : "") + translator.Emit(select.QueryExpression);
        if (specification != null && specification.SelectElements.Any(e => e is SelectSetVariable))
        {
            var rows = Rows(sql, translator.Parameters);
            rowCount = rows.Count;
            if (rows.Count == 0) return;
            var elements = specification.SelectElements.Cast<SelectSetVariable>().ToList();
            var last = rows[^1];
            for (int i = 0; i < elements.Count; i++)
                scope.Assign(elements[i].Variable.Name, Combine(elements[i].AssignmentKind, scope.Get(elements[i].Variable.Name).Value, last[i], elements[i].Variable.Name, scope));
            return;
        }
        List<TypeInfo> hints = null;
        List<string> names = null;
        if (specification != null && !specification.SelectElements.Any(e => e is SelectStarExpression))
        {
            hintTables = new List<NamedTableReference>();
            specification.FromClause?.Accept(new NamedTables(hintTables));
            hints = specification.SelectElements.Select(e => Hint(((SelectScalarExpression)e).Expression, scope)).ToList();
            names = specification.SelectElements.Cast<SelectScalarExpression>().Select(e =>
                e.ColumnName?.Value ?? (Unwrap(e.Expression) is ColumnReferenceExpression column && column.MultiPartIdentifier != null
                    ? column.MultiPartIdentifier.Identifiers.Last().Value : "")).ToList();
        }
        if (select.Into != null)
        {
            string target = translator.TableName(select.Into, out _);
            string temporary = select.Into.BaseIdentifier.Value.StartsWith('#') ? "TEMP " : "";
            NonQuery($"CREATE {temporary}TABLE {target.Replace("temp.", "")} ({string.Join(", ", IntoColumns(sql, translator.Parameters, hints, names))})", new());
            Done(scope, SelectCommand, NonQuery($"INSERT INTO {target} {sql}", translator.Parameters));
            return;
        }
        SendResult(Query(sql, translator.Parameters, hints, names), scope);
    }

    /// <summary>The columns SELECT INTO makes: the result's names, typed as their source columns (else as their hints).</summary>
    List<string> IntoColumns(string sql, Dictionary<string, object> parameters, IList<TypeInfo> hints, IList<string> names) => Sql(() =>
    {
        using var command = Command(sql, parameters);
        using var reader = command.ExecuteReader();
        var schema = reader.GetSchemaTable();
        return Enumerable.Range(0, reader.FieldCount).Select(i =>
        {
            var row = schema.Rows[i];
            var hint = hints != null && i < hints.Count ? hints[i] : null;
            string type = (row["BaseTableName"] is string table && row["BaseColumnName"] is string column ? DeclaredType(row["BaseCatalogName"] as string, table, column) : null)
                ?? (hint == null ? "" : hint.Type switch
                {
                    SqlType.Decimal => $"DECIMAL({hint.Precision},{hint.Scale})",
                    SqlType.Guid => "UNIQUEIDENTIFIER TEXT",
                    SqlType.DateTime => "DATETIME TEXT",
                    _ => hint.Type.ToString().ToUpperInvariant(),
                });
            if (Values.FromDeclared(type)?.Type is SqlType.NVarChar or SqlType.Guid) type += " COLLATE NOCASE";
            string name = names != null && i < names.Count && !string.IsNullOrEmpty(names[i]) ? names[i] : reader.GetName(i);
            return $"{Translator.Quote(name)} {type}";
        }).ToList();
    });

    List<NamedTableReference> hintTables;

    /// <summary>The type of a comparison's operand within its statement, where the stand-in can tell it; else null.</summary>
    public TypeInfo OperandType(ScalarExpression operand, TSqlFragment statement, Scope scope)
    {
        switch (operand)
        {
            case NumericLiteral or MoneyLiteral: return new TypeInfo(SqlType.Decimal);
            case RealLiteral: return TypeInfo.Float;
            case UnaryExpression unary: return OperandType(unary.Expression, statement, scope);
            case ParenthesisExpression parenthesis: return OperandType(parenthesis.Expression, statement, scope);
        }
        var outer = hintTables;
        hintTables = new List<NamedTableReference>();
        statement.Accept(new NamedTables(hintTables));
        try { return Hint(operand, scope); }
        catch (Exception e) when (e is SqlError or SqliteException) { return null; }
        finally { hintTables = outer; }
    }

    static ScalarExpression Unwrap(ScalarExpression expression) =>
        expression is ParenthesisExpression parenthesis ? Unwrap(parenthesis.Expression) : expression;

    /// <summary>The type an expression has in T-SQL where SQLite can't tell it.</summary>
    TypeInfo Hint(ScalarExpression expression, Scope scope)
    {
        switch (expression)
        {
            case ColumnReferenceExpression column when column.MultiPartIdentifier != null:
            {
                var parts = column.MultiPartIdentifier.Identifiers.Select(i => i.Value).ToList();
                string qualifier = parts.Count > 1 ? parts[^2] : null;
                foreach (var table in hintTables ?? new())
                {
                    string name = table.SchemaObject.BaseIdentifier.Value;
                    if (qualifier != null && !qualifier.Equals(table.Alias?.Value ?? name, StringComparison.OrdinalIgnoreCase)) continue;
                    if (table.SchemaObject.DatabaseIdentifier != null || table.SchemaObject.SchemaIdentifier?.Value.Equals("dbo", StringComparison.OrdinalIgnoreCase) == false) continue;
                    var declared = DeclaredType(name.StartsWith('#') ? "temp" : null, name, parts[^1]);
                    if (declared != null) return Values.FromDeclared(declared);
                }
                return null;
            }
            case CastCall cast: return SqlTypeName.Parse(Translator.Original(cast.DataType)).Info;
            case ConvertCall convert: return SqlTypeName.Parse(Translator.Original(convert.DataType)).Info;
            case TryCastCall cast: return SqlTypeName.Parse(Translator.Original(cast.DataType)).Info;
            case TryConvertCall convert: return SqlTypeName.Parse(Translator.Original(convert.DataType)).Info;
            case VariableReference variable: return scope.Get(variable.Name).Type.Info;
            case GlobalVariableExpression global:
                return global.Name.ToUpperInvariant() switch
                {
                    "@@IDENTITY" => new TypeInfo(SqlType.Decimal, 38, 0),
                    "@@VERSION" or "@@SERVERNAME" or "@@SERVICENAME" or "@@LANGUAGE" => TypeInfo.NVarChar,
                    _ => TypeInfo.Int,
                };
            case IntegerLiteral: return TypeInfo.Int;
            case StringLiteral: return TypeInfo.NVarChar;
            case ParenthesisExpression parenthesis: return Hint(parenthesis.Expression, scope);
            case ScalarSubquery subquery when FirstQuery(subquery.QueryExpression) is { SelectElements: [SelectScalarExpression element] } inner:
            {
                var outer = hintTables;
                hintTables = new List<NamedTableReference>();
                inner.FromClause?.Accept(new NamedTables(hintTables));
                try { return Hint(element.Expression, scope); }
                finally { hintTables = outer; }
            }
            case SearchedCaseExpression searched: return searched.WhenClauses.Select(w => Hint(w.ThenExpression, scope)).FirstOrDefault(h => h != null);
            case SimpleCaseExpression simple: return simple.WhenClauses.Select(w => Hint(w.ThenExpression, scope)).FirstOrDefault(h => h != null);
            case CoalesceExpression coalesce: return coalesce.Expressions.Select(e => Hint(e, scope)).FirstOrDefault(h => h != null);
            case ParameterlessCall call when call.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp: return TypeInfo.DateTime;
            case FunctionCall call:
                switch (call.FunctionName.Value.ToUpperInvariant())
                {
                    case "GETDATE": case "GETUTCDATE": case "SYSDATETIME": case "SYSUTCDATETIME": case "DATEADD": return TypeInfo.DateTime;
                    case "NEWID": return TypeInfo.Guid;
                    case "COUNT": case "DATEPART": case "DATEDIFF": case "LEN": case "CHARINDEX": case "YEAR": case "MONTH": case "DAY":
                    case "DATALENGTH": case "OBJECT_ID": case "DB_ID": case "ERROR_NUMBER": case "ERROR_SEVERITY": case "ERROR_STATE": case "ISNUMERIC":
                        return TypeInfo.Int;
                    case "COUNT_BIG": return TypeInfo.BigInt;
                    case "SCOPE_IDENTITY": case "IDENT_CURRENT": return new TypeInfo(SqlType.Decimal, 38, 0);
                    case "DB_NAME": case "ERROR_MESSAGE": case "UPPER": case "LOWER": case "LTRIM": case "RTRIM": case "REPLACE": case "SUBSTRING":
                    case "DATENAME": case "USER_NAME": case "SUSER_SNAME": case "HOST_NAME": case "APP_NAME": case "ERROR_PROCEDURE":
                        return TypeInfo.NVarChar;
                    case "ISNULL": case "MAX": case "MIN": case "SUM": case "AVG":
                        return call.Parameters.Select(p => Hint(p, scope)).FirstOrDefault(h => h != null);
                }
                break;
        }
        return null;
    }

    /// <summary>The table an UPDATE or DELETE names, and the name it has inside its FROM clause.</summary>
    (string Table, string Reference, bool InFrom) Target(TableReference target, FromClause from, Translator translator)
    {
        if (target is not NamedTableReference named) throw new SqlError(50000, "Only named tables can be updated here.");
        string name = named.SchemaObject.BaseIdentifier.Value;
        var tables = new List<NamedTableReference>();
        from?.Accept(new NamedTables(tables));
        var match = tables.FirstOrDefault(t => string.Equals(t.Alias?.Value, name, StringComparison.OrdinalIgnoreCase))
            ?? tables.FirstOrDefault(t => t.Alias == null && t.SchemaObject.BaseIdentifier.Value.Equals(name, StringComparison.OrdinalIgnoreCase));
        if (match != null) return (translator.TableName(match.SchemaObject, out _), Translator.Quote(match.Alias?.Value ?? match.SchemaObject.BaseIdentifier.Value), true);
        return (translator.TableName(named.SchemaObject, out _), Translator.Quote(name), false);
    }

    sealed class NamedTables : TSqlFragmentVisitor
    {
        readonly List<NamedTableReference> found;
        public NamedTables(List<NamedTableReference> found) => this.found = found;
        public override void Visit(NamedTableReference node) => found.Add(node);
        public override void Visit(ScalarSubquery node) { }
    }

    string Where(WhereClause where, Translator translator) => where == null ? "" : " " + translator.Emit(where);

    void Insert(InsertSpecification insert, Scope scope)
    {
        var translator = new Translator(this, scope, insert);
        if (insert.Target is not NamedTableReference target) throw new SqlError(50000, "Only named tables can be inserted into here.");
        string table = translator.TableName(target.SchemaObject, out _);
        var columns = insert.Columns.Select(c => c.MultiPartIdentifier.Identifiers.Last().Value).ToList();
        string identity = IdentityColumn(target.SchemaObject.BaseIdentifier.Value);
        if (columns.Count == 0 && !(insert.InsertSource is ValuesInsertSource { IsDefaultValues: true }))
            columns = Sqlite.Query(Connection, TableInfo(table)).Select(r => (string)r[1])
                .Where(c => !c.Equals(identity, StringComparison.OrdinalIgnoreCase)).ToList();
        string columnList = columns.Count == 0 ? "" : "(" + string.Join(", ", columns.Select(Translator.Quote)) + ")";
        int count;
        switch (insert.InsertSource)
        {
            case ValuesInsertSource { IsDefaultValues: true }:
                count = NonQuery($"INSERT INTO {table} DEFAULT VALUES", translator.Parameters);
                break;
            case ValuesInsertSource values:
                string rows = string.Join(", ", values.RowValues.Select(r =>
                    "(" + string.Join(", ", r.ColumnValues.Select((v, i) => Stored(table, columns.ElementAtOrDefault(i), translator.Emit(v)))) + ")"));
                count = NonQuery($"INSERT INTO {table} {columnList} VALUES {rows}", translator.Parameters);
                break;
            case SelectInsertSource select:
                string source = string.Join(", ", columns.Select((c, i) => Stored(table, c, "c" + i)));
                count = NonQuery($"WITH __source({string.Join(", ", columns.Select((_, i) => "c" + i))}) AS ({translator.Emit(select.Select)}) " +
                    $"INSERT INTO {table} {columnList} SELECT {source} FROM __source", translator.Parameters);
                break;
            case ExecuteInsertSource execute:
            {
                var results = new List<ResultSet>();
                capture = results;
                try { Execute(execute.Execute, scope); }
                finally { capture = null; }
                count = 0;
                foreach (var row in results.SelectMany(r => r.Rows))
                {
                    var parameters = row.Select((v, i) => ("@p" + i, Values.ToStorage(v))).ToDictionary(p => p.Item1, p => p.Item2);
                    count += NonQuery($"INSERT INTO {table} {columnList} VALUES ({string.Join(", ", parameters.Keys.Select((p, i) => Stored(table, columns.ElementAtOrDefault(i), p)))})", parameters);
                }
                break;
            }
            default: throw new SqlError(50000, "This INSERT source is not supported.");
        }
        if (identity != null && count > 0)
            lastIdentity = Values.ToClr(Scalar($"SELECT {Translator.Quote(identity)} FROM {table} WHERE rowid = last_insert_rowid()", new()), new TypeInfo(SqlType.Decimal, 38, 0));
        Done(scope, InsertCommand, count);
    }

    List<ResultSet> capture;

    /// <summary>A value written to a column, converted to the column's type as SQL Server converts it on write.</summary>
    string Stored(string table, string column, string value)
    {
        if (column == null) return value;
        int dot = table.StartsWith("temp.") ? 4 : table.IndexOf("].[", StringComparison.Ordinal) + 1;
        string schema = dot <= 0 ? null : table[..dot].Trim('[', ']'), name = (dot <= 0 ? table : table[(dot + 1)..]).Trim('[', ']');
        var type = Values.StoredType(DeclaredType(schema, name, column));
        return type == null ? value : $"TSQL_STORE('{type}', {value})";
    }

    /// <summary>PRAGMA table_info for a translated table name (maybe temp.[x] or [db].[x]).</summary>
    static string TableInfo(string table)
    {
        int dot = table.StartsWith("temp.") ? 4 : table.IndexOf("].[", StringComparison.Ordinal) + 1;
        return dot <= 0 ? $"PRAGMA table_info({table})" : $"PRAGMA {table[..dot]}.table_info({table[(dot + 1)..]})";
    }

    void Update(UpdateSpecification update, Scope scope)
    {
        var translator = new Translator(this, scope, update);
        var sets = update.SetClauses.Select(c => c as AssignmentSetClause ?? throw new SqlError(50000, "Only column assignments are supported in UPDATE.")).ToList();
        string Value(AssignmentSetClause set)
        {
            string column = set.Column == null ? null : Translator.Quote(set.Column.MultiPartIdentifier.Identifiers.Last().Value);
            string value = translator.Emit(set.NewValue);
            return set.AssignmentKind switch
            {
                AssignmentKind.AddEquals => $"TSQL_ADD({column}, {value})",
                AssignmentKind.SubtractEquals => $"({column} - ({value}))",
                AssignmentKind.MultiplyEquals => $"({column} * ({value}))",
                AssignmentKind.DivideEquals => $"({column} / ({value}))",
                _ => value,
            };
        }
        var (table, reference, inFrom) = Target(update.Target, update.FromClause, translator);
        int count;
        if (update.FromClause == null && update.TopRowFilter == null && sets.All(s => s.Variable == null))
        {
            string assignments = string.Join(", ", sets.Select(s =>
                $"{Translator.Quote(s.Column.MultiPartIdentifier.Identifiers.Last().Value)} = {Stored(table, s.Column.MultiPartIdentifier.Identifiers.Last().Value, Value(s))}"));
            count = NonQuery($"UPDATE {table} SET {assignments}{Where(update.WhereClause, translator)}", translator.Parameters);
        }
        else
        {
            // Work out the new values with the FROM clause as T-SQL reads it, then write them row by row.
            string from = update.FromClause == null ? $"FROM {table} AS {reference}" : translator.Emit(update.FromClause) + (inFrom ? "" : $", {table} AS {reference}");
            string limit = update.TopRowFilter == null ? "" : " LIMIT " + translator.Emit(update.TopRowFilter.Expression);
            var rows = Rows($"SELECT {reference}.rowid, {string.Join(", ", sets.Select(Value))} {from}{Where(update.WhereClause, translator)}{limit}", translator.Parameters);
            var done = new HashSet<long>();
            foreach (var row in rows)
            {
                // When the FROM clause matches a target row more than once, the first source row
                // read supplies its new values, and later matches are skipped. SQL Server also
                // updates the row once but leaves which source row it uses undetermined.
                if (!done.Add(Convert.ToInt64(row[0]))) continue;
                var parameters = new Dictionary<string, object> { ["@rowid"] = row[0] };
                var assignments = new List<string>();
                for (int i = 0; i < sets.Count; i++)
                {
                    if (sets[i].Variable != null) scope.Assign(sets[i].Variable.Name, row[i + 1]);
                    if (sets[i].Column == null) continue;
                    parameters["@value" + i] = row[i + 1];
                    string column = sets[i].Column.MultiPartIdentifier.Identifiers.Last().Value;
                    assignments.Add($"{Translator.Quote(column)} = {Stored(table, column, "@value" + i)}");
                }
                if (assignments.Count > 0) NonQuery($"UPDATE {table} SET {string.Join(", ", assignments)} WHERE rowid = @rowid", parameters);
            }
            count = done.Count;
        }
        Done(scope, UpdateCommand, count);
    }

    void Delete(DeleteSpecification delete, Scope scope)
    {
        var translator = new Translator(this, scope, delete);
        var (table, reference, inFrom) = Target(delete.Target, delete.FromClause, translator);
        int count;
        if (delete.FromClause == null && delete.TopRowFilter == null)
            count = NonQuery($"DELETE FROM {table}{Where(delete.WhereClause, translator)}", translator.Parameters);
        else
        {
            string from = delete.FromClause == null ? $"FROM {table} AS {reference}" : translator.Emit(delete.FromClause) + (inFrom ? "" : $", {table} AS {reference}");
            string limit = delete.TopRowFilter == null ? "" : " LIMIT " + translator.Emit(delete.TopRowFilter.Expression);
            count = NonQuery($"DELETE FROM {table} WHERE rowid IN (SELECT {reference}.rowid {from}{Where(delete.WhereClause, translator)}{limit})", translator.Parameters);
        }
        Done(scope, DeleteCommand, count);
    }

    // ---- procedures ---------------------------------------------------------------------------

    void Execute(ExecuteSpecification execute, Scope scope)
    {
        switch (execute.ExecutableEntity)
        {
            case ExecutableStringList text:
                ExecuteText(string.Concat(text.Strings.Select(s => Convert.ToString(Evaluate(s, scope)))), new Scope { Nested = scope.Nested });
                return;
            case ExecutableProcedureReference procedure:
            {
                string name = procedure.ProcedureReference.ProcedureVariable != null
                    ? Convert.ToString(scope.Get(procedure.ProcedureReference.ProcedureVariable.Name).Value)
                    : Translator.Original(procedure.ProcedureReference.ProcedureReference.Name);
                var arguments = procedure.Parameters.Select(p => new Argument
                {
                    Name = p.Variable?.Name,
                    Value = p.ParameterValue is DefaultLiteral ? null : Evaluate(p.ParameterValue, scope),
                    Output = p.IsOutput,
                    Target = p.IsOutput && p.ParameterValue is VariableReference v ? v.Name : null,
                }).ToList();
                int status = CallProcedure(name, arguments, scope);
                foreach (var argument in arguments.Where(a => a.Target != null)) scope.Assign(argument.Target, argument.Value);
                if (execute.Variable != null) scope.Assign(execute.Variable.Name, (long)status);
                return;
            }
        }
    }

    static string[] NameParts(string name) =>
        name.Split('.').Select(p => p.Trim().Trim('[', ']', '"')).ToArray();

    int CallProcedure(string fullName, List<Argument> arguments, Scope caller)
    {
        var parts = NameParts(fullName);
        string name = parts[^1], database = parts.Length >= 3 && parts[0].Length > 0 ? parts[0] : null;
        if (SystemProcedure(name, arguments, caller, out int status)) return status;
        if (database != null && !database.Equals(Database, StringComparison.OrdinalIgnoreCase))
        {
            string previous = Database;
            var output = Output;
            Output = null;
            try { Use(database); }
            finally { Output = output; }
            try { return CallProcedure(name, arguments, caller); }
            finally
            {
                Output = null;
                try { Use(previous); } finally { Output = output; }
            }
        }
        var definition = ProcedureDefinition(name) ?? throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        var scope = new Scope { Nested = true, Procedure = name };
        Bind(definition.Parameters, name, arguments, scope);
        bool savedNoCount = noCount;
        try
        {
            Run(definition.StatementList?.Statements ?? new List<TSqlStatement>(), scope);
        }
        catch (SqlError)
        {
            ErrorProcedure ??= name;
            throw;
        }
        finally { noCount = savedNoCount; }
        // Values are copied back to every argument passed as OUTPUT, even when the procedure does
        // not declare that parameter OUTPUT. SQL Server rejects such a call with an error.
        foreach (var argument in arguments.Where(a => a.Output))
        {
            var parameter = definition.Parameters.FirstOrDefault(p => p.VariableName.Value.Equals(argument.Name, StringComparison.OrdinalIgnoreCase))
                ?? definition.Parameters.ElementAtOrDefault(arguments.IndexOf(argument));
            if (parameter != null) argument.Value = scope.Get(parameter.VariableName.Value).Value;
        }
        return scope.ReturnValue;
    }

    void Bind(IList<ProcedureParameter> parameters, string procedure, List<Argument> arguments, Scope scope)
    {
        foreach (var argument in arguments.Where(a => !string.IsNullOrEmpty(a.Name)))
            if (!parameters.Any(p => p.VariableName.Value.Equals(argument.Name, StringComparison.OrdinalIgnoreCase)))
                throw new SqlError(8145, $"{argument.Name} is not a parameter for procedure {procedure}.");
        var positional = arguments.Where(a => string.IsNullOrEmpty(a.Name)).ToList();
        for (int i = 0; i < parameters.Count; i++)
        {
            var parameter = parameters[i];
            string name = parameter.VariableName.Value;
            var argument = arguments.FirstOrDefault(a => name.Equals(a.Name, StringComparison.OrdinalIgnoreCase)) ?? positional.ElementAtOrDefault(i);
            if (argument != null && string.IsNullOrEmpty(argument.Name)) argument.Name = name;
            object value;
            if (argument != null && argument.Value != null) value = argument.Value;
            else if (parameter.Value != null) value = Evaluate(parameter.Value, scope);
            else if (parameter.Modifier == ParameterModifier.Output && argument != null) value = DBNull.Value;
            else throw new SqlError(201, $"Procedure or function '{procedure}' expects parameter '{name}', which was not supplied.");
            scope.Declare(name, SqlTypeName.Parse(Translator.Original(parameter.DataType)), value);
        }
    }

    /// <summary>sp_executesql: the statement runs in its own scope with the declared parameters.</summary>
    void ExecuteSql(List<Argument> arguments)
    {
        string sql = Convert.ToString(arguments.ElementAtOrDefault(0)?.Value);
        string declaration = Convert.ToString(arguments.ElementAtOrDefault(1)?.Value ?? "");
        var parameters = declaration.Trim().Length == 0 ? new List<ProcedureParameter>()
            : ((ProcedureStatementBody)Parse($"CREATE PROCEDURE sp_executesql_parameters {declaration} AS RETURN").Batches[0].Statements[0]).Parameters.ToList();
        var rest = arguments.Skip(2).ToList();
        var scope = new Scope { Nested = true };
        Bind(parameters, "sp_executesql", rest, scope);
        ExecuteText(sql, scope);
        foreach (var argument in rest.Where(a => a.Output)) argument.Value = scope.Get(argument.Name).Value;
    }
}
