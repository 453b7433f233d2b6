// Stand-in for Microsoft SQL Server (see Program.cs): writes a SQLite result set as TDS column
// metadata (COLMETADATA) and rows (ROW), choosing each column's SQL Server type from the declared
// type of its table column, else from the values that came back.
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

public static class Results
{
    private enum Kind { TinyInt, SmallInt, Int, BigInt, Bit, Float, DateTime, NVarChar, VarBinary }

    private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public static void Write(TdsWriter w, ResultSet result)
    {
        int count = result.Columns.Count;
        var kinds = new Kind[count];
        var large = new bool[count];
        for (int c = 0; c < count; c++)
        {
            var values = result.Rows.Select(r => r[c]).Where(v => v != null).ToList();
            var kind = FromDeclared(result.Columns[c].DeclaredType);
            if (kind == null || !values.All(v => Fits(kind.Value, v))) kind = FromValues(values);
            kinds[c] = kind.Value;
            large[c] = kind == Kind.NVarChar ? values.Any(v => Text(v).Length > 4000)
                     : kind == Kind.VarBinary && values.Any(v => ((byte[])v).Length > 8000);
        }

        w.Byte(0x81);                                                        // COLMETADATA
        w.UShort(count);
        for (int c = 0; c < count; c++)
        {
            w.Int(0);                                                        // user type
            w.UShort(0x0001);                                                // flags: nullable
            switch (kinds[c])
            {
                case Kind.TinyInt: w.Byte(0x26); w.Byte(1); break;
                case Kind.SmallInt: w.Byte(0x26); w.Byte(2); break;
                case Kind.Int: w.Byte(0x26); w.Byte(4); break;
                case Kind.BigInt: w.Byte(0x26); w.Byte(8); break;
                case Kind.Bit: w.Byte(0x68); w.Byte(1); break;
                case Kind.Float: w.Byte(0x6D); w.Byte(8); break;
                case Kind.DateTime: w.Byte(0x6F); w.Byte(8); break;
                case Kind.NVarChar: w.Byte(0xE7); w.UShort(large[c] ? 0xFFFF : 8000); w.Bytes(Collation); break;
                case Kind.VarBinary: w.Byte(0xA5); w.UShort(large[c] ? 0xFFFF : 8000); break;
            }
            w.BVarChar(result.Columns[c].Name);
        }

        foreach (var row in result.Rows)
        {
            w.Byte(0xD1);                                                    // ROW
            for (int c = 0; c < count; c++) Value(w, kinds[c], large[c], row[c]);
        }
    }

    private static Kind? FromDeclared(string declared)
    {
        if (string.IsNullOrEmpty(declared)) return null;
        string d = declared.ToUpperInvariant();
        if (d.StartsWith("TINYINT")) return Kind.TinyInt;
        if (d.StartsWith("SMALLINT")) return Kind.SmallInt;
        if (d.StartsWith("BIGINT")) return Kind.BigInt;
        if (d.Contains("INT")) return Kind.Int;
        if (d.StartsWith("BIT")) return Kind.Bit;
        if (d.Contains("FLOAT") || d.Contains("REAL") || d.Contains("DOUBLE") || d.Contains("DEC")
            || d.Contains("NUMERIC") || d.Contains("MONEY")) return Kind.Float;
        if (d.Contains("DATE")) return Kind.DateTime;
        if (d.Contains("BINARY") || d.Contains("BLOB") || d.Contains("IMAGE")) return Kind.VarBinary;
        if (d.Contains("CHAR") || d.Contains("TEXT")) return Kind.NVarChar;
        return null;
    }

    private static Kind FromValues(List<object> values)
    {
        if (values.Count > 0 && values.All(v => v is long))
            return values.All(v => Fits(Kind.Int, v)) ? Kind.Int : Kind.BigInt;
        if (values.Count > 0 && values.All(v => v is long or double)) return Kind.Float;
        if (values.Count > 0 && values.All(v => v is byte[])) return Kind.VarBinary;
        return Kind.NVarChar;
    }

    private static bool Fits(Kind kind, object v) => kind switch
    {
        Kind.TinyInt => v is long l && l >= 0 && l <= byte.MaxValue,
        Kind.SmallInt => v is long l && l >= short.MinValue && l <= short.MaxValue,
        Kind.Int => v is long l && l >= int.MinValue && l <= int.MaxValue,
        Kind.BigInt => v is long,
        Kind.Bit => v is long l && (l == 0 || l == 1),
        Kind.Float => v is long or double,
        Kind.DateTime => v is string s && TryDate(s, out _),
        Kind.VarBinary => v is byte[],
        _ => true,
    };

    private static bool TryDate(string s, out DateTime d) =>
        DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out d);

    private static string Text(object v) => v is byte[] b ? Convert.ToHexString(b) : Convert.ToString(v, CultureInfo.InvariantCulture);

    private static void Value(TdsWriter w, Kind kind, bool large, object v)
    {
        if (v == null)
        {
            if (kind is Kind.NVarChar or Kind.VarBinary)
            {
                if (large) w.Long(-1); else w.UShort(0xFFFF);
            }
            else w.Byte(0);
            return;
        }
        switch (kind)
        {
            case Kind.TinyInt: w.Byte(1); w.Byte((int)(long)v); break;
            case Kind.SmallInt: w.Byte(2); w.UShort((int)(long)v); break;
            case Kind.Int: w.Byte(4); w.Int((int)(long)v); break;
            case Kind.BigInt: w.Byte(8); w.Long((long)v); break;
            case Kind.Bit: w.Byte(1); w.Byte((int)(long)v); break;
            case Kind.Float: w.Byte(8); w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v))); break;
            case Kind.DateTime:
                {
                    TryDate((string)v, out var d);
                    var since = d - new DateTime(1900, 1, 1);
                    int days = since.Days;
                    long ticks = (long)Math.Round((since - TimeSpan.FromDays(days)).TotalMilliseconds * 0.3);
                    w.Byte(8); w.Int(days); w.Int((int)ticks);
                    break;
                }
            case Kind.NVarChar: Bytes(w, large, Encoding.Unicode.GetBytes(Text(v))); break;
            case Kind.VarBinary: Bytes(w, large, (byte[])v); break;
        }
    }

    private static void Bytes(TdsWriter w, bool large, byte[] b)
    {
        if (!large) { w.UShort(b.Length); w.Bytes(b); return; }
        w.Long(b.Length);                                                    // PLP: total length, one chunk, terminator
        if (b.Length > 0) { w.Int(b.Length); w.Bytes(b); }
        w.Int(0);
    }
}
