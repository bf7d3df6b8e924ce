// Stand-in for the access panels that 002_JallaTra polls (a device these machines lack): a TCP
// server on 127.0.0.1 answering as a panel for each serial number it is given, in the panel
// protocol of PackagesComm.vb (DLE STX framing, ACK/NAK, memory reads and writes, status, transaction
// and alarm records, card frames). It prints one line per frame it receives. With --encrypted it
// reads the 16-byte vector the service sends first on each connection and then decrypts what it
// receives and encrypts what it sends (AES-CFB-128, as the cbx_enc_2_0 stand-in in stubs/cbx_enc).
//
//   dotnet stubs/panel/bin/Debug/net10.0/PanelStandIn.dll --port 10001 [--config panels.json]
//       [--panel SERIAL]... [--encrypted --key HEX] [--dump FILE] [--connect HOST:PORT]
//
// --dump writes the memory rows that are not zero, the cards and the queues to FILE on exit and on
// the dump command (standard output without it). --connect makes it connect out to a Reverse-mode
// service instead of listening. Commands on standard input:
//   trans|alarm SERIAL DEVICETYPE TYPE DEVICE [CARDHEX] [CREDENTIAL], dump, quit.
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace PanelStandIn;

static class Program
{
    static readonly Dictionary<string, Panel> panels = new();
    static bool encrypted;
    static byte[] key;
    static string dumpPath;

    static int Main(string[] args)
    {
        int port = 0;
        string connect = null;
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[++i]); break;
                case "--config": Config.Load(args[++i]).Panels.ForEach(Add); break;
                case "--panel": Add(new PanelConfig { Serial = args[++i] }); break;
                case "--encrypted": encrypted = true; break;
                case "--key": key = Convert.FromHexString(args[++i]); break;
                case "--dump": dumpPath = args[++i]; break;
                case "--connect": connect = args[++i]; break;
                default: Console.Error.WriteLine($"unknown argument {args[i]}"); return 2;
            }
        }
        if (panels.Count == 0 || (port == 0 && connect == null))
        {
            Console.Error.WriteLine("usage: PanelStandIn --port N | --connect HOST:PORT, --config FILE and/or --panel SERIAL, [--encrypted --key HEX] [--dump FILE]");
            return 2;
        }
        if (dumpPath != null)
        {
            AppDomain.CurrentDomain.ProcessExit += (_, _) => WriteDump();
            PosixSignalRegistration.Create(PosixSignal.SIGTERM, _ => WriteDump());
            PosixSignalRegistration.Create(PosixSignal.SIGINT, _ => WriteDump());
        }
        new Thread(ReadCommands) { IsBackground = true }.Start();
        Log($"panels {string.Join(", ", panels.Keys)}{(encrypted ? ", encrypted" : "")}");

        if (connect != null)
        {
            var parts = connect.Split(':');
            while (true)
            {
                try
                {
                    using var client = new TcpClient(parts[0], int.Parse(parts[1]));
                    Log($"connected to {connect}");
                    Serve(client.Client);
                }
                catch (SocketException ex) { Log($"connect to {connect}: {ex.Message}"); }
                Thread.Sleep(5000);
            }
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Log($"listening on 127.0.0.1:{port}");
        while (true)
        {
            var socket = listener.AcceptSocket();
            new Thread(() => Serve(socket)) { IsBackground = true }.Start();
        }
    }

    static void Add(PanelConfig config)
    {
        var panel = new Panel(config);
        panels[panel.Serial] = panel;
    }

    static void Serve(Socket socket)
    {
        var remote = socket.RemoteEndPoint;
        Log($"connection with {remote}");
        CfbCipher decrypt = null, encrypt = null;
        var reader = new FrameReader();
        var buffer = new byte[8192];
        bool lastWasCancel = false;
        try
        {
            if (encrypted)
            {
                var initVector = new byte[16];
                for (int read = 0; read < 16;)
                {
                    int count = socket.Receive(initVector, read, 16 - read, SocketFlags.None);
                    if (count == 0) return;
                    read += count;
                }
                Log($"vector {Convert.ToHexString(initVector)}{(key == null ? " (no --key: data stays clear)" : "")}");
                if (key != null)
                {
                    decrypt = new CfbCipher(key, initVector);
                    encrypt = new CfbCipher(key, initVector);
                }
            }
            int received;
            while ((received = socket.Receive(buffer)) > 0)
            {
                decrypt?.Transform(buffer, received, true);
                for (int i = 0; i < received; i++)
                {
                    var item = reader.Feed(buffer[i]);
                    if (item is string)
                    {
                        if (!lastWasCancel) Log("cancel");
                        lastWasCancel = true;
                    }
                    if (item is not HostFrame frame) continue;
                    lastWasCancel = false;
                    var (reply, line) = Answer(frame);
                    Log($"{frame.Serial} {line}");
                    if (reply == null) continue;
                    encrypt?.Transform(reply, reply.Length, false);
                    socket.Send(reply);
                }
            }
        }
        catch (SocketException ex) { Log($"{remote}: {ex.Message}"); }
        finally { socket.Close(); }
        Log($"connection with {remote} closed");
    }

    static (byte[] Reply, string Log) Answer(HostFrame frame)
    {
        if (!frame.Valid)
            return (Panel.Answer(frame.OpCode, false), $"0x{frame.OpCode:X2} bad frame: length {frame.Length} (says {frame.DeclaredLength}), checksum {frame.Checksum & 0xFFFF:X4} (says {frame.DeclaredChecksum:X4}) -> NAK");
        if (!panels.TryGetValue(frame.Serial, out var panel))
            return (Panel.Answer(frame.OpCode, false), $"0x{frame.OpCode:X2} unknown serial number -> NAK");
        return panel.Handle(frame);
    }

    static void ReadCommands()
    {
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            var words = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            try
            {
                if (words.Length == 0) continue;
                if (words[0] == "dump") WriteDump();
                else if (words[0] == "quit") Environment.Exit(0);
                else if ((words[0] == "trans" || words[0] == "alarm") && words.Length >= 5 && panels.TryGetValue(words[1], out var panel))
                {
                    panel.AddEvent(words[0] == "alarm", new EventConfig { DeviceType = int.Parse(words[2]), Type = int.Parse(words[3]), Device = int.Parse(words[4]), Card = words.ElementAtOrDefault(5), Credential = words.ElementAtOrDefault(6) });
                    Log($"{words[1]} {words[0]} queued");
                }
                else Log("commands: trans|alarm SERIAL DEVICETYPE TYPE DEVICE [CARDHEX] [CREDENTIAL], dump, quit");
            }
            catch (Exception ex) when (ex is FormatException || ex is ArgumentException) { Log(ex.Message); }
        }
    }

    static void WriteDump()
    {
        var lines = panels.Values.SelectMany(p => p.Dump()).ToList();
        if (dumpPath != null) File.WriteAllLines(dumpPath, lines);
        else lines.ForEach(Console.WriteLine);
    }

    static void Log(string line) => Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {line}");
}
