// Stand-in for SQL Server, which can't be had here. A small TDS 7.4 server on 127.0.0.1 that
// System.Data.SqlClient talks to unchanged: PRELOGIN (encryption not supported), LOGIN7 (any login
// is accepted), RPC calls of stored procedures and SQL batches. Every call is handed to MariaDB
// through MySqlConnector, and what MariaDB returns is sent back as TDS tokens.
//
// The one rule the database follows: a parameter @Name of a call is the MariaDB procedure's
// parameter Name, and a procedure whose parameter list holds OUT RETURN_VALUE INT gives SQL
// Server's return status in it. Batches made only of SET statements are SqlClient's own session
// options (NO_BROWSETABLE, FMTONLY), which MariaDB has no use for: they are answered with DONE.
//
// Start: dotnet SqlServer.dll PORT "MariaDB connection string"
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Threading;
using MySqlConnector;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.Error.WriteLine("usage: SqlServer PORT \"MariaDB connection string\"");
            return 2;
        }
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + args[0]);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new Session(client, args[1]).Run()) { IsBackground = true }.Start();
        }
    }
}

class Param
{
    public string Name;
    public bool Output;
    public byte[] TypeInfo;
    public byte Type;
    public int MaxLength;
    public object Value;
}

class Session
{
    const byte PRELOGIN = 0x12, LOGIN7 = 0x10, BATCH = 0x01, RPC = 0x03, ATTENTION = 0x06, REPLY = 0x04;
    const ushort DONE_MORE = 0x01, DONE_ERROR = 0x02, DONE_COUNT = 0x10, DONE_ATTN = 0x20;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly Encoding Latin1 = Encoding.Latin1;

    readonly TcpClient client;
    readonly Stream net;
    readonly string connect;
    MySqlConnection db;
    int packetSize = 4096;

    public Session(TcpClient client, string connect)
    {
        this.client = client;
        this.net = client.GetStream();
        this.connect = connect + ";AllowUserVariables=true";
    }

