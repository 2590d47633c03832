// Stand-in for SQL Server: the TDS tokens it answers with, and the conversion of values between TDS types and SQLite.
using System.Globalization;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;

enum ColKind { Int1, Int2, Int4, Int8, Bit, Float, Real, Decimal, DateTime, NVarChar, VarBinary, Guid }

sealed class Column
{
    public string Name;
    public ColKind Kind;
    public int Scale;
    public bool Max;
}

sealed class TokenWriter
{
    readonly MemoryStream ms = new();
    readonly BinaryWriter w;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    public TokenWriter() { w = new BinaryWriter(ms, Encoding.Unicode); }
    public byte[] ToArray() => ms.ToArray();

    void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    byte[] Build(Action<BinaryWriter> body)
    {
        var m = new MemoryStream();
        body(new BinaryWriter(m, Encoding.Unicode));
        return m.ToArray();
    }

    void Token(byte t, byte[] body) { w.Write(t); w.Write((ushort)body.Length); w.Write(body); }

    public void EnvChange(byte type, string nv, string ov) => Token(0xE3, Build(b =>
    {
        b.Write(type); b.Write((byte)nv.Length); b.Write(Encoding.Unicode.GetBytes(nv)); b.Write((byte)ov.Length); b.Write(Encoding.Unicode.GetBytes(ov));
    }));

    public void EnvCollation() => Token(0xE3, Build(b => { b.Write((byte)7); b.Write((byte)5); b.Write(Collation); b.Write((byte)0); }));

    public void EnvTransaction(byte type, bool begin) => Token(0xE3, Build(b =>
    {
        b.Write(type);
        // Every begin and end reports the same transaction descriptor, 1. SQL Server gives each
        // transaction its own descriptor.
        var d = BitConverter.GetBytes(1L);
        if (begin) { b.Write((byte)8); b.Write(d); b.Write((byte)0); }
        else { b.Write((byte)0); b.Write((byte)8); b.Write(d); }
    }));

    public void LoginAck() => Token(0xAD, Build(b =>
    {
        b.Write((byte)1); b.Write(new byte[] { 0x74, 0, 0, 4 });
        var n = "Microsoft SQL Server";
        b.Write((byte)n.Length); b.Write(Encoding.Unicode.GetBytes(n));
        b.Write(new byte[] { 15, 0, 0x07, 0xd0 });
    }));

    public void Error(int number, string message)
    {
        Token(0xAA, Build(b =>
        {
            b.Write(number); b.Write((byte)1); b.Write((byte)16);
            b.Write((ushort)message.Length); b.Write(Encoding.Unicode.GetBytes(message));
            b.Write((byte)7); b.Write(Encoding.Unicode.GetBytes("SQLSTUB"));
            b.Write((byte)0); b.Write(1);
        }));
    }

    // curCmd: 0xC1 SELECT (its count is not "rows affected"), 0xC3 INSERT, 0xC4 DELETE, 0xC5 UPDATE.
    public void Done(ushort status, long rows, byte token = 0xFD, ushort curCmd = 0xC1)
    {
        w.Write(token); w.Write(status); w.Write(curCmd); w.Write(rows);
    }

    public void ReturnStatus(int v) { w.Write((byte)0x79); w.Write(v); }
    public void DoneProc() => Done(0, 0, 0xFE);

