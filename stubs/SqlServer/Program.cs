// Replacement for SQL Server, which is not to be had here: a small TDS server on loopback that
// hands each statement to MariaDB. It speaks only what SqlClient sends for FinancialReport:
// PRELOGIN (no encryption), LOGIN7, SQL batches, RPC sp_executesql, transaction-manager requests,
// result sets and errors. "exec name a, b" runs as "CALL name(a, b)"; other SQL passes as it is.
// Usage: SqlServer <port> <MariaDB connection string; the login gives its user, password and database>
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using MySqlConnector;

var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
listener.Start();
Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + args[0]);
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => new Session(client.GetStream(), args[1]).Serve()) { IsBackground = true }.Start();
}

class Session(Stream stream, string mariaDb)
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly DateTime Epoch = new(1900, 1, 1);
    readonly MemoryStream output = new();
    BinaryWriter w;
    MySqlConnection db;
    MySqlTransaction tx;
    long transactions;

    public void Serve()
    {
        w = new BinaryWriter(output, Encoding.Unicode);
        try
        {
            while (ReadMessage(out byte type, out byte[] message))
            {
                switch (type)
                {
                    case 0x12: PreLogin(); break;
                    case 0x10: Login(message); break;
                    case 0x01: Execute(Encoding.Unicode.GetString(message[Headers(message)..]), [], 0xFD); Done(0xFD, 0, 0); break;
                    case 0x03: Rpc(message); break;
                    case 0x0E: TransactionRequest(message); break;
                    // Attention and other packet types get no answer here, whereas SQL Server
                    // acknowledges an attention with a DONE token.
                    default: continue;
                }
                Send();
            }
        }
        catch (Exception e) when (e is not IOException) { Console.WriteLine(e); }
        catch (IOException) { }
        finally { db?.Dispose(); stream.Dispose(); }
    }

    bool ReadMessage(out byte type, out byte[] message)
    {
        var all = new MemoryStream();
        var header = new byte[8];
        type = 0; message = null;
        do
        {
            if (stream.ReadAtLeast(header, 8, false) < 8) return false;
            type = header[0];
            var body = new byte[((header[2] << 8) | header[3]) - 8];
            stream.ReadExactly(body);
            all.Write(body);
        } while ((header[1] & 1) == 0);
        message = all.ToArray();
        return true;
    }

    // The answer goes out as tabular-result packets of at most 4096 bytes.
    void Send()
    {
        var data = output.ToArray();
        output.SetLength(0);
        byte id = 1;
        int at = 0;
        do
        {
            int n = Math.Min(4088, data.Length - at);
            stream.Write([0x04, (byte)(at + n == data.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0]);
            stream.Write(data, at, n);
            at += n;
        } while (at < data.Length);
    }

    static int Headers(byte[] m) => BitConverter.ToInt32(m, 0);

    void PreLogin()
    {
        // Encryption is always answered as 2 (not supported), so a client that demands encryption
        // refuses the connection, unlike with a SQL Server that offers it.
        byte[][] options = [[16, 0, 0, 0, 0, 0], [2], [0], [0]];
        byte[] tokens = [0, 1, 2, 4];
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.Write(tokens[i]);
            w.Write([(byte)(offset >> 8), (byte)offset, 0, (byte)options[i].Length]);
            offset += options[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (var o in options) w.Write(o);
    }

    void Login(byte[] m)
    {
        string Field(int at, bool password = false)
        {
            var b = m.AsSpan(BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2).ToArray();
            if (password)
                for (int i = 0; i < b.Length; i++) { b[i] ^= 0xA5; b[i] = (byte)((b[i] >> 4) | (b[i] << 4)); }
            return Encoding.Unicode.GetString(b);
        }
        string database = Field(68);
        try
        {
            // Only the user, password and database are taken from the login; the TDS version and
            // the other login fields are ignored, and MariaDB alone decides whether the login
            // succeeds.
            db = new MySqlConnection(new MySqlConnectionStringBuilder(mariaDb) { UserID = Field(40), Password = Field(44, true), Database = database }.ConnectionString);
            db.Open();
        }
        catch (MySqlException e)
        {
            Error(18456, "Login failed: " + e.Message);
            Done(0xFD, 2, 0);
            return;
        }
        Token(0xE3, b => { b.Write((byte)7); b.Write((byte)5); b.Write(Collation); b.Write((byte)0); });
        Token(0xE3, b => { b.Write((byte)1); Text(b, database); Text(b, ""); });
        Token(0xAD, b => { b.Write((byte)1); b.Write([0x74, 0, 0, 4]); Text(b, "SqlServer stand-in"); b.Write([1, 0, 0, 0]); });
        Done(0xFD, 0, 0);
    }

    void Rpc(byte[] m)
    {
        int p = Headers(m);
        int nameLength = BitConverter.ToUInt16(m, p);
        // Any procedure, by name or by id, is read the same way: parameter 0 runs as the statement
        // and parameter 1 is skipped. SQL Server would run the procedure named.
        p += nameLength == 0xFFFF ? 4 : 2 + nameLength * 2;   // sp_executesql comes as procedure id 10
        p += 2;
        var parameters = new List<(string Name, object Value)>();
        while (p < m.Length)
        {
            int n = m[p++];
            string name = Encoding.Unicode.GetString(m, p, n * 2);
            p += n * 2 + 1;
            parameters.Add((name, Value(m, ref p)));
        }
        // The statement, the declarations, then the parameters themselves.
        Execute((string)parameters[0].Value, parameters.Skip(2), 0xFF);
        w.Write((byte)0x79); w.Write(0);
        Done(0xFE, 0, 0);
    }

    static object Value(byte[] m, ref int p)
    {
        byte type = m[p++];
        switch (type)
        {
            case 0x26:
            case 0x6F:
            {
                p++;
                int length = m[p++];
                p += length;
                int at = p - length;
                if (length == 0) return null;
                if (type == 0x6F) return Epoch.AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3));
                return length switch { 1 => (object)m[at], 2 => BitConverter.ToInt16(m, at), 4 => BitConverter.ToInt32(m, at), _ => BitConverter.ToInt64(m, at) };
            }
            case 0xE7:
            {
                int max = BitConverter.ToUInt16(m, p);
                p += 7;
                if (max != 0xFFFF)
                {
                    int length = BitConverter.ToUInt16(m, p);
                    p += 2;
                    if (length == 0xFFFF) return null;
                    p += length;
                    return Encoding.Unicode.GetString(m, p - length, length);
                }
                // nvarchar(max): a total length, then chunks until one of length 0.
                if (BitConverter.ToUInt64(m, p) == ulong.MaxValue) { p += 8; return null; }
                p += 8;
                var text = new MemoryStream();
                for (int chunk; (chunk = BitConverter.ToInt32(m, p)) != 0; p += 4 + chunk) text.Write(m, p + 4, chunk);
                p += 4;
                return Encoding.Unicode.GetString(text.ToArray());
            }
            default: throw new NotSupportedException("TDS type 0x" + type.ToString("X2"));
        }
    }

    void Execute(string sql, IEnumerable<(string Name, object Value)> parameters, byte doneToken)
    {
        var exec = Regex.Match(sql, @"^\s*exec(?:ute)?\s+([\w.]+)\s*(.*?)\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        // "exec name args" becomes a MariaDB CALL with the argument text unchanged, so the
        // procedure must exist in MariaDB under the same name.
        if (exec.Success) sql = $"CALL {exec.Groups[1]}({exec.Groups[2]})";
        try
        {
            using var command = new MySqlCommand(sql, db, tx);
            foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value);
            using var reader = command.ExecuteReader();
            do
            {
                if (reader.FieldCount > 0) Done(doneToken, 0x11, Rows(reader));
            } while (reader.NextResult());
            if (reader.RecordsAffected >= 0) Done(doneToken, 0x11, reader.RecordsAffected);
        }
        catch (MySqlException e)
        {
            // The number and message are MariaDB's, passed on with state 1 and class 16 every
            // time, so a client checking SQL Server error numbers will not find them.
            Error(e.Number, e.Message);
            Done(doneToken, 0x03, 0);
        }
    }

    // Whole numbers go as bigint, dates as datetime, everything else as nvarchar(max) text.
    long Rows(MySqlDataReader r)
    {
        var kinds = new char[r.FieldCount];
        w.Write((byte)0x81); w.Write((ushort)kinds.Length);
        for (int i = 0; i < kinds.Length; i++)
        {
            var code = Type.GetTypeCode(r.GetFieldType(i));
            // Columns are described only as bigint, datetime or nvarchar(max) by their .NET type,
            // whatever type the query declared. A decimal, for example, arrives as text.
            kinds[i] = code is >= TypeCode.SByte and <= TypeCode.UInt64 ? 'i' : code == TypeCode.DateTime ? 'd' : 's';
            w.Write(0); w.Write((ushort)1);
            if (kinds[i] == 'i') w.Write([0x26, 8]);
            else if (kinds[i] == 'd') w.Write([0x6F, 8]);
            else { w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); }
            Text(w, r.GetName(i));
        }
        long rows = 0;
        for (; r.Read(); rows++)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < kinds.Length; i++)
            {
                object v = r.IsDBNull(i) ? null : r.GetValue(i);
                if (kinds[i] != 's' && v == null) w.Write((byte)0);
                else if (kinds[i] == 'i') { w.Write((byte)8); w.Write(Convert.ToInt64(v)); }
                else if (kinds[i] == 'd')
                {
                    var d = (DateTime)v;
                    w.Write((byte)8); w.Write((int)(d.Date - Epoch).TotalDays); w.Write((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3));
                }
                else if (v == null) w.Write(ulong.MaxValue);
                else
                {
                    var b = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture));
                    w.Write((ulong)b.Length);
                    if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                    w.Write(0);
                }
            }
        }
        return rows;
    }

    // Begin (5), commit (7) and rollback (8) map to MariaDB's transaction on this connection.
    void TransactionRequest(byte[] m)
    {
        int request = BitConverter.ToUInt16(m, Headers(m));
        var descriptor = BitConverter.GetBytes(request == 5 ? ++transactions : transactions);
        try
        {
            if (request == 5) tx = db.BeginTransaction();
            else if (request == 7) tx.Commit();
            else tx.Rollback();
            if (request != 5) tx = null;
        }
        catch (MySqlException e)
        {
            Error(e.Number, e.Message);
            Done(0xFD, 2, 0);
            return;
        }
        Token(0xE3, b =>
        {
            b.Write((byte)(request == 5 ? 8 : request == 7 ? 9 : 10));
            if (request == 5) { b.Write((byte)8); b.Write(descriptor); b.Write((byte)0); }
            else { b.Write((byte)0); b.Write((byte)8); b.Write(descriptor); }
        });
        Done(0xFD, 0, 0);
    }

    void Error(int number, string message) => Token(0xAA, b =>
    {
        b.Write(number); b.Write((byte)1); b.Write((byte)16);
        b.Write((ushort)message.Length); b.Write(Encoding.Unicode.GetBytes(message));
        Text(b, "SqlServer stand-in"); Text(b, ""); b.Write(0);
    });

    void Done(byte token, ushort status, long count)
    {
        w.Write(token); w.Write(status); w.Write((ushort)0); w.Write(count);
    }

    void Token(byte token, Action<BinaryWriter> body)
    {
        var part = new MemoryStream();
        body(new BinaryWriter(part));
        w.Write(token); w.Write((ushort)part.Length); w.Write(part.ToArray());
    }

    // B_VARCHAR: a length in characters, then UTF-16.
    static void Text(BinaryWriter b, string s)
    {
        b.Write((byte)s.Length); b.Write(Encoding.Unicode.GetBytes(s));
    }
}
