// TKE elevator server stand-in (UDP). Messages as TKECommandBase.vb packs them: packet id U32,
// command type U16, then the packed fields, little-endian. It receives on the message port (8041)
// and the heartbeat port (8038) and sends from 127.0.0.1 to the service's port (8040). Commands:
//   esstatus GROUP LANDING KIOSK SIDES STATUS
//   dispatch GROUP LANDING KIOSK SIDES USERID DESTINATIONLANDING DESTINATIONSIDE ALLOCATION
using System.Net;
using System.Net.Sockets;

namespace ElevatorStandIns;

sealed class TkeServer
{
    readonly UdpClient sender = new(new IPEndPoint(IPAddress.Loopback, 0));
    readonly IPEndPoint service;
    int packetID;
    int heartbeats;

    public TkeServer(int messagePort, int heartbeatPort, int servicePort)
    {
        service = new IPEndPoint(IPAddress.Loopback, servicePort);
        foreach (int port in new[] { messagePort, heartbeatPort })
        {
            var client = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
            new Thread(() => Receive(client, port)) { IsBackground = true }.Start();
        }
        Program.Log($"TKE receiving on 127.0.0.1:{messagePort} and :{heartbeatPort}, sending to 127.0.0.1:{servicePort}");
    }

    void Receive(UdpClient client, int port)
    {
        while (true)
        {
            var remote = new IPEndPoint(IPAddress.Any, 0);
            byte[] data = client.Receive(ref remote);
            if (data.Length == 3 && data.All(b => b == 0))
            {
                if (++heartbeats % 20 == 1) Program.Log($"{port} <- heartbeat #{heartbeats} from {remote}");
                continue;
            }
            Program.Log($"{port} <- {Describe(data)}");
        }
    }

    static string Describe(byte[] data)
    {
        if (data.Length < 6) return $"short message {Convert.ToHexString(data)}";
        int id = BitConverter.ToInt32(data, 0), type = BitConverter.ToUInt16(data, 4);
        string Fields(params string[] names) => string.Join(" ", names.Select((name, i) => 6 + i < data.Length ? $"{name}={data[6 + i]}" : name + "=?"));
        string matrix(int offset) => data.Length >= offset + 32 ? Convert.ToHexString(data, offset, 32) : "?";
        string rest = type switch
        {
            1 => $"ACKNAK {Fields("response")}",
            3 => $"ESConfiguration {Fields("group", "landing", "kiosk", "sides", "dedMode")} landingMatrix={matrix(11)}",
            4 when data.Length >= 51 => $"CardSwipe {Fields("group", "landing", "kiosk", "sides", "swipeValidity")} userID={BitConverter.ToUInt32(data, 11)} landingMatrix={matrix(15)} specialFeatures={data[47]} selectedElevator={data[48]} carPreference={BitConverter.ToUInt16(data, 49)}",
            7 when data.Length >= 23 => $"RegisterCall {Fields("group", "landing", "kiosk", "sides", "swipeValidity")} userID={BitConverter.ToUInt32(data, 11)} destinationLanding={data[15]} destinationSide={data[16]} specialFeatures={data[17]} selectedElevator={data[18]} walkTime={data[19]} carPreference={BitConverter.ToUInt16(data, 20)} subGroup={data[22]}",
            _ => $"command {type} {Convert.ToHexString(data, 6, data.Length - 6)}",
        };
        return $"packet {id} {rest} ({data.Length} bytes)";
    }

    public void Execute(string command)
    {
        var words = command.Split(' ', StringSplitOptions.RemoveEmptyEntries);
        var message = new List<byte>();
        message.AddRange(BitConverter.GetBytes(Interlocked.Increment(ref packetID)));
        switch (words[0])
        {
            case "esstatus" when words.Length == 6:
                message.AddRange(BitConverter.GetBytes((ushort)2));
                message.AddRange(words.Skip(1).Select(byte.Parse));
                break;
            case "dispatch" when words.Length == 9:
                message.AddRange(BitConverter.GetBytes((ushort)6));
                message.AddRange(words.Skip(1).Take(4).Select(byte.Parse));
                message.AddRange(BitConverter.GetBytes(uint.Parse(words[5])));
                message.AddRange(words.Skip(6).Select(byte.Parse));
                break;
            default:
                Program.Log("commands: esstatus GROUP LANDING KIOSK SIDES STATUS | dispatch GROUP LANDING KIOSK SIDES USERID DESTINATIONLANDING DESTINATIONSIDE ALLOCATION");
                return;
        }
        sender.Send(message.ToArray(), message.Count, service);
        Program.Log($"-> {words[0]} {Convert.ToHexString(message.ToArray())}");
    }
}
