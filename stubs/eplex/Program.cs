// E-Plex lock gateway stand-in (a device these machines lack). The web queues commands for E-Plex
// locks in table EPlexCommand of database Aurora; this program carries them out as a gateway would
// and writes back what the web reads: the lock's DeviceStatus.ArmedStatus (1 locked, 2 unlocked),
// EPlexDoor.LockDownStatus (2 locked down, 3 not), Dirty cleared by a sync, and one Alarm row (a
// transaction with the lock's ID in AccessType_ID) for each thing it did. A lock without a gateway
// (EPlexDoor.HasGateway 0) is out of reach: its commands fail (Status 20). It prints one line per
// command.
//
//   mono stubs/eplex/bin/Debug/net48/EPlexGateway.exe [--server 127.0.0.1,14330] [--poll-ms 1000]
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading;
using System.Threading.Tasks;

namespace EPlexGateway
{
    static class Program
    {
        // EPlexCommand.Command values, as the web's Valvivio.EPlexCommand.
        const int Lock = 0, Unlock = 1, Pulse = 2, Sync = 3, SyncClock = 4, LockDown = 5;
        // Alarm.TransType values (the comms service's TransactionType).
        const int DoorLockedManual = 11, DoorUnlockedManual = 12, DoorLockedAuto = 16, EndCommunications = 333,
            SetTime = 336, DisableLockoutMode = 351, IndividualLockdown = 390;
        const int Locked = 1, Unlocked = 2, LockedDown = 2, NotLockedDown = 3, LockingDown = 4;

        static string connectionString;

        static int Main(string[] args)
        {
            string server = "127.0.0.1,14330";
            int pollMilliseconds = 1000;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--server" && i + 1 < args.Length) server = args[++i];
                else if (args[i] == "--poll-ms" && i + 1 < args.Length) pollMilliseconds = int.Parse(args[++i]);
                else { Console.Error.WriteLine("usage: EPlexGateway [--server HOST,PORT] [--poll-ms N]"); return 2; }
            }
            connectionString = $"Data Source={server};Initial Catalog=Aurora;User ID=sa;Password=AccessControl1;Integrated Security=False";
            Console.WriteLine($"E-Plex gateway stand-in on database Aurora at {server}");
            while (true)
            {
                try
                {
                    foreach (DataRow command in Query("SELECT c.ID, c.Command, c.Value, e.ID AS Door_ID, e.Site_ID, e.Name, e.Number, e.HasGateway, e.UnlockTime " +
                                                      "FROM EPlexCommand c INNER JOIN EPlexDoor e ON e.ID = c.EPlexDoor_ID WHERE c.Status = 1 ORDER BY c.DateCreated").Rows)
                        Carry(command);
                }
                catch (SqlException ex) { Console.WriteLine($"database: {ex.Message}"); }
                Thread.Sleep(pollMilliseconds);
            }
        }

        static void Carry(DataRow command)
        {
            var door = (Guid)command["Door_ID"];
            int kind = (int)command["Command"], value = command["Value"] is int number ? number : 0;
            bool reached = (bool)command["HasGateway"];
            if (reached)
            {
                switch (kind)
                {
                    case Lock: Report(command, Locked, DoorLockedManual); break;
                    case Unlock: Report(command, Unlocked, DoorUnlockedManual); break;
                    case Pulse:
                        Report(command, Unlocked, DoorUnlockedManual);
                        Task.Delay((int)command["UnlockTime"] * 1000).ContinueWith(_ => Report(command, Locked, DoorLockedAuto));
                        break;
                    case Sync:
                        Execute("UPDATE EPlexDoor SET Dirty = 0 WHERE ID = @p0", door);
                        Report(command, 0, EndCommunications);
                        break;
                    case SyncClock: Report(command, 0, SetTime); break;
                    case LockDown:
                        bool lockDown = value == LockedDown || value == LockingDown;
                        Execute("UPDATE EPlexDoor SET LockDownStatus = @p0 WHERE ID = @p1", lockDown ? LockedDown : NotLockedDown, door);
                        Report(command, lockDown ? Locked : 0, lockDown ? IndividualLockdown : DisableLockoutMode);
                        break;
                    default: reached = false; break;
                }
            }
            Execute("UPDATE EPlexCommand SET Status = @p0, DateCompleted = GETUTCDATE() WHERE ID = @p1", reached ? 10 : 20, command["ID"]);
            Console.WriteLine($"{DateTime.Now:HH:mm:ss} {command["Name"]}: command {kind} ({value}) {(reached ? "done" : "failed: no gateway reaches the lock")}");
        }

        /// <summary>The lock's new armed status (0: unchanged) and the transaction that tells of it.</summary>
        static void Report(DataRow command, int armedStatus, int transactionType)
        {
            var door = (Guid)command["Door_ID"];
            if (armedStatus != 0 && Execute("UPDATE DeviceStatus SET ArmedStatus = @p0, ArmedStatusUpdateOn = GETUTCDATE() WHERE Device_ID = @p1", armedStatus, door) == 0)
                Execute("INSERT INTO DeviceStatus (Device_ID, Status, ArmedStatus, ArmedStatusUpdateOn) VALUES (@p0, 0, @p1, GETUTCDATE())", door, armedStatus);
            Execute("INSERT INTO Alarm (ID, Type, [DateTime], Status, Site_ID, TransType, AccessType_ID, Location, Device_Number) VALUES (NEWID(), 1, @p0, 'N', @p1, @p2, @p3, @p4, @p5)",
                DateTime.UtcNow, command["Site_ID"], transactionType, door, command["Name"], command["Number"]);
        }

        static int Execute(string sql, params object[] values)
        {
            using (var connection = new SqlConnection(connectionString))
            using (var sqlCommand = Command(sql, connection, values))
            {
                connection.Open();
                return sqlCommand.ExecuteNonQuery();
            }
        }

        static DataTable Query(string sql, params object[] values)
        {
            using (var connection = new SqlConnection(connectionString))
            using (var sqlCommand = Command(sql, connection, values))
            {
                connection.Open();
                var table = new DataTable();
                using (var reader = sqlCommand.ExecuteReader()) table.Load(reader);
                return table;
            }
        }

        static SqlCommand Command(string sql, SqlConnection connection, object[] values)
        {
            var sqlCommand = new SqlCommand(sql, connection);
            for (int i = 0; i < values.Length; i++) sqlCommand.Parameters.AddWithValue("@p" + i, values[i]);
            return sqlCommand;
        }
    }
}
