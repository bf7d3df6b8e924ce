// Panel stand-in: one simulated panel (one serial number): its memory map per bank, the transaction
// and alarm records it has to report, the card list the service downloads, and its clock. Handle
// answers one host frame the way PackagesComm.vb, Status.vb, Tranactions.vb and Credential.vb expect.
namespace PanelStandIn;

sealed class Panel
{
    const int CardRecordLength = 84, FirstCardBank = 4, FirstCardAddress = 512, MaxRecordsPerReply = 30;

    public readonly string Serial;
    readonly string password;
    readonly int recordLength;
    readonly bool extendedMemory;
    readonly Dictionary<int, byte[]> banks = new();
    readonly List<byte[]> transactions = new(), alarms = new();
    readonly List<byte[]> cards = new();
    int sentTransactions, sentAlarms, cardSlotsWritten;
    TimeSpan clockOffset;

    public Panel(PanelConfig config)
    {
        Serial = config.Serial.PadRight(7).Substring(0, 7);
        password = config.Password;
        recordLength = config.RecordLength;
        extendedMemory = config.ExtendedMemory;
        // The empty card list first, so that configured memory (e.g. card records in bank 4) stays.
        LayOutCards();
        if (config.Firmware != null) Write(0, 0xFFE9, config.Firmware.Select(c => (byte)c).ToArray());
        if (config.Model != null) Write(0, 0x80F0, Convert.FromHexString(config.Model));
        foreach (var memory in config.Memory ?? new())
            Write(memory.Bank, Config.Number(memory.Address), memory.Text != null ? memory.Text.Select(c => (byte)c).ToArray() : Convert.FromHexString(memory.Hex));
        foreach (var record in config.Transactions ?? new()) transactions.Add(record.ToRecord(recordLength, Now));
        foreach (var record in config.Alarms ?? new()) alarms.Add(record.ToRecord(recordLength, Now));
    }

    DateTime Now => DateTime.Now + clockOffset;

    public void AddEvent(bool alarm, EventConfig record)
    {
        lock (this) (alarm ? alarms : transactions).Add(record.ToRecord(recordLength, Now));
    }

