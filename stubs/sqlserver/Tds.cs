// Stand-in for SQL Server: the TDS side (packets, PRELOGIN, LOGIN7, SQL batch, RPC, transaction
// requests, and the response tokens SqlClient reads). Protocol as System.Data.SqlClient speaks it.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

/// <summary>An error raised as a SQL Server error, sent to the client as an ERROR token.</summary>
sealed class SqlError : Exception
{
    public int Number { get; }
    public byte Class { get; }
    public byte State { get; }
    public SqlError(int number, string message, byte severity = 16, byte state = 1) : base(message)
    {
        Number = number;
        Class = severity;
        State = state;
    }
}

/// <summary>The column types the stand-in sends.</summary>
enum SqlType { Int, SmallInt, TinyInt, BigInt, Bit, Decimal, Float, NVarChar, Guid, DateTime, VarBinary }

sealed record TypeInfo(SqlType Type, byte Precision = 38, byte Scale = 0, int Length = -1)
{
    public static readonly TypeInfo Int = new(SqlType.Int);
    public static readonly TypeInfo BigInt = new(SqlType.BigInt);
    public static readonly TypeInfo Float = new(SqlType.Float);
    public static readonly TypeInfo NVarChar = new(SqlType.NVarChar);
    public static readonly TypeInfo Guid = new(SqlType.Guid);
    public static readonly TypeInfo DateTime = new(SqlType.DateTime);
    public static readonly TypeInfo VarBinary = new(SqlType.VarBinary);
    public static readonly TypeInfo Bit = new(SqlType.Bit);
}

sealed record ResultColumn(string Name, TypeInfo Type);

/// <summary>Builds the token stream of one response and sends it in packets.</summary>
class TdsWriter
{
    /// <summary>
    /// Every string column, string return value and collation change sends this one fixed
    /// collation, where SQL Server sends the collation of the column or database in question.
    /// </summary>
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly MemoryStream buffer = new();
    int lastDonePosition = -1;

    public bool HasOutput => buffer.Length > 0;

