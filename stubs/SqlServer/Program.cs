// Stand-in for SQL Server, which can't run here. It listens on 127.0.0.1 at the port given on its
// command line and speaks as much of the TDS protocol as Mono's System.Data.SqlClient needs for what
// the project sends: no encryption, any SQL login let in. Every statement goes to SQLite on the
// database file given on its command line, so each answer is computed by SQLite from what was sent.
// Stored procedures are kept in that file too, in the table tds_procedures.
// Usage: SqlServer <port> <database file>
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServer;

/// <summary>A TDS type: INTN, FLTN and BITN with their value length; NVARCHAR and VARCHAR with their
/// maximum length in bytes, 0xFFFF meaning PLP.</summary>
record TdsType(byte Code, int Length);

record Parameter(string Name, bool Output, TdsType Type, object? Value);

class Program
{
    static void Main(string[] args)
    {
        string database = new SqliteConnectionStringBuilder { DataSource = args[1] }.ToString();
        using (var db = new SqliteConnection(database))
        {
            db.Open();
            using var create = db.CreateCommand();
            create.CommandText = "CREATE TABLE IF NOT EXISTS tds_procedures (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)";
            create.ExecuteNonQuery();
        }
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + args[0]);
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new Session(client, database).Run()) { IsBackground = true }.Start();
        }
    }
}

/// <summary>One client connection, with its own SQLite connection so that SCOPE_IDENTITY() is its own.</summary>
class Session
{
    const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
    const RegexOptions Text = RegexOptions.IgnoreCase | RegexOptions.Singleline;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly SqliteConnection db;
    readonly MemoryStream reply = new();
    readonly BinaryWriter w;
    byte packetId;

    public Session(TcpClient client, string database)
    {
        this.client = client;
        stream = client.GetStream();
        db = new SqliteConnection(database);
        w = new BinaryWriter(reply);
    }

