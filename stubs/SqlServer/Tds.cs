// Stand-in for Microsoft SQL Server (see Program.cs): TDS packets, and the reading and writing of
// the values that travel in them.
using System.Text;

namespace SqlServerStandIn;

/// <summary>Reads whole TDS messages (one or more packets up to end-of-message) and sends replies.</summary>
public sealed class PacketStream
{
    private readonly Stream _s;
    public int PacketSize = 4096;

    public PacketStream(Stream s) { _s = s; }

    /// <summary>Returns the packet type and the joined payload, or null when the client has gone.</summary>
    public (byte Type, byte[] Data)? Read()
    {
        var data = new MemoryStream();
        byte type = 0;
        var header = new byte[8];
        while (true)
        {
            if (!Fill(header)) return null;
            type = header[0];
            int length = (header[2] << 8) | header[3];
            var body = new byte[length - 8];
            if (!Fill(body)) return null;
            data.Write(body);
            if ((header[1] & 0x01) != 0) return (type, data.ToArray());
        }
    }

    private bool Fill(byte[] buffer)
    {
        int done = 0;
        while (done < buffer.Length)
        {
            int n = _s.Read(buffer, done, buffer.Length - done);
            if (n <= 0) return false;
            done += n;
        }
        return true;
    }

    /// <summary>Sends a reply (packet type 4, tabular result) in packets of the agreed size.</summary>
    public void Send(byte[] payload)
    {
        int max = PacketSize - 8;
        int offset = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(max, payload.Length - offset);
            bool last = offset + n >= payload.Length;
            int length = n + 8;
            var packet = new byte[length];
            packet[0] = 0x04;
            packet[1] = (byte)(last ? 0x01 : 0x00);
            packet[2] = (byte)(length >> 8);
            packet[3] = (byte)length;
            packet[6] = id++;
            Array.Copy(payload, offset, packet, 8, n);
            _s.Write(packet, 0, length);
            offset += n;
        } while (offset < payload.Length);
        _s.Flush();
    }
}

/// <summary>Builds a reply payload (little-endian, UCS-2 text).</summary>
public sealed class TdsWriter
{
    private readonly MemoryStream _m = new();
    public byte[] ToArray() => _m.ToArray();