    /// <summary>Returns the reply to send (null when the service waits for none) and a line for the log.</summary>
    public (byte[] Reply, string Log) Handle(HostFrame frame)
    {
        lock (this)
        {
            byte op = frame.OpCode;
            byte[] body = frame.Body;
            switch (op)
            {
                case 0x72: case 0x73: case 0x77: case 0x7A:
                    string given = new string(body.Skip(1).TakeWhile(b => b != 0x0D).Select(b => (char)b).ToArray());
                    bool accepted = string.IsNullOrEmpty(password) || given == password.TrimEnd();
                    return (Answer(op, accepted), $"unlock 0x{op:X2} -> {(accepted ? "ACK" : "NAK (wrong password)")}");
                case 0x84:
                    return (Answer(op, true), "lock 0x84 -> ACK");
                case 0x90: case 0x9F: case 0x78:
                    var status = new List<byte> { op, (byte)(alarms.Count > 0 ? 'T' : 'F'), (byte)(transactions.Count > 0 ? 'T' : 'F') };
                    if (recordLength == 34) status.Add(1);
                    return (FrameReader.Build(status), $"status 0x{op:X2} -> alarms {(char)status[1]} transactions {(char)status[2]}");
                case 0x08: case 0x76:
                    bool alarm = op == 0x76;
                    var queue = alarm ? alarms : transactions;
                    var sent = queue.Take(MaxRecordsPerReply).ToList();
                    if (alarm) sentAlarms = sent.Count; else sentTransactions = sent.Count;
                    var reply = new List<byte> { op, (byte)'/' };
                    sent.ForEach(reply.AddRange);
                    return (FrameReader.Build(reply), $"{(alarm ? "alarm" : "transaction")} request 0x{op:X2} -> {sent.Count} record(s) {string.Join(" | ", sent.Select(r => Hex(r, r.Length)))}");
                case 0x95: case 0x51:
                    bool alarmAck = op == 0x51;
                    int removed = alarmAck ? sentAlarms : sentTransactions;
                    (alarmAck ? alarms : transactions).RemoveRange(0, removed);
                    if (alarmAck) sentAlarms = 0; else sentTransactions = 0;
                    return (null, $"{(alarmAck ? "alarm" : "transaction")} ack 0x{op:X2} -> {removed} record(s) removed");
                case 0x16:
                    int writeAddress = body[1] + body[2] * 256, bank = body[5];
                    byte[] data = body.Skip(6).ToArray();
                    Write(bank, writeAddress, data);
                    return (Answer(op, true), $"write bank {bank} 0x{writeAddress:X4} n={body[3] + body[4] * 256} [{data.Length}] {Hex(data, 48)} -> ACK");
                case 0x49:
                    int readAddress = body[1] + body[2] * 256, count = body[3] + body[4] * 256;
                    byte[] memory = Read(body[5], readAddress, count);
                    return (FrameReader.Build(memory), $"read bank {body[5]} 0x{readAddress:X4} [{count}] -> {Hex(memory, 48)}");
                case 0x47: case 0x38: case 0x25:
                    return (Answer(op, true), $"cards '{(char)op}' {StoreCards(op, body)} -> ACK");
                case 0x98:
                    clockOffset = ClockFrom(body) - DateTime.Now;
                    return (Answer(op, true), $"sync clock -> {Now:yyyy-MM-dd HH:mm:ss} ACK");
                case 0x9C:
                    Write(0, 0x945, new[] { body[1] });
                    return (Answer(op, true), $"lockdown {(body[1] >= 0x80 ? "on" : "off")} (0x945 = {body[1]:X2}) -> ACK");
                case 0x9A:
                    // Floor control: floor n is bit (n-1) of the floor relay bytes at 0x396 that the floor
                    // status read returns; 128 unsecures the floor (bit set), 0 secures it.
                    int floorIndex = body[1] - 1;
                    byte[] relays = Read(0, 0x396 + floorIndex / 8, 1);
                    relays[0] = (byte)(body[2] >= 0x80 ? relays[0] | (1 << floorIndex % 8) : relays[0] & ~(1 << floorIndex % 8));
                    Write(0, 0x396 + floorIndex / 8, relays);
                    return (Answer(op, true), $"floor {body[1]} {(body[2] >= 0x80 ? "unsecured" : "secured")} -> ACK");
                case 0x9B:
                    int active = cards.Count(c => (c[17] & 1) != 0), inactive = cards.Count - active;
                    var counts = BitConverter.GetBytes(active).Take(extendedMemory ? 3 : 2).Concat(BitConverter.GetBytes(inactive).Take(extendedMemory ? 3 : 2)).ToArray();
                    return (FrameReader.Build(counts), $"card count -> active {active} inactive {inactive}");
                default:
                    return (Answer(op, true), $"command 0x{op:X2} [{body.Length - 1}] {Hex(body.Skip(1).ToArray(), 16)} -> ACK");
            }
        }
    }

    /// <summary>ACK is 'Y' at byte index 3 of the reply, NAK is 'N' (PackagesComm.CheckAck).</summary>
    public static byte[] Answer(byte op, bool ack) => FrameReader.Build(new[] { op, (byte)(ack ? 'Y' : 'N') });

    byte[] Bank(int bank)
    {
        if (!banks.TryGetValue(bank, out var memory)) banks[bank] = memory = new byte[65536];
        return memory;
    }

    void Write(int bank, int address, byte[] data)
    {
        var memory = Bank(bank);
        for (int i = 0; i < data.Length; i++) memory[(address + i) & 0xFFFF] = data[i];
    }