    public void Run()
    {
        try
        {
            db.Open();
            while (true)
            {
                byte[] message = ReadMessage(out byte type);
                // Whatever options the client offers, the prelogin answer is the same fixed bytes,
                // whereas SQL Server builds its answer from what the client sent.
                if (type == 0x12) w.Write(new byte[] { 0x01, 0x00, 0x06, 0x00, 0x01, 0xFF, 0x02 });
                else if (type == 0x10) Login();
                else if (type == 0x01) Batch(message);
                else if (type == 0x03) Rpc(message);
                else continue;
                Send();
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
        finally
        {
            db.Dispose();
            client.Close();
        }
    }

    /// <summary>Reads packets up to the one marked last, and returns their payloads joined.</summary>
    byte[] ReadMessage(out byte type)
    {
        var payload = new MemoryStream();
        byte[] header = new byte[8];
        do
        {
            stream.ReadExactly(header);
            byte[] data = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(data);
            payload.Write(data);
        } while ((header[1] & 0x01) == 0);
        type = header[0];
        return payload.ToArray();
    }

    /// <summary>Sends the reply built so far in packets of at most 4096 bytes.</summary>
    void Send()
    {
        byte[] data = reply.ToArray();
        int offset = 0;
        do
        {
            int length = Math.Min(4088, data.Length - offset);
            byte status = (byte)(offset + length == data.Length ? 1 : 0);
            stream.Write(new byte[] { 0x04, status, (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0, packetId++, 0 });
            stream.Write(data, offset, length);
            offset += length;
        } while (offset < data.Length);
        reply.SetLength(0);
    }

    void Login()
    {
        // The login message is never read, so the database it names is ignored too, whereas SQL
        // Server opens that database for the session.
        w.Write(new byte[] { 0xE3, 0x08, 0x00, 0x07, 0x05 });
        w.Write(Collation);
        w.Write((byte)0x00);
        const string program = "SQL Server stand-in";
        w.Write((byte)0xAD);
        w.Write((ushort)(1 + 4 + 1 + 2 * program.Length + 4));
        w.Write(new byte[] { 0x01, 0x74, 0x00, 0x00, 0x04 });
        BVarChar(program);
        w.Write(new byte[] { 16, 0, 0, 0 });
        WriteDone(Done, 0, 0, 0);
    }

    void Batch(byte[] message)
    {
        int headers = BitConverter.ToInt32(message, 0);
        string sql = Encoding.Unicode.GetString(message, headers, message.Length - headers);
        Answer(Done, () =>
        {
            Match create = Regex.Match(sql, @"^\s*CREATE\s+PROC(?:EDURE)?\s+([\w.\[\]]+).*?\bAS\b(.*)$", Text);
            Match drop = Regex.Match(sql, @"^\s*DROP\s+PROC(?:EDURE)?\s+(?:IF\s+EXISTS\s+)?([\w.\[\]]+)\s*;?\s*$", Text);
            // The text after AS is stored unparsed, replacing any procedure of the same name, and
            // the parameter list with its defaults is skipped; SQL Server parses the body at once
            // and refuses a name already in use.
            if (create.Success)
                Execute("INSERT OR REPLACE INTO tds_procedures (name, body) VALUES (@name, @body)", new() { ["@name"] = create.Groups[1].Value, ["@body"] = create.Groups[2].Value }, Done);
            else if (drop.Success)
                Execute("DELETE FROM tds_procedures WHERE name = @name", new() { ["@name"] = drop.Groups[1].Value }, Done);
            else Execute(sql, new Dictionary<string, object?>(), Done);
        });
    }

    /// <summary>Runs an RPC: sp_executesql (procedure id 10) or a stored procedure by name.</summary>
    void Rpc(byte[] message)
    {
        var r = new BinaryReader(new MemoryStream(message));
        r.ReadBytes(r.ReadInt32() - 4);
        int nameLength = r.ReadUInt16();
        string? procedure = nameLength == 0xFFFF ? null : Encoding.Unicode.GetString(r.ReadBytes(2 * nameLength));
        if (procedure == null) r.ReadUInt16();
        r.ReadUInt16();
        var parameters = new List<Parameter>();
        while (r.BaseStream.Position < message.Length)
        {
            string name = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()));
            bool output = (r.ReadByte() & 0x01) != 0;
            TdsType type = ReadType(r);
            parameters.Add(new Parameter(name, output, type, ReadValue(r, type)));
        }
        var vars = new Dictionary<string, object?>(StringComparer.OrdinalIgnoreCase);
        // The statement and its parameter declarations are left out of the variables, and the
        // declarations are not checked against the values sent, unlike SQL Server, which checks
        // them.
        foreach (Parameter p in parameters.Skip(procedure == null ? 2 : 0))
            vars[p.Name] = p.Value;
        Answer(DoneProc, () =>
        {
            if (procedure == null)
            {
                Execute((string)parameters[0].Value!, vars, DoneInProc);
                return;
            }
            object? body = Scalar("SELECT body FROM tds_procedures WHERE name = @name", new() { ["@name"] = procedure });
            if (body == null) throw new InvalidOperationException("Could not find stored procedure '" + procedure + "'.");
            int status = RunProcedure((string)body, vars);
            w.Write((byte)0x79);
            w.Write(status);
            for (int i = 0; i < parameters.Count; i++)
            {
                if (!parameters[i].Output) continue;
                w.Write((byte)0xAC);
                w.Write((ushort)i);
                BVarChar(parameters[i].Name);
                w.Write((byte)0x01);
                w.Write(0);
                w.Write((ushort)0x0001);
                WriteType(parameters[i].Type);
                WriteValue(parameters[i].Type, vars[parameters[i].Name]);
            }
        });
    }

    /// <summary>Runs the body's statements, split at each ';' outside quotes. SET @x = expr and
    /// SELECT @x = expr ... assign @x; RETURN expr ends it with that status (0 when none).</summary>
    int RunProcedure(string body, Dictionary<string, object?> vars)
    {
        // Any other statement, IF, WHILE, DECLARE or BEGIN among them, goes to SQLite as it stands
        // rather than being run as T-SQL.
        foreach (string part in Regex.Split(body, ";(?=(?:[^']*'[^']*')*[^']*$)"))
        {
            string statement = part.Trim();
            Match returns = Regex.Match(statement, @"^RETURN\b(.*)$", Text);
            Match assign = Regex.Match(statement, @"^(?:SET|SELECT)\s+(@\w+)\s*=(.*)$", Text);
            if (returns.Success)
                return returns.Groups[1].Value.Trim().Length == 0 ? 0 : Convert.ToInt32(Scalar("SELECT " + returns.Groups[1].Value, vars));
            if (assign.Success)
            {
                using SqliteCommand command = Command("SELECT " + assign.Groups[2].Value, vars);
                using SqliteDataReader reader = command.ExecuteReader();
                if (reader.Read()) vars[assign.Groups[1].Value] = reader.IsDBNull(0) ? null : reader.GetValue(0);
            }
            else if (statement.Length > 0) Execute(statement, vars, DoneInProc);
        }
        return 0;
    }

    /// <summary>Ends the reply with a final DONE token, after an ERROR token if the work failed.</summary>
    void Answer(byte done, Action work)
    {
        try
        {
            work();
            WriteDone(done, 0, 0, 0);
        }
        catch (Exception e)
        {
            string message = e.Message;
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 1 + 4));
            // Every failure goes out as error 50000, state 1, severity 16, with the exception's
            // message, whereas SQL Server sends the actual error's number and severity.
            w.Write(50000);
            w.Write((byte)1);
            w.Write((byte)16);
            w.Write((ushort)message.Length);
            w.Write(Encoding.Unicode.GetBytes(message));
            BVarChar("");
            BVarChar("");
            w.Write(1);
            WriteDone(done, 0x02, 0, 0);
        }
    }

    /// <summary>The T-SQL forms that SQLite reads otherwise, in SQLite's words.</summary>
    static string Translate(string sql)
    {
        sql = Regex.Replace(sql, @"\bINT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)(?:\s+NOT\s+NULL|\s+PRIMARY\s+KEY)*", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase);
        return Regex.Replace(sql, @"\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", "last_insert_rowid()", RegexOptions.IgnoreCase);
    }

    /// <summary>A command for the statement, each @name in it bound to the variable of that name.</summary>
    SqliteCommand Command(string sql, Dictionary<string, object?> vars)
    {
        SqliteCommand command = db.CreateCommand();
        command.CommandText = Translate(sql);
        foreach (Match m in Regex.Matches(command.CommandText, @"@\w+"))
            if (vars.TryGetValue(m.Value, out object? value) && !command.Parameters.Contains(m.Value))
                command.Parameters.AddWithValue(m.Value, value ?? DBNull.Value);
        return command;
    }

    object? Scalar(string sql, Dictionary<string, object?> vars)
    {
        using SqliteCommand command = Command(sql, vars);
        return command.ExecuteScalar();
    }

    /// <summary>Runs the statements and writes each result set, then the rows they changed.</summary>
    void Execute(string sql, Dictionary<string, object?> vars, byte done)
    {
        using SqliteCommand command = Command(sql, vars);
        using SqliteDataReader reader = command.ExecuteReader();
        do
        {
            if (reader.FieldCount == 0) continue;
            var rows = new List<object?[]>();
            while (reader.Read())
            {
                var row = new object?[reader.FieldCount];
                for (int i = 0; i < row.Length; i++) row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                rows.Add(row);
            }
            w.Write((byte)0x81);
            w.Write((ushort)reader.FieldCount);
            var types = new TdsType[reader.FieldCount];
            for (int i = 0; i < types.Length; i++)
            {
                types[i] = ColumnType(reader.GetDataTypeName(i), rows.Select(row => row[i]).Where(v => v != null).ToList());
                w.Write(0);
                w.Write((ushort)0x0001);
                WriteType(types[i]);
                BVarChar(reader.GetName(i));
            }
            foreach (object?[] row in rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < row.Length; i++) WriteValue(types[i], row[i]);
            }
            WriteDone(done, 0x11, 0xC1, rows.Count);
        } while (reader.NextResult());
        if (reader.RecordsAffected >= 0) WriteDone(done, 0x11, 0, reader.RecordsAffected);
    }

    /// <summary>A column's type as SQL Server would give it: BIT as BITN, BIGINT as INTN 8, another
    /// declared INT as INTN 4; else from its values: integers as INTN 8, numbers as FLTN 8, the rest
    /// as NVARCHAR.</summary>
    static TdsType ColumnType(string declared, List<object?> values)
    {
        declared = declared.ToUpperInvariant();
        if (declared == "BIT") return new TdsType(0x68, 1);
        if (declared.Contains("INT") && values.All(v => v is long)) return new TdsType(0x26, declared.Contains("BIGINT") ? 8 : 4);
        if (values.Count == 0 && (declared.Contains("REAL") || declared.Contains("FLOA") || declared.Contains("DOUB"))) return new TdsType(0x6D, 8);
        if (values.Count > 0 && values.All(v => v is long)) return new TdsType(0x26, 8);
        if (values.Count > 0 && values.All(v => v is long || v is double)) return new TdsType(0x6D, 8);
        return new TdsType(0xE7, 8000);
    }

    static TdsType ReadType(BinaryReader r)
    {
        byte code = r.ReadByte();
        switch (code)
        {
            case 0x26: case 0x6D: case 0x68:
                return new TdsType(code, r.ReadByte());
            case 0xE7: case 0xA7:
                int length = r.ReadUInt16();
                r.ReadBytes(5);
                return new TdsType(code, length);
            case 0x63:
                r.ReadInt32();
                r.ReadBytes(5);
                return new TdsType(code, 0xFFFF);
            default:
                throw new NotSupportedException("The SQL Server stand-in does not read type 0x" + code.ToString("X2"));
        }
    }

    static object? ReadValue(BinaryReader r, TdsType type)
    {
        if (type.Code == 0x26 || type.Code == 0x6D || type.Code == 0x68)
        {
            byte[] data = r.ReadBytes(r.ReadByte());
            if (data.Length == 0) return null;
            if (type.Code == 0x68) return data[0] != 0;
            if (type.Code == 0x6D) return data.Length == 8 ? BitConverter.ToDouble(data) : BitConverter.ToSingle(data);
            return data.Length switch { 1 => data[0], 2 => BitConverter.ToInt16(data), 4 => BitConverter.ToInt32(data), _ => BitConverter.ToInt64(data) };
        }
        Encoding encoding = type.Code == 0xA7 ? Encoding.Latin1 : Encoding.Unicode;
        if (type.Code == 0x63)
        {
            int length = r.ReadInt32();
            return length < 0 ? null : encoding.GetString(r.ReadBytes(length));
        }
        if (type.Length != 0xFFFF)
        {
            int length = r.ReadUInt16();
            return length == 0xFFFF ? null : encoding.GetString(r.ReadBytes(length));
        }
        if (r.ReadUInt64() == ulong.MaxValue) return null;
        var text = new MemoryStream();
        for (int chunk = r.ReadInt32(); chunk > 0; chunk = r.ReadInt32()) text.Write(r.ReadBytes(chunk));
        return encoding.GetString(text.ToArray());
    }

    void WriteType(TdsType type)
    {
        if (type.Code == 0x26 || type.Code == 0x6D || type.Code == 0x68)
        {
            w.Write(type.Code);
            w.Write((byte)type.Length);
            return;
        }
        w.Write(type.Code == 0x63 ? (byte)0xE7 : type.Code);
        w.Write((ushort)type.Length);
        w.Write(Collation);
    }

    void WriteValue(TdsType type, object? value)
    {
        if (type.Code == 0x26 || type.Code == 0x6D || type.Code == 0x68)
        {
            if (value == null)
            {
                w.Write((byte)0);
                return;
            }
            w.Write((byte)type.Length);
            if (type.Code == 0x68) w.Write(Convert.ToBoolean(value));
            else if (type.Code == 0x6D && type.Length == 8) w.Write(Convert.ToDouble(value));
            else if (type.Code == 0x6D) w.Write(Convert.ToSingle(value));
            else if (type.Length == 8) w.Write(Convert.ToInt64(value));
            else if (type.Length == 4) w.Write(Convert.ToInt32(value));
            else if (type.Length == 2) w.Write(Convert.ToInt16(value));
            else w.Write(Convert.ToByte(value));
            return;
        }
        byte[]? data = value == null ? null : (type.Code == 0xA7 ? Encoding.Latin1 : Encoding.Unicode).GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)!);
        if (type.Length != 0xFFFF)
        {
            w.Write(data == null ? (ushort)0xFFFF : (ushort)data.Length);
            if (data != null) w.Write(data);
            return;
        }
        w.Write(data == null ? ulong.MaxValue : (ulong)data.Length);
        if (data == null) return;
        if (data.Length > 0)
        {
            w.Write(data.Length);
            w.Write(data);
        }
        w.Write(0);
    }

    void WriteDone(byte token, int status, int command, long count)
    {
        w.Write(token);
        w.Write((ushort)status);
        w.Write((ushort)command);
        w.Write(count);
    }

    void BVarChar(string text)
    {
        w.Write((byte)text.Length);
        w.Write(Encoding.Unicode.GetBytes(text));
    }
}
