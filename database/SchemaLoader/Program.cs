// Creates a database on a SQL Server (or the stand-in at stubs/sqlserver) and runs T-SQL script
// files into it through SqlClient, one batch per GO line, as any client would.
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace SchemaLoader
{
    internal static class Program
    {
        private const string Usage =
            "Usage: SchemaLoader [--replace] <server> <database> <file.sql> [<file.sql> ...]\n" +
            "  <server>   a connection string (with its credentials), or host,port (user sa, password AccessControl1)\n" +
            "  --replace  drop the database first if it exists\n" +
            "The database is created when missing; each file is run batch by batch, batches separated by GO lines.";

        /// <summary>
        /// Multiline makes ^ and $ match at line ends, so GO splits only when it stands alone on
        /// its line; the trailing \s* also takes a \r, so CRLF files split the same way, and
        /// IgnoreCase accepts go or Go.
        /// </summary>
        private static readonly Regex BatchSeparator = new Regex(@"^\s*GO\s*$", RegexOptions.IgnoreCase | RegexOptions.Multiline);

        private static int Main(string[] args)
        {
            // --replace counts only as the very first argument; anywhere else it is taken as a
            // server, database or file name.
            bool replace = args.Length > 0 && args[0] == "--replace";
            string[] arguments = replace ? args.Skip(1).ToArray() : args;
            // Exit code 2 is kept for a usage error, 1 for any failure while running, and 0 for
            // success.
            if (arguments.Length < 3)
            {
                Console.Error.WriteLine(Usage);
                return 2;
            }

            string server = arguments[0];
            string database = arguments[1];
            string[] files = arguments.Skip(2).ToArray();

            // A value containing '=' is read as a full connection string; otherwise it becomes the
            // data source, for example localhost,1433, with the built-in sa login.
            SqlConnectionStringBuilder connection = server.Contains("=")
                ? new SqlConnectionStringBuilder(server)
                : new SqlConnectionStringBuilder { DataSource = server, UserID = "sa", Password = "AccessControl1" };
            // Integrated security is turned off even when the given connection string turns it on.
            connection.IntegratedSecurity = false;
            // With pooling off, closing a connection ends its server session instead of leaving it
            // idle in a pool.
            connection.Pooling = false;

            try
            {
                // The target may not exist yet, so the check and CREATE run from master; the same
                // builder is then pointed at the target database for the scripts.
                connection.InitialCatalog = "master";
                CreateDatabase(connection.ConnectionString, database, replace);

                connection.InitialCatalog = database;
                // Files run in the order given. An exception in any file stops the rest, and the
                // database created above stays.
                foreach (string file in files)
                {
                    int batches = RunScript(connection.ConnectionString, file);
                    Console.WriteLine("{0}: {1} batches run in {2}", file, batches, database);
                }
                return 0;
            }
            catch (Exception ex)
            {
                // Only the message is printed; RunScript has already added the file, batch number
                // and first statement to it.
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        private static void CreateDatabase(string masterConnectionString, string database, bool replace)
        {
            using (SqlConnection connection = new SqlConnection(masterConnectionString))
            {
                connection.Open();
                bool exists;
                using (SqlCommand command = new SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @name", connection))
                {
                    command.Parameters.AddWithValue("@name", database);
                    exists = Convert.ToInt32(command.ExecuteScalar()) > 0;
                }

                // DDL cannot take the name as a parameter, so it is bracket-quoted with ] doubled:
                // my]db becomes [my]]db].
                string quotedName = "[" + database.Replace("]", "]]") + "]";
                if (exists && replace)
                {
                    Execute(connection, "DROP DATABASE " + quotedName);
                    Console.WriteLine("Dropped database {0}", database);
                    exists = false;
                }
                // After a drop, exists is false, so the database is created again; an existing
                // database without --replace is kept, and the scripts run into it.
                if (!exists)
                {
                    Execute(connection, "CREATE DATABASE " + quotedName);
                    Console.WriteLine("Created database {0}", database);
                }
            }
        }

        /// <summary>
        /// Drops whitespace-only pieces, such as the text after a final GO. All batches of one file
        /// share one connection, so session settings and temp tables carry from one batch to the
        /// next. Returns the number of batches run.
        /// </summary>
        private static int RunScript(string connectionString, string file)
        {
            string[] batches = BatchSeparator.Split(File.ReadAllText(file))
                .Where(batch => batch.Trim().Length > 0)
                .ToArray();

            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                for (int i = 0; i < batches.Length; i++)
                {
                    try
                    {
                        Execute(connection, batches[i]);
                    }
                    catch (SqlException ex)
                    {
                        // Builds the error text from the first non-blank line that is not a --
                        // comment: for "-- tables" followed by "CREATE TABLE T (...)", it takes
                        // CREATE TABLE T (...).
                        string firstStatement = batches[i].Split('\n').Select(line => line.Trim())
                            .First(line => line.Length > 0 && !line.StartsWith("--"));
                        // i + 1 gives a 1-based batch number, and the SqlException is kept as the
                        // inner exception.
                        throw new InvalidOperationException(string.Format("{0}, batch {1} ({2}): {3}", file, i + 1, firstStatement, ex.Message), ex);
                    }
                }
            }
            return batches.Length;
        }

        private static void Execute(SqlConnection connection, string sql)
        {
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.ExecuteNonQuery();
            }
        }
    }
}