    public void Run()
    {
        try
        {
            byte type;
            byte[] message;
            while ((message = ReadMessage(out type)) != null)
            {
                var reply = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
                switch (type)
                {
                    case PRELOGIN: PreLogin(reply); break;
                    case LOGIN7: Login(message, reply); break;
                    case BATCH: Batch(message, reply); break;
                    case RPC: Call(message, reply); break;
                    // Messages are handled one after another, so an attention is read only after
                    // the work it would cancel has finished and been sent. It is acknowledged and
                    // nothing is stopped, whereas SQL Server cancels the running request.
                    case ATTENTION: Done(reply, 0xFD, DONE_ATTN, 0, 0); break;
                    default: Error(reply, "Unsupported TDS message type " + type); Done(reply, 0xFD, DONE_ERROR, 0, 0); break;
                }
                Send(((MemoryStream)reply.BaseStream).ToArray());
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

    byte[] ReadMessage(out byte type)
    {
        var body = new MemoryStream();
        var header = new byte[8];
        type = 0;
        while (true)
        {
            if (!ReadFull(header)) return null;
            type = header[0];
            var payload = new byte[((header[2] << 8) | header[3]) - 8];
            if (!ReadFull(payload)) return null;
            body.Write(payload);
            if ((header[1] & 0x01) != 0) return body.ToArray();
        }
    }

    bool ReadFull(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = net.Read(buffer, read, buffer.Length - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    void Send(byte[] data)
    {
        int chunk = packetSize - 8;
        byte id = 1;
        for (int offset = 0; offset < data.Length || offset == 0; offset += chunk)
        {
            int length = Math.Min(chunk, data.Length - offset);
            bool last = offset + length >= data.Length;
            var packet = new byte[length + 8];
            packet[0] = REPLY;
            packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((length + 8) >> 8);
            packet[3] = (byte)(length + 8);
            packet[6] = id++;
            Array.Copy(data, offset, packet, 8, length);
            net.Write(packet);
            if (last) break;
        }
    }

    // PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off).
    static void PreLogin(BinaryWriter w)
    {
        byte[][] options = { new byte[] { 11, 0, 0x0C, 0x38, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.Write((byte)i);
            w.Write(BigEndian((ushort)offset));
            w.Write(BigEndian((ushort)options[i].Length));
            offset += options[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (var option in options) w.Write(option);
    }

    void Login(byte[] login, BinaryWriter w)
    {
        packetSize = BitConverter.ToInt32(login, 8);
        // The database reported is the one in the MariaDB connection string, and the database
        // named in the login is never read. SQL Server switches to the database the login asks
        // for.
        EnvChange(w, 1, new MySqlConnectionStringBuilder(connect).Database, "master");
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + Collation.Length));
        w.Write((byte)7);
        w.Write((byte)Collation.Length);
        w.Write(Collation);
        w.Write((byte)0);
        string name = "SQL stand-in";
        w.Write((byte)0xAD);
        w.Write((ushort)(1 + 4 + 1 + name.Length * 2 + 4));
        w.Write((byte)1);
        w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        BVarChar(w, name);
        w.Write(new byte[] { 11, 0, 0x0C, 0x38 });
        EnvChange(w, 4, packetSize.ToString(), packetSize.ToString());
        Done(w, 0xFD, 0, 0, 0);
    }

    static void EnvChange(BinaryWriter w, byte type, string value, string old)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + (value.Length + old.Length) * 2));
        w.Write(type);
        BVarChar(w, value);
        BVarChar(w, old);
    }

    void Batch(byte[] message, BinaryWriter w)
    {
        int start = BitConverter.ToInt32(message, 0);
        string text = Encoding.Unicode.GetString(message, start, message.Length - start);
        var statements = text.Split(';').Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
        if (statements.All(s => s.StartsWith("SET ", StringComparison.OrdinalIgnoreCase)))
        {
            Done(w, 0xFD, 0, 0xC1, 0);
            return;
        }
        try
        {
            using var command = new MySqlCommand(text, Db());
            long rows = Results(command, w, 0xFD);
            Done(w, 0xFD, DONE_COUNT, 0xC1, rows);
        }
        catch (MySqlException e)
        {
            Error(w, e.Message);
            Done(w, 0xFD, DONE_ERROR, 0xC1, 0);
        }
    }

    MySqlConnection Db()
    {
        if (db == null)
        {
            db = new MySqlConnection(connect);
            db.Open();
        }
        return db;
    }

    void Call(byte[] message, BinaryWriter w)
    {
        var r = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
        r.BaseStream.Position = r.ReadInt32();
        int nameLength = r.ReadUInt16();
        string proc;
        if (nameLength == 0xFFFF)
        {
            // A call by number, as SqlClient sends for sp_executesql, gets the name # plus that
            // number and is looked up in MariaDB like any procedure name. SQL Server runs the
            // built-in procedure that the number denotes instead.
            proc = "#" + r.ReadUInt16();
        }
        else
        {
            proc = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2));
            proc = proc.Substring(proc.LastIndexOf('.') + 1).Trim('[', ']');
        }
        r.ReadUInt16();
        var args = new List<Param>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            var p = new Param();
            p.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart('@');
            p.Output = (r.ReadByte() & 0x01) != 0;
            long typeStart = r.BaseStream.Position;
            ReadTypeInfo(r, p);
            p.TypeInfo = message.Skip((int)typeStart).Take((int)(r.BaseStream.Position - typeStart)).ToArray();
            p.Value = ReadValue(r, p);
            args.Add(p);
        }
        try
        {
            var procParams = new List<(string Name, string Mode)>();
            using (var lookup = new MySqlCommand("SELECT PARAMETER_NAME, PARAMETER_MODE FROM information_schema.PARAMETERS " +
                "WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @proc AND ROUTINE_TYPE = 'PROCEDURE' AND ORDINAL_POSITION > 0 " +
                "ORDER BY ORDINAL_POSITION", Db()))
            {
                lookup.Parameters.AddWithValue("@proc", proc);
                using var reader = lookup.ExecuteReader();
                while (reader.Read()) procParams.Add((reader.GetString(0), reader.GetString(1)));
            }
            var call = new MySqlCommand { Connection = Db() };
            var setup = new MySqlCommand { Connection = Db() };
            var sets = new List<string>();
            var callArgs = new List<string>();
            for (int i = 0; i < procParams.Count; i++)
            {
                // Call parameters that the procedure lacks are dropped, and procedure parameters
                // the call leaves out get NULL, with no error. SQL Server rejects a parameter the
                // procedure does not declare, and a required one that was not given.
                Param arg = args.FirstOrDefault(a => string.Equals(a.Name, procParams[i].Name, StringComparison.OrdinalIgnoreCase));
                object value = arg == null || arg.Value == null ? DBNull.Value : arg.Value;
                if (procParams[i].Mode == "IN")
                {
                    callArgs.Add("@a" + i);
                    call.Parameters.AddWithValue("@a" + i, value);
                }
                else
                {
                    callArgs.Add("@o" + i);
                    sets.Add("@o" + i + " = @a" + i);
                    setup.Parameters.AddWithValue("@a" + i, value);
                }
            }
            if (sets.Count > 0)
            {
                setup.CommandText = "SET " + string.Join(", ", sets);
                setup.ExecuteNonQuery();
            }
            call.CommandText = "CALL `" + proc.Replace("`", "") + "`(" + string.Join(", ", callArgs) + ")";
            long rows = Results(call, w, 0xFF);
            var outs = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            if (sets.Count > 0)
            {
                var names = Enumerable.Range(0, procParams.Count).Where(i => procParams[i].Mode != "IN").ToList();
                using var get = new MySqlCommand("SELECT " + string.Join(", ", names.Select(i => "@o" + i)), Db());
                using var reader = get.ExecuteReader();
                reader.Read();
                for (int k = 0; k < names.Count; k++) outs[procParams[names[k]].Name] = reader.GetValue(k);
            }
            w.Write((byte)0x79);
            w.Write(outs.TryGetValue("RETURN_VALUE", out object status) && status != DBNull.Value ? Convert.ToInt32(status) : 0);
            for (int i = 0; i < args.Count; i++)
            {
                if (!args[i].Output) continue;
                outs.TryGetValue(args[i].Name, out object value);
                w.Write((byte)0xAC);
                w.Write((ushort)i);
                BVarChar(w, "@" + args[i].Name);
                w.Write((byte)0x01);
                w.Write(0);
                w.Write((ushort)0);
                w.Write(args[i].TypeInfo);
                WriteValue(w, args[i].Type, args[i].MaxLength, args[i].TypeInfo.Length > 1 ? args[i].TypeInfo[^1] : (byte)0, value);
            }
            Done(w, 0xFE, DONE_COUNT, 0xE0, rows);
        }
        catch (MySqlException e)
        {
            Error(w, e.Message);
            Done(w, 0xFE, DONE_ERROR, 0xE0, 0);
        }
    }

