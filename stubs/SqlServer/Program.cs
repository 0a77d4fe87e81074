// Stand-in for Microsoft SQL Server, which cannot be had on this machine: a small TDS 7.4 server on
// 127.0.0.1 that lets System.Data.SqlClient connect unchanged and hands every statement to
// PostgreSQL through Npgsql. The login's Initial Catalog names the PostgreSQL database.
// It serves only what the callers use: PRELOGIN without encryption, LOGIN7, SQL batches, RPC calls
// of stored procedures (PostgreSQL functions) and of sp_executesql, result sets, output
// parameters, row counts, errors, and the key information of SET FMTONLY / SET NO_BROWSETABLE.
// Usage: SqlServer <port> [Npgsql connection string without the database]
using System.Data;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn;

static class Program
{
    static async Task Main(string[] args)
    {
        int port = int.Parse(args[0]);
        string pg = args.Length > 1 ? args[1] : "Host=/var/run/postgresql";
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
        while (true)
        {
            var client = await listener.AcceptTcpClientAsync();
            _ = Task.Run(() => new Session(client, pg).Run());
        }
    }
}

sealed class Param
{
    public string Name;
    public bool Output;
    public TdsType Type;
    public object Value;
}

sealed class Session(TcpClient client, string pgBase)
{
    const byte Batch = 0x01, Rpc = 0x03, Reply = 0x04, Attention = 0x06, Login = 0x10, TransactionManager = 0x0E, PreLogin = 0x12;

    readonly NetworkStream net = client.GetStream();
    NpgsqlConnection pg;
    int packetSize = 4096;
    bool fmtOnly, browse;

    public void Run()
    {
        try
        {
            using (client)
            using (pg)
            {
                while (true)
                {
                    var (type, status, data) = ReadMessage();
                    if (type == 0) return;
                    // Only these two options go back to off here, while SQL Server's connection
                    // reset also drops the session's temporary tables, rolls back open
                    // transactions and restores every session setting; the PostgreSQL connection
                    // keeps its state across pooled uses.
                    if ((status & 0x08) != 0) fmtOnly = browse = false;   // RESETCONNECTION
                    var w = new TdsWriter();
                    switch (type)
                    {
                        case PreLogin: Send(PreLoginReply()); continue;
                        case Login: DoLogin(data, w); break;
                        case Batch: DoBatch(data, w); break;
                        case Rpc: DoRpc(data, w); break;
                        case Attention: w.DoneToken(TdsWriter.Done, TdsWriter.Attention, 0); break;
                        // A transaction manager request gets a bare DONE here: no PostgreSQL
                        // transaction is begun, committed or rolled back and no transaction
                        // descriptor is returned, unlike SQL Server, which acts on the request and
                        // answers with an ENVCHANGE.
                        case TransactionManager: w.DoneToken(TdsWriter.Done, 0, 0); break;
                        default: w.ErrorToken($"TDS message type {type} is not served"); w.DoneToken(TdsWriter.Done, TdsWriter.Error, 0); break;
                    }
                    Send(w.Stream.ToArray());
                }
            }
        }
        catch (IOException) { }
        catch (Exception ex) { Console.Error.WriteLine(ex); }
    }

    (byte, byte, byte[]) ReadMessage()
    {
        var body = new MemoryStream();
        var header = new byte[8];
        byte type = 0, status;
        do
        {
            if (!ReadExactly(header)) return (0, 0, null);
            type = header[0]; status = header[1];
            var part = new byte[(header[2] << 8 | header[3]) - 8];
            if (!ReadExactly(part)) return (0, 0, null);
            body.Write(part);
        } while ((status & 0x01) == 0);
        return (type, header[1], body.ToArray());
    }

    bool ReadExactly(byte[] buffer)
    {
        try { net.ReadExactly(buffer); return true; }
        catch (EndOfStreamException) { return false; }
    }

    void Send(byte[] data)
    {
        int max = packetSize - 8, id = 1, pos = 0;
        do
        {
            int n = Math.Min(max, data.Length - pos);
            bool last = pos + n >= data.Length;
            var packet = new byte[n + 8];
            packet[0] = Reply; packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((n + 8) >> 8); packet[3] = (byte)(n + 8); packet[6] = (byte)id++;
            Array.Copy(data, pos, packet, 8, n);
            net.Write(packet);
            pos += n;
        } while (pos < data.Length);
    }

