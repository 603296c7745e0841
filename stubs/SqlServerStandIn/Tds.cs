// Stand-in for SQL Server for this project's tests and runs: TDS 7.4 packets and tokens
// (message framing, the tokens the server sends, and the parameter types SqlClient sends).
using System.Buffers.Binary;
using System.Globalization;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

sealed class TdsMessage
{
    public byte Type;
    public byte Status;
    public byte[] Data;
}

sealed class PacketStream
{
    readonly Stream s;
    public int PacketSize = 4096;
    public PacketStream(Stream s) { this.s = s; }

    bool ReadExact(byte[] b)
    {
        int o = 0;
        while (o < b.Length)
        {
            int n = s.Read(b, o, b.Length - o);
            if (n <= 0) return false;
            o += n;
        }
        return true;
    }

    public TdsMessage Read()
    {
        var ms = new MemoryStream();
        TdsMessage m = null;
        while (true)
        {
            var h = new byte[8];
            if (!ReadExact(h)) return null;
            int len = (h[2] << 8) | h[3];
            if (len < 8) return null;
            var body = new byte[len - 8];
            if (!ReadExact(body)) return null;
            m ??= new TdsMessage { Type = h[0], Status = h[1] };
            ms.Write(body);
            if ((h[1] & 1) != 0) break;
        }
        m.Data = ms.ToArray();
        return m;
    }

    public void Write(byte type, byte[] data)
    {
        int max = PacketSize - 8, off = 0;
        byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off);
            bool last = off + n >= data.Length;
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(last ? 1 : 0);
            p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
            // Header bytes 4 and 5 (the SPID) stay zero here, where SQL Server puts the session's
            // SPID in the packets it sends.
            p[6] = id++;
            Buffer.BlockCopy(data, off, p, 8, n);
            s.Write(p);
            off += n;
        } while (off < data.Length);
        s.Flush();
    }
}

enum Kind { Int, Bit, Float, Money, Decimal, DateTime, Guid, NVarChar, NChar, VarChar, Char, VarBinary, Binary }

/// <summary>One result column: its SQL Server type and where it comes from.</summary>
sealed class Col
{
    public string Name = "";
    public Kind Kind;
    public int Size;            // bytes for fixed types; characters/bytes for strings, -1 = max
    public byte Precision = 18, Scale;
    public bool Nullable = true, Identity, Key, Updatable;
    public string BaseTable, BaseColumn;

    /// <summary>SQL Server type from a declared column type ("nvarchar(255)", "int", ...); null if unknown.</summary>
    public static Col FromDecl(string decl)
    {
        if (string.IsNullOrWhiteSpace(decl)) return null;
        string d = decl.Replace("[", "").Replace("]", "").Replace(" ", "").ToLowerInvariant();
        string name = d, args = "";
        int p = d.IndexOf('(');
        if (p >= 0) { name = d[..p]; args = d[(p + 1)..].TrimEnd(')'); }
        var a = args.Split(',', StringSplitOptions.RemoveEmptyEntries);
        int Len(int def) => a.Length == 0 ? def : (a[0] == "max" || a[0] == "-1") ? -1 : int.Parse(a[0], CultureInfo.InvariantCulture);
        var c = new Col();
        switch (name)
        {
            case "int": case "integer": c.Kind = Kind.Int; c.Size = 4; break;
            case "bigint": c.Kind = Kind.Int; c.Size = 8; break;
            case "smallint": c.Kind = Kind.Int; c.Size = 2; break;
            case "tinyint": c.Kind = Kind.Int; c.Size = 1; break;
            case "bit": c.Kind = Kind.Bit; c.Size = 1; break;
            case "float": c.Kind = Kind.Float; c.Size = a.Length > 0 && int.Parse(a[0]) <= 24 ? 4 : 8; break;
            case "real": c.Kind = Kind.Float; c.Size = 4; break;
            // smallmoney is widened to the 8-byte money type here; SQL Server sends smallmoney
            // values as 4 bytes.
            case "money": case "smallmoney": c.Kind = Kind.Money; c.Size = 8; break;
            case "decimal": case "numeric":
                c.Kind = Kind.Decimal; c.Size = 17;
                c.Precision = (byte)(a.Length > 0 ? int.Parse(a[0]) : 18);
                c.Scale = (byte)(a.Length > 1 ? int.Parse(a[1]) : 0);
                break;
            // date, smalldatetime, datetime2 and datetimeoffset all travel as 8-byte datetime with
            // its 1/300 s precision, where SQL Server sends each as its own type.
            case "datetime": case "smalldatetime": case "datetime2": case "date": case "datetimeoffset":
                c.Kind = Kind.DateTime; c.Size = 8; break;
            case "uniqueidentifier": c.Kind = Kind.Guid; c.Size = 16; break;
            case "nvarchar": c.Kind = Kind.NVarChar; c.Size = Len(1); break;
            case "nchar": c.Kind = Kind.NChar; c.Size = Len(1); break;
            case "varchar": c.Kind = Kind.VarChar; c.Size = Len(1); break;
            case "char": c.Kind = Kind.Char; c.Size = Len(1); break;
            // ntext, xml, text and time are all reported as nvarchar(max), where SQL Server sends
            // each with its own wire type.
            case "ntext": case "xml": case "text": case "time": c.Kind = Kind.NVarChar; c.Size = -1; break;
            case "varbinary": c.Kind = Kind.VarBinary; c.Size = Len(1); break;
            case "image": c.Kind = Kind.VarBinary; c.Size = -1; break;
            case "binary": c.Kind = Kind.Binary; c.Size = Len(1); break;
            case "timestamp": case "rowversion": c.Kind = Kind.Binary; c.Size = 8; break;
            default: return null;
        }
        // A declared length over 4000 (over 8000 for the single-byte and binary types) quietly
        // becomes max here, where SQL Server rejects such a declaration.
        if ((c.Kind is Kind.NVarChar or Kind.NChar) && c.Size > 4000) c.Size = -1;
        if ((c.Kind is Kind.VarChar or Kind.Char or Kind.VarBinary or Kind.Binary) && c.Size > 8000) c.Size = -1;
        return c;
    }