    static void ReadTypeInfo(BinaryReader r, Param p)
    {
        p.Type = r.ReadByte();
        switch (p.Type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F:
                p.MaxLength = r.ReadByte();
                break;
            case 0x6A: case 0x6C:
                p.MaxLength = r.ReadByte();
                r.ReadByte();
                r.ReadByte();
                break;
            case 0xE7: case 0xA7: case 0xEF: case 0xAF:
                p.MaxLength = r.ReadUInt16();
                r.ReadBytes(5);
                break;
            case 0xA5: case 0xAD:
                p.MaxLength = r.ReadUInt16();
                break;
            default:
                // Other types, such as date, time or uniqueidentifier, throw here. This is not a
                // MySqlException, so Run logs it and closes the connection, where SQL Server would
                // accept the parameter.
                throw new NotSupportedException("Unsupported parameter type 0x" + p.Type.ToString("X2"));
        }
    }

    static object ReadValue(BinaryReader r, Param p)
    {
        byte[] bytes;
        if (p.Type >= 0xA5)
        {
            if (p.MaxLength == 0xFFFF)
            {
                if (r.ReadUInt64() == ulong.MaxValue) return null;
                var plp = new MemoryStream();
                for (int chunk = r.ReadInt32(); chunk != 0; chunk = r.ReadInt32()) plp.Write(r.ReadBytes(chunk));
                bytes = plp.ToArray();
            }
            else
            {
                int length = r.ReadUInt16();
                if (length == 0xFFFF) return null;
                bytes = r.ReadBytes(length);
            }
            if (p.Type == 0xE7 || p.Type == 0xEF) return Encoding.Unicode.GetString(bytes);
            if (p.Type == 0xA7 || p.Type == 0xAF) return Latin1.GetString(bytes);
            return bytes;
        }
        int size = r.ReadByte();
        if (size == 0) return null;
        bytes = r.ReadBytes(size);
        switch (p.Type)
        {
            case 0x26:
                return size == 1 ? bytes[0] : size == 2 ? BitConverter.ToInt16(bytes) : size == 4 ? BitConverter.ToInt32(bytes) : (object)BitConverter.ToInt64(bytes);
            case 0x68:
                return bytes[0] != 0;
            case 0x6D:
                return size == 4 ? BitConverter.ToSingle(bytes) : BitConverter.ToDouble(bytes);
            case 0x6E:
                return size == 4 ? BitConverter.ToInt32(bytes) / 10000m
                    : (((long)BitConverter.ToInt32(bytes, 0) << 32) | BitConverter.ToUInt32(bytes, 4)) / 10000m;
            case 0x6F:
                return size == 4
                    ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(bytes, 0)).AddMinutes(BitConverter.ToUInt16(bytes, 2))
                    : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(bytes, 4) / 0.3));
            default:
                var magnitude = new BigInteger(bytes.Skip(1).ToArray(), isUnsigned: true);
                decimal value = (decimal)magnitude;
                for (int i = 0; i < p.TypeInfo[^1]; i++) value /= 10;
                return bytes[0] == 1 ? value : -value;
        }
    }

    // Sends every result set of the command: COLMETADATA, ROWs, then a DONE (or DONEINPROC).
    static long Results(MySqlCommand command, BinaryWriter w, byte doneToken)
    {
        long total = 0;
        // Every row of a result set is read into memory before its COLMETADATA goes out, because
        // Describe needs the values. SQL Server streams rows as they are produced.
        using var reader = command.ExecuteReader();
        do
        {
            if (reader.FieldCount == 0) continue;
            var rows = new List<object[]>();
            while (reader.Read())
            {
                var row = new object[reader.FieldCount];
                reader.GetValues(row);
                rows.Add(row);
            }
            var columns = new List<(byte Type, int MaxLength, byte Scale)>();
            w.Write((byte)0x81);
            w.Write((ushort)reader.FieldCount);
            for (int c = 0; c < reader.FieldCount; c++)
            {
                var column = Describe(reader.GetFieldType(c), rows.Select(row => row[c]).Where(v => v != DBNull.Value));
                columns.Add(column);
                w.Write(0);
                w.Write((ushort)0x0009);
                WriteTypeInfo(w, column.Type, column.MaxLength, column.Scale);
                BVarChar(w, reader.GetName(c));
            }
            foreach (var row in rows)
            {
                w.Write((byte)0xD1);
                for (int c = 0; c < row.Length; c++) WriteValue(w, columns[c].Type, columns[c].MaxLength, columns[c].Scale, row[c]);
            }
            Done(w, doneToken, DONE_MORE | DONE_COUNT, 0xC1, rows.Count);
            total += rows.Count;
        } while (reader.NextResult());
        return total;
    }

    static (byte Type, int MaxLength, byte Scale) Describe(Type type, IEnumerable<object> values)
    {
        if (type == typeof(int) || type == typeof(ushort)) return (0x26, 4, 0);
        if (type == typeof(long) || type == typeof(uint) || type == typeof(ulong)) return (0x26, 8, 0);
        if (type == typeof(short) || type == typeof(sbyte)) return (0x26, 2, 0);
        if (type == typeof(byte)) return (0x26, 1, 0);
        if (type == typeof(bool)) return (0x68, 1, 0);
        if (type == typeof(float) || type == typeof(double)) return (0x6D, 8, 0);
        if (type == typeof(DateTime)) return (0x6F, 8, 0);
        if (type == typeof(decimal))
            return (0x6A, 17, (byte)values.Select(v => (decimal.GetBits((decimal)v)[3] >> 16) & 0xFF).DefaultIfEmpty(0).Max());
        if (type == typeof(byte[])) return (0xA5, 8000, 0);
        // Every other type becomes nvarchar. It is declared as 8000 bytes, or as max when a value
        // exceeds 4000 characters, so the declared length follows the data rather than the column,
        // as it would in SQL Server.
        return (0xE7, values.Any(v => Convert.ToString(v).Length > 4000) ? 0xFFFF : 8000, 0);
    }

    static void WriteTypeInfo(BinaryWriter w, byte type, int maxLength, byte scale)
    {
        w.Write(type);
        if (type == 0x6A)
        {
            w.Write((byte)maxLength);
            w.Write((byte)38);
            w.Write(scale);
        }
        else if (type >= 0xA5)
        {
            w.Write((ushort)maxLength);
            if (type != 0xA5) w.Write(Collation);
        }
        else
        {
            w.Write((byte)maxLength);
        }
    }

    static void WriteValue(BinaryWriter w, byte type, int maxLength, byte scale, object value)
    {
        bool isNull = value == null || value == DBNull.Value;
        if (type >= 0xA5)
        {
            byte[] bytes = isNull ? null
                : type == 0xA5 || type == 0xAD ? (byte[])value
                : type == 0xA7 || type == 0xAF ? Latin1.GetBytes(Convert.ToString(value))
                : Encoding.Unicode.GetBytes(Convert.ToString(value));
            if (maxLength == 0xFFFF)
            {
                if (isNull)
                {
                    w.Write(ulong.MaxValue);
                    return;
                }
                w.Write((ulong)bytes.Length);
                if (bytes.Length > 0)
                {
                    w.Write(bytes.Length);
                    w.Write(bytes);
                }
                w.Write(0);
                return;
            }
            w.Write(isNull ? (ushort)0xFFFF : (ushort)bytes.Length);
            if (!isNull) w.Write(bytes);
            return;
        }
        if (isNull)
        {
            w.Write((byte)0);
            return;
        }
        w.Write((byte)maxLength);
        switch (type)
        {
            case 0x26:
                long number = Convert.ToInt64(value);
                if (maxLength == 1) w.Write((byte)number);
                else if (maxLength == 2) w.Write((short)number);
                else if (maxLength == 4) w.Write((int)number);
                else w.Write(number);
                break;
            case 0x68:
                w.Write((byte)(Convert.ToBoolean(value) ? 1 : 0));
                break;
            case 0x6D:
                if (maxLength == 4) w.Write(Convert.ToSingle(value));
                else w.Write(Convert.ToDouble(value));
                break;
            case 0x6E:
                long money = (long)Math.Round(Convert.ToDecimal(value) * 10000m);
                if (maxLength == 4) w.Write((int)money);
                else
                {
                    w.Write((int)(money >> 32));
                    w.Write((uint)money);
                }
                break;
            case 0x6F:
                DateTime date = Convert.ToDateTime(value);
                w.Write((date.Date - new DateTime(1900, 1, 1)).Days);
                w.Write((uint)Math.Round(date.TimeOfDay.TotalMilliseconds * 0.3));
                break;
            default:
                decimal d = Convert.ToDecimal(value);
                int[] bits = decimal.GetBits(d);
                int have = (bits[3] >> 16) & 0xFF;
                var unscaled = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
                unscaled = have <= scale ? unscaled * BigInteger.Pow(10, scale - have) : unscaled / BigInteger.Pow(10, have - scale);
                var magnitude = new byte[maxLength - 1];
                byte[] raw = unscaled.ToByteArray(isUnsigned: true);
                Array.Copy(raw, magnitude, Math.Min(raw.Length, magnitude.Length));
                w.Write((byte)(d < 0 ? 0 : 1));
                w.Write(magnitude);
                break;
        }
    }

    static void Error(BinaryWriter w, string message)
    {
        string server = "127.0.0.1";
        w.Write((byte)0xAA);
        w.Write((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4));
        // Every MariaDB failure goes out as error number 50000, state 1, class 16, with MariaDB's
        // message as the text. SQL Server gives each error its own number and severity.
        w.Write(50000);
        w.Write((byte)1);
        w.Write((byte)16);
        w.Write((ushort)message.Length);
        w.Write(Encoding.Unicode.GetBytes(message));
        BVarChar(w, server);
        w.Write((byte)0);
        w.Write(0);
    }

    static void Done(BinaryWriter w, byte token, ushort status, ushort command, long rows)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(rows);
    }

    static void BVarChar(BinaryWriter w, string text)
    {
        w.Write((byte)text.Length);
        w.Write(Encoding.Unicode.GetBytes(text));
    }

    static byte[] BigEndian(ushort value)
    {
        return new[] { (byte)(value >> 8), (byte)value };
    }
}
