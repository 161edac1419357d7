// Stand-in for SQL Server: the TDS token writer and the RPC parameter reader of the stand-in
// (see Program.cs).
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

public enum ColumnKind { Integer, Real, Text }

public sealed class TokenWriter
{
    // Latin1_General_CI_AS: LCID 1033, case, accent-insensitive flags as SQL Server sends them.
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    readonly MemoryStream _ms = new();

    public int Length => (int)_ms.Length;
    public byte[] ToArray() => _ms.ToArray();

    public void Byte(byte b) => _ms.WriteByte(b);
    public void Bytes(byte[] b) => _ms.Write(b);
    public void UShort(ushort v) => _ms.Write(BitConverter.GetBytes(v));
    public void Int(int v) => _ms.Write(BitConverter.GetBytes(v));
    public void Long(long v) => _ms.Write(BitConverter.GetBytes(v));
    public void BVarChar(string s) { Byte((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void UsVarChar(string s) { UShort((ushort)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(byte type, string newValue, string oldValue)
    {
        var body = new TokenWriter();
        body.Byte(type); body.BVarChar(newValue); body.BVarChar(oldValue);
        Byte(0xE3); UShort((ushort)body.Length); Bytes(body.ToArray());
    }

    public void EnvChangeCollation()
    {
        Byte(0xE3); UShort((ushort)(3 + Collation.Length));
        Byte(7); Byte((byte)Collation.Length); Bytes(Collation); Byte(0);
    }

    public void Error(int number, string message, byte severity)
    {
        var body = new TokenWriter();
        body.Int(number); body.Byte(1); body.Byte(severity);
        body.UsVarChar(message); body.BVarChar("SQLITE"); body.BVarChar(""); body.Int(1);
        Byte(0xAA); UShort((ushort)body.Length); Bytes(body.ToArray());
    }

    public void Done(ushort status, ushort cmd, long count)
    {
        Byte(0xFD); UShort(status); UShort(cmd); Long(count);
    }

    /// <summary>COLMETADATA then one ROW token a row: integers as bigint, reals as float,
    /// everything else as nvarchar (nvarchar(max) when a value passes 4000 characters).</summary>
    public void Result(string[] names, ColumnKind[] kinds, List<object[]> rows)
    {
        var plp = new bool[names.Length];
        for (int i = 0; i < names.Length; i++)
            plp[i] = kinds[i] == ColumnKind.Text && rows.Any(r => r[i] != null && Text(r[i]).Length > 4000);
        Byte(0x81); UShort((ushort)names.Length);
        for (int i = 0; i < names.Length; i++)
        {
            Int(0); UShort(0x0009); // user type; flags: nullable, read/write unknown
            switch (kinds[i])
            {
                case ColumnKind.Integer: Byte(0x26); Byte(8); break;
                case ColumnKind.Real: Byte(0x6D); Byte(8); break;
                default: Byte(0xE7); UShort(plp[i] ? (ushort)0xFFFF : (ushort)8000); Bytes(Collation); break;
            }
            BVarChar(names[i]);
        }
        foreach (var row in rows)
        {
            Byte(0xD1);
            for (int i = 0; i < row.Length; i++)
            {
                var v = row[i];
                switch (kinds[i])
                {
                    case ColumnKind.Integer:
                        if (v == null) Byte(0); else { Byte(8); Long(Convert.ToInt64(v, CultureInfo.InvariantCulture)); }
                        break;
                    case ColumnKind.Real:
                        if (v == null) Byte(0); else { Byte(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture))); }
                        break;
                    default:
                        var bytes = v == null ? null : Encoding.Unicode.GetBytes(Text(v));
                        if (plp[i])
                        {
                            if (bytes == null) { Long(-1); break; }
                            Long(bytes.Length);
                            if (bytes.Length > 0) { Int(bytes.Length); Bytes(bytes); }
                            Int(0);
                        }
                        else if (bytes == null) UShort(0xFFFF);
                        else { UShort((ushort)bytes.Length); Bytes(bytes); }
                        break;
                }
            }
        }
    }

    static string Text(object v) => v is byte[] b ? Encoding.UTF8.GetString(b) : Convert.ToString(v, CultureInfo.InvariantCulture);
}

/// <summary>Reads RPC parameter values as SqlClient sends them.</summary>
public sealed class TdsReader
{
    readonly byte[] _p;
    int _pos;

    public TdsReader(byte[] p, int pos) { _p = p; _pos = pos; }

    public bool End => _pos >= _p.Length;
    public byte Byte() => _p[_pos++];
    public ushort UShort() { var v = BitConverter.ToUInt16(_p, _pos); _pos += 2; return v; }
    public string Unicode(int chars) { var s = Encoding.Unicode.GetString(_p, _pos, chars * 2); _pos += chars * 2; return s; }
    byte[] Take(int n) { var b = new byte[n]; Buffer.BlockCopy(_p, _pos, b, 0, n); _pos += n; return b; }

    public object TypedValue()
    {
        byte type = Byte();
        switch (type)
        {
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: // nvarchar, nchar, varchar, char
            {
                ushort max = UShort();
                _pos += 5; // collation
                bool unicode = type == 0xE7 || type == 0xEF;
                var bytes = max == 0xFFFF ? Plp() : Short();
                // Non-Unicode strings are always read as Latin-1, whereas SQL Server decodes them
                // by the collation the client sent.
                return bytes == null ? null : unicode ? Encoding.Unicode.GetString(bytes) : Encoding.Latin1.GetString(bytes);
            }
            case 0xA5: case 0xAD: // varbinary, binary
            {
                ushort max = UShort();
                return max == 0xFFFF ? Plp() : Short();
            }
            case 0x26: case 0x68: case 0x6D: case 0x6F: // intn, bitn, fltn, datetimen
            {
                Byte();
                int len = Byte();
                if (len == 0) return null;
                var b = Take(len);
                return type switch
                {
                    0x26 => len switch { 1 => (long)b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
                    0x68 => (long)b[0],
                    0x6D => len == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                    _ => (object)DateTimeText(b),
                };
            }
            case 0x6A: case 0x6C: // decimaln, numericn
            {
                Byte(); Byte(); int scale = Byte();
                int len = Byte();
                if (len == 0) return null;
                var b = Take(len);
                decimal value = 0;
                for (int i = len - 1; i >= 1; i--) value = value * 256 + b[i];
                for (int i = 0; i < scale; i++) value /= 10;
                // Decimal and numeric parameters arrive as double, so digits beyond double's
                // precision are lost, unlike SQL Server, which keeps them exact.
                return (double)(b[0] == 1 ? value : -value);
            }
            default:
                throw new NotSupportedException($"parameter type 0x{type:X2}");
        }
    }

    byte[] Short()
    {
        ushort len = UShort();
        return len == 0xFFFF ? null : Take(len);
    }

    byte[] Plp()
    {
        ulong total = BitConverter.ToUInt64(_p, _pos); _pos += 8;
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true)
        {
            int chunk = BitConverter.ToInt32(_p, _pos); _pos += 4;
            if (chunk == 0) break;
            ms.Write(Take(chunk));
        }
        return ms.ToArray();
    }

    static string DateTimeText(byte[] b)
    {
        DateTime value = b.Length == 4
            ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
            : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10.0 / 3);
        // Datetime parameters reach SQLite as text in this format, whereas SQL Server keeps them
        // as datetime values.
        return value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
    }
}