    /// <summary>SQL Server type for an expression column, from the values it holds.</summary>
    public static Col FromValues(IEnumerable<object> values)
    {
        var c = new Col { Kind = Kind.Int, Size = 4 };
        bool seen = false;
        foreach (var v in values)
        {
            if (v == null || v is DBNull) continue;
            switch (v)
            {
                case long l:
                    if (!seen || c.Kind == Kind.Int) { c.Kind = Kind.Int; if (l < int.MinValue || l > int.MaxValue) c.Size = 8; }
                    break;
                case double:
                    if (!seen || c.Kind == Kind.Int) { c.Kind = Kind.Float; c.Size = 8; }
                    break;
                case string s:
                    if (!seen || c.Kind != Kind.NVarChar) { c.Kind = Kind.NVarChar; c.Size = 1; }
                    if (c.Size != -1) c.Size = s.Length > 4000 ? -1 : Math.Max(c.Size, s.Length);
                    break;
                case byte[] b:
                    c.Kind = Kind.VarBinary; c.Size = -1;
                    break;
            }
            seen = true;
        }
        if (c.Kind == Kind.NVarChar && c.Size != -1) c.Size = 4000;
        return c;
    }
}

/// <summary>Builds the token stream of one server response.</summary>
sealed class TokenWriter
{
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
    static readonly Encoding Latin1 = Encoding.Latin1;
    readonly MemoryStream ms = new();
    int lastDoneStatus = -1;
    public bool HasError;

