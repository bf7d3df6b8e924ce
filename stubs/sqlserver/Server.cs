// Stand-in for SQL Server: the listener, the sessions and the catalog of databases, each database
// kept in one SQLite file. Start: dotnet run --project stubs/sqlserver -- --port 14330 --data <folder>
using System.Net;
using System.Net.Sockets;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] args)
    {
        int port = 14330;
        string data = Path.Combine(Path.GetTempPath(), "sqlserver-standin");
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--data": data = args[i + 1]; break;
                default: Console.Error.WriteLine($"unknown option {args[i]}"); return 2;
            }
        }
        var server = new Server(Path.GetFullPath(data)) { Port = port };
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, data in {server.DataFolder}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var connection = new TdsConnection(client, server);
            new Thread(connection.Run) { IsBackground = true }.Start();
        }
    }
}

/// <summary>A database as the catalog knows it.</summary>
sealed record DatabaseInfo(int Id, string Name, string DataFile, string LogFile, int State, string UserAccess, string Recovery, string Created, string DataName, string LogName);

sealed class Server
{
    public string DataFolder { get; }
    public int Port { get; init; }
    readonly object gate = new();
    readonly List<TdsConnection> connections = new();
    int nextSpid = 51;

    public Server(string dataFolder)
    {
        DataFolder = dataFolder;
        Directory.CreateDirectory(FilesFolder);
        Directory.CreateDirectory(Path.Combine(dataFolder, "BACKUP"));
        using var master = Open(MasterFile);
        Sqlite.Execute(master, "CREATE TABLE IF NOT EXISTS __databases (id INTEGER PRIMARY KEY, name NVARCHAR(128) COLLATE NOCASE UNIQUE, " +
            "datafile NVARCHAR(260), logfile NVARCHAR(260), state INT DEFAULT 0, user_access NVARCHAR(20) DEFAULT 'MULTI_USER', " +
            "recovery NVARCHAR(20) DEFAULT 'FULL', created NVARCHAR(30), dataname NVARCHAR(128), logname NVARCHAR(128))");
        if (Find("master") == null) Register("master", MasterFile, null);
        if (Find("msdb") == null)
        {
            string msdb = Path.Combine(FilesFolder, "msdb.mdf");
            using (var connection = Open(msdb)) Session.CreateMsdbTables(connection);
            Register("msdb", msdb, null);
        }
    }

    /// <summary>Database files live in Data below the data folder, backups in BACKUP, as in a SQL Server install.</summary>
    string FilesFolder => Path.Combine(DataFolder, "Data");
    string MasterFile => Path.Combine(FilesFolder, "master.mdf");

    public static SqliteConnection Open(string file)
    {
        var connection = new SqliteConnection(new SqliteConnectionStringBuilder
        {
            DataSource = file, Pooling = false, DefaultTimeout = 30,
        }.ToString());
        connection.Open();
        Sqlite.Execute(connection, "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=30000;");
        return connection;
    }

    T Master<T>(Func<SqliteConnection, T> action)
    {
        lock (gate)
        {
            using var connection = Open(MasterFile);
            return action(connection);
        }
    }

    public List<DatabaseInfo> Databases() => Master(c =>
        Sqlite.Query(c, "SELECT id, name, datafile, logfile, state, user_access, recovery, created, dataname, logname FROM __databases ORDER BY id").Select(r =>
            new DatabaseInfo(Convert.ToInt32(r[0]), (string)r[1], (string)r[2], r[3] as string, Convert.ToInt32(r[4]), (string)r[5], (string)r[6], r[7] as string,
                r[8] as string ?? (string)r[1], r[9] as string ?? r[1] + "_log")).ToList());

    public DatabaseInfo Find(string name) => Databases().FirstOrDefault(d => d.Name.Equals(name, StringComparison.OrdinalIgnoreCase));

    public DatabaseInfo Get(string name) => Find(name) ?? throw new SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");

    void Register(string name, string dataFile, string logFile, string dataName = null, string logName = null) => Master(c => Sqlite.Execute(c,
        "INSERT INTO __databases (name, datafile, logfile, created, dataname, logname) VALUES (@n, @d, @l, @c, @dn, @ln)",
        ("@n", name), ("@d", dataFile), ("@l", logFile), ("@c", Values.FormatDate(DateTime.Now)), ("@dn", dataName), ("@ln", logName)));

