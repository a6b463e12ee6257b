// Stand-in for SQL Server: a TDS 7.4 front end on 127.0.0.1 (port from settings.json, 1433 by
// default) that hands each statement on to PostgreSQL through Npgsql. It answers PRELOGIN without
// encryption and LOGIN7 without checking the password, runs SQL batches and RPC requests
// (sp_executesql and stored procedures, which are PostgreSQL functions of the same name), and
// rewrites the few T-SQL forms the program uses: TOP n, [name] quoting, DELETE without FROM.
// SET FMTONLY and SET NO_BROWSETABLE are answered with metadata read from PostgreSQL's catalog
// (base tables and key columns), so that SqlCommandBuilder can generate its commands.
// Usage: SqlServer [settings.json]
using System.Data;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

static class Program
{
    static void Main(string[] args)
    {
        var settings = JsonDocument.Parse(File.ReadAllText(args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "settings.json"))).RootElement;
        int port = settings.TryGetProperty("Port", out var p) ? p.GetInt32() : 1433;
        string postgres = settings.GetProperty("PostgreSql").GetString();
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}");
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new Session(client, postgres).Run()) { IsBackground = true }.Start();
        }
    }
}

/// <summary>A data type as TDS describes it (TYPE_INFO).</summary>
class TdsType
{
    public const byte INTN = 0x26, BITN = 0x68, FLTN = 0x6D, DATETIMN = 0x6F, DATETIME2N = 0x2A, DATEN = 0x28,
        BIGVARBIN = 0xA5, BIGVARCHR = 0xA7, NVARCHAR = 0xE7, NCHAR = 0xEF, BIGCHAR = 0xAF, BIGBINARY = 0xAD,
        DECIMALN = 0x6A, NUMERICN = 0x6C, MONEYN = 0x6E, GUID = 0x24;
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General_CI_AS

    public byte Type;
    public int MaxLength;
    public byte Precision, Scale;

    public bool IsPlp => MaxLength == 0xFFFF && Type is BIGVARBIN or BIGVARCHR or NVARCHAR;

    public static TdsType For(Type clr, int size)
    {
        if (clr == typeof(int)) return new TdsType { Type = INTN, MaxLength = 4 };
        if (clr == typeof(short)) return new TdsType { Type = INTN, MaxLength = 2 };
        if (clr == typeof(long)) return new TdsType { Type = INTN, MaxLength = 8 };
        if (clr == typeof(bool)) return new TdsType { Type = BITN, MaxLength = 1 };
        // Decimal columns go out as 8-byte floats, so values beyond a double's precision change,
        // whereas SQL Server sends decimal and money values exactly.
        if (clr == typeof(double) || clr == typeof(float) || clr == typeof(decimal)) return new TdsType { Type = FLTN, MaxLength = 8 };
        if (clr == typeof(DateTime)) return new TdsType { Type = DATETIME2N, Scale = 7 };
        if (clr == typeof(byte[])) return new TdsType { Type = BIGVARBIN, MaxLength = 0xFFFF };
        // Every other type, such as Guid or TimeSpan, is sent as nvarchar text, so the client
        // reads a string where SQL Server would give a uniqueidentifier or time value.
        return new TdsType { Type = NVARCHAR, MaxLength = size > 0 && size <= 4000 ? size * 2 : 0xFFFF };
    }

    /// <summary>The fixed-length type of a column that holds no nulls, where there is one.</summary>
    public TdsType NotNull()
    {
        byte type = (Type, MaxLength) switch { (INTN, 2) => 0x34, (INTN, 4) => 0x38, (INTN, 8) => 0x7F, (BITN, _) => 0x32, (FLTN, 8) => 0x3E, _ => Type };
        return new TdsType { Type = type, MaxLength = MaxLength, Precision = Precision, Scale = Scale };
    }