    public void Result(List<Column> cols, List<object[]> rows)
    {
        w.Write((byte)0x81);
        w.Write((ushort)cols.Count);
        foreach (var c in cols)
        {
            // Every column is described as nullable with user type 0, whatever its declaration
            // says. SQL Server reports each column's own nullability.
            w.Write(0); w.Write((ushort)0x09);
            switch (c.Kind)
            {
                case ColKind.Int1: w.Write((byte)0x26); w.Write((byte)1); break;
                case ColKind.Int2: w.Write((byte)0x26); w.Write((byte)2); break;
                case ColKind.Int4: w.Write((byte)0x26); w.Write((byte)4); break;
                case ColKind.Int8: w.Write((byte)0x26); w.Write((byte)8); break;
                case ColKind.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                case ColKind.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                // Real columns go out as 8-byte floats. SQL Server sends real as a 4-byte float.
                case ColKind.Real: w.Write((byte)0x6D); w.Write((byte)8); break;
                // The precision is always given as 38, with only the scale taken from the
                // declaration. SQL Server reports the declared precision.
                case ColKind.Decimal: w.Write((byte)0x6A); w.Write((byte)17); w.Write((byte)38); w.Write((byte)c.Scale); break;
                // Date, time, datetime2 and smalldatetime columns all reach this case through
                // FromDeclared and go out as 8-byte datetime. Over TDS 7.4, SQL Server sends date,
                // time and datetime2 with their own types and smalldatetime in 4 bytes.
                case ColKind.DateTime: w.Write((byte)0x6F); w.Write((byte)8); break;
                // Char, varchar and text columns are also sent here as nvarchar, and a column that
                // is not max is given a length of 8000. SQL Server keeps non-Unicode types and
                // reports each column's declared length.
                case ColKind.NVarChar: w.Write((byte)0xE7); w.Write((ushort)(c.Max ? 0xFFFF : 8000)); w.Write(Collation); break;
                case ColKind.VarBinary: w.Write((byte)0xA5); w.Write((ushort)(c.Max ? 0xFFFF : 8000)); break;
                case ColKind.Guid: w.Write((byte)0x24); w.Write((byte)16); break;
            }
            BVarChar(c.Name ?? "");
        }
        foreach (var row in rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < cols.Count; i++) WriteValue(cols[i], row[i]);
        }
    }

    void WriteValue(Column c, object v)
    {
        v = TypeCodec.ToKind(c, v);
        if (v == null)
        {
            if (c.Kind == ColKind.NVarChar || c.Kind == ColKind.VarBinary)
            {
                if (c.Max) w.Write(ulong.MaxValue); else w.Write((ushort)0xFFFF);
            }
            else w.Write((byte)0);
            return;
        }
        switch (c.Kind)
        {
            case ColKind.Int1: w.Write((byte)1); w.Write((byte)(long)v); break;
            case ColKind.Int2: w.Write((byte)2); w.Write((short)(long)v); break;
            case ColKind.Int4: w.Write((byte)4); w.Write((int)(long)v); break;
            case ColKind.Int8: w.Write((byte)8); w.Write((long)v); break;
            case ColKind.Bit: w.Write((byte)1); w.Write((byte)((long)v != 0 ? 1 : 0)); break;
            case ColKind.Float: w.Write((byte)8); w.Write((double)v); break;
            case ColKind.Real: w.Write((byte)8); w.Write((double)v); break;
            case ColKind.Decimal:
                {
                    var d = Math.Round((decimal)v, c.Scale, MidpointRounding.AwayFromZero);
                    var big = new BigInteger(Math.Abs(d) * (decimal)Math.Pow(10, c.Scale));
                    var bytes = new byte[16];
                    big.ToByteArray(isUnsigned: true).CopyTo(bytes, 0);
                    w.Write((byte)17); w.Write((byte)(d < 0 ? 0 : 1)); w.Write(bytes);
                    break;
                }
            case ColKind.DateTime:
                {
                    var dt = (DateTime)v;
                    var b = new DateTime(1900, 1, 1);
                    int days = (int)Math.Floor((dt - b).TotalDays);
                    var tod = dt - b.AddDays(days);
                    w.Write((byte)8); w.Write(days); w.Write((uint)Math.Round(tod.TotalMilliseconds * 0.3));
                    break;
                }
            case ColKind.NVarChar:
                {
                    var b = Encoding.Unicode.GetBytes((string)v);
                    if (c.Max) Plp(b); else { w.Write((ushort)b.Length); w.Write(b); }
                    break;
                }
            case ColKind.VarBinary:
                {
                    var b = (byte[])v;
                    if (c.Max) Plp(b); else { w.Write((ushort)b.Length); w.Write(b); }
                    break;
                }
            case ColKind.Guid: w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); break;
        }
    }

    void Plp(byte[] b)
    {
        w.Write((ulong)b.Length);
        if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
        w.Write(0);
    }
}

static class TypeCodec
{
    public static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
    static readonly Regex Canonical = new(@"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$");
    public static bool IsCanonicalDate(object v) => v is string s && Canonical.IsMatch(s);
    public static string Dt(DateTime d) => d.ToString(DateFormat, Inv);

    static readonly string[] Formats =
    {
        "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.ff", "yyyy-MM-dd HH:mm:ss.f", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm",
        "yyyyMMdd HH:mm:ss.fff", "d/M/yyyy", "d/M/yyyy H:mm", "d/M/yyyy H:mm:ss", "d/M/yyyy HH:mm:ss.fff", "d-M-yyyy", "d-M-yyyy H:mm",
        "d-M-yyyy H:mm:ss", "d.M.yyyy", "d.M.yyyy H:mm:ss", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "yyyy.MM.dd", "H:mm", "H:mm:ss", "H:mm:ss.fff",
        "d/M/yy", "d/M/yy H:mm:ss", "yyyy-M-d H:mm:ss", "yyyy-M-d H:mm", "yyyy-M-d",
    };