    void Unregister(string name) => Master(c => Sqlite.Execute(c, "DELETE FROM __databases WHERE name = @n", ("@n", name)));

    public void SetOption(string name, string column, object value)
    {
        Get(name);
        Master(c => Sqlite.Execute(c, $"UPDATE __databases SET {column} = @v WHERE name = @n", ("@v", value), ("@n", name)));
    }

    /// <summary>Maps a file name a client gives (maybe a Windows path) onto this machine.</summary>
    public string MapPath(string path)
    {
        if (string.IsNullOrEmpty(path)) return path;
        string unix = path.Replace('\\', '/');
        // A Windows drive path such as a file under C: is cut down to its file name and put in the
        // Data folder, so any directory the client gives is dropped, unlike SQL Server, which uses
        // the full path as given.
        if (unix.Length >= 2 && unix[1] == ':') return Path.Combine(FilesFolder, Path.GetFileName(unix));
        return Path.GetFullPath(Path.IsPathRooted(unix) ? unix : Path.Combine(DataFolder, unix));
    }

    public void CreateDatabase(string name, string dataFile, string logFile, string dataName = null, string logName = null)
    {
        if (Find(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        dataFile = MapPath(dataFile) ?? Path.Combine(FilesFolder, name + ".mdf");
        logFile = MapPath(logFile) ?? Path.Combine(FilesFolder, name + "_log.ldf");
        foreach (var file in new[] { dataFile, logFile })
        {
            if (File.Exists(file)) throw new SqlError(5170, $"Cannot create file '{file}' because it already exists. Change the file path or the file name, and retry the operation.");
            if (!Directory.Exists(Path.GetDirectoryName(file)))
                throw new SqlError(5133, $"Directory lookup for the file \"{file}\" failed with the operating system error 2(The system cannot find the file specified.).");
        }
        using (Open(dataFile)) { }
        // The log file is only an empty placeholder, and all data goes into the SQLite file,
        // whereas SQL Server writes a real transaction log.
        File.WriteAllBytes(logFile, Array.Empty<byte>());
        Register(name, dataFile, logFile, dataName, logName);
    }

    /// <summary>Throws unless no other session uses the database.</summary>
    public void RequireExclusive(string name, Session self, int error, string message)
    {
        if (Sessions().Any(s => s != self && s.UsesDatabase(name))) throw new SqlError(error, message);
    }

    public void KillUsers(string name, Session self)
    {
        foreach (var connection in ConnectionsSnapshot())
            if (connection.Session != null && connection.Session != self && connection.Session.UsesDatabase(name)) connection.Close();
        for (int i = 0; i < 50 && Sessions().Any(s => s != self && s.UsesDatabase(name)); i++) Thread.Sleep(20);
    }

    public void DropDatabase(string name, Session self, bool deleteFiles)
    {
        var database = Get(name);
        if (name.Equals("master", StringComparison.OrdinalIgnoreCase) || name.Equals("msdb", StringComparison.OrdinalIgnoreCase))
            throw new SqlError(3708, $"Cannot drop the database '{name}' because it is a system database.");
        if (self.Database.Equals(name, StringComparison.OrdinalIgnoreCase))
            throw new SqlError(3702, $"Cannot drop database \"{name}\" because it is currently in use.");
        RequireExclusive(name, self, 3702, $"Cannot drop database \"{name}\" because it is currently in use.");
        self.CloseDatabase(name);
        Unregister(name);
        if (!deleteFiles) return;
        foreach (var file in new[] { database.DataFile, database.LogFile, database.DataFile + "-wal", database.DataFile + "-shm" })
            if (file != null && File.Exists(file)) File.Delete(file);
    }

    public void AttachDatabase(string name, string dataFile, string logFile)
    {
        if (Find(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
        dataFile = MapPath(dataFile);
        if (!File.Exists(dataFile)) throw new SqlError(5120, $"Unable to open the physical file \"{dataFile}\". Operating system error 2: \"2(The system cannot find the file specified.)\".");
        logFile = MapPath(logFile) ?? Path.ChangeExtension(dataFile, null) + "_log.ldf";
        if (!File.Exists(logFile)) File.WriteAllBytes(logFile, Array.Empty<byte>());
        Register(name, dataFile, logFile);
    }

    public void Backup(string name, string target, Session self)
    {
        var database = Get(name);
        target = MapPath(target);
        // An existing backup file is deleted and replaced, unlike SQL Server, whose default
        // (NOINIT) adds a new backup set to the existing media.
        if (File.Exists(target)) File.Delete(target);
        using var source = Open(database.DataFile);
        using var destination = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = target, Pooling = false }.ToString());
        destination.Open();
        source.BackupDatabase(destination);
        // The page count is the data file size divided by 8192, with a minimum of 1, and no pages
        // are actually counted; for example, a 40000-byte file reports 4 pages.
        self.Info(3014, $"BACKUP DATABASE successfully processed {Math.Max(1, new FileInfo(database.DataFile).Length / 8192)} pages.");
    }

    public void Restore(string name, string source, Session self)
    {
        source = MapPath(source);
        if (!File.Exists(source)) throw new SqlError(3201, $"Cannot open backup device '{source}'. Operating system error 2(The system cannot find the file specified.).");
        var database = Find(name);
        if (database == null)
        {
            CreateDatabase(name, null, null);
            database = Get(name);
        }
        RequireExclusive(name, self, 3101, "Exclusive access could not be obtained because the database is in use.");
        self.CloseDatabase(name);
        using (var backup = Open(source))
        {
            File.Delete(database.DataFile);
            foreach (var extra in new[] { "-wal", "-shm" }) if (File.Exists(database.DataFile + extra)) File.Delete(database.DataFile + extra);
            using var destination = Open(database.DataFile);
            // Restore overwrites the registered data file with the SQLite copy and leaves the log
            // file untouched, unlike SQL Server, which restores both data and log files and lets
            // the client move them to other paths.
            backup.BackupDatabase(destination);
        }
        self.Info(3014, "RESTORE DATABASE successfully processed.");
    }

    public Session OpenSession(TdsConnection connection, string user, string host, string app, string database)
    {
        var info = Find(database) ?? throw new SqlError(4060, $"Cannot open database \"{database}\" requested by the login. The login failed.");
        lock (gate) connections.Add(connection);
        return new Session(this, NewSpid(), user, host, app, info.Name);
    }

    public int NewSpid()
    {
        lock (gate) return nextSpid++;
    }

    public void Remove(TdsConnection connection)
    {
        lock (gate) connections.Remove(connection);
    }

    List<TdsConnection> ConnectionsSnapshot()
    {
        lock (gate) return connections.ToList();
    }

    public List<Session> Sessions() => ConnectionsSnapshot().Select(c => c.Session).Where(s => s != null).ToList();

    public void Kill(int spid, Session self)
    {
        if (spid == self.Spid) throw new SqlError(6104, "Cannot use KILL to kill your own process.");
        var connection = ConnectionsSnapshot().FirstOrDefault(c => c.Session?.Spid == spid)
            ?? throw new SqlError(6106, $"Process ID {spid} is not an active process ID.");
        connection.Close();
    }
}

/// <summary>Small helpers over Microsoft.Data.Sqlite.</summary>
static class Sqlite
{
    public static SqliteCommand Command(SqliteConnection connection, string sql, params (string Name, object Value)[] parameters)
    {
        var command = connection.CreateCommand();
        command.CommandText = sql;
        foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value ?? DBNull.Value);
        return command;
    }

    public static int Execute(SqliteConnection connection, string sql, params (string Name, object Value)[] parameters)
    {
        using var command = Command(connection, sql, parameters);
        return command.ExecuteNonQuery();
    }

    public static object Scalar(SqliteConnection connection, string sql, params (string Name, object Value)[] parameters)
    {
        using var command = Command(connection, sql, parameters);
        return command.ExecuteScalar();
    }

    public static List<object[]> Query(SqliteConnection connection, string sql, params (string Name, object Value)[] parameters)
    {
        using var command = Command(connection, sql, parameters);
        using var reader = command.ExecuteReader();
        return ReadAll(reader);
    }

    public static List<object[]> ReadAll(SqliteDataReader reader)
    {
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[reader.FieldCount];
            reader.GetValues(row);
            rows.Add(row);
        }
        return rows;
    }
}