    public static TdsType Read(BinaryReader r)
    {
        var t = new TdsType { Type = r.ReadByte() };
        switch (t.Type)
        {
            case 0x30: case 0x32: t.MaxLength = 1; break;           // INT1, BIT
            case 0x34: t.MaxLength = 2; break;                      // INT2
            case 0x38: case 0x3A: case 0x3B: case 0x7A: t.MaxLength = 4; break; // INT4, DATETIM4, FLT4, MONEY4
            case 0x3C: case 0x3D: case 0x3E: case 0x7F: t.MaxLength = 8; break; // MONEY, DATETIME, FLT8, INT8
            case 0x1F: break;                                       // NULL
            case INTN: case BITN: case FLTN: case DATETIMN: case MONEYN: case GUID: t.MaxLength = r.ReadByte(); break;
            case DECIMALN: case NUMERICN: t.MaxLength = r.ReadByte(); t.Precision = r.ReadByte(); t.Scale = r.ReadByte(); break;
            case DATEN: break;
            case 0x29: case DATETIME2N: case 0x2B: t.Scale = r.ReadByte(); break;
            case BIGVARBIN: case BIGBINARY: t.MaxLength = r.ReadUInt16(); break;
            case BIGVARCHR: case BIGCHAR: case NVARCHAR: case NCHAR: t.MaxLength = r.ReadUInt16(); r.ReadBytes(5); break;
            default: throw new NotSupportedException($"TDS type 0x{t.Type:X2}");
        }
        return t;
    }

    public void Write(BinaryWriter w)
    {
        w.Write(Type);
        switch (Type)
        {
            case INTN: case BITN: case FLTN: case DATETIMN: case MONEYN: case GUID: w.Write((byte)MaxLength); break;
            case DECIMALN: case NUMERICN: w.Write((byte)MaxLength); w.Write(Precision); w.Write(Scale); break;
            case 0x29: case DATETIME2N: case 0x2B: w.Write(Scale); break;
            case BIGVARBIN: case BIGBINARY: w.Write((ushort)MaxLength); break;
            case BIGVARCHR: case BIGCHAR: case NVARCHAR: case NCHAR: w.Write((ushort)MaxLength); w.Write(Collation); break;
        }
    }

    static readonly Encoding Latin1 = Encoding.Latin1;
    static readonly DateTime Epoch1900 = new(1900, 1, 1);

    public object ReadValue(BinaryReader r)
    {
        byte[] data;
        if (IsPlp)
        {
            ulong total = r.ReadUInt64();
            if (total == ulong.MaxValue) return DBNull.Value;
            var buffer = new MemoryStream();
            for (uint chunk = r.ReadUInt32(); chunk > 0; chunk = r.ReadUInt32())
                buffer.Write(r.ReadBytes((int)chunk));
            data = buffer.ToArray();
        }
        else if (Type is BIGVARBIN or BIGBINARY or BIGVARCHR or BIGCHAR or NVARCHAR or NCHAR)
        {
            ushort length = r.ReadUInt16();
            if (length == 0xFFFF) return DBNull.Value;
            data = r.ReadBytes(length);
        }
        else if (Type is 0x30 or 0x32 or 0x34 or 0x38 or 0x3A or 0x3B or 0x7A or 0x3C or 0x3D or 0x3E or 0x7F)
            data = r.ReadBytes(MaxLength);
        else if (Type == 0x1F)
            return DBNull.Value;
        else
        {
            int length = r.ReadByte();
            if (length == 0) return DBNull.Value;
            data = r.ReadBytes(length);
        }
        switch (Type)
        {
            case NVARCHAR: case NCHAR: return Encoding.Unicode.GetString(data);
            case BIGVARCHR: case BIGCHAR: return Latin1.GetString(data);
            case BIGVARBIN: case BIGBINARY: return data;
            case 0x32: case BITN: return data[0] != 0;
            case 0x3B: return (double)BitConverter.ToSingle(data);
            case 0x3E: return BitConverter.ToDouble(data);
            case FLTN: return data.Length == 4 ? BitConverter.ToSingle(data) : BitConverter.ToDouble(data);
            case GUID: return new Guid(data);
            case 0x3A: return Epoch1900.AddDays(BitConverter.ToUInt16(data)).AddMinutes(BitConverter.ToUInt16(data, 2));
            case 0x3D: case DATETIMN:
                if (data.Length == 4) goto case 0x3A;
                return Epoch1900.AddDays(BitConverter.ToInt32(data)).AddMilliseconds(BitConverter.ToUInt32(data, 4) * 10 / 3.0);
            case DATEN: return DateTime.MinValue.AddDays(data[0] | data[1] << 8 | data[2] << 16);
            case DATETIME2N:
            {
                long time = 0;
                for (int i = data.Length - 4; i >= 0; i--) time = time << 8 | data[i];
                int days = data[^3] | data[^2] << 8 | data[^1] << 16;
                return DateTime.MinValue.AddDays(days).AddTicks(time * (long)Math.Pow(10, 7 - Scale));
            }
            case 0x3C: case 0x7A: case MONEYN:
                return data.Length == 4 ? BitConverter.ToInt32(data) / 10000m : ((long)BitConverter.ToInt32(data) << 32 | BitConverter.ToUInt32(data, 4)) / 10000m;
            case DECIMALN: case NUMERICN:
            {
                var magnitude = new System.Numerics.BigInteger(data.AsSpan(1), isUnsigned: true);
                decimal value = (decimal)magnitude / (decimal)Math.Pow(10, Scale);
                return data[0] == 1 ? value : -value;
            }
            default: // INT1, INT2, INT4, INT8, INTN
                return data.Length switch { 1 => (int)data[0], 2 => (int)BitConverter.ToInt16(data), 4 => BitConverter.ToInt32(data), _ => BitConverter.ToInt64(data) };
        }
    }

