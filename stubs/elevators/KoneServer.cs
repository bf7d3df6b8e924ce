// KONE elevator server stand-in (TCP). Frames as KONE.vb builds and parses them: a 9-byte header
// (0x81 little-endian marker, length U32, application id U16, message type U16); access-control
// messages (type 0x8003) add a 20-byte sub-header (message type U16, flags, certain fields,
// message number I32, transaction id U32, timestamp I64 in 100 ns ticks since 1601) and their
// payload from offset 29. It sends its heartbeat (type 0x8002) on connect and every few seconds,
// which lets the service start sending. Commands:
//   dop KIOSK FLOOR STATUS DESTINATION CREDENTIAL   DOP_CLOSED (status 1 is ignored by the service)
//   cop KIOSK STATUS DESTINATION CREDENTIAL         COP_CLOSED
//   disconnect                                      DISCONNECT
//   heartbeat
using System.Net;
using System.Net.Sockets;

namespace ElevatorStandIns;

sealed class KoneServer
{
    const ushort AccessControl = 0x8002, HeartbeatType = 0x8002, AccessControlType = 0x8003, DestinationCallType = 0x8000;
    static readonly Dictionary<int, string> MessageNames = new()
    {
        [1] = "DOP_GLOBAL_DEFAULT_MASK", [2] = "COP_GLOBAL_DEFAULT_MASK", [3] = "DOP_DEFAULT_MASK", [4] = "OPEN_DOP",
        [5] = "COP_DEFAULT_MASK", [6] = "OPEN_COP", [7] = "DOP_CLOSED", [8] = "COP_CLOSED", [9] = "DOP_MESSAGE",
        [10] = "DOP_DEFAULT_MASK_WITH_CALL_TYPES", [11] = "OPEN_DOP_WITH_CALL_TYPES", [102] = "DISCONNECT", [150] = "STATUS_RESPONSE",
    };

    readonly List<(int Port, Socket Socket)> clients = new();
    readonly Timer heartbeatTimer;
    int messageNumber;

    public KoneServer(List<int> ports, int heartbeatSeconds)
    {
        foreach (int port in ports)
        {
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Program.Log($"KONE listening on 127.0.0.1:{port}");
            new Thread(() => Accept(listener, port)) { IsBackground = true }.Start();
        }
        heartbeatTimer = new Timer(_ => SendToAll("heartbeat", Heartbeat()), null, TimeSpan.FromSeconds(heartbeatSeconds), TimeSpan.FromSeconds(heartbeatSeconds));
    }

    void Accept(TcpListener listener, int port)
    {
        while (true)
        {
            var socket = listener.AcceptSocket();
            Program.Log($"{port} connection from {socket.RemoteEndPoint}");
            lock (clients) clients.Add((port, socket));
            Send(port, socket, "heartbeat", Heartbeat());
            new Thread(() => Receive(port, socket)) { IsBackground = true }.Start();
        }
    }

    void Receive(int port, Socket socket)
    {
        var pending = new List<byte>();
        var buffer = new byte[8192];
        try
        {
            int received;
            while ((received = socket.Receive(buffer)) > 0)
            {
                pending.AddRange(buffer.Take(received));
                while (pending.Count >= 9)
                {
                    bool bigEndian = pending[0] == 0x80;
                    int length = (int)Read(pending, 1, 4, bigEndian);
                    if (length < 9) { Program.Log($"{port} <- bad frame {Convert.ToHexString(pending.ToArray())}"); pending.Clear(); break; }
                    if (pending.Count < length) break;
                    Program.Log($"{port} <- {Describe(pending.Take(length).ToList(), bigEndian)}");
                    pending.RemoveRange(0, length);
                }
            }
        }
        catch (SocketException ex) { Program.Log($"{port} {ex.Message}"); }
        lock (clients) clients.Remove((port, socket));
        socket.Close();
        Program.Log($"{port} connection closed");
    }

    static string Describe(List<byte> frame, bool bigEndian)
    {
        var application = Read(frame, 5, 2, bigEndian);
        var type = Read(frame, 7, 2, bigEndian);
        string header = $"{(bigEndian ? "big" : "little")}-endian length {frame.Count} application 0x{application:X4} type 0x{type:X4}";
        if (type == HeartbeatType) return $"heartbeat ({header})";
        if ((type != AccessControlType && type != DestinationCallType) || frame.Count < 29) return $"{header} {Convert.ToHexString(frame.Skip(9).ToArray())}";
        int message = (int)Read(frame, 9, 2, bigEndian);
        return $"{(type == AccessControlType ? "access control" : "destination call")} {MessageNames.GetValueOrDefault(message, "?")}({message}) number {Read(frame, 13, 4, bigEndian)} ({header}) payload {Convert.ToHexString(frame.Skip(29).ToArray())}";
    }