    // A text in one of the forms SQL Server takes for a datetime (an Italian login: day before month), or null.
    public static DateTime? ParseDate(string s)
    {
        s = s.Trim();
        if (DateTime.TryParseExact(s, Formats, Inv, DateTimeStyles.None, out var d))
            return s.Length <= 12 && s.Contains(':') && !s.Contains('/') && !s.Contains('-') ? new DateTime(1900, 1, 1) + d.TimeOfDay : d;
        return null;
    }

    public static DateTime? ToDate(object v) => v switch
    {
        null or DBNull => null,
        string s => ParseDate(s),
        long l when Math.Abs(l) < 2958463 => new DateTime(1900, 1, 1).AddDays(l),
        double d when Math.Abs(d) < 2958463 => new DateTime(1900, 1, 1).AddDays(d),
        DateTime dt => dt,
        _ => null,
    };

    public static double? ToNumber(object v) => v switch
    {
        null or DBNull => null,
        long l => l,
        double d => d,
        byte[] => null,
        string s when IsCanonicalDate(s) => (ParseDate(s).Value - new DateTime(1900, 1, 1)).TotalDays,
        string s => double.TryParse(s.Trim(), NumberStyles.Float, Inv, out var d) ? d : null,
        _ => Convert.ToDouble(v, Inv),
    };

    public static object ToKind(Column c, object v)
    {
        if (v == null || v is DBNull) return null;
        switch (c.Kind)
        {
            case ColKind.Int1: case ColKind.Int2: case ColKind.Int4: case ColKind.Int8: case ColKind.Bit:
                if (v is string bs && (bs.Equals("true", StringComparison.OrdinalIgnoreCase) || bs.Equals("false", StringComparison.OrdinalIgnoreCase)))
                    return bs.Length == 4 ? 1L : 0L;
                var n = ToNumber(v);
                return n == null ? null : (long)Math.Truncate(n.Value);
            case ColKind.Float: case ColKind.Real: return ToNumber(v);
            case ColKind.Decimal: { var d = ToNumber(v); return d == null ? null : (decimal)d.Value; }
            case ColKind.DateTime: return ToDate(v);
            case ColKind.NVarChar:
                return v switch { byte[] b => Encoding.UTF8.GetString(b), double d => d.ToString("0.############", Inv), _ => Convert.ToString(v, Inv) };
            case ColKind.VarBinary: return v is byte[] ? v : Encoding.UTF8.GetBytes(Convert.ToString(v, Inv));
            case ColKind.Guid: return Guid.TryParse(Convert.ToString(v, Inv), out var g) ? g : null;
        }
        return v;
    }

    // The column kind of a declared SQL Server type name (as kept in SQLite's declared types).
    public static Column FromDeclared(string decl)
    {
        if (string.IsNullOrEmpty(decl)) return null;
        var d = decl.ToLowerInvariant().Trim();
        string baseName = Regex.Match(d, @"^[a-z0-9_]+").Value;
        int scale = 0;
        var m = Regex.Match(d, @"\(\s*\d+\s*,\s*(\d+)\s*\)");
        if (m.Success) scale = int.Parse(m.Groups[1].Value);
        bool max = d.Contains("max") || baseName is "text" or "ntext" or "image" or "xml";
        ColKind? k = baseName switch
        {
            "int" or "integer" => ColKind.Int4, "bigint" => ColKind.Int8, "smallint" => ColKind.Int2, "tinyint" => ColKind.Int1,
            "bit" => ColKind.Bit, "float" => ColKind.Float, "real" => ColKind.Real,
            "decimal" or "numeric" => ColKind.Decimal, "money" or "smallmoney" => ColKind.Decimal,
            "datetime" or "smalldatetime" or "date" or "datetime2" or "time" => ColKind.DateTime,
            "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "xml" or "sysname" => ColKind.NVarChar,
            "varbinary" or "binary" or "image" => ColKind.VarBinary, "uniqueidentifier" => ColKind.Guid,
            _ => null,
        };
        if (k == null) return null;
        // Money and smallmoney are sent as decimal with scale 4, not with the money types that SQL
        // Server uses for them.
        if (baseName is "money" or "smallmoney") scale = 4;
        return new Column { Kind = k.Value, Scale = scale, Max = max };
    }