    public byte[] ToArray() => ms.ToArray();
    public int Length => (int)ms.Length;
    void B(byte b) => ms.WriteByte(b);
    void U16(int v) { B((byte)v); B((byte)(v >> 8)); }
    void I32(int v) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(b, v); ms.Write(b); }
    void I64(long v) { Span<byte> b = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(b, v); ms.Write(b); }
    void Bytes(byte[] b) => ms.Write(b);
    void BVarChar(string s) { s ??= ""; B((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { s ??= ""; U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    // A token with a 2-byte length: body written by the action.
    void Sized(byte token, Action body)
    {
        B(token);
        long lenPos = ms.Position;
        U16(0);
        body();
        long end = ms.Position;
        ms.Position = lenPos;
        U16((int)(end - lenPos - 2));
        ms.Position = end;
    }

    public void EnvChange(byte type, string newValue, string oldValue) =>
        Sized(0xE3, () => { B(type); BVarChar(newValue); BVarChar(oldValue); });

    public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue) =>
        Sized(0xE3, () => { B(type); B((byte)newValue.Length); Bytes(newValue); B((byte)oldValue.Length); Bytes(oldValue); });

    public void Message(bool error, int number, byte state, byte cls, string text, int line = 1)
    {
        if (error) HasError = true;
        Sized(error ? (byte)0xAA : (byte)0xAB, () =>
        {
            I32(number); B(state); B(cls); UsVarChar(text); BVarChar(Server.ServerName); BVarChar(""); I32(line);
        });
    }

    public void Error(SqlError e) => Message(true, e.Number, e.State, e.Class, e.Message);

    public void LoginAck()
    {
        Sized(0xAD, () =>
        {
            B(1);                                   // SQL_TSQL
            Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 }); // TDS 7.4
            BVarChar("Microsoft SQL Server");
            Bytes(new byte[] { 10, 50, 0x06, 0x40 }); // 10.50.1600
        });
    }

    public void Done(byte token, int status, int curCmd, long count)
    {
        B(token);
        lastDoneStatus = (int)ms.Position;
        U16(status); U16(curCmd); I64(count);
    }

    /// <summary>Clears the MORE bit of the last DONE written (it ends the response).</summary>
    public void EndLastDone()
    {
        if (lastDoneStatus < 0) return;
        var buf = ms.GetBuffer();
        buf[lastDoneStatus] &= 0xFE;
    }

    public void ReturnStatus(int v) { B(0x79); I32(v); }

    public void ColMetadata(IList<Col> cols)
    {
        B(0x81);
        U16(cols.Count);
        foreach (var c in cols)
        {
            I32(0);
            // usUpdateable = 2 (unknown) for writable columns: Mono's SqlClient masks this field
            // with 0x0B, so 1 (read/write) would read as read-only.
            int flags = (c.Nullable ? 1 : 0) | (c.Updatable ? 0x08 : 0) | (c.Identity ? 0x10 : 0);
            U16(flags);
            TypeInfo(c);
            BVarChar(c.Name);
        }
    }

    // Non-nullable fixed-size columns go as the fixed types (INT4, FLT8, ...), as SQL Server sends
    // them; SqlClient on Mono misreads a non-nullable INTN.
    static bool Fixed(Col c) => !c.Nullable && c.Kind is Kind.Int or Kind.Bit or Kind.Float or Kind.Money or Kind.DateTime;

    void TypeInfo(Col c)
    {
        if (Fixed(c))
        {
            B(c.Kind switch
            {
                Kind.Int => c.Size switch { 1 => 0x30, 2 => 0x34, 4 => 0x38, _ => 0x7F },
                Kind.Bit => 0x32,
                Kind.Float => c.Size == 4 ? (byte)0x3B : (byte)0x3E,
                Kind.Money => 0x3C,
                _ => 0x3D,
            });
            return;
        }
        switch (c.Kind)
        {
            case Kind.Int: B(0x26); B((byte)c.Size); break;
            case Kind.Bit: B(0x68); B(1); break;
            case Kind.Float: B(0x6D); B((byte)c.Size); break;
            case Kind.Money: B(0x6E); B(8); break;
            case Kind.Decimal: B(0x6A); B(17); B(c.Precision); B(c.Scale); break;
            case Kind.DateTime: B(0x6F); B(8); break;
            case Kind.Guid: B(0x24); B(16); break;
            case Kind.NVarChar: B(0xE7); U16(c.Size < 0 ? 0xFFFF : c.Size * 2); Bytes(Collation); break;
            case Kind.NChar: B(0xEF); U16(c.Size * 2); Bytes(Collation); break;
            case Kind.VarChar: B(0xA7); U16(c.Size < 0 ? 0xFFFF : c.Size); Bytes(Collation); break;
            case Kind.Char: B(0xAF); U16(c.Size); Bytes(Collation); break;
            case Kind.VarBinary: B(0xA5); U16(c.Size < 0 ? 0xFFFF : c.Size); break;
            case Kind.Binary: B(0xAD); U16(c.Size); break;
        }
    }

    /// <summary>TABNAME and COLINFO: base tables, key columns and expressions (browse mode).</summary>
    public void BrowseInfo(IList<Col> cols)
    {
        var tables = cols.Where(c => c.BaseTable != null).Select(c => c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        Sized(0xA4, () =>
        {
            foreach (var t in tables) { B(1); UsVarChar(t); }
        });
        Sized(0xA5, () =>
        {
            for (int i = 0; i < cols.Count; i++)
            {
                var c = cols[i];
                B((byte)(i + 1));
                if (c.BaseTable == null) { B(0); B(0x04); continue; }
                B((byte)(tables.FindIndex(t => string.Equals(t, c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1));
                bool diff = c.BaseColumn != null && c.BaseColumn != c.Name;
                B((byte)((c.Key ? 0x08 : 0) | (diff ? 0x20 : 0)));
                if (diff) BVarChar(c.BaseColumn);
            }
        });
    }

    public void Row(IList<Col> cols, object[] values)
    {
        B(0xD1);
        for (int i = 0; i < cols.Count; i++) Value(cols[i], values[i]);
    }

    void Plp(byte[] data)
    {
        if (data == null) { I64(-1); return; }
        I64(data.Length);
        if (data.Length > 0) { I32(data.Length); Bytes(data); }
        I32(0);
    }

    void Value(Col c, object v)
    {
        bool isNull = v == null || v is DBNull;
        if (Fixed(c))
        {
            // no length byte: write the N form into a scratch buffer and drop its length byte
            if (isNull) v = c.Kind == Kind.DateTime ? "1900-01-01" : 0L;
            long start = ms.Position;
            Value(new Col { Kind = c.Kind, Size = c.Size, Nullable = true }, v);
            var buf = ms.GetBuffer();
            int len = (int)(ms.Position - start - 1);
            Buffer.BlockCopy(buf, (int)start + 1, buf, (int)start, len);
            ms.SetLength(start + len);
            ms.Position = start + len;
            return;
        }
        switch (c.Kind)
        {
            case Kind.Int:
                if (isNull) { B(0); return; }
                long l = Convert.ToInt64(v is string s0 ? long.Parse(s0, CultureInfo.InvariantCulture) : v is double d0 ? Math.Truncate(d0) : v, CultureInfo.InvariantCulture);
                B((byte)c.Size);
                for (int i = 0; i < c.Size; i++) B((byte)(l >> (8 * i)));
                return;
            case Kind.Bit:
                if (isNull) { B(0); return; }
                B(1); B((byte)(Values.ToBool(v) ? 1 : 0));
                return;
            case Kind.Float:
                if (isNull) { B(0); return; }
                double dv = Convert.ToDouble(v, CultureInfo.InvariantCulture);
                B((byte)c.Size);
                if (c.Size == 4) { Span<byte> b4 = stackalloc byte[4]; BinaryPrimitives.WriteSingleLittleEndian(b4, (float)dv); ms.Write(b4); }
                else { Span<byte> b8 = stackalloc byte[8]; BinaryPrimitives.WriteDoubleLittleEndian(b8, dv); ms.Write(b8); }
                return;
            case Kind.Money:
                if (isNull) { B(0); return; }
                long m = (long)Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture) * 10000m);
                B(8); I32((int)(m >> 32)); I32((int)m);
                return;
            case Kind.Decimal:
                if (isNull) { B(0); return; }
                decimal dec = Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), c.Scale);
                var bi = new BigInteger(dec * (decimal)Math.Pow(10, c.Scale));
                B(17); B((byte)(bi.Sign < 0 ? 0 : 1));
                var mag = BigInteger.Abs(bi).ToByteArray(isUnsigned: true, isBigEndian: false);
                var b16 = new byte[16]; Array.Copy(mag, b16, Math.Min(16, mag.Length)); Bytes(b16);
                return;
            case Kind.DateTime:
                if (isNull) { B(0); return; }
                var dt = Values.ToDateTime(v);
                var basis = new DateTime(1900, 1, 1);
                int days = (int)(dt.Date - basis).TotalDays;
                long ticks = (long)Math.Round((dt - dt.Date).TotalMilliseconds * 0.3);
                if (ticks >= 25920000) { days++; ticks = 0; }
                B(8); I32(days); I32((int)ticks);
                return;
            case Kind.Guid:
                if (isNull) { B(0); return; }
                var g = v is byte[] gb && gb.Length == 16 ? new Guid(gb) : Guid.Parse(Convert.ToString(v, CultureInfo.InvariantCulture));
                B(16); Bytes(g.ToByteArray());
                return;
            case Kind.NVarChar: case Kind.NChar: case Kind.VarChar: case Kind.Char:
                {
                    bool wide = c.Kind is Kind.NVarChar or Kind.NChar;
                    byte[] data = isNull ? null : (wide ? Encoding.Unicode : Latin1).GetBytes(Values.ToText(v));
                    if (c.Size < 0) { Plp(data); return; }
                    if (data == null) { U16(0xFFFF); return; }
                    U16(data.Length); Bytes(data);
                    return;
                }
            case Kind.VarBinary: case Kind.Binary:
                {
                    byte[] data = isNull ? null : v is byte[] bb ? bb : Encoding.UTF8.GetBytes(Values.ToText(v));
                    if (c.Size < 0) { Plp(data); return; }
                    if (data == null) { U16(0xFFFF); return; }
                    U16(data.Length); Bytes(data);
                    return;
                }
        }
    }
}