    byte[] Read(int bank, int address, int count)
    {
        if (bank == 0 && address <= 7 && address + count > 1)
        {
            // The clock the service reads at 0x01: hh mm ss weekday DD MM YY in BCD.
            var now = Now;
            Write(0, 1, new[] { now.Hour, now.Minute, now.Second, (int)now.DayOfWeek, now.Day, now.Month, now.Year % 100 }.Select(Bcd).ToArray());
        }
        var memory = Bank(bank);
        return Enumerable.Range(address, count).Select(a => memory[a & 0xFFFF]).ToArray();
    }

    /// <summary>Card frames: 0xFF, record count, then 84-byte records ('G' full list, '8' update) or card numbers ('%' delete).</summary>
    string StoreCards(byte op, byte[] body)
    {
        int count = body[2];
        byte[] records = body.Skip(3).ToArray();
        int keyLength = recordLength == 29 ? 17 : 8;
        if (op == 0x25)
        {
            int size = count > 0 ? records.Length / count : keyLength;
            for (int i = 0; i + size <= records.Length; i += size)
                cards.RemoveAll(c => c.AsSpan(0, size).SequenceEqual(records.AsSpan(i, size)));
        }
        else
        {
            for (int i = 0; i + CardRecordLength <= records.Length; i += CardRecordLength)
            {
                byte[] record = records[i..(i + CardRecordLength)];
                // The delete-all record has 0x10 at bytes 15 and 17, the end-of-list record 0x20.
                bool marker = record[15] == record[17] && (record[15] == 0x10 || record[15] == 0x20)
                    && record.Where((b, index) => index != 15 && index != 17 && (index < 21 || index > 23)).All(b => b == 0);
                if (marker && record[15] == 0x10) cards.Clear();
                if (marker) continue;
                int existing = cards.FindIndex(c => c.AsSpan(0, keyLength).SequenceEqual(record.AsSpan(0, keyLength)));
                if (existing >= 0) cards[existing] = record; else cards.Add(record);
            }
        }
        LayOutCards();
        return $"{count} record(s), {cards.Count} card(s) stored";
    }

    /// <summary>Cards live as 84-byte records from offset 512 of bank 4 on (384 a bank), ended by a record of FF bytes.</summary>
    void LayOutCards()
    {
        byte[] end = Enumerable.Repeat((byte)0xFF, CardRecordLength).ToArray();
        int slots = Math.Max(cardSlotsWritten, cards.Count + 1);
        for (int slot = 0; slot < slots; slot++)
            Write(FirstCardBank + slot / 384, FirstCardAddress + slot % 384 * CardRecordLength, slot < cards.Count ? cards[slot] : end);
        cardSlotsWritten = cards.Count + 1;
    }

    /// <summary>The clock frame carries ss mm 80 hh 80 weekday 80 DD MM|40 YY in BCD.</summary>
    static DateTime ClockFrom(byte[] body)
    {
        static int FromBcd(int value) => (value >> 4) * 10 + (value & 0x0F);
        return new DateTime(2000 + FromBcd(body[10]), FromBcd(body[9] & 0x1F), FromBcd(body[8]), FromBcd(body[4]), FromBcd(body[2]), FromBcd(body[1]));
    }

    public static byte Bcd(int value) => (byte)(value / 10 * 16 + value % 10);

    public static string Hex(byte[] data, int limit) =>
        Convert.ToHexString(data, 0, Math.Min(data.Length, limit)) + (data.Length > limit ? "..." : "");

    /// <summary>Lines of 16 bytes for every row that is not all zero, then the card list.</summary>
    public List<string> Dump()
    {
        var lines = new List<string>();
        lock (this)
        {
            foreach (var (bank, memory) in banks.OrderBy(b => b.Key))
                for (int row = 0; row < memory.Length; row += 16)
                    if (memory.AsSpan(row, 16).IndexOfAnyExcept((byte)0) >= 0)
                        lines.Add($"{Serial} bank {bank} 0x{row:X4}: {Convert.ToHexString(memory, row, 16)}");
            lines.AddRange(cards.Select(card => $"{Serial} card {Convert.ToHexString(card)}"));
            lines.Add($"{Serial} queued: {transactions.Count} transaction(s), {alarms.Count} alarm(s)");
        }
        return lines;
    }
}
