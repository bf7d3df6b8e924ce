// Panel stand-in: the DLE STX framing of the panel protocol, as PackagesComm.vb builds and checks it.
// A frame is DLE STX, data with every DLE doubled, DLE ETX, then length and checksum, low byte
// first, each byte doubled when it is DLE. The length counts the bytes from the first DLE through
// ETX (doubles included); the checksum is the 16-bit sum of every byte from the first DLE through
// the high length byte (doubles included). Frames from the service carry the 7 serial-number
// bytes, unescaped, straight after DLE STX.
namespace PanelStandIn;

sealed class HostFrame
{
    public string Serial;
    public byte[] Body;
    public int Length;
    public int DeclaredLength;
    public int Checksum;
    public int DeclaredChecksum;

    public bool Valid => Length == DeclaredLength && (Checksum & 0xFFFF) == DeclaredChecksum;
    public byte OpCode => Body.Length > 0 ? Body[0] : (byte)0;
}

/// <summary>Reassembles host frames from the byte stream (the service sends one byte per Send).</summary>
sealed class FrameReader
{
    const byte Dle = 0x10, Stx = 0x02, Etx = 0x03, Can = 0x18;
    enum State { Idle, AfterDle, Serial, Data, DataDle, Tail, TailDouble }

    State state;
    readonly List<byte> serial = new();
    readonly List<byte> body = new();
    readonly int[] tail = new int[4];
    int tailIndex, length, checksum;

    /// <summary>Takes one byte; returns a complete frame, the string "cancel" for DLE CAN, or null.</summary>
    public object Feed(byte value)
    {
        switch (state)
        {
            case State.Idle:
                if (value == Dle) state = State.AfterDle;
                return null;
            case State.AfterDle:
                return AfterDle(value);
            case State.Serial:
                Count(value);
                serial.Add(value);
                if (serial.Count == 7) state = State.Data;
                return null;
            case State.Data:
                Count(value);
                if (value == Dle) state = State.DataDle; else body.Add(value);
                return null;
            case State.DataDle:
                if (value == Dle || value == Etx)
                {
                    Count(value);
                    if (value == Dle) { body.Add(Dle); state = State.Data; }
                    else { tailIndex = 0; state = State.Tail; }
                    return null;
                }
                return AfterDle(value);
            case State.Tail:
                tail[tailIndex] = value;
                if (tailIndex < 2) checksum += value;
                if (value == Dle) { state = State.TailDouble; return null; }
                return NextTail();
            default:
                if (tailIndex < 2) checksum += value;
                return NextTail();
        }
    }

    object AfterDle(byte value)
    {
        state = State.Idle;
        if (value == Can) return "cancel";
        if (value == Dle) { state = State.AfterDle; return null; }
        if (value != Stx) return null;
        serial.Clear();
        body.Clear();
        length = 2;
        checksum = Dle + Stx;
        state = State.Serial;
        return null;
    }

    void Count(byte value)
    {
        length++;
        checksum += value;
    }

    object NextTail()
    {
        state = State.Tail;
        if (++tailIndex < 4) return null;
        state = State.Idle;
        return new HostFrame
        {
            Serial = new string(serial.Select(b => (char)b).ToArray()),
            Body = body.ToArray(),
            Length = length,
            DeclaredLength = tail[0] + tail[1] * 256,
            Checksum = checksum,
            DeclaredChecksum = tail[2] + tail[3] * 256,
        };
    }

    /// <summary>Builds a panel reply: DLE STX, the data with DLEs doubled, DLE ETX, length, checksum.</summary>
    public static byte[] Build(IEnumerable<byte> data)
    {
        var frame = new List<byte> { Dle, Stx };
        foreach (var value in data)
        {
            frame.Add(value);
            if (value == Dle) frame.Add(Dle);
        }
        frame.Add(Dle);
        frame.Add(Etx);
        int length = frame.Count;
        int sum = frame.Sum(b => b);
        foreach (var value in new[] { length & 0xFF, (length >> 8) & 0xFF })
        {
            frame.Add((byte)value);
            sum += value;
            if (value == Dle) { frame.Add(Dle); sum += Dle; }
        }
        foreach (var value in new[] { sum & 0xFF, (sum >> 8) & 0xFF })
        {
            frame.Add((byte)value);
            if (value == Dle) frame.Add(Dle);
        }
        return frame.ToArray();
    }
}
