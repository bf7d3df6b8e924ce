// Stand-in for SQL Server: definitions (tables, procedures, indexes, views), server statements
// (CREATE/DROP/ALTER/BACKUP/RESTORE DATABASE, DBCC, KILL), system procedures, system views made
// from the catalog and the SQLite files, and the server's properties and global variables.
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed partial class Session
{
    const string ProceduresTable = "CREATE TABLE IF NOT EXISTS __procedures (name NVARCHAR(128) PRIMARY KEY COLLATE NOCASE, definition NVARCHAR, created DATETIME TEXT, modified DATETIME TEXT)";
    const string IdentityTable = "CREATE TABLE IF NOT EXISTS __identity (tablename NVARCHAR(128) PRIMARY KEY COLLATE NOCASE, columnname NVARCHAR(128), typename NVARCHAR(128))";

    bool TableExists(string table, string schema = "main") =>
        Convert.ToInt64(Sqlite.Scalar(Connection, $"SELECT COUNT(*) FROM {schema}.sqlite_master WHERE type IN ('table', 'view') AND name = @n COLLATE NOCASE", ("@n", table))) > 0;

    string IdentityColumn(string table)
    {
        if (table.StartsWith('#') || !TableExists("__identity")) return null;
        return Sqlite.Scalar(Connection, "SELECT columnname FROM __identity WHERE tablename = @t", ("@t", table)) as string;
    }

    ProcedureStatementBody ProcedureDefinition(string name)
    {
        if (!TableExists("__procedures")) return null;
        var text = Sqlite.Scalar(Connection, "SELECT definition FROM __procedures WHERE name = @n", ("@n", name)) as string;
        return text == null ? null : (ProcedureStatementBody)Parse(text).Batches[0].Statements[0];
    }

    void RequireAbsent(string name)
    {
        if (TableExists(name) || ProcedureDefinition(name) != null)
            throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
    }

    void Forget() => declaredTypes.Clear();

    /// <summary>Statements that define objects or act on databases.</summary>
    void RunDefinition(TSqlStatement statement, Scope scope)
    {
        Forget();
        switch (statement)
        {
            case ProcedureStatementBody procedure when procedure is CreateProcedureStatement or AlterProcedureStatement or CreateOrAlterProcedureStatement:
            {
                string name = procedure.ProcedureReference.Name.BaseIdentifier.Value;
                Sqlite.Execute(Connection, ProceduresTable);
                bool exists = ProcedureDefinition(name) != null;
                if (procedure is CreateProcedureStatement) RequireAbsent(name);
                if (procedure is AlterProcedureStatement && !exists) throw new SqlError(208, $"Invalid object name '{name}'.");
                Sqlite.Execute(Connection, "INSERT INTO __procedures (name, definition, created, modified) VALUES (@n, @d, @c, @c) " +
                    "ON CONFLICT(name) DO UPDATE SET definition = excluded.definition, modified = excluded.modified",
                    ("@n", name), ("@d", Translator.Original(procedure)), ("@c", Values.FormatDate(DateTime.Now)));
                break;
            }
            case DropProcedureStatement drop:
                foreach (var name in drop.Objects.Select(o => o.BaseIdentifier.Value))
                {
                    int removed = TableExists("__procedures") ? Sqlite.Execute(Connection, "DELETE FROM __procedures WHERE name = @n", ("@n", name)) : 0;
                    if (removed == 0 && !drop.IsIfExists) throw new SqlError(3701, $"Cannot drop the procedure '{name}', because it does not exist or you do not have permission.");
                }
                break;
            case CreateTableStatement create: CreateTable(create, scope); break;
            case DropTableStatement drop:
                foreach (var name in drop.Objects)
                {
                    string table = name.BaseIdentifier.Value, schema = table.StartsWith('#') ? "temp" : "main";
                    if (!TableExists(table, schema))
                    {
                        if (drop.IsIfExists) continue;
                        throw new SqlError(3701, $"Cannot drop the table '{table}', because it does not exist or you do not have permission.");
                    }
                    Sqlite.Execute(Connection, $"DROP TABLE {schema}.{Translator.Quote(table)}");
                    if (schema == "main" && TableExists("__identity")) Sqlite.Execute(Connection, "DELETE FROM __identity WHERE tablename = @t", ("@t", table));
                }
                break;
            case TruncateTableStatement truncate:
                // TRUNCATE TABLE deletes the rows and the table's sqlite_sequence row. A key
                // identity column declared with a seed other than 1 then restarts at 1 here,
                // because SQLite takes MAX(rowid)+1. SQL Server restarts it at the declared seed.
                // A non-key identity column restarts at its seed through the trigger made in
                // CreateTable.
                NonQuery($"DELETE FROM {new Translator(this, scope, truncate).TableName(truncate.TableName, out _)}", new());
                if (TableExists("sqlite_sequence"))
                    Sqlite.Execute(Connection, "DELETE FROM sqlite_sequence WHERE name = @t", ("@t", truncate.TableName.BaseIdentifier.Value));
                break;
            case AlterTableAddTableElementStatement alter:
            {
                var translator = new Translator(this, scope, alter);
                string table = translator.TableName(alter.SchemaObjectName, out _);
                foreach (var column in alter.Definition.ColumnDefinitions)
                    Sqlite.Execute(Connection, $"ALTER TABLE {table} ADD COLUMN {ColumnDefinition(column, translator, false)}");
                foreach (var unique in alter.Definition.TableConstraints.OfType<UniqueConstraintDefinition>())
                    Sqlite.Execute(Connection, $"CREATE UNIQUE INDEX IF NOT EXISTS {Translator.Quote(alter.SchemaObjectName.BaseIdentifier.Value + "_" + (unique.ConstraintIdentifier?.Value ?? "key"))} " +
                        $"ON {table} ({string.Join(", ", unique.Columns.Select(c => Translator.Quote(c.Column.MultiPartIdentifier.Identifiers.Last().Value)))})");
                break;
            }
            case AlterTableDropTableElementStatement drop:
            {
                string table = new Translator(this, scope, drop).TableName(drop.SchemaObjectName, out _);
                foreach (var element in drop.AlterTableDropTableElements.Where(e => e.TableElementType == TableElementType.Column))
                    Sqlite.Execute(Connection, $"ALTER TABLE {table} DROP COLUMN {Translator.Quote(element.Name.Value)}");
                break;
            }
            case AlterTableConstraintModificationStatement or AlterTableAlterColumnStatement:
                break; // constraints are not enforced beyond keys; column types follow the values
            case CreateIndexStatement index:
            {
                string table = new Translator(this, scope, index).TableName(index.OnName, out _);
                Sqlite.Execute(Connection, $"CREATE {(index.Unique ? "UNIQUE " : "")}INDEX {Translator.Quote(index.OnName.BaseIdentifier.Value + "_" + index.Name.Value)} ON {table} " +
                    $"({string.Join(", ", index.Columns.Select(c => Translator.Quote(c.Column.MultiPartIdentifier.Identifiers.Last().Value)))})");
                break;
            }
            case DropIndexStatement drop:
                foreach (var clause in drop.DropIndexClauses.OfType<DropIndexClause>())
                    Sqlite.Execute(Connection, $"DROP INDEX IF EXISTS {Translator.Quote(clause.Object.BaseIdentifier.Value + "_" + clause.Index.Value)}");
                break;
            case CreateViewStatement view:
            {
                RequireAbsent(view.SchemaObjectName.BaseIdentifier.Value);
                var translator = new Translator(this, scope, view);
                Sqlite.Execute(Connection, $"CREATE VIEW {Translator.Quote(view.SchemaObjectName.BaseIdentifier.Value)} AS {translator.Emit(view.SelectStatement.QueryExpression)}");
                break;
            }
            case DropViewStatement drop:
                foreach (var name in drop.Objects)
                    Sqlite.Execute(Connection, $"DROP VIEW {(drop.IsIfExists ? "IF EXISTS " : "")}{Translator.Quote(name.BaseIdentifier.Value)}");
                break;
            case CreateDatabaseStatement create:
            {
                var data = create.FileGroups.SelectMany(g => g.FileDeclarations).SelectMany(f => f.Options).ToList();
                var log = create.LogOn?.SelectMany(f => f.Options).ToList() ?? new();
                string File(List<FileDeclarationOption> options) => options.OfType<FileNameFileDeclarationOption>().Select(o => (string)Evaluate(o.OSFileName, scope)).FirstOrDefault();
                string Logical(List<FileDeclarationOption> options) => options.OfType<NameFileDeclarationOption>().Select(o => Name(o.LogicalFileName, scope)).FirstOrDefault();
                Server.CreateDatabase(create.DatabaseName.Value, File(data), File(log), Logical(data), Logical(log));
                break;
            }
            case DropDatabaseStatement drop:
                foreach (var name in drop.Databases.Select(d => d.Value))
                {
                    if (drop.IsIfExists && Server.Find(name) == null) continue;
                    Server.DropDatabase(name, this, true);
                }
                break;
            case AlterDatabaseSetStatement alter: AlterDatabase(alter); break;
            case BackupDatabaseStatement backup:
                Server.Backup(Name(backup.DatabaseName, scope), (string)Evaluate(backup.Devices[0].PhysicalDevice, scope), this);
                break;
            case RestoreStatement restore:
                Server.Restore(Name(restore.DatabaseName, scope), (string)Evaluate(restore.Devices[0].PhysicalDevice, scope), this);
                break;
            case DbccStatement dbcc: Dbcc(dbcc, scope); break;
            case KillStatement kill: Server.Kill((int)Convert.ToInt64(Evaluate(kill.Parameter, scope)), this); break;
            default:
                // Any statement kind not matched above is refused with error 40000 here, where SQL
                // Server would run it.
                throw new SqlError(40000, $"The SQL Server stand-in does not run {statement.GetType().Name} statements.");
        }
    }

    string Name(IdentifierOrValueExpression name, Scope scope) =>
        name.Identifier?.Value ?? Convert.ToString(Evaluate(name.ValueExpression, scope));

    string ColumnDefinition(ColumnDefinition column, Translator translator, bool primaryKey)
    {
        var type = SqlTypeName.Parse(Translator.Original(column.DataType));
        var text = new System.Text.StringBuilder(Translator.Quote(column.ColumnIdentifier.Value) + " " + type.Declaration);
        if (column.Constraints.OfType<NullableConstraintDefinition>().Any(n => !n.Nullable) || primaryKey) text.Append(" NOT NULL");
        if (primaryKey) text.Append(" PRIMARY KEY");
        else if (column.Constraints.OfType<UniqueConstraintDefinition>().Any()) text.Append(" UNIQUE");
        if (column.DefaultConstraint != null) text.Append(" DEFAULT (").Append(translator.Emit(column.DefaultConstraint.Expression)).Append(')');
        // Only a collation name containing _CS gives BINARY; every other text column gets SQLite's
        // NOCASE. NOCASE folds only ASCII letters, so accented letters compare case-sensitively
        // here, unlike SQL Server's case-insensitive collations.
        if (type.IsText)
            text.Append(column.Collation != null && column.Collation.Value.Contains("_CS", StringComparison.OrdinalIgnoreCase) ? " COLLATE BINARY" : " COLLATE NOCASE");
        return text.ToString();
    }

    void CreateTable(CreateTableStatement create, Scope scope)
    {
        var translator = new Translator(this, scope, create);
        string name = create.SchemaObjectName.BaseIdentifier.Value;
        bool temporary = name.StartsWith('#');
        if (TableExists(name, temporary ? "temp" : "main")) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        var keys = create.Definition.TableConstraints.OfType<UniqueConstraintDefinition>().ToList();
        var primary = keys.FirstOrDefault(k => k.IsPrimaryKey)?.Columns.Select(c => c.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList();
        var definitions = new List<string>();
        ColumnDefinition identity = null;
        bool identityIsKey = false;
        foreach (var column in create.Definition.ColumnDefinitions)
        {
            string columnName = column.ColumnIdentifier.Value;
            bool columnKey = column.Constraints.OfType<UniqueConstraintDefinition>().Any(u => u.IsPrimaryKey);
            if (column.IdentityOptions != null)
            {
                identity = column;
                var type = SqlTypeName.Parse(Translator.Original(column.DataType));
                identityIsKey = (columnKey || primary is { Count: 1 } && primary[0].Equals(columnName, StringComparison.OrdinalIgnoreCase))
                    && type.Kind is SqlType.Int or SqlType.BigInt or SqlType.SmallInt or SqlType.TinyInt;
                // A key identity column becomes SQLite AUTOINCREMENT, which always steps by 1. The
                // increment read below is used only by the trigger for a non-key identity, so a
                // key column's declared increment is ignored here, unlike SQL Server.
                definitions.Add(identityIsKey ? $"{Translator.Quote(columnName)} INTEGER PRIMARY KEY AUTOINCREMENT" : $"{Translator.Quote(columnName)} {type.Declaration}");
                continue;
            }
            var text = ColumnDefinition(column, translator, columnKey);
            foreach (var tableDefault in create.Definition.TableConstraints.OfType<DefaultConstraintDefinition>()
                .Where(d => d.Column?.Value.Equals(columnName, StringComparison.OrdinalIgnoreCase) == true))
                text += $" DEFAULT ({translator.Emit(tableDefault.Expression)})";
            definitions.Add(text);
        }
        foreach (var key in keys)
        {
            if (key.IsPrimaryKey && identityIsKey) continue;
            definitions.Add($"{(key.IsPrimaryKey ? "PRIMARY KEY" : "UNIQUE")} ({string.Join(", ", key.Columns.Select(c => Translator.Quote(c.Column.MultiPartIdentifier.Identifiers.Last().Value)))})");
        }
        string table = temporary ? "temp." + Translator.Quote(name) : Translator.Quote(name);
        Sqlite.Execute(Connection, $"CREATE {(temporary ? "TEMP " : "")}TABLE {Translator.Quote(name)} ({string.Join(", ", definitions)})");
        if (identity == null || temporary) return;
        Sqlite.Execute(Connection, IdentityTable);
        string identityColumn = Translator.Quote(identity.ColumnIdentifier.Value);
        Sqlite.Execute(Connection, "INSERT OR REPLACE INTO __identity (tablename, columnname, typename) VALUES (@t, @c, @n)",
            ("@t", name), ("@c", identity.ColumnIdentifier.Value), ("@n", SqlTypeName.Parse(Translator.Original(identity.DataType)).Declaration));
        long seed = identity.IdentityOptions.IdentitySeed == null ? 1 : Convert.ToInt64(Evaluate(identity.IdentityOptions.IdentitySeed, scope));
        long increment = identity.IdentityOptions.IdentityIncrement == null ? 1 : Convert.ToInt64(Evaluate(identity.IdentityOptions.IdentityIncrement, scope));
        if (identityIsKey && seed != 1) Sqlite.Execute(Connection, "INSERT INTO sqlite_sequence (name, seq) VALUES (@t, @s)", ("@t", name), ("@s", seed - 1));
        // The trigger fills a missing identity value with MAX(column) + increment, or the seed on
        // an empty table: seed 100 and increment 10 give 100, then 110. Deleting the highest row
        // therefore lets its value be handed out again, which SQL Server does not do on its own.
        if (!identityIsKey)
            Sqlite.Execute(Connection, $"CREATE TRIGGER {Translator.Quote("__identity_" + name)} AFTER INSERT ON {table} FOR EACH ROW WHEN NEW.{identityColumn} IS NULL " +
                $"BEGIN UPDATE {table} SET {identityColumn} = (SELECT IFNULL(MAX({identityColumn}), {seed - increment}) + {increment} FROM {table}) WHERE rowid = NEW.rowid; END");
    }

    void AlterDatabase(AlterDatabaseSetStatement alter)
    {
        string name = Server.Get(alter.DatabaseName.Value).Name;
        // ROLLBACK AFTER n makes the same immediate KillUsers call as ROLLBACK IMMEDIATE; the n
        // seconds SQL Server would wait are not honoured.
        if (alter.Termination?.ImmediateRollback == true || alter.Termination?.RollbackAfter != null) Server.KillUsers(name, this);
        foreach (var option in alter.Options)
        {
            switch (option)
            {
                case RecoveryDatabaseOption recovery:
                    Server.SetOption(name, "recovery", recovery.Value.ToString().ToUpperInvariant().Replace("BULKLOGGED", "BULK_LOGGED"));
                    break;
                case { OptionKind: DatabaseOptionKind.SingleUser or DatabaseOptionKind.MultiUser or DatabaseOptionKind.RestrictedUser }:
                    if (option.OptionKind == DatabaseOptionKind.SingleUser)
                        Server.RequireExclusive(name, this, 5064, $"Changes to the state or options of database '{name}' cannot be made at this time. The database is in single-user mode, and a user is currently connected to it.");
                    Server.SetOption(name, "user_access", option.OptionKind switch
                    {
                        DatabaseOptionKind.SingleUser => "SINGLE_USER", DatabaseOptionKind.RestrictedUser => "RESTRICTED_USER", _ => "MULTI_USER",
                    });
                    break;
                case { OptionKind: DatabaseOptionKind.Offline or DatabaseOptionKind.Online }:
                    if (option.OptionKind == DatabaseOptionKind.Offline)
                    {
                        Server.RequireExclusive(name, this, 5061, $"ALTER DATABASE failed because a lock could not be placed on database '{name}'. Try again later.");
                        CloseDatabase(name);
                    }
                    Server.SetOption(name, "state", option.OptionKind == DatabaseOptionKind.Offline ? 6 : 0);
                    break;
            }
        }
    }

    void Dbcc(DbccStatement dbcc, Scope scope)
    {
        // Every DBCC command except SHRINKDATABASE only sends message 2528 here and does no
        // checking or repair, unlike SQL Server.
        if (dbcc.Command != DbccCommand.ShrinkDatabase)
        {
            Info(2528, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.");
            return;
        }
        var first = dbcc.Literals.FirstOrDefault()?.Value;
        var database = Server.Get(first switch
        {
            null => Database,
            ColumnReferenceExpression column => column.MultiPartIdentifier.Identifiers.Last().Value,
            IdentifierLiteral identifier => identifier.Value,
            var value => Evaluate(value, scope) is long id ? Server.Databases().First(d => d.Id == id).Name : Convert.ToString(Evaluate(value, scope)),
        });
        using (var file = Server.Open(database.DataFile))
        {
            Sqlite.Execute(file, "PRAGMA wal_checkpoint(TRUNCATE)");
            Sqlite.Execute(file, "VACUUM");
        }
        // Every size column gets the data file's length in 8 KB pages after VACUUM (at least 1),
        // so a 40960-byte file shows 5 in each. FileId and MinimumSize are fixed at 1, whereas SQL
        // Server reports each file's own figures.
        long pages = Math.Max(1, new FileInfo(database.DataFile).Length / 8192);
        var columns = new[] { "DbId", "FileId", "CurrentSize", "MinimumSize", "UsedPages", "EstimatedPages" }.Select(n => new ResultColumn(n, TypeInfo.Int)).ToList();
        SendResult(new ResultSet(columns, new List<object[]> { new object[] { database.Id, 1, pages, 1, pages, pages } }), scope);
    }

    // ---- system procedures --------------------------------------------------------------------

    static object Argument(List<Argument> arguments, string name, int position) =>
        (arguments.FirstOrDefault(a => name.Equals(a.Name, StringComparison.OrdinalIgnoreCase)) ?? (position >= 0 ? arguments.ElementAtOrDefault(position) : null))?.Value;

    bool SystemProcedure(string name, List<Argument> arguments, Scope caller, out int status)
    {
        status = 0;
        switch (name.ToLowerInvariant())
        {
            case "sp_executesql":
                ExecuteSql(arguments);
                return true;
            // sp_who2 returns the same columns as sp_who here; SQL Server's sp_who2 returns a
            // different set, such as BlkBy, CPUTime, DiskIO, LastBatch and ProgramName.
            case "sp_who":
            case "sp_who2":
            {
                var columns = new List<ResultColumn>
                {
                    new("spid", new TypeInfo(SqlType.SmallInt)), new("ecid", new TypeInfo(SqlType.SmallInt)), new("status", TypeInfo.NVarChar with { Length = 60 }),
                    new("loginame", TypeInfo.NVarChar with { Length = 256 }), new("hostname", TypeInfo.NVarChar with { Length = 256 }),
                    new("blk", TypeInfo.NVarChar with { Length = 10 }), new("dbname", TypeInfo.NVarChar with { Length = 256 }),
                    new("cmd", TypeInfo.NVarChar with { Length = 32 }), new("request_id", TypeInfo.Int),
                };
                var rows = Server.Sessions().OrderBy(s => s.Spid).Select(s => new object[]
                {
                    (short)s.Spid, (short)0, s.Status, s.User, s.Host, "0", s.Database, s == this ? "SELECT" : "AWAITING COMMAND", 0,
                }).ToList();
                SendResult(new ResultSet(columns, rows), new Scope { Nested = true });
                return true;
            }
            case "sp_attach_db":
            {
                var files = arguments.Skip(1).Select(a => Convert.ToString(a.Value)).ToList();
                Server.AttachDatabase(Convert.ToString(Argument(arguments, "@dbname", 0)), files.FirstOrDefault(), files.Skip(1).FirstOrDefault());
                return true;
            }
            case "sp_detach_db":
                Server.DropDatabase(Convert.ToString(Argument(arguments, "@dbname", 0)), this, false);
                return true;
            case "xp_cmdshell":
                status = CommandShell(Convert.ToString(Argument(arguments, "@command_string", 0)));
                return true;
            case "sp_add_job": case "sp_add_jobstep": case "sp_add_jobschedule": case "sp_add_jobserver": case "sp_delete_job":
            case "sp_update_job": case "sp_start_job":
                status = Jobs(name.ToLowerInvariant(), arguments);
                return true;
        }
        return false;
    }

    /// <summary>The SQL Agent job procedures, on msdb's tables.</summary>
    int Jobs(string procedure, List<Argument> arguments)
    {
        var msdb = Server.Open(Server.Get("msdb").DataFile);
        try
        {
            object Value(string name) => Argument(arguments, name, -1) ?? DBNull.Value;
            string jobId = Value("@job_id") is string id ? id : Sqlite.Scalar(msdb, "SELECT job_id FROM sysjobs WHERE name = @n", ("@n", Value("@job_name"))) as string;
            if (procedure != "sp_add_job" && jobId == null)
                throw new SqlError(14262, $"The specified @job_name ('{Value("@job_name")}') does not exist.");
            switch (procedure)
            {
                case "sp_add_job":
                    if (jobId != null) throw new SqlError(14261, $"The specified @job_name ('{Value("@job_name")}') already exists.");
                    jobId = Guid.NewGuid().ToString("D").ToUpperInvariant();
                    Sqlite.Execute(msdb, "INSERT INTO sysjobs (job_id, name, enabled, description, date_created, date_modified) VALUES (@i, @n, IFNULL(@e, 1), @d, @c, @c)",
                        ("@i", jobId), ("@n", Value("@job_name")), ("@e", Value("@enabled")), ("@d", Value("@description")), ("@c", Values.FormatDate(DateTime.Now)));
                    var output = arguments.FirstOrDefault(a => "@job_id".Equals(a.Name, StringComparison.OrdinalIgnoreCase));
                    if (output != null) output.Value = jobId;
                    break;
                case "sp_add_jobstep":
                    Sqlite.Execute(msdb, "INSERT INTO sysjobsteps (job_id, step_id, step_name, subsystem, command, database_name) " +
                        "VALUES (@i, IFNULL(@s, (SELECT IFNULL(MAX(step_id), 0) + 1 FROM sysjobsteps WHERE job_id = @i)), @n, IFNULL(@sub, 'TSQL'), @c, @d)",
                        ("@i", jobId), ("@s", Value("@step_id")), ("@n", Value("@step_name")), ("@sub", Value("@subsystem")), ("@c", Value("@command")), ("@d", Value("@database_name")));
                    break;
                case "sp_add_jobschedule":
                    Sqlite.Execute(msdb, "INSERT INTO sysschedules (name, enabled, freq_type, freq_interval, freq_subday_type, freq_subday_interval, freq_relative_interval, " +
                        "freq_recurrence_factor, active_start_date, active_start_time) VALUES (@n, IFNULL(@e, 1), IFNULL(@ft, 1), IFNULL(@fi, 0), IFNULL(@st, 0), IFNULL(@si, 0), " +
                        "IFNULL(@ri, 0), IFNULL(@rf, 0), IFNULL(@sd, 0), IFNULL(@sti, 0))",
                        ("@n", Value("@name")), ("@e", Value("@enabled")), ("@ft", Value("@freq_type")), ("@fi", Value("@freq_interval")), ("@st", Value("@freq_subday_type")),
                        ("@si", Value("@freq_subday_interval")), ("@ri", Value("@freq_relative_interval")), ("@rf", Value("@freq_recurrence_factor")),
                        ("@sd", Value("@active_start_date")), ("@sti", Value("@active_start_time")));
                    // next_run_date and next_run_time are always 0 here, while SQL Server Agent
                    // fills them from the schedule.
                    Sqlite.Execute(msdb, "INSERT INTO sysjobschedules (schedule_id, job_id, next_run_date, next_run_time) VALUES (last_insert_rowid(), @i, 0, 0)", ("@i", jobId));
                    break;
                case "sp_add_jobserver":
                    Sqlite.Execute(msdb, "INSERT INTO sysjobservers (job_id, server_id) VALUES (@i, 0)", ("@i", jobId));
                    break;
                case "sp_update_job":
                    Sqlite.Execute(msdb, "UPDATE sysjobs SET enabled = IFNULL(@e, enabled), description = IFNULL(@d, description), date_modified = @c WHERE job_id = @i",
                        ("@e", Value("@enabled")), ("@d", Value("@description")), ("@c", Values.FormatDate(DateTime.Now)), ("@i", jobId));
                    break;
                case "sp_delete_job":
                    foreach (var table in new[] { "sysjobsteps", "sysjobservers", "sysjobhistory" })
                        Sqlite.Execute(msdb, $"DELETE FROM {table} WHERE job_id = @i", ("@i", jobId));
                    Sqlite.Execute(msdb, "DELETE FROM sysschedules WHERE schedule_id IN (SELECT schedule_id FROM sysjobschedules WHERE job_id = @i)", ("@i", jobId));
                    Sqlite.Execute(msdb, "DELETE FROM sysjobschedules WHERE job_id = @i", ("@i", jobId));
                    Sqlite.Execute(msdb, "DELETE FROM sysjobs WHERE job_id = @i", ("@i", jobId));
                    break;
                // sp_start_job runs the job's TSQL steps at once on this session and returns only
                // after they finish. SQL Server only asks SQL Server Agent to start the job and
                // returns straight away. Steps of other subsystems are skipped here.
                case "sp_start_job":
                    var steps = Sqlite.Query(msdb, "SELECT step_id, command, database_name FROM sysjobsteps WHERE job_id = @i AND subsystem = 'TSQL' ORDER BY step_id", ("@i", jobId));
                    msdb.Dispose();
                    msdb = null;
                    RunJob(jobId, steps);
                    break;
            }
            return 0;
        }
        finally { msdb?.Dispose(); }
    }

    /// <summary>Runs a job's T-SQL steps now, as the agent would, and records the outcome in sysjobhistory.</summary>
    void RunJob(string jobId, List<object[]> steps)
    {
        string previous = Database;
        var output = Output;
        Output = null;
        int outcome = 1;
        string message = "The job succeeded.";
        try
        {
            foreach (var step in steps)
            {
                Use(step[2] as string ?? previous);
                ExecuteText((string)step[1], new Scope { Nested = true });
            }
        }
        catch (SqlError error)
        {
            outcome = 0;
            message = error.Message;
        }
        finally
        {
            Use(previous);
            Output = output;
        }
        using var msdb = Server.Open(Server.Get("msdb").DataFile);
        var now = DateTime.Now;
        // One sysjobhistory row with step_id 0 records the whole run here; SQL Server Agent also
        // writes a row for each step. run_time is the time as digits, so 14:05:09 gives 140509.
        Sqlite.Execute(msdb, "INSERT INTO sysjobhistory (job_id, step_id, run_status, run_date, run_time, message) VALUES (@i, 0, @s, @d, @t, @m)",
            ("@i", jobId), ("@s", outcome), ("@d", long.Parse(now.ToString("yyyyMMdd"))), ("@t", long.Parse(now.ToString("HHmmss"))), ("@m", message));
        Info(22022, "Job was started and ran its steps.");
    }

    public static void CreateMsdbTables(SqliteConnection msdb) => Sqlite.Execute(msdb,
        "CREATE TABLE IF NOT EXISTS sysjobs (job_id UNIQUEIDENTIFIER TEXT PRIMARY KEY COLLATE NOCASE, name NVARCHAR(128) UNIQUE COLLATE NOCASE, enabled TINYINT, " +
        "description NVARCHAR(512) COLLATE NOCASE, start_step_id INT DEFAULT 1, date_created DATETIME TEXT, date_modified DATETIME TEXT);" +
        "CREATE TABLE IF NOT EXISTS sysjobsteps (job_id UNIQUEIDENTIFIER TEXT COLLATE NOCASE, step_id INT, step_name NVARCHAR(128) COLLATE NOCASE, " +
        "subsystem NVARCHAR(40) COLLATE NOCASE, command NVARCHAR COLLATE NOCASE, database_name NVARCHAR(128) COLLATE NOCASE);" +
        "CREATE TABLE IF NOT EXISTS sysschedules (schedule_id INTEGER PRIMARY KEY AUTOINCREMENT, name NVARCHAR(128) COLLATE NOCASE, enabled INT, freq_type INT, " +
        "freq_interval INT, freq_subday_type INT, freq_subday_interval INT, freq_relative_interval INT, freq_recurrence_factor INT, active_start_date INT, active_start_time INT);" +
        "CREATE TABLE IF NOT EXISTS sysjobschedules (schedule_id INT, job_id UNIQUEIDENTIFIER TEXT COLLATE NOCASE, next_run_date INT, next_run_time INT);" +
        "CREATE TABLE IF NOT EXISTS sysjobservers (job_id UNIQUEIDENTIFIER TEXT COLLATE NOCASE, server_id INT);" +
        "CREATE TABLE IF NOT EXISTS sysjobhistory (instance_id INTEGER PRIMARY KEY AUTOINCREMENT, job_id UNIQUEIDENTIFIER TEXT COLLATE NOCASE, step_id INT, " +
        "run_status INT, run_date INT, run_time INT, message NVARCHAR(4000) COLLATE NOCASE);");

    // ---- system views -------------------------------------------------------------------------

    /// <summary>A catalog view made into a temporary table from the server's catalog and files; null for other names.</summary>
    public string SystemView(string database, string schema, string table)
    {
        string key = ((schema ?? "dbo") + "." + table).ToLowerInvariant();
        var databases = new Lazy<List<DatabaseInfo>>(Server.Databases); // the catalog is read only for the views made from it
        var current = new Lazy<DatabaseInfo>(() => Server.Get(database ?? Database));
        long Pages(string file) => file != null && File.Exists(file) ? Math.Max(1, (new FileInfo(file).Length + (File.Exists(file + "-wal") ? new FileInfo(file + "-wal").Length : 0)) / 8192) : 0;
        (string Columns, List<object[]> Rows) view;
        switch (key)
        {
            case "sys.databases":
                view = ("name NVARCHAR(128) COLLATE NOCASE, database_id INT, create_date DATETIME TEXT, state TINYINT, state_desc NVARCHAR(60), " +
                    "user_access TINYINT, user_access_desc NVARCHAR(60), recovery_model TINYINT, recovery_model_desc NVARCHAR(60)",
                    databases.Value.Select(d => new object[]
                    {
                        d.Name, d.Id, d.Created, d.State, d.State == 6 ? "OFFLINE" : "ONLINE", d.UserAccess switch { "SINGLE_USER" => 1, "RESTRICTED_USER" => 2, _ => 0 },
                        d.UserAccess, d.Recovery switch { "FULL" => 1, "BULK_LOGGED" => 2, _ => 3 }, d.Recovery,
                    }).ToList());
                break;
            // Some columns are fixed for every database here: sid, mode, status2, reserved,
            // category and cmptlevel (150). status carries only the offline (512), single-user
            // (4096) and simple-recovery (8) bits plus 65536, so an offline SIMPLE database gives
            // 66056.
            case "dbo.sysdatabases":
                view = ("name NVARCHAR(128) COLLATE NOCASE, dbid SMALLINT, sid VARBINARY, mode SMALLINT, status INT, status2 INT, crdate DATETIME TEXT, " +
                    "reserved DATETIME TEXT, category INT, cmptlevel TINYINT, filename NVARCHAR(260)",
                    databases.Value.Select(d => new object[]
                    {
                        d.Name, d.Id, new byte[] { 1 }, 0, (d.State == 6 ? 512 : 0) | (d.UserAccess == "SINGLE_USER" ? 4096 : 0) | (d.Recovery == "SIMPLE" ? 8 : 0) | 65536,
                        1090520064, d.Created, "1900-01-01 00:00:00.000", 0, 150, d.DataFile,
                    }).ToList());
                break;
            case "sys.master_files":
                view = ("database_id INT, file_id INT, type TINYINT, type_desc NVARCHAR(60), name NVARCHAR(128) COLLATE NOCASE, physical_name NVARCHAR(260), state TINYINT, size INT",
                    databases.Value.SelectMany(d => Files(d).Select(f => new object[] { d.Id, f.Id, f.Type, f.Type == 0 ? "ROWS" : "LOG", f.Name, f.Path, d.State, Pages(f.Path) })).ToList());
                break;
            case "dbo.sysfiles":
                view = ("fileid SMALLINT, groupid SMALLINT, size INT, maxsize INT, growth INT, status INT, perf INT, name NVARCHAR(128) COLLATE NOCASE, filename NVARCHAR(260)",
                    Files(current.Value).Select(f => new object[] { f.Id, f.Type == 0 ? 1 : 0, Pages(f.Path), -1, 10, f.Type == 0 ? 2 : 66, 0, f.Name, f.Path }).ToList());
                break;
            case "sys.database_files":
                view = ("file_id INT, type TINYINT, type_desc NVARCHAR(60), name NVARCHAR(128) COLLATE NOCASE, physical_name NVARCHAR(260), state TINYINT, size INT",
                    Files(current.Value).Select(f => new object[] { f.Id, f.Type, f.Type == 0 ? "ROWS" : "LOG", f.Name, f.Path, current.Value.State, Pages(f.Path) }).ToList());
                break;
            case "information_schema.parameters":
                view = ("SPECIFIC_CATALOG NVARCHAR(128), SPECIFIC_SCHEMA NVARCHAR(128), SPECIFIC_NAME NVARCHAR(128) COLLATE NOCASE, ORDINAL_POSITION INT, " +
                    "PARAMETER_MODE NVARCHAR(10), IS_RESULT NVARCHAR(10), AS_LOCATOR NVARCHAR(10), PARAMETER_NAME NVARCHAR(128) COLLATE NOCASE, DATA_TYPE NVARCHAR(128), " +
                    "CHARACTER_MAXIMUM_LENGTH INT, CHARACTER_OCTET_LENGTH INT, NUMERIC_PRECISION TINYINT, NUMERIC_SCALE INT, DATETIME_PRECISION SMALLINT",
                    Procedures().SelectMany(p => p.Body.Parameters.Select((parameter, i) =>
                    {
                        var type = SqlTypeName.Parse(Translator.Original(parameter.DataType));
                        bool text = type.Kind == SqlType.NVarChar || type.Kind == SqlType.VarBinary;
                        object precision = type.Kind switch
                        {
                            SqlType.Int => 10, SqlType.BigInt => 19, SqlType.SmallInt => 5, SqlType.TinyInt => 3, SqlType.Decimal => type.Precision, SqlType.Float => 53, _ => DBNull.Value,
                        };
                        return new object[]
                        {
                            Database, "dbo", p.Name, i + 1, parameter.Modifier == ParameterModifier.Output ? "INOUT" : "IN", "NO", "NO", parameter.VariableName.Value, type.Name,
                            text ? type.Length : DBNull.Value, text ? (type.Length < 0 ? -1 : type.Length * (type.Name.StartsWith('n') ? 2 : 1)) : DBNull.Value, precision,
                            type.Kind == SqlType.Decimal ? type.Scale : DBNull.Value, type.Kind == SqlType.DateTime ? 3 : DBNull.Value,
                        };
                    })).ToList());
                break;
            case "information_schema.routines":
                view = ("SPECIFIC_CATALOG NVARCHAR(128), SPECIFIC_SCHEMA NVARCHAR(128), SPECIFIC_NAME NVARCHAR(128) COLLATE NOCASE, ROUTINE_CATALOG NVARCHAR(128), " +
                    "ROUTINE_SCHEMA NVARCHAR(128), ROUTINE_NAME NVARCHAR(128) COLLATE NOCASE, ROUTINE_TYPE NVARCHAR(20), ROUTINE_DEFINITION NVARCHAR(4000)",
                    Procedures().Select(p => new object[] { Database, "dbo", p.Name, Database, "dbo", p.Name, "PROCEDURE", Translator.Original(p.Body) }).ToList());
                break;
            case "information_schema.tables":
                view = ("TABLE_CATALOG NVARCHAR(128), TABLE_SCHEMA NVARCHAR(128), TABLE_NAME NVARCHAR(128) COLLATE NOCASE, TABLE_TYPE NVARCHAR(20)",
                    UserTables().Select(t => new object[] { Database, "dbo", t.Name, t.View ? "VIEW" : "BASE TABLE" }).ToList());
                break;
            case "information_schema.columns":
                view = ("TABLE_CATALOG NVARCHAR(128), TABLE_SCHEMA NVARCHAR(128), TABLE_NAME NVARCHAR(128) COLLATE NOCASE, COLUMN_NAME NVARCHAR(128) COLLATE NOCASE, " +
                    "ORDINAL_POSITION INT, COLUMN_DEFAULT NVARCHAR(4000), IS_NULLABLE NVARCHAR(3), DATA_TYPE NVARCHAR(128)",
                    UserTables().SelectMany(t => Sqlite.Query(Connection, $"PRAGMA table_info({Translator.Quote(t.Name)})").Select(c => new object[]
                    {
                        Database, "dbo", t.Name, Convert.ToInt32(c[0]) + 1, (string)c[1], c[4], Convert.ToInt64(c[3]) == 1 || Convert.ToInt64(c[5]) > 0 ? "NO" : "YES",
                        ((c[2] as string) ?? "").Split(' ', '(')[0].ToLowerInvariant().Replace("integer", "int"),
                    })).ToList());
                break;
            case "sys.columns": case "dbo.syscolumns":
                // sys.columns and syscolumns share this one short column set here, with far fewer
                // columns than SQL Server returns, such as no type or length columns.
                view = ("object_id INT, id INT, name NVARCHAR(128) COLLATE NOCASE, column_id INT, colid INT, is_nullable BIT, is_identity BIT",
                    UserTables().SelectMany(t => Sqlite.Query(Connection, $"PRAGMA table_info({Translator.Quote(t.Name)})").Select(c => new object[]
                    {
                        ObjectId(t.Name), ObjectId(t.Name), (string)c[1], Convert.ToInt32(c[0]) + 1, Convert.ToInt32(c[0]) + 1, Convert.ToInt64(c[3]) == 1 || Convert.ToInt64(c[5]) > 0 ? 0 : 1,
                        ((string)c[1]).Equals(IdentityColumn(t.Name), StringComparison.OrdinalIgnoreCase) ? 1 : 0,
                    })).ToList());
                break;
            case "sys.objects": case "sys.tables": case "sys.procedures": case "dbo.sysobjects":
                var objects = UserTables().Where(t => key != "sys.procedures").Select(t => (t.Name, Type: t.View ? "V" : "U"))
                    .Concat(Procedures().Where(p => key != "sys.tables").Select(p => (p.Name, Type: "P")))
                    .Where(o => key != "sys.tables" || o.Type == "U").ToList();
                view = ("name NVARCHAR(128) COLLATE NOCASE, id INT, object_id INT, type NVARCHAR(2), xtype NVARCHAR(2), type_desc NVARCHAR(60)",
                    objects.Select(o => new object[] { o.Name, ObjectId(o.Name), ObjectId(o.Name), o.Type, o.Type, o.Type switch { "U" => "USER_TABLE", "V" => "VIEW", _ => "SQL_STORED_PROCEDURE" } }).ToList());
                break;
            default:
                return null;
        }
        _ = current.Value; // the database a view is asked of must exist
        string name = "__" + key.Replace('.', '_');
        Sqlite.Execute(Connection, $"DROP TABLE IF EXISTS temp.{name}; CREATE TEMP TABLE {name} ({view.Columns})");
        foreach (var row in view.Rows)
            Sqlite.Execute(Connection, $"INSERT INTO temp.{name} VALUES ({string.Join(", ", row.Select((_, i) => "@p" + i))})",
                row.Select((v, i) => ("@p" + i, v)).ToArray());
        Forget();
        return "temp." + name;
    }

    /// <summary>OPENROWSET(BULK file, SINGLE_CLOB | SINGLE_NCLOB | SINGLE_BLOB): the file on this machine as one BulkColumn.</summary>
    public string BulkFile(string path, BulkInsertOptionKind kind)
    {
        string file = Server.MapPath(path);
        if (!File.Exists(file)) throw new SqlError(4860, $"Cannot bulk load. The file \"{path}\" does not exist or you don't have file access rights.");
        object content = kind switch
        {
            BulkInsertOptionKind.SingleBlob => File.ReadAllBytes(file),
            BulkInsertOptionKind.SingleNClob => System.Text.Encoding.Unicode.GetString(File.ReadAllBytes(file)).TrimStart('\uFEFF'),
            _ => File.ReadAllText(file),
        };
        Sqlite.Execute(Connection, "DROP TABLE IF EXISTS temp.__bulk; CREATE TEMP TABLE __bulk (BulkColumn " + (content is byte[] ? "VARBINARY" : "NVARCHAR") + ")");
        Sqlite.Execute(Connection, "INSERT INTO temp.__bulk VALUES (@c)", ("@c", content));
        Forget();
        return "temp.__bulk";
    }

    static List<(int Id, int Type, string Name, string Path)> Files(DatabaseInfo database) =>
        new List<(int, int, string, string)> { (1, 0, database.DataName, database.DataFile), (2, 1, database.LogName, database.LogFile) }.Where(f => f.Item4 != null).ToList();

    List<(string Name, ProcedureStatementBody Body)> Procedures() =>
        !TableExists("__procedures") ? new() : Sqlite.Query(Connection, "SELECT name, definition FROM __procedures ORDER BY name")
            .Select(r => ((string)r[0], (ProcedureStatementBody)Parse((string)r[1]).Batches[0].Statements[0])).ToList();

    /// <summary>
    /// Names starting with two underscores are left out of every catalog view, so a user table
    /// named that way is hidden here, unlike in SQL Server.
    /// </summary>
    List<(string Name, bool View)> UserTables() =>
        Sqlite.Query(Connection, "SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite_%' AND name NOT LIKE '\\_\\_%' ESCAPE '\\' ORDER BY name")
            .Select(r => ((string)r[0], (string)r[1] == "view")).ToList();

    // ---- properties, global variables, session functions --------------------------------------

    public object ServerProperty(string name) => name.ToLowerInvariant() switch
    {
        "engineedition" => 4L, // the stand-in keeps each database in one file, as SQL Server Express does
        "edition" => "Express Edition (64-bit)",
        "productversion" => "15.0.2000.5",
        "productlevel" => "RTM",
        "machinename" or "servername" => Environment.MachineName,
        "collation" => "SQL_Latin1_General_CP1_CI_AS",
        "isclustered" or "isintegratedsecurityonly" or "isfulltextinstalled" => 0L,
        "processid" => (long)Environment.ProcessId,
        _ => DBNull.Value,
    };

    public object GlobalVariable(string name, Scope scope) => name.ToUpperInvariant() switch
    {
        "@@IDENTITY" => lastIdentity,
        "@@ROWCOUNT" => rowCount,
        "@@FETCH_STATUS" => (long)fetchStatus,
        "@@ERROR" => (long)(scope.Error?.Number ?? 0),
        "@@SPID" => (long)Spid,
        "@@TRANCOUNT" => (long)transactionCount,
        "@@VERSION" => "Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 Express Edition (64-bit): stand-in over SQLite",
        "@@SERVERNAME" => Environment.MachineName,
        "@@SERVICENAME" => "MSSQLSERVER",
        "@@LANGUAGE" => "us_english",
        "@@DATEFIRST" => 7L,
        "@@NESTLEVEL" => scope.Nested ? 1L : 0L,
        "@@MAX_PRECISION" => 38L,
        _ => throw new SqlError(137, $"Must declare the scalar variable \"{name}\"."),
    };

    /// <summary>
    /// ERROR_LINE is always 1 when an error is set. Any unmatched function name, not only the login
    /// functions, returns the session's User.
    /// </summary>
    public object SessionFunction(string name, object[] arguments, Scope scope) => name.ToUpperInvariant() switch
    {
        "SCOPE_IDENTITY" => lastIdentity,
        "IDENT_CURRENT" => IdentityColumn(Convert.ToString(arguments[0])) is string column
            ? Scalar($"SELECT MAX({Translator.Quote(column)}) FROM {Translator.Quote(Convert.ToString(arguments[0]))}", new()) : DBNull.Value,
        "ERROR_MESSAGE" => (object)scope.Error?.Message ?? DBNull.Value,
        "ERROR_NUMBER" => scope.Error == null ? DBNull.Value : scope.Error.Number,
        "ERROR_SEVERITY" => scope.Error == null ? DBNull.Value : (long)scope.Error.Class,
        "ERROR_STATE" => scope.Error == null ? DBNull.Value : (long)scope.Error.State,
        "ERROR_LINE" => scope.Error == null ? DBNull.Value : 1L,
        "ERROR_PROCEDURE" => (object)scope.Procedure ?? DBNull.Value,
        "USER_NAME" => "dbo",
        "HOST_NAME" => Host,
        "APP_NAME" => App,
        _ => User,
    };

    /// <summary>
    /// Only the last part of the name is looked up, so database and schema parts are ignored,
    /// unlike SQL Server's OBJECT_ID. Ids are built from rowids: temporary tables add 500000 and
    /// procedures add 1000000, so a procedure at rowid 3 gives 1000003.
    /// </summary>
    public object ObjectId(string name)
    {
        var parts = NameParts(name);
        string table = parts[^1];
        var row = Sqlite.Query(Connection, "SELECT rowid FROM sqlite_master WHERE name = @n COLLATE NOCASE AND type IN ('table', 'view')", ("@n", table)).FirstOrDefault();
        if (row == null && table.StartsWith('#'))
            row = Sqlite.Query(Connection, "SELECT rowid + 500000 FROM temp.sqlite_master WHERE name = @n COLLATE NOCASE", ("@n", table)).FirstOrDefault();
        if (row == null && TableExists("__procedures"))
            row = Sqlite.Query(Connection, "SELECT rowid + 1000000 FROM __procedures WHERE name = @n", ("@n", table)).FirstOrDefault();
        return row == null ? DBNull.Value : row[0];
    }
}