/// <summary>Conversions between SQL Server values and the values SQLite stores.</summary>
static class Values
{
    public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";

    // Kept on SQL Server's datetime grid (1/300 s), the precision datetime columns are sent back
    // with, so a value read back compares equal to the one stored.
    public static string FormatDate(DateTime d) => d.Date.AddTicks((long)Math.Round(Math.Round(d.TimeOfDay.Ticks * 3e-5) / 3e-5)).ToString(DateFormat, CultureInfo.InvariantCulture);

    public static DateTime ToDateTime(object v) => v switch
    {
        DateTime d => d,
        string s => DateTime.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces),
        // A 'yyyymmdd' literal written to a datetime column: SQLite's numeric affinity keeps it as a number.
        long l when l >= 17530101 && l <= 99991231 => DateTime.ParseExact(l.ToString(CultureInfo.InvariantCulture), "yyyyMMdd", CultureInfo.InvariantCulture),
        _ => throw new SqlError(241, 16, "Conversion failed when converting date and/or time from character string."),
    };

    public static bool ToBool(object v) => v switch
    {
        long l => l != 0,
        double d => d != 0,
        string s => s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase),
        bool b => b,
        _ => Convert.ToInt64(v, CultureInfo.InvariantCulture) != 0,
    };

    public static string ToText(object v) => v switch
    {
        string s => s,
        double d => d.ToString("R", CultureInfo.InvariantCulture),
        byte[] b => Encoding.UTF8.GetString(b),
        _ => Convert.ToString(v, CultureInfo.InvariantCulture),
    };

    /// <summary>A parameter value as SQLite stores it.</summary>
    public static object ToSqlite(object v) => v switch
    {
        null => DBNull.Value,
        DBNull => DBNull.Value,
        bool b => b ? 1L : 0L,
        byte or short or int or long => Convert.ToInt64(v),
        float f => (double)f,
        decimal m => (double)m,
        DateTime d => FormatDate(d),
        DateTimeOffset o => FormatDate(o.UtcDateTime),
        TimeSpan t => t.ToString("c", CultureInfo.InvariantCulture),
        Guid g => g.ToString("D").ToUpperInvariant(),
        _ => v,
    };
}

