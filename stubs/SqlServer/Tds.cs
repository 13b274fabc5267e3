// Stand-in for SQL Server: the TDS 7.4 wire format it needs (packets, tokens, the data types that
// Mono's SqlClient sends and reads). Only what the project's calls use.
using System.Data.SqlTypes;
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

/// <summary>A TDS type (TYPE_INFO): of a parameter as the client sent it, or of a result column.</summary>
sealed class TdsType
{
    public byte T;          // type byte: 0x26 INTN, 0x68 BITN, 0x6D FLTN, 0x6E MONEYN, 0x6F DATETIMEN,
                            // 0x6A/0x6C DECIMALN/NUMERICN, 0xA7/0xAF varchar/char, 0xE7/0xEF nvarchar/nchar,
                            // 0xA5/0xAD varbinary/binary, 0x23 text, 0x63 ntext, 0x22 image
    public int Len;         // max length; 0xFFFF = (MAX), sent as PLP
    public byte Prec, Scale;

    static readonly DateTime Epoch = new(1900, 1, 1);
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    static readonly Encoding Ansi = CodePagesEncodingProvider.Instance.GetEncoding(1252);

    bool IsUnicode => T is 0xE7 or 0xEF or 0x63;
    bool IsChars => T is 0xA7 or 0xAF or 0x23 || IsUnicode;
    bool IsLong => T is 0x23 or 0x63 or 0x22;