    public void Byte(int v) => _m.WriteByte((byte)v);
    public void Bytes(byte[] v) => _m.Write(v);
    public void UShort(int v) { Byte(v); Byte(v >> 8); }
    public void Int(int v) => Bytes(BitConverter.GetBytes(v));
    public void Long(long v) => Bytes(BitConverter.GetBytes(v));
    public void BVarChar(string s) { Byte(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { UShort(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    /// <summary>Writes a token whose body starts with its own ushort length.</summary>
    public void Token(int token, Action<TdsWriter> body)
    {
        var inner = new TdsWriter();
        body(inner);
        var bytes = inner.ToArray();
        Byte(token);
        UShort(bytes.Length);
        Bytes(bytes);
    }

    public void Done(int token, int status, int curCmd, long count)
    {
        Byte(token);
        UShort(status);
        UShort(curCmd);
        Long(count);
    }
}

/// <summary>Reads a request payload.</summary>
public sealed class TdsReader
{
    private readonly byte[] _b;
    public int Pos;

    public TdsReader(byte[] b) { _b = b; }
    public bool AtEnd => Pos >= _b.Length;

    public byte Byte() => _b[Pos++];
    public byte[] Bytes(int n) { var r = _b.AsSpan(Pos, n).ToArray(); Pos += n; return r; }
    public ushort UShort() { var v = BitConverter.ToUInt16(_b, Pos); Pos += 2; return v; }
    public int Int() { var v = BitConverter.ToInt32(_b, Pos); Pos += 4; return v; }
    public uint UInt() { var v = BitConverter.ToUInt32(_b, Pos); Pos += 4; return v; }
    public ulong ULong() { var v = BitConverter.ToUInt64(_b, Pos); Pos += 8; return v; }
    public string Unicode(int chars) { var s = Encoding.Unicode.GetString(_b, Pos, chars * 2); Pos += chars * 2; return s; }
    public string BVarChar() => Unicode(Byte());

    /// <summary>Skips ALL_HEADERS at the start of a batch or RPC request.</summary>
    public void SkipAllHeaders()
    {
        int total = BitConverter.ToInt32(_b, Pos);
        if (total >= 4 && total <= _b.Length - Pos) Pos += total;
    }

    /// <summary>Reads TYPE_INFO and then the value of an RPC parameter; null stands for SQL NULL.</summary>
    public object TypedValue()
    {
        byte type = Byte();
        switch (type)
        {
            case 0x1F: return null;                                           // NULL
            case 0x30: return (long)Byte();                                   // TINYINT
            case 0x32: return (long)Byte();                                   // BIT
            case 0x34: return (long)BitConverter.ToInt16(Bytes(2));          // SMALLINT
            case 0x38: return (long)Int();                                    // INT
            case 0x7F: return (long)ULong();                                  // BIGINT
            case 0x3B: return (double)BitConverter.ToSingle(Bytes(4));       // REAL
            case 0x3E: return BitConverter.ToDouble(Bytes(8));               // FLOAT
            case 0x3D: return DateTimeValue(8);                               // DATETIME
            case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x24: case 0x6E:
                {
                    Byte();                                                   // max length
                    int n = Byte();
                    if (n == 0) return null;
                    return type switch
                    {
                        0x26 => n switch { 1 => Byte(), 2 => BitConverter.ToInt16(Bytes(2)), 4 => Int(), _ => (long)ULong() },
                        0x68 => (long)Byte(),
                        0x6D => n == 4 ? BitConverter.ToSingle(Bytes(4)) : BitConverter.ToDouble(Bytes(8)),
                        0x6F => DateTimeValue(n),
                        0x24 => new Guid(Bytes(16)).ToString(),
                        _ => (double)MoneyValue(n),
                    };
                }
            case 0x6A: case 0x6C:                                             // DECIMAL, NUMERIC
                {
                    Byte(); Byte();                                           // max length, precision
                    int scale = Byte();
                    int n = Byte();
                    if (n == 0) return null;
                    bool positive = Byte() == 1;
                    var digits = new System.Numerics.BigInteger(Bytes(n - 1), isUnsigned: true);
                    var d = (decimal)digits / (decimal)Math.Pow(10, scale);
                    return (double)(positive ? d : -d);
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:                       // NVARCHAR, NCHAR, VARCHAR, CHAR
                {
                    int max = UShort();
                    Bytes(5);                                                 // collation
                    var raw = max == 0xFFFF ? Plp() : Short();
                    if (raw == null) return null;
                    return type >= 0xE7 ? Encoding.Unicode.GetString(raw) : Encoding.Latin1.GetString(raw);
                }
            case 0xA5: case 0xAD:                                             // VARBINARY, BINARY
                {
                    int max = UShort();
                    return max == 0xFFFF ? Plp() : Short();
                }
            default:
                throw new NotSupportedException($"The SQL Server stand-in takes no parameters of TDS type 0x{type:X2}.");
        }
    }

    private byte[] Short()
    {
        int n = UShort();
        return n == 0xFFFF ? null : Bytes(n);
    }

    private byte[] Plp()
    {
        ulong total = ULong();
        if (total == ulong.MaxValue) return null;
        var m = new MemoryStream();
        for (uint n = UInt(); n != 0; n = UInt()) m.Write(Bytes((int)n));
        return m.ToArray();
    }

    private DateTime DateTimeValue(int n)
    {
        if (n == 4)
        {
            int days = UShort(), minutes = UShort();
            return new DateTime(1900, 1, 1).AddDays(days).AddMinutes(minutes);
        }
        int d = Int();
        uint ticks = UInt();
        return new DateTime(1900, 1, 1).AddDays(d).AddMilliseconds(Math.Round(ticks * 10 / 3.0));
    }

    private decimal MoneyValue(int n)
    {
        long v = n == 4 ? Int() : ((long)Int() << 32) | UInt();
        return v / 10000m;
    }
}