    // The kind of a computed column, from the values it holds.
    public static Column FromValues(IEnumerable<object> values)
    {
        bool any = false, allLong = true, allNum = true, allDate = true, allBlob = true;
        long max = 0;
        foreach (var v in values)
        {
            if (v == null || v is DBNull) continue;
            any = true;
            if (v is long l) max = Math.Max(max, Math.Abs(l)); else allLong = false;
            if (v is not long && v is not double) allNum = false;
            if (!IsCanonicalDate(v)) allDate = false;
            if (v is not byte[]) allBlob = false;
        }
        var c = new Column { Kind = ColKind.NVarChar };
        if (!any) return c;
        if (allLong) c.Kind = max > int.MaxValue ? ColKind.Int8 : ColKind.Int4;
        else if (allNum) c.Kind = ColKind.Float;
        else if (allDate) c.Kind = ColKind.DateTime;
        else if (allBlob) c.Kind = ColKind.VarBinary;
        return c;
    }

    // ---- RPC parameters ----
    public static object ReadParam(BinaryReader r)
    {
        byte t = r.ReadByte();
        switch (t)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    r.ReadByte();
                    int len = r.ReadByte();
                    if (len == 0) return null;
                    var b = r.ReadBytes(len);
                    return t switch
                    {
                        0x26 => len switch { 1 => (long)b[0], 2 => (long)BitConverter.ToInt16(b), 4 => (long)BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
                        0x68 => (long)b[0],
                        0x6D => len == 4 ? (double)BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                        0x6E => len == 4 ? BitConverter.ToInt32(b) / 10000.0 : (((long)BitConverter.ToInt32(b, 0) << 32) | BitConverter.ToUInt32(b, 4)) / 10000.0,
                        0x6F => Dt(len == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                                             : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))),
                        _ => new Guid(b).ToString().ToUpperInvariant(),
                    };
                }
            case 0x6A: case 0x6C:
                {
                    r.ReadByte(); r.ReadByte(); int scale = r.ReadByte();
                    int len = r.ReadByte();
                    if (len == 0) return null;
                    int sign = r.ReadByte();
                    var mag = new BigInteger(r.ReadBytes(len - 1), isUnsigned: true);
                    return (double)((decimal)mag / (decimal)Math.Pow(10, scale) * (sign == 0 ? -1 : 1));
                }
            case 0x28:
                {
                    int len = r.ReadByte();
                    if (len == 0) return null;
                    var b = r.ReadBytes(3);
                    return Dt(new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16));
                }
            case 0x2A: case 0x29: case 0x2B:
                {
                    int scale = r.ReadByte();
                    int len = r.ReadByte();
                    if (len == 0) return null;
                    var b = r.ReadBytes(len);
                    int tl = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                    ulong ticks = 0;
                    for (int i = tl - 1; i >= 0; i--) ticks = ticks << 8 | b[i];
                    var time = TimeSpan.FromTicks((long)(ticks * (ulong)Math.Pow(10, 7 - scale)));
                    if (t == 0x29) return Dt(new DateTime(1900, 1, 1) + time);
                    int days = b[tl] | b[tl + 1] << 8 | b[tl + 2] << 16;
                    return Dt(new DateTime(1, 1, 1).AddDays(days) + time);
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = r.ReadUInt16();
                    bool text = t != 0xA5 && t != 0xAD;
                    if (text) r.ReadBytes(5);
                    byte[] b;
                    if (max == 0xFFFF)
                    {
                        ulong total = r.ReadUInt64();
                        if (total == ulong.MaxValue) return null;
                        var o = new MemoryStream();
                        for (int n; (n = r.ReadInt32()) != 0;) o.Write(r.ReadBytes(n));
                        b = o.ToArray();
                    }
                    else
                    {
                        int len = r.ReadUInt16();
                        if (len == 0xFFFF) return null;
                        b = r.ReadBytes(len);
                    }
                    if (!text) return b;
                    return t == 0xE7 || t == 0xEF ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
                }
            case 0x1F: return null;
            case 0x30: return (long)r.ReadByte();
            case 0x32: return (long)r.ReadByte();
            case 0x34: return (long)r.ReadInt16();
            case 0x38: return (long)r.ReadInt32();
            case 0x7F: return r.ReadInt64();
            case 0x3E: return r.ReadDouble();
            case 0x3B: return (double)r.ReadSingle();
            default: throw new NotSupportedException("parameter type 0x" + t.ToString("X2"));
        }
    }
}
