// Stand-in for Microsoft SQL Server (see Program.cs): the TDS 7.4 data types and the token writer.
using System.Buffers.Binary;
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// A TDS data type as it stands in TYPE_INFO: the type byte and its length. Only the types that the
/// callers send and the schemas return: int, bigint, bit, float, datetime, (n)varchar, varbinary.
/// </summary>
sealed class TdsType
{
    public const byte IntN = 0x26, BitN = 0x68, FltN = 0x6D, DateTimeN = 0x6F, NVarChar = 0xE7, VarChar = 0xA7, VarBinary = 0xA5;

    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public byte Type;
    public int Length;          // the byte length; 0xFFFF for the max types, sent as PLP

    public bool HasCollation => Type is NVarChar or VarChar;
    public bool IsVariable => HasCollation || Type == VarBinary;
    public bool IsPlp => IsVariable && Length == 0xFFFF;

    /// <summary>The type of a result column of the given .NET type.</summary>
    public static TdsType ForColumn(Type t)
    {
        if (t == typeof(int)) return new TdsType { Type = IntN, Length = 4 };
        if (t == typeof(long)) return new TdsType { Type = IntN, Length = 8 };
        if (t == typeof(bool)) return new TdsType { Type = BitN, Length = 1 };
        if (t == typeof(double)) return new TdsType { Type = FltN, Length = 8 };
        if (t == typeof(DateTime)) return new TdsType { Type = DateTimeN, Length = 8 };
        if (t == typeof(byte[])) return new TdsType { Type = VarBinary, Length = 0xFFFF };
        // Any other .NET type, decimal among them, goes out as nvarchar(max) text here, and
        // strings and byte arrays always as max types, where SQL Server describes each column by
        // its declared type and length.
        return new TdsType { Type = NVarChar, Length = 0xFFFF };
    }

    public static TdsType Read(TdsReader r)
    {
        var t = new TdsType { Type = r.U8() };
        switch (t.Type)
        {
            case IntN: case BitN: case FltN: case DateTimeN: t.Length = r.U8(); break;
            case NVarChar: case VarChar: t.Length = r.U16(); r.Skip(5); break;
            case VarBinary: t.Length = r.U16(); break;
            // Parameters of other types, such as decimal or uniqueidentifier, are refused here,
            // while SQL Server accepts them.
            default: throw new NotSupportedException($"TDS type 0x{t.Type:X2} is not served");
        }
        return t;
    }

    public void WriteInfo(TdsWriter w)
    {
        w.U8(Type);
        if (!IsVariable) w.U8((byte)Length);
        else
        {
            w.U16((ushort)Length);
            if (HasCollation) w.Bytes(Collation);
        }
    }

    static readonly DateTime Base1900 = new(1900, 1, 1);

    public object ReadValue(TdsReader r)
    {
        byte[] data;
        if (IsPlp) data = r.Plp();
        else if (IsVariable)
        {
            int len = r.U16();
            data = len == 0xFFFF ? null : r.Take(len);
        }
        else
        {
            int len = r.U8();
            data = len == 0 ? null : r.Take(len);
        }
        if (data == null) return DBNull.Value;
        return Type switch
        {
            IntN => data.Length == 4 ? BinaryPrimitives.ReadInt32LittleEndian(data) : BinaryPrimitives.ReadInt64LittleEndian(data),
            BitN => data[0] != 0,
            FltN => BinaryPrimitives.ReadDoubleLittleEndian(data),
            DateTimeN => Base1900.AddDays(BinaryPrimitives.ReadInt32LittleEndian(data))
                .AddMilliseconds(Math.Round(BinaryPrimitives.ReadUInt32LittleEndian(data.AsSpan(4)) * 10 / 3.0)),
            NVarChar => Encoding.Unicode.GetString(data),
            VarChar => Encoding.Latin1.GetString(data),
            _ => data,
        };
    }