    static long Read(List<byte> frame, int offset, int count, bool bigEndian)
    {
        long value = 0;
        for (int i = 0; i < count; i++)
            value |= (long)frame[offset + (bigEndian ? count - 1 - i : i)] << (8 * i);
        return value;
    }

    public void Execute(string command)
    {
        var words = command.Split(' ', StringSplitOptions.RemoveEmptyEntries);
        var payload = new List<byte>();
        switch (words[0])
        {
            case "heartbeat":
                SendToAll("heartbeat", Heartbeat());
                return;
            case "disconnect":
                payload.AddRange(BitConverter.GetBytes((ushort)102));
                SendToAll("DISCONNECT", AccessControlMessage(102, payload));
                return;
            case "dop":
                // kiosk, floor U16, status, destination U16, 2 bytes (source at 36), credential, ticks.
                payload.Add(byte.Parse(words[1]));
                payload.AddRange(BitConverter.GetBytes(ushort.Parse(words[2])));
                payload.Add(byte.Parse(words[3]));
                payload.AddRange(BitConverter.GetBytes(ushort.Parse(words[4])));
                payload.AddRange(new byte[2]);
                payload.AddRange(Guid.Parse(words[5]).ToByteArray());
                payload.AddRange(BitConverter.GetBytes(Ticks()));
                SendToAll("DOP_CLOSED", AccessControlMessage(7, payload));
                return;
            case "cop":
                // kiosk, local port, status, destination U16, 1 byte, passenger credential (at 35), source.
                payload.Add(byte.Parse(words[1]));
                payload.Add(0);
                payload.Add(byte.Parse(words[2]));
                payload.AddRange(BitConverter.GetBytes(ushort.Parse(words[3])));
                payload.Add(0);
                payload.AddRange(Guid.Parse(words[4]).ToByteArray());
                payload.Add(0);
                SendToAll("COP_CLOSED", AccessControlMessage(8, payload));
                return;
            default:
                Program.Log("commands: dop KIOSK FLOOR STATUS DESTINATION CREDENTIAL | cop KIOSK STATUS DESTINATION CREDENTIAL | disconnect | heartbeat");
                return;
        }
    }

    static long Ticks() => (DateTime.UtcNow - new DateTime(1601, 1, 1)).Ticks;

    static byte[] Header(int length, ushort type)
    {
        var header = new List<byte> { 0x81 };
        header.AddRange(BitConverter.GetBytes(length));
        header.AddRange(BitConverter.GetBytes(AccessControl));
        header.AddRange(BitConverter.GetBytes(type));
        return header.ToArray();
    }

    static byte[] Heartbeat() => Header(17, HeartbeatType).Concat(BitConverter.GetBytes(Ticks())).ToArray();

    byte[] AccessControlMessage(ushort message, List<byte> payload)
    {
        var frame = Header(29 + payload.Count, AccessControlType).ToList();
        frame.AddRange(BitConverter.GetBytes(message));
        frame.Add(1);
        frame.Add(1);
        frame.AddRange(BitConverter.GetBytes(Interlocked.Increment(ref messageNumber)));
        frame.AddRange(BitConverter.GetBytes(0u));
        frame.AddRange(BitConverter.GetBytes(Ticks()));
        frame.AddRange(payload);
        return frame.ToArray();
    }

    void SendToAll(string what, byte[] frame)
    {
        List<(int Port, Socket Socket)> targets;
        lock (clients) targets = clients.ToList();
        if (targets.Count == 0 && what != "heartbeat") Program.Log($"{what}: no connection");
        foreach (var (port, socket) in targets) Send(port, socket, what, frame);
    }

    static void Send(int port, Socket socket, string what, byte[] frame)
    {
        try
        {
            socket.Send(frame);
            if (what != "heartbeat") Program.Log($"{port} -> {what} {Convert.ToHexString(frame)}");
        }
        catch (Exception ex) when (ex is SocketException || ex is ObjectDisposedException) { Program.Log($"{port} {what}: {ex.Message}"); }
    }
}
