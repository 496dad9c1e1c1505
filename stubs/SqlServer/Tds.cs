// The TDS side of the stand-in: one TdsSession per client connection, each with its own
// PostgreSQL connection. Messages: PRELOGIN (no encryption), LOGIN7, SQL batch, RPC
// (sp_executesql), transaction manager requests, attention.
using System.Net.Sockets;
using System.Numerics;
using System.Reflection;
using System.Text;
using Npgsql;

namespace SqlServerStandIn;

/// <summary>
/// Each TdsSession reads whole messages through ReadMessage, dispatches them by type in Serve,
/// writes its replies as tokens into the output buffer and sends them with Flush, cut into response
/// packets. Its PostgreSQL connection and Engine exist only after LOGIN7, and the transaction ids
/// sent in ENVCHANGE tokens are counted within the session. Database, language, collation and
/// packet size are reported as fixed values, not taken from the login.
/// </summary>
public sealed class TdsSession
{
    const int PacketSize = 4096;
    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly string pg;
    NpgsqlConnection cnn;
    Engine engine;
    readonly MemoryStream output = new();
    byte packetId;
    long transactionId;

    public TdsSession(TcpClient client, string pg)
    {
        this.client = client;
        this.pg = pg;
        stream = client.GetStream();
    }

    public void Serve()
    {
        try
        {
            while (true)
            {
                var (type, status, payload) = ReadMessage();
                if (payload == null) break;
                // The reset-connection flag only rolls back an open transaction, while SQL
                // Server's reset also clears session state such as temporary tables and SET
                // options.
                if ((status & 0x08) != 0 && engine != null) engine.Reset();
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: Login(); break;
                    case 0x01: Batch(payload); break;
                    case 0x03: Rpc(payload); break;
                    case 0x0E: TransactionRequest(payload); break;
                    // Requests run to completion before the next message is read, so an attention
                    // is answered at once and cancels nothing, unlike SQL Server, which stops the
                    // running batch.
                    case 0x06: Done(0xFD, 0x20, 0, null); Flush(); break;
                    default: throw new InvalidDataException($"TDS message type {type} is not served");
                }
            }
        }
        catch (Exception ex)
        {
            if (ex is not (IOException or SocketException)) Console.Error.WriteLine(ex);
        }
        finally
        {
            cnn?.Dispose();
            client.Dispose();
        }
    }

    (byte type, byte status, byte[] payload) ReadMessage()
    {
        var body = new MemoryStream();
        byte type = 0, status = 0, first = 0;
        bool started = false;
        var header = new byte[8];
        do
        {
            if (!ReadFully(header)) return (0, 0, null);
            type = header[0];
            status = header[1];
            if (!started) { first = status; started = true; }
            int length = (header[2] << 8) | header[3];
            var data = new byte[length - 8];
            if (!ReadFully(data)) return (0, 0, null);
            body.Write(data);
        } while ((status & 0x01) == 0);
        return (type, first, body.ToArray());
    }

    bool ReadFully(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = stream.Read(buffer, read, buffer.Length - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    void Flush()
    {
        var data = output.ToArray();
        output.SetLength(0);
        int offset = 0;
        do
        {
            int chunk = Math.Min(PacketSize - 8, data.Length - offset);
            bool last = offset + chunk >= data.Length;
            var packet = new byte[chunk + 8];
            packet[0] = 0x04;
            packet[1] = (byte)(last ? 0x01 : 0x00);
            packet[2] = (byte)((chunk + 8) >> 8);
            packet[3] = (byte)((chunk + 8) & 0xFF);
            packet[6] = ++packetId;
            Array.Copy(data, offset, packet, 8, chunk);
            stream.Write(packet);
            offset += chunk;
        } while (offset < data.Length);
    }

    // ---- writing tokens ----
    void B(byte b) => output.WriteByte(b);
    void U16(int v) { B((byte)v); B((byte)(v >> 8)); }
    void U32(long v) { U16((int)(v & 0xFFFF)); U16((int)((v >> 16) & 0xFFFF)); }
    void U64(long v) { U32(v & 0xFFFFFFFF); U32((v >> 32) & 0xFFFFFFFF); }
    void Bytes(byte[] b) => output.Write(b);
    void BVarchar(string s) { B((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    void UsVarchar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    void EnvChange(byte kind, byte[] newValue, byte[] oldValue)
    {
        B(0xE3);
        U16(3 + newValue.Length + oldValue.Length);
        B(kind);
        B((byte)newValue.Length); Bytes(newValue);
        B((byte)oldValue.Length); Bytes(oldValue);
    }

    void EnvChange(byte kind, string newValue, string oldValue)
    {
        B(0xE3);
        U16(3 + 2 * (newValue.Length + oldValue.Length));
        B(kind);
        BVarchar(newValue);
        BVarchar(oldValue);
    }

    void Done(byte token, int status, int command, long? count)
    {
        B(token);
        U16(status | (count.HasValue ? 0x10 : 0));
        U16(command);
        U64(count ?? 0);
    }

    void Error(string message)
    {
        var server = "standin";
        B(0xAA);
        U16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4);
        U32(50000);
        B(1);
        B(16);
        UsVarchar(message);
        BVarchar(server);
        BVarchar("");
        U32(1);
    }

    // ---- login ----
    void PreLogin()
    {
        byte[] version = { 15, 0, 0x07, 0xD0, 0, 0 };
        // Encryption is answered with 2, not supported, so the session never switches to TLS as
        // SQL Server can.
        byte[][] options = { version, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0 } };
        byte[] ids = { 0, 1, 2, 4 };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            B(ids[i]);
            B((byte)(offset >> 8)); B((byte)offset);
            B(0); B((byte)options[i].Length);
            offset += options[i].Length;
        }
        B(0xFF);
        foreach (var o in options) Bytes(o);
        Flush();
    }

    void Login()
    {
        // The LOGIN7 record is never read, so any user name and password are accepted, unlike SQL
        // Server, which checks them.
        cnn = new NpgsqlConnection(pg);
        cnn.Open();
        engine = new Engine(cnn);
        EnvChange(1, "master", "master");
        EnvChange(7, new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }, Array.Empty<byte>());
        EnvChange(2, "Español", "us_english");
        EnvChange(4, PacketSize.ToString(), PacketSize.ToString());
        var name = "SQL Server stand-in";
        B(0xAD);
        U16(1 + 4 + 1 + 2 * name.Length + 4);
        B(1);
        Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        BVarchar(name);
        Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
        Done(0xFD, 0, 0, null);
        Flush();
    }

    // ---- requests ----
    static int SkipHeaders(byte[] p) => BitConverter.ToInt32(p, 0);

    void Batch(byte[] payload)
    {
        int start = SkipHeaders(payload);
        var text = Encoding.Unicode.GetString(payload, start, payload.Length - start);
        Execute(text, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), false);
    }

    void Rpc(byte[] payload)
    {
        var r = new Reader(payload, SkipHeaders(payload));
        int nameLength = r.U16();
        string proc = nameLength == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Chars(nameLength);
        r.U16();
        var values = new List<(string name, object value)>();
        while (r.Position < payload.Length)
        {
            var name = r.Chars(r.Byte());
            int flags = r.Byte();
            var value = r.Value();
            // A parameter whose value is null (not DBNull) comes as "default value": not supplied.
            values.Add((name, (flags & 0x02) != 0 ? Missing.Value : value));
        }
        // Only sp_executesql is run; any other procedure, including those SQL Server provides,
        // fails as not found.
        if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            Fail($"Could not find stored procedure '{proc}'.", true);
            return;
        }
        var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        foreach (var (name, value) in values.Skip(2))
        {
            if (value is Missing)
            {
                Fail($"The parameterized query '({values[1].value})' expects the parameter '{name}', which was not supplied.", true);
                return;
            }
            parameters[name.StartsWith('@') ? name : "@" + name] = value;
        }
        Execute((string)values[0].value, parameters, true);
    }

    void Execute(string text, Dictionary<string, object> parameters, bool rpc)
    {
        byte done = rpc ? (byte)0xFF : (byte)0xFD;
        try
        {
            engine.Run(text, parameters, (columns, rows) => WriteResult(columns, rows), count => Done(done, 0x01, 0xC1, count));
            if (rpc)
            {
                B(0x79); U32(0);
                Done(0xFE, 0, 0xE0, null);
            }
            else Done(0xFD, 0, 0, null);
            Flush();
        }
        catch (Exception ex) when (ex is PostgresException or EngineException or InvalidCastException or FormatException or OverflowException)
        {
            if (engine.Aborted) EnvChange(10, Array.Empty<byte>(), BitConverter.GetBytes(transactionId));
            engine.Aborted = false;
            Fail(ex is PostgresException pe ? pe.MessageText : ex.Message, rpc);
        }
    }

    /// <summary>Ends the request with an ERROR token, so SqlClient raises a SqlException.</summary>
    void Fail(string message, bool rpc)
    {
        Error(message);
        if (rpc) { B(0x79); U32(0); }
        Done(rpc ? (byte)0xFE : (byte)0xFD, 0x02, 0, null);
        Flush();
    }

    void TransactionRequest(byte[] payload)
    {
        var r = new Reader(payload, SkipHeaders(payload));
        int request = r.U16();
        try
        {
            switch (request)
            {
                case 5:
                    r.Byte();
                    engine.Begin(r.Chars(r.Byte() / 2));
                    EnvChange(8, BitConverter.GetBytes(++transactionId), Array.Empty<byte>());
                    break;
                case 7:
                    engine.Commit();
                    EnvChange(9, Array.Empty<byte>(), BitConverter.GetBytes(transactionId));
                    break;
                case 8:
                    if (engine.Rollback(r.Chars(r.Byte() / 2)))
                        EnvChange(10, Array.Empty<byte>(), BitConverter.GetBytes(transactionId));
                    break;
                case 9:
                    engine.Save(r.Chars(r.Byte() / 2));
                    break;
                default:
                    throw new EngineException($"Transaction request {request} is not served.");
            }
            Done(0xFD, 0, 0, null);
            Flush();
        }
        catch (Exception ex) when (ex is PostgresException or EngineException)
        {
            Fail(ex is PostgresException pe ? pe.MessageText : ex.Message, false);
        }
    }

    // ---- results ----
    void WriteResult(IReadOnlyList<Column> columns, List<object[]> rows)
    {
        foreach (var c in columns.Where(c => c.Kind == Kind.Decimal && c.Scale < 0))
        {
            int i = c.Ordinal;
            c.Scale = rows.Select(r => r[i] is decimal d ? d.Scale : 0).DefaultIfEmpty(0).Max();
        }
        B(0x81);
        U16(columns.Count);
        foreach (var c in columns)
        {
            U32(0);
            U16(0x01 | 0x08);
            switch (c.Kind)
            {
                case Kind.Int: B(0x26); B(c.Size); break;
                // Decimal columns always report precision 38, whatever the table declares.
                case Kind.Decimal: B(0x6A); B(17); B(38); B((byte)c.Scale); break;
                case Kind.DateTime: B(0x6F); B(8); break;
                case Kind.Bit: B(0x68); B(1); break;
                case Kind.Float: B(0x6D); B(8); break;
                // Each text column is described as NVARCHAR(4000) with one fixed collation,
                // whatever its declared type or length.
                default: B(0xE7); U16(8000); Bytes(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); break;
            }
            BVarchar(c.Name);
        }
        foreach (var row in rows)
        {
            B(0xD1);
            foreach (var c in columns) WriteValue(c, row[c.Ordinal]);
        }
    }

    void WriteValue(Column c, object v)
    {
        if (v == null || v is DBNull)
        {
            if (c.Kind == Kind.Text) U16(0xFFFF); else B(0);
            return;
        }
        switch (c.Kind)
        {
            case Kind.Int:
                B(c.Size);
                long l = Convert.ToInt64(v);
                for (int i = 0; i < c.Size; i++) B((byte)(l >> (8 * i)));
                break;
            case Kind.Decimal:
                {
                    decimal d = Convert.ToDecimal(v);
                    var scaled = ToScaled(d, c.Scale);
                    B(17);
                    B((byte)(d < 0 ? 0 : 1));
                    var bytes = BigInteger.Abs(scaled).ToByteArray(isUnsigned: true);
                    var fixedBytes = new byte[16];
                    Array.Copy(bytes, fixedBytes, Math.Min(16, bytes.Length));
                    Bytes(fixedBytes);
                    break;
                }
            case Kind.DateTime:
                {
                    var t = (DateTime)v;
                    var baseDate = new DateTime(1900, 1, 1);
                    int days = (int)(t.Date - baseDate).TotalDays;
                    long ticks = (long)Math.Round((t - t.Date).Ticks / (TimeSpan.TicksPerSecond / 300.0));
                    if (ticks >= 300L * 86400) { days++; ticks = 0; }
                    B(8); U32(days); U32(ticks);
                    break;
                }
            case Kind.Bit: B(1); B((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
            case Kind.Float: B(8); Bytes(BitConverter.GetBytes(Convert.ToDouble(v))); break;
            default:
                {
                    var s = Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
                    // Longer text is cut to 4000 characters, where SQL Server returns an
                    // nvarchar(max) value in full.
                    if (s.Length > 4000) s = s[..4000];
                    U16(2 * s.Length);
                    Bytes(Encoding.Unicode.GetBytes(s));
                    break;
                }
        }
    }

    static BigInteger ToScaled(decimal d, int scale)
    {
        int[] bits = decimal.GetBits(d);
        var mantissa = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
        int own = (bits[3] >> 16) & 0xFF;
        return own <= scale ? mantissa * BigInteger.Pow(10, scale - own) : mantissa / BigInteger.Pow(10, own - scale);
    }

    // ---- reading RPC parameters ----
    sealed class Reader
    {
        readonly byte[] p;
        public int Position;
        public Reader(byte[] p, int position) { this.p = p; Position = position; }
        public byte Byte() => p[Position++];
        public int U16() { int v = p[Position] | (p[Position + 1] << 8); Position += 2; return v; }
        public uint U32() { uint v = BitConverter.ToUInt32(p, Position); Position += 4; return v; }
        public byte[] Take(int n) { var b = p[Position..(Position + n)]; Position += n; return b; }
        public string Chars(int n) => Encoding.Unicode.GetString(Take(2 * n));

        public object Value()
        {
            byte type = Byte();
            switch (type)
            {
                case 0x30: return Fixed(1, type);
                case 0x32: return Fixed(1, type);
                case 0x34: return Fixed(2, type);
                case 0x38: return Fixed(4, type);
                case 0x7F: return Fixed(8, type);
                case 0x3E: return Fixed(8, type);
                case 0x3D: return Fixed(8, type);
                case 0x1F: return null;
                case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x6E:
                    {
                        Byte();
                        int n = Byte();
                        return n == 0 ? null : Fixed(n, type);
                    }
                case 0x6A: case 0x6C:
                    {
                        Byte(); Byte();
                        int scale = Byte();
                        int n = Byte();
                        if (n == 0) return null;
                        bool positive = Byte() == 1;
                        var magnitude = new BigInteger(Take(n - 1), isUnsigned: true);
                        var value = (decimal)magnitude / (decimal)BigInteger.Pow(10, scale);
                        return positive ? value : -value;
                    }
                case 0x28:
                    {
                        int n = Byte();
                        if (n == 0) return null;
                        var b = Take(3);
                        return new DateTime(1, 1, 1).AddDays(b[0] | (b[1] << 8) | (b[2] << 16));
                    }
                case 0x2A:
                    {
                        int scale = Byte();
                        int n = Byte();
                        if (n == 0) return null;
                        var b = Take(n);
                        long time = 0;
                        for (int i = n - 4; i >= 0; i--) time = (time << 8) | b[i];
                        int days = b[n - 3] | (b[n - 2] << 8) | (b[n - 1] << 16);
                        return new DateTime(1, 1, 1).AddDays(days).AddTicks(time * (long)Math.Pow(10, 7 - scale));
                    }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                    {
                        int max = U16();
                        if (type is 0xE7 or 0xEF or 0xA7 or 0xAF) Take(5);
                        byte[] data;
                        if (max == 0xFFFF)
                        {
                            ulong total = BitConverter.ToUInt64(p, Position);
                            Position += 8;
                            if (total == ulong.MaxValue) return null;
                            var body = new MemoryStream();
                            for (uint chunk = U32(); chunk != 0; chunk = U32()) body.Write(Take((int)chunk));
                            data = body.ToArray();
                        }
                        else
                        {
                            int n = U16();
                            if (n == 0xFFFF) return null;
                            data = Take(n);
                        }
                        return type is 0xE7 or 0xEF ? Encoding.Unicode.GetString(data)
                            : type is 0xA7 or 0xAF ? Encoding.Latin1.GetString(data) : data;
                    }
                default:
                    throw new InvalidDataException($"TDS parameter type 0x{type:X2} is not served");
            }
        }

        object Fixed(int n, byte type)
        {
            var b = Take(n);
            switch (type)
            {
                case 0x68: case 0x32: return b[0] != 0;
                case 0x6D: case 0x3E: return n == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
                case 0x6F: case 0x3D:
                    if (n == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2));
                    return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks((long)Math.Round(BitConverter.ToUInt32(b, 4) * (TimeSpan.TicksPerSecond / 300.0)));
                case 0x6E:
                    long money = n == 4 ? BitConverter.ToInt32(b) : ((long)BitConverter.ToInt32(b, 0) << 32) | BitConverter.ToUInt32(b, 4);
                    return money / 10000m;
                default:
                    return n switch { 1 => (int)b[0], 2 => (int)BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => (object)BitConverter.ToInt64(b) };
            }
        }
    }
}