    public static TdsType Read(BinaryReader r)
    {
        var t = new TdsType { T = r.ReadByte() };
        switch (t.T)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: t.Len = r.ReadByte(); break;
            case 0x6A: case 0x6C: t.Len = r.ReadByte(); t.Prec = r.ReadByte(); t.Scale = r.ReadByte(); break;
            case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF: t.Len = r.ReadUInt16(); break;
            case 0x22: case 0x23: case 0x63: t.Len = r.ReadInt32(); break;
            // Types outside this list, such as uniqueidentifier, datetime2 or the fixed-length int
            // types, fail the whole request here, whereas SQL Server accepts them.
            default: throw new NotSupportedException($"TDS type 0x{t.T:X2}");
        }
        if (t.IsChars) r.ReadBytes(5); // collation: strings are read as cp1252 or UTF-16
        return t;
    }

    public void Write(BinaryWriter w)
    {
        w.Write(T);
        if (T is 0x6A or 0x6C) { w.Write((byte)Len); w.Write(Prec); w.Write(Scale); }
        else if (IsLong) w.Write(Len);
        else if (T is 0xA5 or 0xAD || IsChars) w.Write((ushort)Len);
        else w.Write((byte)Len);
        if (IsChars) w.Write(Collation);
    }

    public object ReadValue(BinaryReader r)
    {
        byte[] data;
        if (IsLong) { int n = r.ReadInt32(); data = n < 0 ? null : r.ReadBytes(n); }
        else if (T < 0xA5) { int n = r.ReadByte(); data = n == 0 ? null : r.ReadBytes(n); }
        else if (Len == 0xFFFF) data = ReadPlp(r);
        else { int n = r.ReadUInt16(); data = n == 0xFFFF ? null : r.ReadBytes(n); }
        if (data == null) return DBNull.Value;
        if (IsChars) return (IsUnicode ? Encoding.Unicode : Ansi).GetString(data);
        if (T is 0xA5 or 0xAD or 0x22) return data;
        long x = 0;
        for (int i = Math.Min(data.Length, 8) - 1; i >= 0; i--) x = x << 8 | data[i];
        switch (T)
        {
            case 0x26: return data.Length switch { 1 => (byte)x, 2 => (short)x, 4 => (int)x, _ => x };
            case 0x68: return x != 0;
            case 0x6D: return data.Length == 4 ? BitConverter.ToSingle(data) : BitConverter.ToDouble(data);
            case 0x6E: return (data.Length == 4 ? (int)x : (long)((ulong)(uint)(x >> 32) | (ulong)x << 32)) / 10000m;
            case 0x6F:
                return data.Length == 4
                    ? Epoch.AddDays((ushort)x).AddMinutes((ushort)(x >> 16))
                    : Epoch.AddDays((int)x).AddMilliseconds(Math.Round((uint)(x >> 32) * 10 / 3.0));
            default: // DECIMALN, NUMERICN: sign byte, then the magnitude little-endian
                var bits = new int[4];
                Buffer.BlockCopy(data, 1, bits, 0, data.Length - 1);
                return new SqlDecimal(Prec, Scale, data[0] == 1, bits).Value;
        }
    }

    static byte[] ReadPlp(BinaryReader r)
    {
        if (r.ReadUInt64() == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (uint n; (n = r.ReadUInt32()) != 0;) ms.Write(r.ReadBytes((int)n));
        return ms.ToArray();
    }

    public void WriteValue(BinaryWriter w, object v)
    {
        bool isNull = v is null or DBNull;
        if (IsChars || T >= 0xA5)
        {
            var data = isNull ? null : IsChars ? (IsUnicode ? Encoding.Unicode : Ansi).GetBytes(Text(v)) : (byte[])v;
            if (Len != 0xFFFF) { w.Write((ushort)(data?.Length ?? 0xFFFF)); if (data != null) w.Write(data); return; }
            if (data == null) { w.Write(ulong.MaxValue); return; }
            w.Write((ulong)data.Length);
            if (data.Length > 0) { w.Write(data.Length); w.Write(data); }
            w.Write(0);
            return;
        }
        if (isNull) { w.Write((byte)0); return; }
        switch (T)
        {
            case 0x26: WriteInt(w, Convert.ToInt64(v, CultureInfo.InvariantCulture), Len); break;
            case 0x68: WriteInt(w, Convert.ToBoolean(v, CultureInfo.InvariantCulture) ? 1 : 0, 1); break;
            case 0x6D:
                w.Write((byte)Len);
                if (Len == 4) w.Write(Convert.ToSingle(v, CultureInfo.InvariantCulture)); else w.Write(Convert.ToDouble(v, CultureInfo.InvariantCulture));
                break;
            case 0x6E:
                long m = (long)Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture) * 10000m);
                WriteInt(w, Len == 4 ? m : m >> 32 & 0xFFFFFFFF | m << 32, Len);
                break;
            case 0x6F:
                var d = v as DateTime? ?? DateTime.Parse(Text(v), CultureInfo.InvariantCulture);
                int days = (int)Math.Floor((d - Epoch).TotalDays);
                var time = d - Epoch.AddDays(days);
                WriteInt(w, Len == 4 ? (ushort)days | (long)Math.Round(time.TotalMinutes) << 16
                                     : (uint)days | (long)Math.Round(time.TotalMilliseconds * 0.3) << 32, Len);
                break;
            default:
                var s = SqlDecimal.ConvertToPrecScale(new SqlDecimal(Convert.ToDecimal(v, CultureInfo.InvariantCulture)), Prec, Scale);
                int size = Prec <= 9 ? 4 : Prec <= 19 ? 8 : Prec <= 28 ? 12 : 16;
                w.Write((byte)(size + 1));
                w.Write((byte)(s.IsPositive ? 1 : 0));
                foreach (var part in s.Data.Take(size / 4)) w.Write(part);
                break;
        }
    }

    static void WriteInt(BinaryWriter w, long x, int len)
    {
        w.Write((byte)len);
        for (int i = 0; i < len; i++) w.Write((byte)(x >> 8 * i));
    }

    static string Text(object v) => v is byte[] b ? Encoding.UTF8.GetString(b) : Convert.ToString(v, CultureInfo.InvariantCulture);
}

/// <summary>Builds one response: a stream of tokens.</summary>
sealed class Tokens
{
    public const ushort More = 0x01, Error = 0x02, Count = 0x10, Attention = 0x20;
    public const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
    readonly MemoryStream ms = new();
    public readonly BinaryWriter W;
    public Tokens() => W = new BinaryWriter(ms, Encoding.Unicode);
    public byte[] ToArray() => ms.ToArray();