    void Byte(int value) => buffer.WriteByte((byte)value);
    void UShort(int value) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, (ushort)value); buffer.Write(b); }
    void Int(int value) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(b, value); buffer.Write(b); }
    void Long(long value) { Span<byte> b = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(b, value); buffer.Write(b); }
    void Bytes(byte[] value) => buffer.Write(value);
    void BVarChar(string value) { Byte(value.Length); Bytes(Encoding.Unicode.GetBytes(value)); }
    void UsVarChar(string value) { UShort(value.Length); Bytes(Encoding.Unicode.GetBytes(value)); }

    /// <summary>A token whose 2-byte length is filled in once its body is written.</summary>
    void Sized(int token, Action body)
    {
        Byte(token);
        long lengthAt = buffer.Position;
        UShort(0);
        body();
        long end = buffer.Position;
        buffer.Position = lengthAt;
        UShort((int)(end - lengthAt - 2));
        buffer.Position = end;
    }

    public void EnvChange(int type, string newValue, string oldValue) =>
        Sized(0xE3, () => { Byte(type); BVarChar(newValue); BVarChar(oldValue); });

    public void EnvChangeBytes(int type, byte[] newValue, byte[] oldValue) =>
        Sized(0xE3, () => { Byte(type); Byte(newValue.Length); Bytes(newValue); Byte(oldValue.Length); Bytes(oldValue); });

    public void CollationChange() => EnvChangeBytes(7, Collation, Array.Empty<byte>());

    public void LoginAck()
    {
        Sized(0xAD, () =>
        {
            Byte(1);
            Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            // The server name and the program version in this acknowledgement are fixed values,
            // where SQL Server reports its own edition and build.
            BVarChar("Microsoft SQL Server");
            Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
        });
    }

    public virtual void Message(bool error, int number, byte state, byte severity, string text, string procedure, int line)
    {
        Sized(error ? 0xAA : 0xAB, () =>
        {
            Int(number);
            Byte(state);
            Byte(severity);
            UsVarChar(text.Length > 4000 ? text[..4000] : text);
            BVarChar(Environment.MachineName);
            BVarChar(procedure ?? "");
            Int(line);
        });
    }

    public virtual void Done(int token, int status, int command, long count)
    {
        Byte(token);
        lastDonePosition = (int)buffer.Position;
        UShort(status);
        UShort(command);
        Long(count);
    }

    public void ReturnStatus(int value) { Byte(0x79); Int(value); }

    public void ReturnValue(int ordinal, string name, TypeInfo type, object value)
    {
        Byte(0xAC);
        UShort(ordinal);
        BVarChar(name);
        Byte(1);
        Int(0);
        UShort(0);
        WriteTypeInfo(type);
        WriteValue(type, value);
    }

    public virtual void ColumnMetadata(IReadOnlyList<ResultColumn> columns)
    {
        Byte(0x81);
        UShort(columns.Count);
        foreach (var column in columns)
        {
            Int(0);
            // Every column is marked nullable and never as an identity column, whatever the source
            // defines, unlike SQL Server, which flags NOT NULL and identity columns in its
            // metadata.
            UShort(0x0001 | 0x0008);
            WriteTypeInfo(column.Type);
            BVarChar(column.Name.Length > 128 ? column.Name[..128] : column.Name);
        }
    }

    public virtual void Row(IReadOnlyList<ResultColumn> columns, object[] values)
    {
        Byte(0xD1);
        for (int i = 0; i < columns.Count; i++) WriteValue(columns[i].Type, values[i]);
    }

    void WriteTypeInfo(TypeInfo type)
    {
        switch (type.Type)
        {
            case SqlType.TinyInt: Byte(0x26); Byte(1); break;
            case SqlType.SmallInt: Byte(0x26); Byte(2); break;
            case SqlType.Int: Byte(0x26); Byte(4); break;
            case SqlType.BigInt: Byte(0x26); Byte(8); break;
            case SqlType.Bit: Byte(0x68); Byte(1); break;
            // Decimals are always declared with 17 bytes, while SQL Server sends 5, 9, 13 or 17
            // according to the precision.
            case SqlType.Decimal: Byte(0x6A); Byte(17); Byte(type.Precision); Byte(type.Scale); break;
            case SqlType.Float: Byte(0x6D); Byte(8); break;
            case SqlType.Guid: Byte(0x24); Byte(16); break;
            case SqlType.DateTime: Byte(0x6F); Byte(8); break;
            // A string or binary column that is not max is always declared 8000 bytes long here,
            // while SQL Server declares the length the column was defined with.
            case SqlType.NVarChar: Byte(0xE7); UShort(IsMax(type) ? 0xFFFF : 8000); Bytes(Collation); break;
            case SqlType.VarBinary: Byte(0xA5); UShort(IsMax(type) ? 0xFFFF : 8000); break;
        }
    }

    static bool IsMax(TypeInfo type) => type.Length < 0 || type.Length > 8000;

    void WriteValue(TypeInfo type, object value)
    {
        bool isNull = value == null || value is DBNull;
        switch (type.Type)
        {
            case SqlType.TinyInt: case SqlType.SmallInt: case SqlType.Int: case SqlType.BigInt:
                if (isNull) { Byte(0); break; }
                long number = Convert.ToInt64(value);
                switch (type.Type)
                {
                    case SqlType.TinyInt: Byte(1); Byte((byte)number); break;
                    case SqlType.SmallInt: Byte(2); UShort((short)number); break;
                    case SqlType.Int: Byte(4); Int((int)number); break;
                    default: Byte(8); Long(number); break;
                }
                break;
            case SqlType.Bit:
                if (isNull) Byte(0); else { Byte(1); Byte(Convert.ToBoolean(value) ? 1 : 0); }
                break;
            case SqlType.Decimal:
                if (isNull) { Byte(0); break; }
                decimal scaled = decimal.Truncate(Math.Round(Math.Abs((decimal)value), type.Scale) * Pow10(type.Scale));
                int[] bits = decimal.GetBits(scaled);
                Byte(17);
                Byte((decimal)value < 0 ? 0 : 1);
                Int(bits[0]); Int(bits[1]); Int(bits[2]); Int(0);
                break;
            case SqlType.Float:
                if (isNull) Byte(0); else { Byte(8); Long(BitConverter.DoubleToInt64Bits((double)value)); }
                break;
            case SqlType.Guid:
                if (isNull) Byte(0); else { Byte(16); Bytes(((Guid)value).ToByteArray()); }
                break;
            case SqlType.DateTime:
                if (isNull) { Byte(0); break; }
                var date = (DateTime)value;
                var sinceBase = date - new DateTime(1900, 1, 1);
                int days = (int)Math.Floor(sinceBase.TotalDays);
                var time = date - new DateTime(1900, 1, 1).AddDays(days);
                int ticks = (int)Math.Round(time.Ticks / (TimeSpan.TicksPerSecond / 300.0));
                if (ticks >= 300 * 86400) { days++; ticks = 0; }
                Byte(8);
                Int(days);
                Int(ticks);
                break;
            case SqlType.NVarChar:
            case SqlType.VarBinary:
                byte[] data = isNull ? null : value as byte[] ?? Encoding.Unicode.GetBytes(value.ToString());
                if (!IsMax(type))
                {
                    if (data == null) UShort(0xFFFF); else { UShort(data.Length); Bytes(data); }
                }
                else if (data == null) Long(-1);
                else
                {
                    Long(data.Length);
                    if (data.Length > 0) { Int(data.Length); Bytes(data); }
                    Int(0);
                }
                break;
        }
    }

    static decimal Pow10(int scale)
    {
        decimal result = 1;
        for (int i = 0; i < scale; i++) result *= 10;
        return result;
    }

    /// <summary>Marks the last DONE token as the final one (or adds one) and sends the response.</summary>
    public void Send(Stream stream, int packetSize, int finalToken, bool error)
    {
        var data = buffer.GetBuffer();
        if (lastDonePosition >= 0 && lastDonePosition + 12 == buffer.Length && !error)
        {
            data[lastDonePosition] &= 0xFE;
            data[lastDonePosition - 1] = (byte)finalToken;
        }
        else Done(finalToken, error ? 0x02 : 0x00, 0, 0);
        data = buffer.GetBuffer();
        TdsConnection.SendPackets(stream, 0x04, data, (int)buffer.Length, packetSize);
        buffer.SetLength(0);
        lastDonePosition = -1;
    }
}