/// <summary>Reads the parts of a client message.</summary>
sealed class TdsReader
{
    readonly byte[] d;
    public int Pos;
    public TdsReader(byte[] data, int pos = 0) { d = data; Pos = pos; }
    public bool More => Pos < d.Length;
    public byte U8() => d[Pos++];
    public int U16() { int v = d[Pos] | (d[Pos + 1] << 8); Pos += 2; return v; }
    public int I32() { int v = BinaryPrimitives.ReadInt32LittleEndian(d.AsSpan(Pos)); Pos += 4; return v; }
    public long I64() { long v = BinaryPrimitives.ReadInt64LittleEndian(d.AsSpan(Pos)); Pos += 8; return v; }
    public byte[] Bytes(int n) { var b = d.AsSpan(Pos, n).ToArray(); Pos += n; return b; }
    public string BVarChar() { int n = U8(); return Encoding.Unicode.GetString(Bytes(n * 2)); }
    public string UsVarChar() { int n = U16(); return Encoding.Unicode.GetString(Bytes(n * 2)); }

    /// <summary>Skips ALL_HEADERS; returns the transaction descriptor if one is given.</summary>
    public long SkipAllHeaders()
    {
        int start = Pos, total = I32();
        long descriptor = 0;
        while (Pos < start + total)
        {
            int hs = Pos, len = I32(), type = U16();
            if (type == 2) descriptor = I64();
            Pos = hs + len;
        }
        Pos = start + total;
        return descriptor;
    }