    public static byte[] BVarChar(string s) => [(byte)s.Length, .. Encoding.Unicode.GetBytes(s)];
    public static byte[] BVarByte(byte[] b) => [(byte)b.Length, .. b];

    /// <summary>A token with a USHORT length before its body.</summary>
    public void Sized(byte token, params byte[][] body)
    {
        W.Write(token);
        W.Write((ushort)body.Sum(b => b.Length));
        foreach (var b in body) W.Write(b);
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue) => Sized(0xE3, [type], newValue, oldValue);

    public void DoneToken(byte token, ushort status, ushort command, long count)
    {
        W.Write(token); W.Write(status); W.Write(command); W.Write(count);
    }

    public void ErrorToken(int number, byte severity, string message, string proc = "")
    {
        // The server name is always "JALLEVIO", and the state and line number are always 1,
        // whereas SQL Server reports its own name and the line of the statement that failed.
        Sized(0xAA, BitConverter.GetBytes(number), [1, severity],
              [.. BitConverter.GetBytes((ushort)message.Length), .. Encoding.Unicode.GetBytes(message)],
              BVarChar("JALLEVIO"), BVarChar(proc), BitConverter.GetBytes(1));
    }

    public void ColMetadata(TdsType[] types, string[] names)
    {
        W.Write((byte)0x81); W.Write((ushort)types.Length);
        for (int i = 0; i < types.Length; i++)
        {
            // Every column is marked nullable, even a NOT NULL one, unlike SQL Server, which sends
            // each column's actual nullability.
            W.Write(0); W.Write((ushort)1); // user type; flags: nullable
            types[i].Write(W);
            W.Write(BVarChar(names[i].Length > 128 ? names[i][..128] : names[i]));
        }
    }
}

/// <summary>TDS packets over a stream: a message is the packets up to the one marked end-of-message.</summary>
static class Packets
{
    public const int Size = 4096;

    public static (byte type, byte[] body) Read(Stream s)
    {
        var ms = new MemoryStream();
        var head = new byte[8];
        while (true)
        {
            if (s.ReadAtLeast(head, 8, false) < 8) return (0, null);
            var body = new byte[(head[2] << 8 | head[3]) - 8];
            s.ReadExactly(body);
            ms.Write(body);
            if ((head[1] & 1) != 0) return (head[0], ms.ToArray());
        }
    }

    public static void Write(Stream s, byte type, byte[] data)
    {
        var ms = new MemoryStream();
        byte id = 1;
        for (int at = 0; ; at += Size - 8)
        {
            int n = Math.Min(Size - 8, data.Length - at);
            bool last = at + n == data.Length;
            ms.Write([type, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0]);
            ms.Write(data, at, n);
            if (last) break;
        }
        s.Write(ms.GetBuffer(), 0, (int)ms.Length);
        s.Flush();
    }
}

/// <summary>During the TLS handshake, TLS records travel inside PRELOGIN (0x12) packets; after it, bare.</summary>
sealed class HandshakeFraming(Stream inner) : Stream
{
    public bool Handshaking = true;
    int left;

    public override int Read(byte[] buffer, int offset, int count)
    {
        if (!Handshaking) return inner.Read(buffer, offset, count);
        if (left == 0)
        {
            var head = new byte[8];
            inner.ReadExactly(head);
            left = (head[2] << 8 | head[3]) - 8;
        }
        int n = inner.Read(buffer, offset, Math.Min(count, left));
        left -= n;
        return n;
    }

    public override void Write(byte[] buffer, int offset, int count)
    {
        if (Handshaking) inner.Write([0x12, 1, (byte)((count + 8) >> 8), (byte)(count + 8), 0, 0, 0, 0]);
        inner.Write(buffer, offset, count);
    }

    public override void Flush() => inner.Flush();
    public override bool CanRead => true;
    public override bool CanWrite => true;
    public override bool CanSeek => false;
    public override long Length => throw new NotSupportedException();
    public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
    public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
    public override void SetLength(long value) => throw new NotSupportedException();
}