/// <summary>One client connection: reads requests and answers them.</summary>
sealed class TdsConnection
{
    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly Server server;
    int packetSize = 4096;
    public Session Session { get; private set; }

    public TdsConnection(TcpClient client, Server server)
    {
        this.client = client;
        this.server = server;
        stream = client.GetStream();
    }

    public void Close() => client.Close();

    public static void SendPackets(Stream stream, int type, byte[] data, int length, int packetSize)
    {
        int offset = 0, packetId = 1;
        do
        {
            int chunk = Math.Min(packetSize - 8, length - offset);
            var packet = new byte[chunk + 8];
            packet[0] = (byte)type;
            packet[1] = (byte)(offset + chunk >= length ? 1 : 0);
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), (ushort)packet.Length);
            packet[6] = (byte)packetId++;
            Array.Copy(data, offset, packet, 8, chunk);
            stream.Write(packet);
            offset += chunk;
        } while (offset < length);
        stream.Flush();
    }

    bool ReadExactly(byte[] target, int count)
    {
        int read = 0;
        while (read < count)
        {
            int n = stream.Read(target, read, count - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    (int Type, int Status, byte[] Payload)? ReadMessage()
    {
        var payload = new MemoryStream();
        var header = new byte[8];
        int type = 0, firstStatus = -1;
        while (true)
        {
            if (!ReadExactly(header, 8)) return null;
            type = header[0];
            if (firstStatus < 0) firstStatus = header[1];
            int length = BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2));
            var body = new byte[length - 8];
            if (!ReadExactly(body, body.Length)) return null;
            payload.Write(body);
            if ((header[1] & 0x01) != 0) return (type, firstStatus, payload.ToArray());
        }
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var message = ReadMessage();
                if (message == null) break;
                var (type, status, payload) = message.Value;
                if ((status & 0x18) != 0) Session?.Reset();
                switch (type)
                {
                    case 0x12: Prelogin(); break;
                    case 0x10: Login(payload); break;
                    case 0x01: Batch(payload); break;
                    case 0x03: Rpc(payload); break;
                    case 0x0E: TransactionRequest(payload); break;
                    case 0x06:
                        var writer = new TdsWriter();
                        writer.Done(0xFD, 0x20, 0, 0);
                        writer.Send(stream, packetSize, 0xFD, false);
                        break;
                }
            }
        }
        catch (IOException) { }
        catch (ObjectDisposedException) { }
        catch (SocketException) { }
        catch (Exception e) { Console.Error.WriteLine($"connection {Session?.Spid}: {e}"); }
        finally
        {
            Session?.Dispose();
            server.Remove(this);
            client.Close();
        }
    }

    void Prelogin()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator
        var options = new (int Token, byte[] Data)[]
        {
            (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }),
            (3, Array.Empty<byte>()), (4, new byte[] { 0 }),
        };
        var data = new MemoryStream();
        int offset = options.Length * 5 + 1;
        foreach (var (token, value) in options)
        {
            data.WriteByte((byte)token);
            data.WriteByte((byte)(offset >> 8)); data.WriteByte((byte)offset);
            data.WriteByte((byte)(value.Length >> 8)); data.WriteByte((byte)value.Length);
            offset += value.Length;
        }
        data.WriteByte(0xFF);
        foreach (var (_, value) in options) data.Write(value);
        SendPackets(stream, 0x04, data.ToArray(), (int)data.Length, packetSize);
    }

    static string LoginString(byte[] p, int at)
    {
        int offset = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(at));
        int length = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(at + 2));
        return Encoding.Unicode.GetString(p, offset, length * 2);
    }

    void Login(byte[] p)
    {
        int requestedSize = BinaryPrimitives.ReadInt32LittleEndian(p.AsSpan(8));
        // The LOGIN7 password is never read, so this stub checks no password, unlike SQL Server,
        // which refuses a wrong one with error 18456.
        string host = LoginString(p, 36), user = LoginString(p, 40), app = LoginString(p, 48), database = LoginString(p, 68);
        var writer = new TdsWriter();
        try
        {
            Session = server.OpenSession(this, user, host, app, string.IsNullOrEmpty(database) ? "master" : database);
        }
        catch (SqlError e)
        {
            writer.Message(true, e.Number, e.State, 14, e.Message, "", 1);
            writer.Message(true, 18456, 1, 14, $"Login failed for user '{user}'.", "", 1);
            writer.Send(stream, packetSize, 0xFD, true);
            return;
        }
        writer.EnvChange(1, Session.Database, "master");
        writer.Message(false, 5701, 2, 0, $"Changed database context to '{Session.Database}'.", "", 1);
        writer.CollationChange();
        writer.EnvChange(2, "us_english", "");
        writer.LoginAck();
        if (requestedSize >= 512 && requestedSize <= 32767)
        {
            writer.EnvChange(4, requestedSize.ToString(), packetSize.ToString());
        }
        writer.Send(stream, packetSize, 0xFD, false);
        if (requestedSize >= 512 && requestedSize <= 32767) packetSize = requestedSize;
    }

    static int SkipHeaders(byte[] p) => BinaryPrimitives.ReadInt32LittleEndian(p);

    void Respond(Action<TdsWriter> run, int finalToken, Func<string> request)
    {
        var writer = new TdsWriter();
        bool failed = false;
        lock (Session)
        {
            Session.Output = writer;
            try { run(writer); }
            catch (Exception e)
            {
                failed = true;
                var error = e as SqlError ?? new SqlError(50000, e.Message);
                // The line number sent with an error is always 1, where SQL Server reports the
                // line of the batch or procedure that raised it.
                writer.Message(true, error.Number, error.State, error.Class, error.Message, Session.ErrorProcedure ?? "", 1);
                Console.WriteLine($"spid {Session.Spid} error {error.Number}: {error.Message}\n    in: {request()}");
            }
            finally
            {
                Session.ErrorProcedure = null;
            }
        }
        writer.Send(stream, packetSize, finalToken, failed);
    }

    void Batch(byte[] p)
    {
        int start = SkipHeaders(p);
        string sql = Encoding.Unicode.GetString(p, start, p.Length - start);
        Respond(_ => Session.ExecuteBatch(sql), 0xFD, () => sql);
    }

    void TransactionRequest(byte[] p)
    {
        int at = SkipHeaders(p);
        int request = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(at));
        Respond(writer =>
        {
            var descriptor = BitConverter.GetBytes((long)Session.Spid);
            // Only begin, commit and rollback requests are handled; the isolation level,
            // transaction name and the commit-and-begin flags that SqlClient can send are not
            // read. The transaction descriptor is built from the spid instead of a server-issued
            // id, and SQL Server's save-point and other requests fail here with error 50000.
            switch (request)
            {
                case 5:
                    Session.BeginTransaction();
                    writer.EnvChangeBytes(8, descriptor, Array.Empty<byte>());
                    break;
                case 7:
                    Session.CommitTransaction();
                    writer.EnvChangeBytes(9, Array.Empty<byte>(), descriptor);
                    break;
                case 8:
                    Session.RollbackTransaction();
                    writer.EnvChangeBytes(10, Array.Empty<byte>(), descriptor);
                    break;
                default:
                    throw new SqlError(50000, $"Transaction manager request {request} is not supported.");
            }
        }, 0xFD, () => $"transaction request {request}");
    }

    void Rpc(byte[] p)
    {
        var calls = new List<RpcCall>();
        Respond(writer =>
        {
            var reader = new RpcReader(p, SkipHeaders(p));
            while (!reader.AtEnd)
            {
                calls.Add(reader.ReadCall());
                if (!reader.AtEnd && (reader.Peek == 0xFF || reader.Peek == 0x80)) reader.Skip(1);
            }
            foreach (var call in calls)
            {
                int status = Session.ExecuteRpc(call);
                writer.ReturnStatus(status);
                for (int i = 0; i < call.Parameters.Count; i++)
                {
                    var parameter = call.Parameters[i];
                    if (parameter.Output) writer.ReturnValue(i, parameter.Name, parameter.Type, parameter.Value);
                }
                writer.Done(0xFE, 0x01, 0xE0, 0);
            }
        }, 0xFE, () => string.Join("; ", calls.Select(c => c.Procedure == "sp_executesql" && c.Parameters.Count > 0 ? c.Parameters[0].Value?.ToString() : c.Procedure)));
    }
}