    static byte[] PreLoginReply()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off), terminator
        byte[][] values = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0 } };
        byte[] tokens = { 0, 1, 2, 4 };
        var w = new TdsWriter();
        int offset = tokens.Length * 5 + 1;
        for (int i = 0; i < tokens.Length; i++)
        {
            w.U8(tokens[i]);
            w.U8((byte)(offset >> 8)); w.U8((byte)offset);
            w.U8(0); w.U8((byte)values[i].Length);
            offset += values[i].Length;
        }
        w.U8(0xFF);
        foreach (var v in values) w.Bytes(v);
        return w.Stream.ToArray();
    }

    void DoLogin(byte[] data, TdsWriter w)
    {
        var r = new TdsReader(data, 8);
        // Only the packet size and the database are read from LOGIN7; user name and password are
        // not checked, unlike SQL Server, which refuses a login with wrong credentials.
        packetSize = (int)r.U32();
        r.Pos = 68;
        int dbOffset = r.U16(), dbLength = r.U16();
        r.Pos = dbOffset;
        string database = r.Chars(dbLength);
        try
        {
            // Every login gets a connection of its own, as every login to SQL Server gets a session.
            pg = new NpgsqlConnection(new NpgsqlConnectionStringBuilder(pgBase) { Database = database, Pooling = false }.ConnectionString);
            pg.Open();
        }
        catch (Exception ex)
        {
            w.ErrorToken($"Cannot open database \"{database}\": {ex.Message}");
            w.DoneToken(TdsWriter.Done, TdsWriter.Error, 0);
            return;
        }
        w.EnvChange(1, database, "master");
        w.Sized(0xE3, e => { e.U8(7); e.U8(5); e.Bytes(TdsType.Collation); e.U8(0); });
        w.EnvChange(4, packetSize.ToString(), packetSize.ToString());
        w.Sized(0xAD, e =>
        {
            e.U8(1); e.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            e.BVarChar("Microsoft SQL Server"); e.Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
        });
        w.DoneToken(TdsWriter.Done, 0, 0);
    }

    static int SkipAllHeaders(byte[] data) => BitConverter.ToInt32(data, 0);

    static readonly Regex SetOption = new(@"\bSET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", RegexOptions.IgnoreCase);

    void DoBatch(byte[] data, TdsWriter w)
    {
        int start = SkipAllHeaders(data);
        try
        {
            Execute(Encoding.Unicode.GetString(data, start, data.Length - start), new List<Param>(), w, TdsWriter.Done);
            w.DoneToken(TdsWriter.Done, 0, 0);
        }
        catch (Exception ex)
        {
            w.ErrorToken(ex.Message);
            w.DoneToken(TdsWriter.Done, TdsWriter.Error, 0);
        }
    }

    void DoRpc(byte[] data, TdsWriter w)
    {
        var r = new TdsReader(data, SkipAllHeaders(data));
        int nameLength = r.U16();
        // A call by any other procedure id, such as sp_prepexec, gets an empty name here and fails
        // in PostgreSQL, while SQL Server runs each of its system procedures called by id.
        string proc = nameLength == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "") : r.Chars(nameLength);
        r.U16();
        var ps = new List<Param>();
        while (!r.AtEnd)
        {
            var p = new Param { Name = r.BVarChar(), Output = (r.U8() & 0x01) != 0 };
            p.Type = TdsType.Read(r);
            p.Value = p.Type.ReadValue(r);
            ps.Add(p);
        }
        try
        {
            if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                // Options set inside sp_executesql end with it, as in SQL Server.
                var (savedFmtOnly, savedBrowse) = (fmtOnly, browse);
                try { Execute((string)ps[0].Value, ps.Skip(2).ToList(), w, TdsWriter.DoneInProc); }
                finally { (fmtOnly, browse) = (savedFmtOnly, savedBrowse); }
            }
            else
                CallProcedure(proc, ps, w);
            // The return status is always 0 here, where SQL Server sends the value the procedure
            // returns.
            w.U8(0x79); w.U32(0);
            for (int i = 0; i < ps.Count; i++)
            {
                if (!ps[i].Output) continue;
                var p = ps[i];
                w.U8(0xAC); w.U16((ushort)i); w.BVarChar(p.Name); w.U8(1); w.U32(0); w.U16(0x01);
                p.Type.WriteInfo(w);
                p.Type.WriteValue(w, p.Value);
            }
            w.DoneToken(TdsWriter.DoneProc, 0, 0);
        }
        catch (Exception ex)
        {
            w.ErrorToken(ex.Message);
            w.DoneToken(TdsWriter.DoneProc, TdsWriter.Error, 0);
        }
    }

    /// <summary>
    /// Brackets are removed everywhere in the text, string literals included, and nothing else of
    /// T-SQL is translated, so statements reach PostgreSQL in its own dialect; SQL Server keeps
    /// brackets inside literals and runs T-SQL such as TOP.
    /// </summary>
    static string Unquote(string sql) => Regex.Replace(sql, @"\[([^\]]*)\]", "$1");

    NpgsqlCommand Command(string sql, IEnumerable<Param> ps)
    {
        var cmd = new NpgsqlCommand(sql, pg);
        foreach (var p in ps)
        {
            // SqlClient sends an untyped NULL as nvarchar; SQL Server converts it to any type.
            var parameter = p.Value is DBNull && p.Type.HasCollation
                ? new NpgsqlParameter { ParameterName = p.Name.TrimStart('@') }
                : new NpgsqlParameter(p.Name.TrimStart('@'), DbType(p.Type));
            parameter.Value = p.Value;
            cmd.Parameters.Add(parameter);
        }
        return cmd;
    }

    static NpgsqlDbType DbType(TdsType t) => t.Type switch
    {
        TdsType.IntN => t.Length == 8 ? NpgsqlDbType.Bigint : NpgsqlDbType.Integer,
        TdsType.BitN => NpgsqlDbType.Boolean,
        TdsType.FltN => NpgsqlDbType.Double,
        TdsType.DateTimeN => NpgsqlDbType.Timestamp,
        TdsType.VarBinary => NpgsqlDbType.Bytea,
        _ => NpgsqlDbType.Text,
    };

    /// <summary>
    /// Runs SQL text, with its SET FMTONLY / NO_BROWSETABLE options, and writes its result sets
    /// and row counts; the caller writes the final DONE.
    /// </summary>
    void Execute(string sql, List<Param> ps, TdsWriter w, byte doneToken)
    {
        int pos = 0;
        foreach (Match m in SetOption.Matches(sql))
        {
            ExecuteStatements(sql[pos..m.Index], ps, w, doneToken);
            bool on = m.Groups[2].Value.Equals("ON", StringComparison.OrdinalIgnoreCase);
            if (m.Groups[1].Value.Equals("FMTONLY", StringComparison.OrdinalIgnoreCase)) fmtOnly = on; else browse = on;
            pos = m.Index + m.Length;
        }
        ExecuteStatements(sql[pos..], ps, w, doneToken);
    }

    void ExecuteStatements(string sql, List<Param> ps, TdsWriter w, byte doneToken)
    {
        sql = Unquote(sql);
        if (sql.Trim().Trim(';').Trim().Length == 0) return;
        using var cmd = Command(sql, ps);
        var behavior = (fmtOnly ? CommandBehavior.SchemaOnly : CommandBehavior.Default) | (browse ? CommandBehavior.KeyInfo : 0);
        bool results = false;
        long affected;
        using (var reader = cmd.ExecuteReader(behavior))
        {
            do
            {
                if (reader.FieldCount == 0) continue;
                results = true;
                var types = WriteMetadata(reader, w, Enumerable.Range(0, reader.FieldCount).ToList());
                long rows = 0;
                while (!fmtOnly && reader.Read())
                {
                    w.U8(0xD1);
                    for (int i = 0; i < types.Count; i++) types[i].WriteValue(w, reader.GetValue(i));
                    rows++;
                }
                w.DoneToken(doneToken, (ushort)(TdsWriter.More | TdsWriter.Count), rows);
            } while (reader.NextResult());
            affected = reader.RecordsAffected;
        }
        if (!results || affected > 0)
            w.DoneToken(doneToken, (ushort)(TdsWriter.More | (affected >= 0 ? TdsWriter.Count : 0)), affected);
    }

    /// <summary>
    /// COLMETADATA for the given columns and, in browse mode, TABNAME and COLINFO with the base
    /// tables and the primary key columns.
    /// </summary>
    List<TdsType> WriteMetadata(NpgsqlDataReader reader, TdsWriter w, List<int> columns)
    {
        var schema = browse ? reader.GetColumnSchema() : null;
        var types = columns.Select(i => TdsType.ForColumn(reader.GetFieldType(i))).ToList();
        w.U8(0x81); w.U16((ushort)columns.Count);
        for (int c = 0; c < columns.Count; c++)
        {
            bool key = schema?[columns[c]].IsKey == true;
            w.U32(0); w.U16((ushort)(key ? 0x08 : 0x09));   // updatability unknown, nullable unless key
            types[c].WriteInfo(w);
            w.BVarChar(reader.GetName(columns[c]));
        }
        if (schema == null) return types;
        var tables = columns.Select(i => schema[i].BaseTableName).Where(t => t != null).Distinct().ToList();
        w.Sized(0xA4, t =>
        {
            foreach (var table in tables) { t.U8(1); t.USVarChar(table); }
        });
        w.Sized(0xA5, t =>
        {
            for (int c = 0; c < columns.Count; c++)
            {
                var col = schema[columns[c]];
                int table = col.BaseTableName == null ? 0 : tables.IndexOf(col.BaseTableName) + 1;
                t.U8((byte)(c + 1)); t.U8((byte)table);
                t.U8((byte)((table == 0 ? 0x04 : 0) | (col.IsKey == true ? 0x08 : 0)));
            }
        });
        return types;
    }

    /// <summary>
    /// A stored procedure is a PostgreSQL function called with its input parameters by name. Each
    /// output parameter takes the column of its name from the first row; the other columns, if
    /// any, are the result set. A column of type refcursor is not sent: the rows of the cursor that
    /// it names are a result set, so a function can set output parameters also when it has no rows.
    /// </summary>
    void CallProcedure(string proc, List<Param> ps, TdsWriter w)
    {
        var inputs = ps.Where(p => !p.Output).ToList();
        string sql = $"select * from {Unquote(proc)}({string.Join(", ", inputs.Select(p => $"{p.Name.TrimStart('@')} => {p.Name}"))})";
        using var transaction = pg.BeginTransaction();   // the function's cursors live until it ends
        using var cmd = Command(sql, inputs);
        using var reader = cmd.ExecuteReader();
        var outputs = ps.Where(p => p.Output).ToList();
        var outputColumns = outputs.Select(p => Enumerable.Range(0, reader.FieldCount)
            .FirstOrDefault(i => p.Name.TrimStart('@').Equals(reader.GetName(i), StringComparison.OrdinalIgnoreCase), -1)).ToList();
        var cursorColumns = Enumerable.Range(0, reader.FieldCount).Where(i => reader.GetDataTypeName(i) == "refcursor").ToList();
        var columns = Enumerable.Range(0, reader.FieldCount)
            .Where(i => reader.GetDataTypeName(i) != "void" && !outputColumns.Contains(i) && !cursorColumns.Contains(i)).ToList();
        var types = columns.Count > 0 ? WriteMetadata(reader, w, columns) : null;
        foreach (var p in outputs) p.Value = DBNull.Value;
        var cursors = new List<string>();
        long rows = 0;
        while (reader.Read())
        {
            if (rows == 0)
            {
                for (int o = 0; o < outputs.Count; o++)
                    if (outputColumns[o] >= 0) outputs[o].Value = reader.GetValue(outputColumns[o]);
                cursors.AddRange(cursorColumns.Select(reader.GetString));
            }
            if (types != null)
            {
                w.U8(0xD1);
                for (int c = 0; c < columns.Count; c++) types[c].WriteValue(w, reader.GetValue(columns[c]));
            }
            rows++;
        }
        if (types != null) w.DoneToken(TdsWriter.DoneInProc, (ushort)(TdsWriter.More | TdsWriter.Count), rows);
        reader.Close();
        foreach (var cursor in cursors) ExecuteStatements($"fetch all from \"{cursor}\"", new List<Param>(), w, TdsWriter.DoneInProc);
        transaction.Commit();
    }
}