    byte[] ReadPlp()
    {
        ulong total = (ulong)I64();
        if (total == ulong.MaxValue) return null;
        var ms = new MemoryStream();
        while (true)
        {
            int n = I32();
            if (n == 0) break;
            ms.Write(Bytes(n));
        }
        return ms.ToArray();
    }

    static DateTime Date3(byte[] b, int o) => new DateTime(1, 1, 1).AddDays(b[o] | (b[o + 1] << 8) | (b[o + 2] << 16));
    static long TimeUnits(byte[] b, int n) { long t = 0; for (int i = n - 1; i >= 0; i--) t = (t << 8) | b[i]; return t; }

    /// <summary>Reads one RPC parameter value (TYPE_INFO then value) as a .NET value.</summary>
    public object ParamValue()
    {
        byte type = U8();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    U8();
                    int n = U8();
                    if (n == 0) return null;
                    var b = Bytes(n);
                    return type switch
                    {
                        0x26 => n switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
                        0x68 => b[0] != 0,
                        0x6D => n == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                        0x6E => n == 4 ? BitConverter.ToInt32(b) / 10000m : (((long)BitConverter.ToInt32(b, 0) << 32) | BitConverter.ToUInt32(b, 4)) / 10000m,
                        0x6F => n == 4
                            ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                            : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3)),
                        _ => new Guid(b),
                    };
                }
            case 0x6A: case 0x6C:
                {
                    U8(); U8(); byte scale = U8();
                    int n = U8();
                    if (n == 0) return null;
                    var b = Bytes(n);
                    var mag = new BigInteger(b.AsSpan(1), isUnsigned: true);
                    decimal v = (decimal)mag / (decimal)Math.Pow(10, scale);
                    return b[0] == 0 ? -v : v;
                }
            case 0x28:
                {
                    int n = U8();
                    return n == 0 ? null : Date3(Bytes(3), 0);
                }
            case 0x29: case 0x2A: case 0x2B:
                {
                    byte scale = U8();
                    int n = U8();
                    if (n == 0) return null;
                    var b = Bytes(n);
                    int tlen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    long ticks = TimeUnits(b, tlen) * (long)Math.Pow(10, 7 - scale);
                    if (type == 0x29) return new TimeSpan(ticks);
                    // For datetimeoffset the trailing two-byte offset is read but not used, and
                    // the result is a DateTime of unspecified kind, so the offset SQL Server would
                    // keep is lost.
                    var dt = Date3(b, tlen).AddTicks(ticks);
                    return dt; // datetimeoffset: UTC date and time
                }
            case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                {
                    int max = U16(); Bytes(5);
                    bool wide = type >= 0xE7;
                    byte[] b;
                    if (max == 0xFFFF) b = ReadPlp();
                    else { int n = U16(); b = n == 0xFFFF ? null : Bytes(n); }
                    return b == null ? null : (wide ? Encoding.Unicode : Encoding.Latin1).GetString(b);
                }
            case 0xA5: case 0xAD:
                {
                    int max = U16();
                    if (max == 0xFFFF) return ReadPlp();
                    int n = U16();
                    return n == 0xFFFF ? null : Bytes(n);
                }
            case 0x23: case 0x63: case 0x22:
                {
                    I32();
                    if (type != 0x22) Bytes(5);
                    int n = I32();
                    if (n == -1) return null;
                    var b = Bytes(n);
                    return type == 0x22 ? b : (type == 0x63 ? Encoding.Unicode : Encoding.Latin1).GetString(b);
                }
            case 0xF1:
                {
                    if (U8() != 0) throw new SqlError(102, 15, "Typed XML parameters are not supported.");
                    var b = ReadPlp();
                    return b == null ? null : Encoding.Unicode.GetString(b);
                }
            default:
                throw new SqlError(8016, 16, $"The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter type 0x{type:X2} is not supported.");
        }
    }
}

/// <summary>A SQL Server error to be sent as an ERROR token.</summary>
sealed class SqlError : Exception
{
    public int Number;
    public byte Class, State = 1;
    public SqlError(int number, byte cls, string message) : base(message) { Number = number; Class = cls; }
}