sealed class RpcParameter
{
    public string Name;
    public bool Output;
    public TypeInfo Type;
    public object Value;
}

sealed record RpcCall(string Procedure, List<RpcParameter> Parameters);

/// <summary>Reads RPC requests: procedure name or id, then parameters with TYPE_INFO and values.</summary>
sealed class RpcReader
{
    readonly byte[] p;
    int at;
    public RpcReader(byte[] payload, int start) { p = payload; at = start; }
    public bool AtEnd => at >= p.Length;
    public int Peek => p[at];
    public void Skip(int count) => at += count;

    int Byte() => p[at++];
    int UShort() { int v = BinaryPrimitives.ReadUInt16LittleEndian(p.AsSpan(at)); at += 2; return v; }
    int Int() { int v = BinaryPrimitives.ReadInt32LittleEndian(p.AsSpan(at)); at += 4; return v; }
    long Long() { long v = BinaryPrimitives.ReadInt64LittleEndian(p.AsSpan(at)); at += 8; return v; }
    byte[] Bytes(int count) { var v = p.AsSpan(at, count).ToArray(); at += count; return v; }
    string Unicode(int chars) { var v = Encoding.Unicode.GetString(p, at, chars * 2); at += chars * 2; return v; }

    /// <summary>
    /// Only these procedure ids are known; any other id, such as the cursor-open ids SQL Server
    /// accepts, is read as the name "unknown".
    /// </summary>
    static readonly Dictionary<int, string> ProcedureIds = new()
    {
        [1] = "sp_cursor", [10] = "sp_executesql", [11] = "sp_prepare", [12] = "sp_execute", [13] = "sp_prepexec", [15] = "sp_unprepare",
    };

