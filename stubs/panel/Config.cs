// Panel stand-in: the run's input, read from a JSON file (see panels.example.json): the panels to
// play, their initial memory and the transaction/alarm records each has to report.
using System.Globalization;
using System.Text.Json;

namespace PanelStandIn;

sealed class Config
{
    public List<PanelConfig> Panels { get; set; } = new();

    public static Config Load(string path) =>
        JsonSerializer.Deserialize<Config>(File.ReadAllText(path), new JsonSerializerOptions { PropertyNameCaseInsensitive = true, ReadCommentHandling = JsonCommentHandling.Skip });

    /// <summary>Reads "0x80F0" as hex and "512" as decimal.</summary>
    public static int Number(string text) =>
        text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? int.Parse(text[2..], NumberStyles.HexNumber) : int.Parse(text);
}

sealed class PanelConfig
{
    public string Serial { get; set; }
    /// <summary>Checked against the unlock frame when set; any password is taken when empty.</summary>
    public string Password { get; set; }
    /// <summary>ASCII text at 0xFFE9 of bank 0, e.g. "9.47".</summary>
    public string Firmware { get; set; }
    /// <summary>Hex of the 6 model bytes at 0x80F0 of bank 0.</summary>
    public string Model { get; set; }
    /// <summary>33 (normal), 34 (with milliseconds; the status reply then says so) or 29 (17-byte card mode).</summary>
    public int RecordLength { get; set; } = 33;
    /// <summary>Card counts are reported in 3 bytes each instead of 2.</summary>
    public bool ExtendedMemory { get; set; }
    public List<MemoryConfig> Memory { get; set; }
    public List<EventConfig> Transactions { get; set; }
    public List<EventConfig> Alarms { get; set; }
}

sealed class MemoryConfig
{
    public int Bank { get; set; }
    public string Address { get; set; }
    public string Hex { get; set; }
    public string Text { get; set; }
}

/// <summary>One record to report, by its fields or as raw hex of the whole record.</summary>
sealed class EventConfig
{
    public int DeviceType { get; set; }
    public int Type { get; set; }
    public int Device { get; set; }
    /// <summary>Card number in hex: 8 bytes, or 17 bytes for 29-byte records.</summary>
    public string Card { get; set; }
    public string Credential { get; set; }
    public int Site { get; set; }
    /// <summary>Panel time of the event; the time it was queued when empty.</summary>
    public string Time { get; set; }
    public int Milliseconds { get; set; }
    public string Hex { get; set; }

    /// <summary>Layouts of TransactionData.vb: type, transaction, device, card, BCD hh mm ss DD MM YY [ms], credential bytes.</summary>
    public byte[] ToRecord(int length, DateTime now)
    {
        if (Hex != null) return Convert.FromHexString(Hex);
        var record = new byte[length];
        record[0] = (byte)DeviceType;
        record[1] = (byte)Type;
        record[2] = (byte)Device;
        var time = Time != null ? DateTime.Parse(Time, CultureInfo.InvariantCulture) : now;
        var bcdTime = new[] { time.Hour, time.Minute, time.Second, time.Day, time.Month, time.Year % 100 }.Select(Panel.Bcd).ToArray();
        int cardLength = length == 29 ? 17 : 8;
        Convert.FromHexString((Card ?? "").PadLeft(cardLength * 2, '0')).CopyTo(record, 3);
        if (length == 29)
        {
            record[20] = (byte)(Site >> 16);
            record[21] = (byte)(Site >> 8);
            record[22] = (byte)Site;
            bcdTime.CopyTo(record, 23);
            return record;
        }
        bcdTime.CopyTo(record, 11);
        if (length == 34) record[17] = (byte)Milliseconds;
        var credential = Credential != null ? Convert.FromHexString(Guid.Parse(Credential).ToString("N")) : Enumerable.Repeat((byte)0x20, 16).ToArray();
        credential.CopyTo(record, length - 16);
        return record;
    }
}
