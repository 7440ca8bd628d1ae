// Stand-in for SQL Server, which these machines can't have: a TDS 7.4 listener on loopback that
// speaks to System.Data.SqlClient as SQL Server would and hands every request to PostgreSQL.
// The login's own user and password open a PostgreSQL connection to the login's database (lower-cased);
// SQL batches and sp_executesql go to PostgreSQL as they come, with @name parameters as Npgsql parameters.
// Usage: SqlServerStandIn <port> [postgres host] [postgres port]
using System.Buffers.Binary;
using System.Data;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using Npgsql;

var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{args[0]}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => new Session(client, args.Length > 1 ? args[1] : "127.0.0.1", args.Length > 2 ? args[2] : "5432").Run());
}

class Session(TcpClient client, string pgHost, string pgPort)
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly Encoding Unicode = Encoding.Unicode;
    readonly NetworkStream stream = client.GetStream();
    NpgsqlConnection pg;
    NpgsqlTransaction transaction;
    long transactionId;
    int packetSize = 4096;
    byte packetId;

    public void Run()
    {
        try
        {
            using (client)
                while (ReadMessage() is var (type, data) && data != null)
                {
                    var output = new MemoryStream();
                    var w = new BinaryWriter(output);
                    switch (type)
                    {
                        case 0x12: PreLogin(w); break;
                        case 0x10: if (!Login(w, data)) { Send(output); return; } break;
                        case 0x01: Execute(w, Unicode.GetString(data, SkipHeaders(data), data.Length - SkipHeaders(data)), null, false); break;
                        case 0x03: Rpc(w, data); break;
                        case 0x0E: TransactionRequest(w, data); break;
                        // An attention only gets a DONE with the attention bit; nothing is
                        // cancelled, as each request has already run to its end, whereas SQL
                        // Server stops the running batch.
                        case 0x06: Done(w, 0xFD, 0x20, 0); break;
                        // Bulk load (type 7) and any other unlisted type get an error in this
                        // stub, while SQL Server handles bulk load.
                        default: Error(w, 0xFD, $"Unsupported TDS message type {type}"); break;
                    }
                    Send(output);
                }
        }
        catch (Exception e) when (e is IOException or SocketException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine(e); }
        finally { pg?.Dispose(); }
    }

    (byte, byte[]) ReadMessage()
    {
        var message = new MemoryStream();
        var header = new byte[8];
        byte type;
        do
        {
            if (!ReadExactly(header)) return (0, null);
            type = header[0];
            var body = new byte[BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8];
            if (!ReadExactly(body)) return (0, null);
            message.Write(body);
        } while ((header[1] & 0x01) == 0);
        return (type, message.ToArray());
    }

    bool ReadExactly(byte[] buffer)
    {
        for (int read = 0, n; read < buffer.Length; read += n)
            if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0) return false;
        return true;
    }

    void Send(MemoryStream output)
    {
        var data = output.ToArray();
        int offset = 0;
        do
        {
            int chunk = Math.Min(packetSize - 8, data.Length - offset);
            var header = new byte[8];
            header[0] = 0x04;
            header[1] = (byte)(offset + chunk == data.Length ? 0x01 : 0x00);
            BinaryPrimitives.WriteUInt16BigEndian(header.AsSpan(2), (ushort)(chunk + 8));
            header[5] = 0x33;
            header[6] = ++packetId;
            stream.Write(header);
            stream.Write(data, offset, chunk);
            offset += chunk;
        } while (offset < data.Length);
    }

    static int SkipHeaders(byte[] data) => BitConverter.ToInt32(data, 0);

    // PRELOGIN: version, no encryption, no MARS.
    static void PreLogin(BinaryWriter w)
    {
        // Encryption is answered with 2, not supported, so no TLS is ever negotiated, while SQL
        // Server normally offers it; the version is fixed at 16.0.
        byte[][] options = { new byte[] { 16, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.Write((byte)i);
            w.Write(BinaryPrimitives.ReverseEndianness((ushort)offset));
            w.Write(BinaryPrimitives.ReverseEndianness((ushort)options[i].Length));
            offset += options[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (var o in options) w.Write(o);
    }

    bool Login(BinaryWriter w, byte[] data)
    {
        packetSize = Math.Max(512, BitConverter.ToInt32(data, 8) is var size and > 0 ? Math.Min(size, 32767) : 4096);
        string Field(int at, bool password = false)
        {
            var bytes = data.AsSpan(BitConverter.ToUInt16(data, at), BitConverter.ToUInt16(data, at + 2) * 2).ToArray();
            if (password)
                for (int i = 0; i < bytes.Length; i++) { byte b = (byte)(bytes[i] ^ 0xA5); bytes[i] = (byte)((b << 4) | (b >> 4)); }
            return Unicode.GetString(bytes);
        }
        string user = Field(40), database = Field(68);
        // An empty database falls back to the user name here; SQL Server would use the login's
        // default database.
        if (database.Length == 0) database = user;
        try
        {
            pg = new NpgsqlConnection(new NpgsqlConnectionStringBuilder { Host = pgHost, Port = int.Parse(pgPort), Username = user, Password = Field(44, true), Database = database.ToLowerInvariant(), Pooling = false }.ConnectionString);
            pg.Open();
        }
        catch (Exception e)
        {
            Error(w, 0xFD, $"Login failed for user '{user}'. {e.Message}", 18456, 14);
            return false;
        }
        EnvChange(w, 1, BVarChar(database), BVarChar("master"));
        EnvChange(w, 7, [5, .. Collation], [0]);
        EnvChange(w, 4, BVarChar(packetSize.ToString()), BVarChar("4096"));
        var ack = new MemoryStream();
        ack.WriteByte(1);
        // TDS 7.4 is acknowledged whatever version the client sent.
        ack.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        ack.Write(BVarChar("Microsoft SQL Server"));
        ack.Write(new byte[] { 16, 0, 0, 0 });
        w.Write((byte)0xAD);
        w.Write((ushort)ack.Length);
        w.Write(ack.ToArray());
        Done(w, 0xFD, 0, 0);
        return true;
    }

    static byte[] BVarChar(string s) => [(byte)s.Length, .. Unicode.GetBytes(s)];

    static void EnvChange(BinaryWriter w, byte type, byte[] newValue, byte[] oldValue)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(1 + newValue.Length + oldValue.Length));
        w.Write(type);
        w.Write(newValue);
        w.Write(oldValue);
    }

    static void Done(BinaryWriter w, byte token, ushort status, long rows, ushort command = 0xC1)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(rows);
    }

    static void Error(BinaryWriter w, byte doneToken, string message, int number = 50000, byte severity = 16)
    {
        ErrorToken(w, message, number, severity);
        Done(w, doneToken, 0x02, 0);
    }

    static void ErrorToken(BinaryWriter w, string message, int number = 50000, byte severity = 16)
    {
        var body = new MemoryStream();
        var b = new BinaryWriter(body);
        b.Write(number);
        b.Write((byte)1);
        b.Write(severity);
        b.Write((ushort)message.Length);
        b.Write(Unicode.GetBytes(message));
        b.Write(BVarChar("RENROVAN"));
        b.Write((byte)0);
        // The procedure name is empty and the line number always 1, unlike SQL Server, which
        // reports where the error arose.
        b.Write(1);
        w.Write((byte)0xAA);
        w.Write((ushort)body.Length);
        w.Write(body.ToArray());
    }

    // Transaction manager requests: begin (with its isolation level), commit and rollback.
    void TransactionRequest(BinaryWriter w, byte[] data)
    {
        int at = SkipHeaders(data);
        int request = BitConverter.ToUInt16(data, at);
        try
        {
            byte[] descriptor = BitConverter.GetBytes(transactionId);
            switch (request)
            {
                case 5:
                    transaction = pg.BeginTransaction(data[at + 2] switch
                    {
                        1 => IsolationLevel.ReadUncommitted,
                        3 => IsolationLevel.RepeatableRead,
                        4 => IsolationLevel.Serializable,
                        5 => IsolationLevel.Snapshot,
                        _ => IsolationLevel.ReadCommitted,
                    });
                    descriptor = BitConverter.GetBytes(++transactionId);
                    EnvChange(w, 8, [8, .. descriptor], [0]);
                    break;
                case 7:
                case 8:
                    // With no open transaction, commit and rollback succeed silently here, while
                    // SQL Server raises an error; transaction names are never read.
                    if (request == 7) transaction?.Commit(); else transaction?.Rollback();
                    transaction = null;
                    EnvChange(w, (byte)(request == 7 ? 9 : 10), [0], [8, .. descriptor]);
                    break;
                // Save points (request 9) and promotion, which SQL Server supports, end up here.
                default:
                    Error(w, 0xFD, $"Unsupported transaction request {request}");
                    return;
            }
            Done(w, 0xFD, 0, 0);
        }
        catch (Exception e)
        {
            Error(w, 0xFD, e.Message);
        }
    }

    // RPC: only sp_executesql (procedure id 10), whose first two parameters are the statement and
    // the parameter declarations.
    void Rpc(BinaryWriter w, byte[] data)
    {
        var r = new BinaryReader(new MemoryStream(data));
        r.BaseStream.Position = SkipHeaders(data);
        ushort nameLength = r.ReadUInt16();
        string procedure = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Unicode.GetString(r.ReadBytes(nameLength * 2));
        r.ReadUInt16();
        var parameters = new List<NpgsqlParameter>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            string name = Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
            // The status flags are skipped, so OUTPUT parameters never come back in RETURNVALUE
            // tokens as they would from SQL Server.
            r.ReadByte();
            var (value, dbType) = ReadValue(r);
            parameters.Add(new NpgsqlParameter(name, dbType) { Value = value ?? DBNull.Value });
        }
        if (!procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || parameters.Count == 0)
        {
            Error(w, 0xFE, $"Unsupported procedure {procedure}");
            return;
        }
        // SQL Server types parameters by the declaration string; this stub skips it and takes each
        // type from the value's TDS type.
        Execute(w, (string)parameters[0].Value, parameters.Skip(2), true);
    }

    static (object, DbType) ReadValue(BinaryReader r)
    {
        byte type = r.ReadByte();
        switch (type)
        {
            case 0x1F: return (null, DbType.String);
            case 0x30: return (r.ReadByte(), DbType.Byte);
            case 0x32: return (r.ReadByte() != 0, DbType.Boolean);
            case 0x34: return (r.ReadInt16(), DbType.Int16);
            case 0x38: return (r.ReadInt32(), DbType.Int32);
            case 0x7F: return (r.ReadInt64(), DbType.Int64);
            case 0x3B: return (r.ReadSingle(), DbType.Single);
            case 0x3E: return (r.ReadDouble(), DbType.Double);
            case 0x3D: return (OldDateTime(r.ReadBytes(8)), DbType.DateTime2);
            case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x24: case 0x6E:
            {
                r.ReadByte();
                byte length = r.ReadByte();
                DbType dbType = type switch
                {
                    0x26 => length switch { 1 => DbType.Byte, 2 => DbType.Int16, 8 => DbType.Int64, _ => DbType.Int32 },
                    0x68 => DbType.Boolean,
                    0x6D => DbType.Double,
                    0x6F => DbType.DateTime2,
                    0x24 => DbType.Guid,
                    _ => DbType.Decimal,
                };
                if (length == 0) return (null, dbType);
                var b = r.ReadBytes(length);
                object value = (type, length) switch
                {
                    (0x26, 1) => b[0],
                    (0x26, 2) => BitConverter.ToInt16(b),
                    (0x26, 4) => BitConverter.ToInt32(b),
                    (0x26, _) => BitConverter.ToInt64(b),
                    (0x68, _) => b[0] != 0,
                    (0x6D, 4) => (double)BitConverter.ToSingle(b),
                    (0x6D, _) => BitConverter.ToDouble(b),
                    (0x6F, 4) => new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                    (0x6F, _) => OldDateTime(b),
                    (0x24, _) => new Guid(b),
                    (_, 4) => BitConverter.ToInt32(b) / 10000m,
                    _ => ((long)BitConverter.ToInt32(b) << 32 | BitConverter.ToUInt32(b, 4)) / 10000m,
                };
                return (value, dbType);
            }
            case 0x6A: case 0x6C:
            {
                r.ReadByte(); r.ReadByte();
                byte scale = r.ReadByte(), length = r.ReadByte();
                if (length == 0) return (null, DbType.Decimal);
                bool positive = r.ReadByte() == 1;
                var magnitude = new BigInteger(r.ReadBytes(length - 1), isUnsigned: true);
                decimal value = (decimal)magnitude / (decimal)BigInteger.Pow(10, scale);
                return (positive ? value : -value, DbType.Decimal);
            }
            case 0x28: case 0x29: case 0x2A: case 0x2B:
            {
                byte scale = type == 0x28 ? (byte)0 : r.ReadByte();
                byte length = r.ReadByte();
                if (length == 0) return (null, type == 0x28 ? DbType.Date : DbType.DateTime2);
                var b = r.ReadBytes(length);
                int timeLength = type == 0x28 ? 0 : scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                long time = 0;
                for (int i = timeLength - 1; i >= 0; i--) time = time * 256 + b[i];
                var value = type == 0x29 ? DateTime.MinValue : DateTime.MinValue.AddDays(b[timeLength] | b[timeLength + 1] << 8 | b[timeLength + 2] << 16);
                value = value.AddTicks(time * (long)Math.Pow(10, 7 - scale));
                return (type == 0x29 ? value.TimeOfDay : value, type == 0x28 ? DbType.Date : DbType.DateTime2);
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
            {
                ushort max = r.ReadUInt16();
                bool text = type is 0xE7 or 0xEF or 0xA7 or 0xAF;
                if (text) r.ReadBytes(5);
                byte[] bytes;
                if (max == 0xFFFF)
                {
                    if (r.ReadUInt64() == ulong.MaxValue) bytes = null;
                    else
                    {
                        var all = new MemoryStream();
                        for (uint chunk; (chunk = r.ReadUInt32()) != 0;) all.Write(r.ReadBytes((int)chunk));
                        bytes = all.ToArray();
                    }
                }
                else
                {
                    ushort length = r.ReadUInt16();
                    bytes = length == 0xFFFF ? null : r.ReadBytes(length);
                }
                if (!text) return (bytes, DbType.Binary);
                var encoding = type is 0xE7 or 0xEF ? Unicode : Encoding.Latin1;
                return (bytes == null ? null : encoding.GetString(bytes), DbType.String);
            }
            default:
                // Types SQL Server accepts, such as xml or sql_variant, throw here; the exception
                // leaves Rpc and Run, which ends the session.
                throw new NotSupportedException($"Unsupported parameter type 0x{type:X2}");
        }
    }

    static DateTime OldDateTime(byte[] b) =>
        new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L / 3);

    // Runs the SQL on PostgreSQL and writes each result: column metadata and rows for a result set,
    // a done token with the row count for the others. Inside a transaction a savepoint keeps a failed
    // statement from aborting the whole transaction, as SQL Server does.
    void Execute(BinaryWriter w, string sql, IEnumerable<NpgsqlParameter> parameters, bool rpc)
    {
        byte done = rpc ? (byte)0xFF : (byte)0xFD;
        var output = (MemoryStream)w.BaseStream;
        long start = output.Length;
        ushort status = 0;
        try
        {
            if (transaction != null) transaction.Save("tds");
            using (var command = new NpgsqlCommand(sql, pg, transaction))
            {
                if (parameters != null) command.Parameters.AddRange(parameters.ToArray());
                using var reader = command.ExecuteReader();
                do
                {
                    if (reader.FieldCount == 0)
                    {
                        Done(w, done, (ushort)(reader.RecordsAffected >= 0 ? 0x11 : 0x01), Math.Max(0, reader.RecordsAffected), 0xC3);
                        continue;
                    }
                    var columns = reader.GetColumnSchema();
                    var kinds = new Kind[reader.FieldCount];
                    w.Write((byte)0x81);
                    w.Write((ushort)reader.FieldCount);
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        kinds[i] = ColumnMetadata(w, reader.GetFieldType(i), columns[i].NumericScale ?? 8);
                        w.Write(BVarChar(reader.GetName(i)));
                    }
                    long rows = 0;
                    while (reader.Read())
                    {
                        rows++;
                        w.Write((byte)0xD1);
                        for (int i = 0; i < reader.FieldCount; i++)
                            WriteValue(w, kinds[i], reader.IsDBNull(i) ? null : reader.GetValue(i), columns[i].NumericScale ?? 8);
                    }
                    Done(w, done, 0x11, rows);
                } while (reader.NextResult());
            }
            if (transaction != null) transaction.Release("tds");
        }
        catch (Exception e) when (e is not IOException)
        {
            if (transaction != null) try { transaction.Rollback("tds"); } catch (Exception) { }
            // Results already written for earlier statements in the batch are dropped, so the
            // client gets only the error, whereas SQL Server would have sent them.
            output.SetLength(start);
            ErrorToken(w, e is PostgresException p ? p.MessageText : e.Message);
            status = 0x02;
        }
        if (rpc)
        {
            w.Write((byte)0x79);
            w.Write(0);
        }
        Done(w, rpc ? (byte)0xFE : (byte)0xFD, status, 0);
    }

    enum Kind { Int16, Int32, Int64, Bit, Float, Real, Decimal, DateTime, Guid, Binary, Text }

    static Kind ColumnMetadata(BinaryWriter w, Type type, int scale)
    {
        // Every column is flagged nullable with user type 0, where SQL Server reports each
        // column's own nullability.
        w.Write(0);
        w.Write((ushort)0x0001);
        // Byte columns go out as smallint, date-times as datetime2(7) and any unlisted type as
        // nvarchar(max), so column types can differ from what SQL Server would report.
        var (kind, token, length) = Type.GetTypeCode(type) switch
        {
            TypeCode.Int16 or TypeCode.Byte => (Kind.Int16, 0x26, 2),
            TypeCode.Int32 => (Kind.Int32, 0x26, 4),
            TypeCode.Int64 => (Kind.Int64, 0x26, 8),
            TypeCode.Boolean => (Kind.Bit, 0x68, 1),
            TypeCode.Double => (Kind.Float, 0x6D, 8),
            TypeCode.Single => (Kind.Real, 0x6D, 4),
            TypeCode.Decimal => (Kind.Decimal, 0x6A, 17),
            TypeCode.DateTime => (Kind.DateTime, 0x2A, 7),
            _ when type == typeof(Guid) => (Kind.Guid, 0x24, 16),
            _ when type == typeof(byte[]) => (Kind.Binary, 0xA5, 0),
            _ => (Kind.Text, 0xE7, 0),
        };
        w.Write((byte)token);
        switch (kind)
        {
            // Decimal columns always claim precision 38, and scale 8 where the column reports
            // none.
            case Kind.Decimal: w.Write((byte)17); w.Write((byte)38); w.Write((byte)scale); break;
            case Kind.DateTime: w.Write((byte)7); break;
            case Kind.Binary: w.Write((ushort)0xFFFF); break;
            case Kind.Text: w.Write((ushort)0xFFFF); w.Write(Collation); break;
            default: w.Write((byte)length); break;
        }
        return kind;
    }

    static void WriteValue(BinaryWriter w, Kind kind, object value, int scale)
    {
        if (kind is Kind.Text or Kind.Binary)
        {
            if (value == null) { w.Write(ulong.MaxValue); return; }
            byte[] bytes = kind == Kind.Binary ? (byte[])value : Unicode.GetBytes(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            w.Write((ulong)bytes.Length);
            if (bytes.Length > 0) { w.Write(bytes.Length); w.Write(bytes); }
            w.Write(0);
            return;
        }
        if (value == null) { w.Write((byte)0); return; }
        switch (kind)
        {
            case Kind.Int16: w.Write((byte)2); w.Write(Convert.ToInt16(value)); break;
            case Kind.Int32: w.Write((byte)4); w.Write((int)value); break;
            case Kind.Int64: w.Write((byte)8); w.Write((long)value); break;
            case Kind.Bit: w.Write((byte)1); w.Write((bool)value ? (byte)1 : (byte)0); break;
            case Kind.Float: w.Write((byte)8); w.Write((double)value); break;
            case Kind.Real: w.Write((byte)4); w.Write((float)value); break;
            case Kind.Guid: w.Write((byte)16); w.Write(((Guid)value).ToByteArray()); break;
            case Kind.Decimal:
            {
                decimal d = Math.Round((decimal)value, scale);
                var magnitude = BigInteger.Parse(Math.Abs(d).ToString("F" + scale, System.Globalization.CultureInfo.InvariantCulture).Replace(".", ""));
                var bytes = new byte[16];
                magnitude.TryWriteBytes(bytes, out _, isUnsigned: true);
                w.Write((byte)17);
                w.Write((byte)(d < 0 ? 0 : 1));
                w.Write(bytes);
                break;
            }
            case Kind.DateTime:
            {
                var t = (DateTime)value;
                w.Write((byte)8);
                long ticks = t.TimeOfDay.Ticks;
                for (int i = 0; i < 5; i++) w.Write((byte)(ticks >> (8 * i)));
                int days = (int)(t.Date - DateTime.MinValue).TotalDays;
                for (int i = 0; i < 3; i++) w.Write((byte)(days >> (8 * i)));
                break;
            }
        }
    }
}