    public void WriteValue(BinaryWriter w, object value)
    {
        bool isNull = value == null || value is DBNull;
        switch (Type)
        {
            case 0x34: w.Write(Convert.ToInt16(value)); return;
            case 0x38: w.Write(Convert.ToInt32(value)); return;
            case 0x7F: w.Write(Convert.ToInt64(value)); return;
            case 0x32: w.Write((byte)(Convert.ToBoolean(value) ? 1 : 0)); return;
            case 0x3E: w.Write(Convert.ToDouble(value)); return;
            case INTN:
                w.Write((byte)(isNull ? 0 : MaxLength));
                if (isNull) return;
                long n = Convert.ToInt64(value);
                if (MaxLength == 1) w.Write((byte)n); else if (MaxLength == 2) w.Write((short)n); else if (MaxLength == 4) w.Write((int)n); else w.Write(n);
                return;
            case BITN:
                w.Write((byte)(isNull ? 0 : 1));
                if (!isNull) w.Write((byte)(Convert.ToBoolean(value) ? 1 : 0));
                return;
            case FLTN:
                w.Write((byte)(isNull ? 0 : MaxLength));
                if (isNull) return;
                if (MaxLength == 4) w.Write(Convert.ToSingle(value)); else w.Write(Convert.ToDouble(value));
                return;
            case DATETIMN:
            {
                w.Write((byte)(isNull ? 0 : 8));
                if (isNull) return;
                TimeSpan since = Convert.ToDateTime(value) - Epoch1900;
                w.Write((int)Math.Floor(since.TotalDays));
                w.Write((uint)Math.Round((since - TimeSpan.FromDays(Math.Floor(since.TotalDays))).TotalMilliseconds * 0.3));
                return;
            }
            case DATETIME2N:
            {
                w.Write((byte)(isNull ? 0 : 8));
                if (isNull) return;
                DateTime d = Convert.ToDateTime(value);
                long time = d.TimeOfDay.Ticks / (long)Math.Pow(10, 7 - Scale);
                for (int i = 0; i < 5; i++) w.Write((byte)(time >> (8 * i)));
                int days = (int)(d.Date - DateTime.MinValue).TotalDays;
                w.Write((byte)days); w.Write((byte)(days >> 8)); w.Write((byte)(days >> 16));
                return;
            }
        }
        byte[] bytes = isNull ? null
            : Type is BIGVARBIN or BIGBINARY ? (byte[])value
            : Type is BIGVARCHR or BIGCHAR ? Latin1.GetBytes(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture))
            : Encoding.Unicode.GetBytes(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
        if (IsPlp)
        {
            if (bytes == null) { w.Write(ulong.MaxValue); return; }
            w.Write((ulong)bytes.Length);
            if (bytes.Length > 0) { w.Write((uint)bytes.Length); w.Write(bytes); }
            w.Write(0u);
        }
        else if (bytes == null)
            w.Write((ushort)0xFFFF);
        else
        {
            w.Write((ushort)bytes.Length);
            w.Write(bytes);
        }
    }
}

