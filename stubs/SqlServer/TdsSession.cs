// Stand-in for SQL Server: one client connection of the TDS stand-in (see Program.cs). Reads the
// client's messages, runs them on the connection's SQLite database and writes the TDS tokens back.
using System.Globalization;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public sealed class TdsSession
{
    const byte PktSqlBatch = 0x01, PktRpc = 0x03, PktReply = 0x04, PktAttention = 0x06, PktLogin7 = 0x10, PktPrelogin = 0x12;
    const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;
    const ushort CmdSelect = 0xC1;

    static readonly Regex BackupRx = new(@"^\s*BACKUP\s+DATABASE\s+\[(?<db>(?:[^\]]|\]\])+)\]\s+TO\s+DISK\s*=\s*N?'(?<path>(?:[^']|'')*)'",
        RegexOptions.IgnoreCase | RegexOptions.Singleline);
    static readonly Regex VersionRx = new(@"^\s*SELECT\s+@@VERSION\s*;?\s*$", RegexOptions.IgnoreCase);
    static readonly Regex DboRx = new(@"\bdbo\.", RegexOptions.IgnoreCase);

    readonly TcpClient _client;
    readonly NetworkStream _stream;
    readonly string _dataDir;
    int _packetSize = 4096;
    string _database = "master";
    SqliteConnection _db;

    public TdsSession(TcpClient client, string dataDir)
    {
        _client = client;
        _stream = client.GetStream();
        _dataDir = dataDir;
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, payload) = ReadMessage();
                if (payload == null) break;
                switch (type)
                {
                    case PktPrelogin: Send(PreloginReply()); break;
                    case PktLogin7: Send(Login(payload)); break;
                    case PktSqlBatch: Send(Batch(payload)); break;
                    case PktRpc: Send(Rpc(payload)); break;
                    case PktAttention: Send(Done(DoneAttn, 0, 0)); break;
                    default: Send(Error(50000, $"Unsupported TDS packet type 0x{type:X2}", 16)); break;
                }
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally
        {
            _db?.Dispose();
            _client.Dispose();
        }
    }

    // ---- packets ----

    (byte, byte[]) ReadMessage()
    {
        var body = new MemoryStream();
        byte type = 0;
        var header = new byte[8];
        while (true)
        {
            if (!ReadExactly(header)) return (0, null);
            type = header[0];
            int length = (header[2] << 8) | header[3];
            var data = new byte[length - 8];
            if (!ReadExactly(data)) return (0, null);
            body.Write(data);
            if ((header[1] & 0x01) != 0) return (type, body.ToArray());
        }
    }

    bool ReadExactly(byte[] buffer)
    {
        int read = 0;
        while (read < buffer.Length)
        {
            int n = _stream.Read(buffer, read, buffer.Length - read);
            if (n == 0) return false;
            read += n;
        }
        return true;
    }

    void Send(byte[] message)
    {
        int chunk = _packetSize - 8;
        int offset = 0;
        byte packetId = 1;
        do
        {
            int len = Math.Min(chunk, message.Length - offset);
            bool last = offset + len >= message.Length;
            var packet = new byte[len + 8];
            packet[0] = PktReply;
            packet[1] = (byte)(last ? 0x01 : 0x00);
            packet[2] = (byte)((len + 8) >> 8);
            packet[3] = (byte)((len + 8) & 0xFF);
            packet[6] = packetId++;
            Buffer.BlockCopy(message, offset, packet, 8, len);
            _stream.Write(packet);
            offset += len;
        } while (offset < message.Length);
        _stream.Flush();
    }

    // ---- login ----

    static byte[] PreloginReply()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator.
        var options = new (byte token, byte[] data)[]
        {
            (0x00, new byte[] { 16, 0, 0, 0, 0, 0 }),
            (0x01, new byte[] { 0x02 }),
            (0x02, new byte[] { 0x00 }),
            (0x03, Array.Empty<byte>()),
            (0x04, new byte[] { 0x00 }),
        };
        var ms = new MemoryStream();
        int offset = options.Length * 5 + 1;
        foreach (var (token, data) in options)
        {
            ms.WriteByte(token);
            ms.WriteByte((byte)(offset >> 8)); ms.WriteByte((byte)offset);
            ms.WriteByte((byte)(data.Length >> 8)); ms.WriteByte((byte)data.Length);
            offset += data.Length;
        }
        ms.WriteByte(0xFF);
        foreach (var (_, data) in options) ms.Write(data);
        return ms.ToArray();
    }

    byte[] Login(byte[] p)
    {
        int requested = BitConverter.ToInt32(p, 8);
        string Field(int at) => Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, at), BitConverter.ToUInt16(p, at + 2) * 2);
        // Only the user name and database are read, so the password is never checked, whereas SQL
        // Server refuses a wrong one with error 18456.
        string user = Field(40);
        string database = Field(68);
        var w = new TokenWriter();
        if (user.Length == 0)
        {
            w.Error(18456, "Login failed: the stand-in accepts SQL logins only (no integrated security).", 14);
            w.Done(DoneError, 0, 0);
            return w.ToArray();
        }
        if (database.Length > 0) _database = database;
        // Opening SQLite creates the file, so any database name logs in and starts empty, whereas
        // SQL Server fails the login for a database that does not exist.
        _db = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = DatabasePath(_database) }.ToString());
        _db.Open();
        if (requested >= 512 && requested <= 32767) _packetSize = requested;

        w.EnvChange(1, _database, "master");
        w.EnvChangeCollation();
        w.EnvChange(4, _packetSize.ToString(CultureInfo.InvariantCulture), "4096");
        // LOGINACK: interface T-SQL, TDS 7.4, program name and version.
        var ack = new TokenWriter();
        ack.Byte(1);
        ack.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        ack.BVarChar("SQLite stand-in");
        ack.Bytes(new byte[] { 16, 0, 0, 0 });
        w.Byte(0xAD); w.UShort((ushort)ack.Length); w.Bytes(ack.ToArray());
        w.Done(0, 0, 0);
        return w.ToArray();
    }

    string DatabasePath(string name)
    {
        foreach (var c in Path.GetInvalidFileNameChars()) name = name.Replace(c, '_');
        return Path.Combine(_dataDir, name.ToLowerInvariant() + ".db");
    }

    // ---- requests ----

    byte[] Batch(byte[] p)
    {
        int start = (int)BitConverter.ToUInt32(p, 0);
        return Execute(Encoding.Unicode.GetString(p, start, p.Length - start), new List<SqliteParameter>());
    }

    byte[] Rpc(byte[] p)
    {
        var r = new TdsReader(p, (int)BitConverter.ToUInt32(p, 0));
        ushort nameLen = r.UShort();
        string proc = nameLen == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "?") : r.Unicode(nameLen);
        r.UShort(); // option flags
        var values = new List<(string name, object value)>();
        while (!r.End)
        {
            string name = r.Unicode(r.Byte());
            r.Byte(); // status flags
            values.Add((name, r.TypedValue()));
        }
        if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0)
            return Error(50000, $"The stand-in runs only sp_executesql, not {proc}.", 16);
        // The second value, the declaration list, is skipped, so parameters take their types from
        // the values sent rather than from the declarations as in SQL Server.
        var parameters = values.Skip(2).Select(v => new SqliteParameter(v.name, v.value ?? DBNull.Value)).ToList();
        return Execute(Convert.ToString(values[0].value, CultureInfo.InvariantCulture), parameters);
    }

    byte[] Execute(string sql, List<SqliteParameter> parameters)
    {
        if (_db == null) return Error(50000, "Not logged in.", 16);
        var w = new TokenWriter();
        if (VersionRx.IsMatch(sql))
        {
            var version = $"SQL Server stand-in on SQLite {_db.ServerVersion}";
            w.Result(new[] { "" }, new[] { ColumnKind.Text }, new List<object[]> { new object[] { version } });
            w.Done(DoneCount, CmdSelect, 1);
            return w.ToArray();
        }
        var backup = BackupRx.Match(sql);
        if (backup.Success)
        {
            try
            {
                // The target becomes a SQLite copy and is replaced if present, whereas SQL Server
                // writes its own backup format and by default appends to an existing file.
                var target = backup.Groups["path"].Value.Replace("''", "'").Replace('\\', '/');
                using var source = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = DatabasePath(backup.Groups["db"].Value.Replace("]]", "]")), Mode = SqliteOpenMode.ReadOnly }.ToString());
                source.Open();
                if (File.Exists(target)) File.Delete(target);
                using var copy = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = target, Pooling = false }.ToString());
                copy.Open();
                source.BackupDatabase(copy);
                w.Done(0, 0, 0);
            }
            catch (Exception ex)
            {
                w.Error(3201, "BACKUP DATABASE failed: " + ex.Message, 16);
                w.Done(DoneError, 0, 0);
            }
            return w.ToArray();
        }
        try
        {
            using var cmd = _db.CreateCommand();
            // The text runs as SQLite SQL with only dbo. removed, so T-SQL that SQLite does not
            // know fails here though SQL Server would run it.
            cmd.CommandText = DboRx.Replace(sql, "");
            cmd.Parameters.AddRange(parameters);
            using var reader = cmd.ExecuteReader();
            do
            {
                if (reader.FieldCount == 0) continue;
                var names = new string[reader.FieldCount];
                var rows = new List<object[]>();
                for (int i = 0; i < names.Length; i++) names[i] = reader.GetName(i);
                while (reader.Read())
                {
                    var row = new object[names.Length];
                    for (int i = 0; i < row.Length; i++) row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                    rows.Add(row);
                }
                var kinds = new ColumnKind[names.Length];
                // Types come from the values, and the declared type is used only when all are
                // null, whereas SQL Server always reports the declared type.
                for (int i = 0; i < kinds.Length; i++) kinds[i] = KindOf(rows, i, reader.GetDataTypeName(i));
                w.Result(names, kinds, rows);
                w.Done(DoneCount | DoneMore, CmdSelect, rows.Count);
            } while (reader.NextResult());
            int affected = reader.RecordsAffected;
            w.Done(affected >= 0 ? DoneCount : (ushort)0, 0, Math.Max(affected, 0));
        }
        catch (SqliteException ex)
        {
            // Only SQLite's generic error maps to a SQL Server number (102); others become 50000
            // plus the SQLite code.
            w.Error(ex.SqliteErrorCode == 1 ? 102 : 50000 + ex.SqliteErrorCode, ex.Message, 16);
            w.Done(DoneError, 0, 0);
        }
        return w.ToArray();
    }

    static ColumnKind KindOf(List<object[]> rows, int column, string declared)
    {
        bool any = false, allInteger = true, allNumber = true;
        foreach (var row in rows)
        {
            var v = row[column];
            if (v == null) continue;
            any = true;
            if (v is not long) allInteger = false;
            if (v is not long && v is not double) allNumber = false;
        }
        if (any) return allInteger ? ColumnKind.Integer : allNumber ? ColumnKind.Real : ColumnKind.Text;
        declared = (declared ?? "").ToUpperInvariant();
        if (declared.Contains("INT")) return ColumnKind.Integer;
        if (declared.Contains("REAL") || declared.Contains("FLOA") || declared.Contains("DOUB") || declared.Contains("NUM") || declared.Contains("DEC")) return ColumnKind.Real;
        return ColumnKind.Text;
    }

    static byte[] Error(int number, string message, byte severity)
    {
        var w = new TokenWriter();
        w.Error(number, message, severity);
        w.Done(DoneError, 0, 0);
        return w.ToArray();
    }

    static byte[] Done(ushort status, ushort cmd, long count)
    {
        var w = new TokenWriter();
        w.Done(status, cmd, count);
        return w.ToArray();
    }
}