    public void WriteValue(TdsWriter w, object value)
    {
        if (value is null or DBNull)
        {
            if (IsPlp) w.U64(ulong.MaxValue);
            else if (IsVariable) w.U16(0xFFFF);
            else w.U8(0);
            return;
        }
        switch (Type)
        {
            case IntN:
                w.U8((byte)Length);
                if (Length == 4) w.U32((uint)Convert.ToInt32(value)); else w.U64((ulong)Convert.ToInt64(value));
                break;
            case BitN: w.U8(1); w.U8(Convert.ToBoolean(value) ? (byte)1 : (byte)0); break;
            case FltN: w.U8(8); w.U64(BitConverter.DoubleToUInt64Bits(Convert.ToDouble(value))); break;
            case DateTimeN:
                DateTime dt = Convert.ToDateTime(value);
                int days = (dt.Date - Base1900).Days;
                long ticks = (long)Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3);
                if (ticks >= 25920000) { days++; ticks = 0; }
                w.U8(8); w.U32((uint)days); w.U32((uint)ticks);
                break;
            default:
                byte[] data = value is byte[] b ? b
                    : Type == VarChar ? Encoding.Latin1.GetBytes(Convert.ToString(value))
                    : Encoding.Unicode.GetBytes(Convert.ToString(value));
                if (IsPlp)
                {
                    w.U64((ulong)data.Length);
                    if (data.Length > 0) { w.U32((uint)data.Length); w.Bytes(data); }
                    w.U32(0);
                }
                else { w.U16((ushort)data.Length); w.Bytes(data); }
                break;
        }
    }
}

/// <summary>Reads little-endian values out of a TDS message.</summary>
sealed class TdsReader(byte[] data, int pos = 0)
{
    public int Pos = pos;
    public bool AtEnd => Pos >= data.Length;
    public byte U8() => data[Pos++];
    public ushort U16() { var v = BinaryPrimitives.ReadUInt16LittleEndian(data.AsSpan(Pos)); Pos += 2; return v; }
    public uint U32() { var v = BinaryPrimitives.ReadUInt32LittleEndian(data.AsSpan(Pos)); Pos += 4; return v; }
    public ulong U64() { var v = BinaryPrimitives.ReadUInt64LittleEndian(data.AsSpan(Pos)); Pos += 8; return v; }
    public void Skip(int n) => Pos += n;
    public byte[] Take(int n) { var v = data.AsSpan(Pos, n).ToArray(); Pos += n; return v; }
    public string Chars(int n) => Encoding.Unicode.GetString(Take(n * 2));
    public string BVarChar() => Chars(U8());

    public byte[] Plp()
    {
        if (U64() == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        for (uint n = U32(); n != 0; n = U32()) ms.Write(Take((int)n));
        return ms.ToArray();
    }
}

/// <summary>Builds the tokens of a TDS response.</summary>
sealed class TdsWriter
{
    public readonly MemoryStream Stream = new();
    public void U8(byte v) => Stream.WriteByte(v);
    public void U16(ushort v) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, v); Stream.Write(b); }
    public void U32(uint v) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteUInt32LittleEndian(b, v); Stream.Write(b); }
    public void U64(ulong v) { Span<byte> b = stackalloc byte[8]; BinaryPrimitives.WriteUInt64LittleEndian(b, v); Stream.Write(b); }
    public void Bytes(byte[] v) => Stream.Write(v);
    public void BVarChar(string s) { U8((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { U16((ushort)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    /// <summary>A token whose body starts with its USHORT length.</summary>
    public void Sized(byte token, Action<TdsWriter> body)
    {
        var inner = new TdsWriter();
        body(inner);
        U8(token); U16((ushort)inner.Stream.Length); Bytes(inner.Stream.ToArray());
    }

    public const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
    public const ushort More = 0x01, Error = 0x02, Count = 0x10, Attention = 0x20;

    public void DoneToken(byte token, ushort status, long rows)
    {
        U8(token); U16(status); U16(0); U64((ulong)Math.Max(rows, 0));
    }

    public void ErrorToken(string message)
    {
        Sized(0xAA, w =>
        {
            w.U32(50000); w.U8(1); w.U8(16);
            w.USVarChar(message.Length > 4000 ? message[..4000] : message);
            w.BVarChar("SqlServerStandIn"); w.BVarChar(""); w.U32(1);
        });
    }

    public void EnvChange(byte type, string newValue, string oldValue)
    {
        Sized(0xE3, w => { w.U8(type); w.BVarChar(newValue); w.BVarChar(oldValue); });
    }
}