class Parameter
{
    public string Name;
    public bool Output;
    public TdsType Type;
    public object Value;
}

/// <summary>One client connection and the PostgreSQL connection behind it.</summary>
class Session
{
    const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
    const ushort DONE_MORE = 0x01, DONE_ERROR = 0x02, DONE_COUNT = 0x10, DONE_ATTN = 0x20;

    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly string postgres;
    NpgsqlConnection db;
    bool fmtOnly, browse;
    int packetSize = 4096;

    public Session(TcpClient client, string postgres)
    {
        this.client = client;
        this.postgres = postgres;
        stream = client.GetStream();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, data) = ReadMessage();
                if (data == null) break;
                // Only the two SET flags are cleared; the PostgreSQL session keeps its state,
                // whereas a SQL Server reset also drops temporary tables and restores every SET
                // option.
                if ((status & 0x18) != 0) { fmtOnly = false; browse = false; } // connection reset
                var reply = new MemoryStream();
                var w = new BinaryWriter(reply);
                var r = new BinaryReader(new MemoryStream(data));
                switch (type)
                {
                    case 0x12: PreLogin(w); break;
                    case 0x10: Login(r, w); break;
                    case 0x01: SkipHeaders(r); Batch(Encoding.Unicode.GetString(r.ReadBytes(data.Length - (int)r.BaseStream.Position)), w); break;
                    case 0x03: SkipHeaders(r); Rpc(r, w); break;
                    // The attention is only acknowledged: each request has already run to its end,
                    // so nothing is cancelled, whereas SQL Server stops the running request.
                    case 0x06: Done(w, DONE, DONE_ATTN, 0); break;
                    // Any other request type, transaction manager requests included, gets a bare
                    // DONE and does nothing, whereas SQL Server would begin, commit or roll back a
                    // transaction.
                    default: Done(w, DONE, 0, 0); break;
                }
                Send(reply.ToArray());
            }
        }
        catch (IOException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally
        {
            db?.Dispose();
            client.Close();
        }
    }

    (byte, byte, byte[]) ReadMessage()
    {
        var message = new MemoryStream();
        byte type = 0, status = 0, first = 0xFF;
        do
        {
            byte[] header = ReadExactly(8);
            if (header == null) return (0, 0, null);
            type = header[0];
            status = header[1];
            if (first == 0xFF) first = status;
            message.Write(ReadExactly((header[2] << 8 | header[3]) - 8));
        } while ((status & 0x01) == 0);
        return (type, first, message.ToArray());
    }

    byte[] ReadExactly(int count)
    {
        var buffer = new byte[count];
        for (int read = 0; read < count;)
        {
            int n = stream.Read(buffer, read, count - read);
            if (n == 0) return null;
            read += n;
        }
        return buffer;
    }

    void Send(byte[] data)
    {
        int chunk = packetSize - 8;
        for (int offset = 0, id = 1; offset < data.Length || offset == 0; offset += chunk, id++)
        {
            int length = Math.Min(chunk, data.Length - offset);
            bool last = offset + length >= data.Length;
            stream.Write(new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0, (byte)id, 0 });
            stream.Write(data, offset, length);
            if (last) break;
        }
    }

    static void SkipHeaders(BinaryReader r)
    {
        int total = r.ReadInt32();
        r.BaseStream.Position += total - 4;
    }

    static void BVarChar(BinaryWriter w, string s)
    {
        w.Write((byte)s.Length);
        w.Write(Encoding.Unicode.GetBytes(s));
    }

    static void USVarChar(BinaryWriter w, string s)
    {
        w.Write((ushort)s.Length);
        w.Write(Encoding.Unicode.GetBytes(s));
    }

    static void Done(BinaryWriter w, byte token, ushort status, long count)
    {
        w.Write(token);
        w.Write(status);
        w.Write((ushort)0xC1);
        w.Write(count);
    }

    void PreLogin(BinaryWriter w)
    {
        byte[][] options = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.Write((byte)i);
            w.Write((byte)(offset >> 8)); w.Write((byte)offset);
            w.Write((byte)(options[i].Length >> 8)); w.Write((byte)options[i].Length);
            offset += options[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (byte[] option in options) w.Write(option);
    }

    void Login(BinaryReader r, BinaryWriter w)
    {
        r.BaseStream.Position = 8;
        packetSize = Math.Clamp(r.ReadInt32(), 512, 32767);
        r.BaseStream.Position = 68;
        int databaseOffset = r.ReadUInt16(), databaseLength = r.ReadUInt16();
        r.BaseStream.Position = databaseOffset;
        string database = Encoding.Unicode.GetString(r.ReadBytes(databaseLength * 2));
        try
        {
            db = new NpgsqlConnection(postgres);
            db.Open();
        }
        catch (Exception e)
        {
            Error(w, 18456, "Login failed: " + e.Message);
            Done(w, DONE, DONE_ERROR, 0);
            return;
        }
        // The database named at login is only echoed back; the PostgreSQL database is the one in
        // the connection string, whereas SQL Server switches to the named database and fails the
        // login if it cannot.
        EnvChange(w, 1, database.Length > 0 ? database : db.Database, "master");
        w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7); w.Write((byte)5); w.Write(TdsType.Collation); w.Write((byte)0);
        EnvChange(w, 4, packetSize.ToString(), "4096");
        var ack = new MemoryStream();
        var a = new BinaryWriter(ack);
        a.Write((byte)1);
        a.Write(new byte[] { 0x74, 0, 0, 4 });
        BVarChar(a, "Microsoft SQL Server");
        a.Write(new byte[] { 15, 0, 0x07, 0xD0 });
        w.Write((byte)0xAD); w.Write((ushort)ack.Length); w.Write(ack.ToArray());
        Done(w, DONE, 0, 0);
    }

    static void EnvChange(BinaryWriter w, byte type, string value, string old)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + 2 * (value.Length + old.Length)));
        w.Write(type);
        BVarChar(w, value);
        BVarChar(w, old);
    }

    static void Error(BinaryWriter w, int number, string message)
    {
        var body = new MemoryStream();
        var b = new BinaryWriter(body);
        b.Write(number); b.Write((byte)1); b.Write((byte)16);
        USVarChar(b, message.Length > 4000 ? message[..4000] : message);
        BVarChar(b, "SqlServer");
        BVarChar(b, "");
        b.Write(1);
        w.Write((byte)0xAA); w.Write((ushort)body.Length); w.Write(body.ToArray());
    }

    void Batch(string text, BinaryWriter w)
    {
        List<string> statements = Split(text);
        foreach (string statement in statements)
        {
            if (!Run(statement, new List<Parameter>(), w, DONE))
                return;
        }
        Done(w, DONE, 0, 0);
    }

    void Rpc(BinaryReader r, BinaryWriter w)
    {
        int nameLength = r.ReadUInt16();
        // Only the procedure id of sp_executesql is known; any other id becomes '?', which Call
        // cannot find, so such requests end in an error here.
        string procedure = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2));
        r.ReadUInt16(); // option flags
        var parameters = new List<Parameter>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            var parameter = new Parameter { Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)) };
            parameter.Output = (r.ReadByte() & 0x01) != 0;
            parameter.Type = TdsType.Read(r);
            parameter.Value = parameter.Type.ReadValue(r);
            parameters.Add(parameter);
        }
        bool ok;
        if (procedure.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            ok = true;
            // SET options made inside sp_executesql last for its run only, as in SQL Server.
            (bool fmtOnlyBefore, bool browseBefore) = (fmtOnly, browse);
            // The first two parameters, the statement and its parameter declarations, are skipped
            // and the declarations are never read, so declared types play no part here.
            foreach (string statement in Split((string)parameters[0].Value))
                if (!(ok = Run(statement, parameters.Skip(2).ToList(), w, DONEINPROC))) break;
            (fmtOnly, browse) = (fmtOnlyBefore, browseBefore);
            // No OUTPUT parameters are sent back from sp_executesql, whereas SQL Server returns
            // their values after the statements.
            if (ok) ReturnStatus(w);
        }
        else
            ok = Call(procedure, parameters, w);
        Done(w, DONEPROC, ok ? (ushort)0 : DONE_ERROR, 0);
    }

    static void ReturnStatus(BinaryWriter w)
    {
        // The return status is always 0, whereas SQL Server reports the procedure's RETURN value.
        w.Write((byte)0x79);
        w.Write(0);
    }

    /// <summary>Splits a batch at semicolons outside quotes.</summary>
    static List<string> Split(string text)
    {
        // The client appends its SET options to the statement without a separator.
        text = Regex.Replace(text, @"\bSET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\b", ";SET $1 $2;", RegexOptions.IgnoreCase);
        var statements = new List<string>();
        bool quoted = false;
        int start = 0;
        for (int i = 0; i <= text.Length; i++)
        {
            if (i < text.Length && text[i] == '\'') quoted = !quoted;
            if (i == text.Length || (!quoted && text[i] == ';'))
            {
                string statement = text[start..i].Trim();
                if (statement.Length > 0) statements.Add(statement);
                start = i + 1;
            }
        }
        return statements;
    }

    /// <summary>The T-SQL forms the program uses, in PostgreSQL's dialect.</summary>
    static string Translate(string sql)
    {
        sql = Regex.Replace(sql, @"\[([^\]]+)\]", m => "\"" + m.Groups[1].Value.ToLowerInvariant() + "\"");
        // TOP is rewritten only where it opens the statement; TOP in a subquery, or with PERCENT
        // or parentheses, reaches PostgreSQL unchanged.
        Match top = Regex.Match(sql, @"^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase);
        if (top.Success)
            sql = "select " + sql[top.Length..] + " limit " + top.Groups[1].Value;
        return Regex.Replace(sql, @"^\s*delete\s+(?!from\b)", "delete from ", RegexOptions.IgnoreCase);
    }

    static void AddParameters(NpgsqlCommand command, IEnumerable<Parameter> parameters)
    {
        foreach (Parameter parameter in parameters)
        {
            var p = new NpgsqlParameter { ParameterName = parameter.Name.Trim().TrimStart('@'), Value = parameter.Value ?? DBNull.Value };
            // Values other than dates and binaries go as untyped text, so that PostgreSQL takes
            // the type from where they are used, as SQL Server converts implicitly.
            if (parameter.Value is not (DateTime or byte[]))
            {
                p.NpgsqlDbType = NpgsqlDbType.Unknown;
                if (parameter.Value is bool b) p.Value = b ? "1" : "0";
                else if (parameter.Value is not DBNull) p.Value = Convert.ToString(parameter.Value, System.Globalization.CultureInfo.InvariantCulture);
            }
            command.Parameters.Add(p);
        }
    }

    /// <summary>Runs one statement; false after an error, which is written.</summary>
    bool Run(string statement, List<Parameter> parameters, BinaryWriter w, byte doneToken)
    {
        Match set = Regex.Match(statement, @"^set\s+(\w+)\s+(on|off)$", RegexOptions.IgnoreCase);
        // Any other SET statement, such as SET NOCOUNT or an isolation level, is acknowledged and
        // ignored, whereas SQL Server applies it; row counts are sent even under NOCOUNT.
        if (set.Success || statement.StartsWith("set ", StringComparison.OrdinalIgnoreCase))
        {
            bool on = set.Success && set.Groups[2].Value.Equals("on", StringComparison.OrdinalIgnoreCase);
            string option = set.Groups[1].Value.ToUpperInvariant();
            if (option == "FMTONLY") fmtOnly = on;
            if (option == "NO_BROWSETABLE") browse = on;
            Done(w, doneToken, DONE_MORE, 0);
            return true;
        }
        string sql = Translate(statement);
        try
        {
            using var command = new NpgsqlCommand(sql, db);
            AddParameters(command, parameters.Where(p => Regex.IsMatch(sql, Regex.Escape(p.Name.Trim()) + @"\b", RegexOptions.IgnoreCase)));
            var behavior = CommandBehavior.KeyInfo | (fmtOnly ? CommandBehavior.SchemaOnly : 0);
            using var reader = command.ExecuteReader(behavior);
            do
            {
                if (reader.FieldCount > 0)
                {
                    long rows = WriteResult(reader, w);
                    Done(w, doneToken, (ushort)(DONE_MORE | (fmtOnly ? 0 : DONE_COUNT)), rows);
                }
                else
                    Done(w, doneToken, (ushort)(DONE_MORE | DONE_COUNT), Math.Max(reader.RecordsAffected, 0));
            } while (reader.NextResult());
            return true;
        }
        catch (Exception e) when (e is NpgsqlException or InvalidOperationException or InvalidCastException or FormatException)
        {
            // Every PostgreSQL error is reported as number 50000, so a client that checks the
            // error number, for a key violation say, never sees SQL Server's own numbers.
            Error(w, 50000, e.Message);
            Done(w, doneToken, DONE_ERROR, 0);
            return false;
        }
    }

    /// <summary>Writes COLMETADATA (with TABNAME and COLINFO in browse mode) and the rows.</summary>
    long WriteResult(NpgsqlDataReader reader, BinaryWriter w)
    {
        var columns = reader.GetColumnSchema();
        var types = columns.Select(c => TdsType.For(c.DataType ?? typeof(string), c.ColumnSize ?? -1)).ToArray();
        for (int i = 0; i < columns.Count; i++)
            if (columns[i].AllowDBNull == false)
                types[i] = types[i].NotNull(); // as SQL Server describes a NOT NULL column
        w.Write((byte)0x81);
        w.Write((ushort)columns.Count);
        for (int i = 0; i < columns.Count; i++)
        {
            var c = columns[i];
            bool baseColumn = c.BaseTableName != null && c.BaseColumnName != null;
            bool identity = c.IsAutoIncrement == true || c.IsIdentity == true;
            w.Write(0);
            w.Write((ushort)((c.AllowDBNull != false ? 0x01 : 0) | (baseColumn && !identity ? 0x08 : 0) | (identity ? 0x10 : 0)));
            types[i].Write(w);
            BVarChar(w, c.ColumnName);
        }
        if (browse)
        {
            var tables = columns.Where(c => c.BaseTableName != null).Select(c => (c.BaseSchemaName, c.BaseTableName)).Distinct().ToList();
            var body = new MemoryStream();
            var b = new BinaryWriter(body);
            foreach (var (schema, table) in tables)
            {
                b.Write((byte)2);
                USVarChar(b, schema);
                USVarChar(b, table);
            }
            w.Write((byte)0xA4); w.Write((ushort)body.Length); w.Write(body.ToArray());
            body = new MemoryStream();
            b = new BinaryWriter(body);
            for (int i = 0; i < columns.Count; i++)
            {
                var c = columns[i];
                int table = tables.IndexOf((c.BaseSchemaName, c.BaseTableName)) + 1;
                bool renamed = c.BaseColumnName != null && c.BaseColumnName != c.ColumnName;
                b.Write((byte)(i + 1));
                b.Write((byte)(c.BaseTableName == null ? 0 : table));
                b.Write((byte)((c.BaseTableName == null ? 0x04 : 0) | (c.IsKey == true ? 0x08 : 0) | (renamed ? 0x20 : 0)));
                if (renamed) BVarChar(b, c.BaseColumnName);
            }
            w.Write((byte)0xA5); w.Write((ushort)body.Length); w.Write(body.ToArray());
        }
        long rows = 0;
        if (fmtOnly) return rows;
        while (reader.Read())
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < columns.Count; i++)
                types[i].WriteValue(w, reader.GetValue(i));
            rows++;
        }
        return rows;
    }

    /// <summary>Calls a stored procedure: the PostgreSQL function of that name, with the input
    /// parameters by name; its OUT columns answer the OUTPUT parameters, else its rows are the
    /// result set.</summary>
    bool Call(string procedure, List<Parameter> parameters, BinaryWriter w)
    {
        string name = procedure.Trim().ToLowerInvariant();
        string[] parts = name.Split('.');
        try
        {
            string[] inputs;
            string returns;
            using (var lookup = new NpgsqlCommand("select coalesce(p.proargnames, '{}'), coalesce(p.proargmodes::text[], '{}'), p.prorettype::regtype::text from pg_proc p join pg_namespace n on n.oid = p.pronamespace where p.proname = @name and (@schema = '' or n.nspname = @schema)", db))
            {
                lookup.Parameters.AddWithValue("name", parts[^1]);
                lookup.Parameters.AddWithValue("schema", parts.Length > 1 ? parts[^2] : "");
                using var info = lookup.ExecuteReader();
                if (!info.Read())
                    throw new InvalidOperationException($"Could not find stored procedure '{procedure}'.");
                string[] names = (string[])info.GetValue(0), modes = (string[])info.GetValue(1);
                inputs = names.Where((n, i) => modes.Length == 0 || modes[i] is "i" or "b").ToArray();
                returns = info.GetString(2);
            }
            var passed = parameters.Where(p => inputs.Contains(p.Name.Trim().TrimStart('@').ToLowerInvariant())).ToList();
            string sql = $"select * from {name}({string.Join(", ", passed.Select(p => p.Name.Trim().TrimStart('@').ToLowerInvariant() + " => @" + p.Name.Trim().TrimStart('@')))})";
            using var command = new NpgsqlCommand(sql, db);
            AddParameters(command, passed);
            using var reader = command.ExecuteReader(CommandBehavior.KeyInfo);
            var outputs = parameters.Where(p => p.Output).ToList();
            if (outputs.Count > 0)
            {
                ReturnStatus(w);
                bool hasRow = reader.Read();
                for (int i = 0; i < outputs.Count; i++)
                {
                    Parameter p = outputs[i];
                    int ordinal = Enumerable.Range(0, reader.FieldCount).FirstOrDefault(f => reader.GetName(f) == p.Name.Trim().TrimStart('@').ToLowerInvariant(), -1);
                    object value = hasRow && ordinal >= 0 ? reader.GetValue(ordinal) : DBNull.Value;
                    w.Write((byte)0xAC);
                    w.Write((ushort)parameters.IndexOf(p));
                    BVarChar(w, p.Name);
                    w.Write((byte)1);
                    w.Write(0);
                    w.Write((ushort)0x01);
                    p.Type.Write(w);
                    p.Type.WriteValue(w, value);
                }
            }
            else if (returns != "void")
            {
                long rows = WriteResult(reader, w);
                Done(w, DONEINPROC, (ushort)(DONE_MORE | DONE_COUNT), rows);
                ReturnStatus(w);
            }
            else
                ReturnStatus(w);
            return true;
        }
        catch (Exception e) when (e is NpgsqlException or InvalidOperationException or InvalidCastException or FormatException)
        {
            Error(w, 50000, e.Message);
            return false;
        }
    }
}