    public RpcCall ReadCall()
    {
        int nameLength = UShort();
        string name = nameLength == 0xFFFF ? ProcedureIds.GetValueOrDefault(UShort(), "unknown") : Unicode(nameLength);
        UShort();
        var parameters = new List<RpcParameter>();
        while (!AtEnd && Peek != 0xFF && Peek != 0x80)
        {
            var parameter = new RpcParameter { Name = Unicode(Byte()) };
            parameter.Output = (Byte() & 0x01) != 0;
            (parameter.Type, parameter.Value) = ReadTypedValue();
            parameters.Add(parameter);
        }
        return new RpcCall(name, parameters);
    }

    byte[] ReadPlp()
    {
        long total = Long();
        if (total == -1) return null;
        var data = new MemoryStream();
        for (int chunk = Int(); chunk != 0; chunk = Int()) data.Write(Bytes(chunk));
        return data.ToArray();
    }

    (TypeInfo, object) ReadTypedValue()
    {
        int type = Byte();
        switch (type)
        {
            case 0x30: return (new TypeInfo(SqlType.TinyInt), (long)Byte());
            case 0x34: return (new TypeInfo(SqlType.SmallInt), (long)(short)UShort());
            case 0x38: return (TypeInfo.Int, (long)Int());
            case 0x7F: return (TypeInfo.BigInt, Long());
            case 0x32: return (TypeInfo.Bit, (long)Byte());
            case 0x3E: return (TypeInfo.Float, BitConverter.Int64BitsToDouble(Long()));
            case 0x3D: return (TypeInfo.DateTime, ReadDateTime(8));
            case 0x1F: return (TypeInfo.NVarChar, DBNull.Value);
            case 0x26:
            {
                int max = Byte(), length = Byte();
                var info = max switch { 1 => new TypeInfo(SqlType.TinyInt), 2 => new TypeInfo(SqlType.SmallInt), 8 => TypeInfo.BigInt, _ => TypeInfo.Int };
                object value = length switch
                {
                    0 => DBNull.Value, 1 => (long)Byte(), 2 => (long)(short)UShort(), 4 => (long)Int(), _ => Long(),
                };
                return (info, value);
            }
            case 0x68: { Byte(); int length = Byte(); return (TypeInfo.Bit, length == 0 ? DBNull.Value : (long)Byte()); }
            case 0x6D:
            {
                Byte(); int length = Byte();
                object value = length switch { 0 => DBNull.Value, 4 => (double)BitConverter.Int32BitsToSingle(Int()), _ => BitConverter.Int64BitsToDouble(Long()) };
                return (TypeInfo.Float, value);
            }
            case 0x6E:
            {
                Byte(); int length = Byte();
                object value = length switch
                {
                    0 => DBNull.Value,
                    4 => Int() / 10000m,
                    _ => ((long)Int() << 32 | (uint)Int()) / 10000m,
                };
                return (new TypeInfo(SqlType.Decimal, 19, 4), value);
            }
            case 0x6A: case 0x6C:
            {
                Byte(); byte precision = (byte)Byte(), scale = (byte)Byte();
                int length = Byte();
                if (length == 0) return (new TypeInfo(SqlType.Decimal, precision, scale), DBNull.Value);
                bool positive = Byte() == 1;
                var magnitude = new System.Numerics.BigInteger(Bytes(length - 1), isUnsigned: true);
                decimal value = (decimal)magnitude;
                for (int i = 0; i < scale; i++) value /= 10;
                return (new TypeInfo(SqlType.Decimal, precision, scale), positive ? value : -value);
            }
            case 0x6F: { Byte(); int length = Byte(); return (TypeInfo.DateTime, length == 0 ? DBNull.Value : ReadDateTime(length)); }
            case 0x24: { Byte(); int length = Byte(); return (TypeInfo.Guid, length == 0 ? DBNull.Value : new Guid(Bytes(16))); }
            case 0x28: { int length = Byte(); return (TypeInfo.DateTime, length == 0 ? DBNull.Value : ReadDate()); }
            case 0x29: case 0x2A: case 0x2B:
            {
                int scale = Byte(), length = Byte();
                if (length == 0) return (TypeInfo.DateTime, DBNull.Value);
                int timeLength = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                var timeBytes = new byte[8];
                Array.Copy(Bytes(timeLength), timeBytes, timeLength);
                long ticks = BitConverter.ToInt64(timeBytes) * (long)Math.Pow(10, 7 - scale);
                DateTime value = type == 0x29 ? new DateTime(1900, 1, 1).AddTicks(ticks) : ReadDate().AddTicks(ticks);
                if (type == 0x2B) value = value.AddMinutes((short)UShort());
                return (TypeInfo.DateTime, value);
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
            {
                int max = UShort();
                bool text = type != 0xA5 && type != 0xAD, unicode = type == 0xE7 || type == 0xEF;
                if (text) Bytes(5);
                byte[] data;
                if (max == 0xFFFF) data = ReadPlp();
                else { int length = UShort(); data = length == 0xFFFF ? null : Bytes(length); }
                if (!text) return (new TypeInfo(SqlType.VarBinary, Length: max == 0xFFFF ? -1 : max), data == null ? DBNull.Value : data);
                // Non-Unicode text is always decoded as Latin-1, and the collation bytes skipped
                // above are ignored, whereas SQL Server decodes it with the code page of the sent
                // collation.
                object value = data == null ? DBNull.Value : (unicode ? Encoding.Unicode : Encoding.Latin1).GetString(data);
                return (new TypeInfo(SqlType.NVarChar, Length: max == 0xFFFF ? -1 : max), value);
            }
            case 0x63: case 0x23: case 0x22:
            {
                Int();
                if (type != 0x22) Bytes(5);
                int length = Int();
                byte[] data = length < 0 ? null : Bytes(length);
                if (type == 0x22) return (TypeInfo.VarBinary, data == null ? DBNull.Value : data);
                object value = data == null ? DBNull.Value : (type == 0x63 ? Encoding.Unicode : Encoding.Latin1).GetString(data);
                return (TypeInfo.NVarChar, value);
            }
            default:
                // Parameter types not handled above, such as xml or table-valued parameters that
                // SQL Server accepts, raise error 8009 here and fail the whole RPC request.
                throw new SqlError(8009, $"The incoming RPC request has a parameter of unsupported type 0x{type:X2}.");
        }
    }

    DateTime ReadDateTime(int length)
    {
        if (length == 4)
        {
            int days = UShort(), minutes = UShort();
            return new DateTime(1900, 1, 1).AddDays(days).AddMinutes(minutes);
        }
        int wholeDays = Int();
        uint ticks = (uint)Int();
        return new DateTime(1900, 1, 1).AddDays(wholeDays).AddTicks((long)Math.Round(ticks * (TimeSpan.TicksPerSecond / 300.0)));
    }

    DateTime ReadDate()
    {
        var b = Bytes(3);
        return new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16);
    }
}
