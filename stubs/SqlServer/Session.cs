// Stand-in for SQL Server: one client connection. PRELOGIN, TLS, LOGIN7, then SQL batches, RPCs and
// transaction requests, each handed to MariaDB through MySqlConnector on a MariaDB connection of its own.
using System.Data.Common;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using MySqlConnector;

namespace SqlServerStandIn;

sealed record Param(string Name, byte Status, TdsType Type, object Value);

sealed class Session(TcpClient tcp, X509Certificate2 cert)
{
    // PRELOGIN answer: VERSION 10.0.1600, ENCRYPTION required (so all traffic goes through TLS), INSTOPT ok, MARS off.
    static readonly byte[] PreloginAnswer =
        [0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 10, 0, 0x06, 0x40, 0, 0, 3, 0, 0];

    Stream io;
    MySqlConnection db;
    long transactionId;

    public void Run()
    {
        try
        {
            using (tcp)
            {
                var net = tcp.GetStream();
                if (Packets.Read(net).type != 0x12) return;
                Packets.Write(net, 0x04, PreloginAnswer);
                var framing = new HandshakeFraming(net);
                var tls = new SslStream(framing);
                tls.AuthenticateAsServer(cert);
                framing.Handshaking = false;
                io = tls;
                var (type, body) = Packets.Read(io);
                if (type != 0x10 || !Login(body)) return;
                while (((type, body) = Packets.Read(io)).body != null)
                {
                    var t = new Tokens();
                    try
                    {
                        switch (type)
                        {
                            case 0x01: Batch(body, t); break;
                            case 0x03: Rpc(body, t); break;
                            case 0x0E: TransactionRequest(body, t); break;
                            // An attention is only acknowledged here: each request has already run
                            // to its end before the next message is read, whereas SQL Server
                            // cancels the request that is running.
                            case 0x06: t.DoneToken(Tokens.Done, Tokens.Attention, 0, 0); break;
                            default: throw new NotSupportedException($"TDS message type 0x{type:X2}");
                        }
                    }
                    catch (Exception e) when (e is not IOException)
                    {
                        t = new Tokens();
                        t.ErrorToken(50000, 16, e.Message);
                        t.DoneToken(Tokens.Done, Tokens.Error, 0, 0);
                    }
                    Packets.Write(io, 0x04, t.ToArray());
                }
            }
        }
        catch (Exception e)
        {
            Console.Error.WriteLine($"connection closed: {e.GetType().Name}: {e.Message}");
        }
        finally
        {
            db?.Dispose();
        }
    }

    bool Login(byte[] m)
    {
        string Field(int at, bool password = false)
        {
            var b = m.AsSpan(BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2).ToArray();
            if (password)
                for (int i = 0; i < b.Length; i++) { int x = b[i] ^ 0xA5; b[i] = (byte)(x << 4 | x >> 4); }
            return Encoding.Unicode.GetString(b);
        }
        string user = Field(40), database = Field(68);
        var t = new Tokens();
        try
        {
            db = new MySqlConnection(new MySqlConnectionStringBuilder
            {
                Server = "127.0.0.1", UserID = user, Password = Field(44, true), Database = database,
                AllowUserVariables = true, ConvertZeroDateTime = true, DefaultCommandTimeout = 0,
            }.ConnectionString);
            db.Open();
            t.EnvChange(1, Tokens.BVarChar(database), Tokens.BVarChar("master"));
            t.EnvChange(7, Tokens.BVarByte(TdsType.Collation), [0]);
            t.Sized(0xAD, [1, 0x74, 0, 0, 4], Tokens.BVarChar("Microsoft SQL Server"), [10, 0, 0x06, 0x40]);
            // The packet size is always 4096 and the size asked for in LOGIN7 is ignored, whereas
            // SQL Server adopts the size the client requests.
            t.EnvChange(4, Tokens.BVarChar(Packets.Size.ToString()), Tokens.BVarChar(Packets.Size.ToString()));
            t.DoneToken(Tokens.Done, 0, 0, 0);
        }
        catch (MySqlException e)
        {
            Console.Error.WriteLine($"login of {user}: {e.Message}");
            t.ErrorToken(18456, 14, $"Login failed for user '{user}'.");
            t.DoneToken(Tokens.Done, Tokens.Error, 0, 0);
            db = null;
        }
        Packets.Write(io, 0x04, t.ToArray());
        return db != null;
    }

    void Batch(byte[] m, Tokens t)
    {
        int headers = BitConverter.ToInt32(m, 0);
        var sql = Encoding.Unicode.GetString(m, headers, m.Length - headers);
        var count = Execute(new MySqlCommand(TSql.Rewrite(sql), db), t, Tokens.Done);
        t.DoneToken(Tokens.Done, count == null ? Tokens.Error : count >= 0 ? Tokens.Count : (ushort)0, 0, Math.Max(count ?? 0, 0));
    }

    /// <summary>Sends the result sets of a command; returns the rows it affected (-1: none counted), null on error.</summary>
    static long? Execute(MySqlCommand cmd, Tokens t, byte done, string proc = "")
    {
        try
        {
            using var r = cmd.ExecuteReader();
            do
            {
                if (r.FieldCount == 0) continue;
                var columns = r.GetColumnSchema();
                var types = columns.Select(TypeOf).ToArray();
                t.ColMetadata(types, columns.Select(c => c.ColumnName).ToArray());
                var values = new object[types.Length];
                long rows = 0;
                for (; r.Read(); rows++)
                {
                    r.GetValues(values);
                    t.W.Write((byte)0xD1);
                    for (int i = 0; i < types.Length; i++) types[i].WriteValue(t.W, values[i]);
                }
                t.DoneToken(done, Tokens.More | Tokens.Count, 0xC1, rows);
            } while (r.NextResult());
            return r.RecordsAffected;
        }
        catch (MySqlException e)
        {
            // The error number is MariaDB's own, not SQL Server's, and the severity is always 16.
            // For example, a duplicate key gives 1062 here, where SQL Server gives 2627.
            t.ErrorToken(e.Number, 16, e.Message, proc);
            return null;
        }
    }

    /// <summary>
    /// Every text column goes out as nvarchar(max) and every binary column as varbinary(max),
    /// whatever its declared length, unlike SQL Server, which reports each column's declared type
    /// and size.
    /// </summary>
    static TdsType TypeOf(DbColumn c) => Type.GetTypeCode(c.DataType) switch
    {
        TypeCode.Boolean => new() { T = 0x68, Len = 1 },
        TypeCode.SByte or TypeCode.Byte => new() { T = 0x26, Len = 1 },
        TypeCode.Int16 => new() { T = 0x26, Len = 2 },
        TypeCode.Int32 or TypeCode.UInt16 => new() { T = 0x26, Len = 4 },
        // MariaDB's COUNT(*) is a BIGINT, SQL Server's an int: a BIGINT of no table goes out as int.
        TypeCode.Int64 or TypeCode.UInt32 or TypeCode.UInt64 => new() { T = 0x26, Len = string.IsNullOrEmpty(c.BaseTableName) ? 4 : 8 },
        TypeCode.Single => new() { T = 0x6D, Len = 4 },
        TypeCode.Double => new() { T = 0x6D, Len = 8 },
        TypeCode.Decimal => new() { T = 0x6A, Len = 17, Prec = 38, Scale = (byte)Math.Min(c.NumericScale ?? 0, 38) },
        TypeCode.DateTime => new() { T = 0x6F, Len = 8 },
        _ => new() { T = c.DataType == typeof(byte[]) ? (byte)0xA5 : (byte)0xE7, Len = 0xFFFF },
    };

    void Rpc(byte[] m, Tokens t)
    {
        var r = new BinaryReader(new MemoryStream(m));
        r.ReadBytes(r.ReadInt32() - 4); // ALL_HEADERS
        bool More() => r.BaseStream.Position < m.Length;
        while (More())
        {
            int nameLength = r.ReadUInt16();
            // Only ProcID 10 is known. Any other ProcID, such as 11 for sp_prepare, becomes
            // "(procedure id)" and fails as an unknown procedure, whereas SQL Server runs those
            // procedures.
            string name = nameLength != 0xFFFF ? Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
                        : r.ReadUInt16() == 10 ? "sp_executesql" : "(procedure id)";
            r.ReadUInt16(); // option flags
            var ps = new List<Param>();
            while (More() && m[r.BaseStream.Position] is not (0x80 or 0xFE or 0xFF))
            {
                var paramName = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                byte status = r.ReadByte();
                var type = TdsType.Read(r);
                ps.Add(new Param(paramName, status, type, type.ReadValue(r)));
            }
            if (More()) r.ReadByte(); // separator before the next RPC of the batch
            bool ok = Call(name, ps, t);
            t.DoneToken(Tokens.DoneProc, (ushort)((ok ? 0 : Tokens.Error) | (More() ? Tokens.More : 0)), 0, 0);
        }
    }

    bool Call(string name, List<Param> ps, Tokens t)
    {
        if (name == "sp_executesql")
        {
            var text = new MySqlCommand(TSql.Rewrite((string)ps[0].Value), db);
            foreach (var p in ps.Skip(2)) text.Parameters.AddWithValue(p.Name, p.Value);
            return Counted(Execute(text, t, Tokens.DoneInProc), t);
        }
        var proc = name.Replace("[", "").Replace("]", "");
        if (proc.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase)) proc = proc[4..];

        // The procedure's parameters in order; a T-SQL parameter @X is the procedure's parameter p_X.
        var formals = new List<(string name, string mode)>();
        using (var q = new MySqlCommand(
            "SELECT p.PARAMETER_NAME, p.PARAMETER_MODE FROM information_schema.ROUTINES r " +
            "LEFT JOIN information_schema.PARAMETERS p ON p.SPECIFIC_SCHEMA = r.ROUTINE_SCHEMA AND p.SPECIFIC_NAME = r.ROUTINE_NAME " +
            "WHERE r.ROUTINE_SCHEMA = DATABASE() AND r.ROUTINE_TYPE = 'PROCEDURE' AND r.ROUTINE_NAME = @n ORDER BY p.ORDINAL_POSITION", db))
        {
            q.Parameters.AddWithValue("@n", proc);
            using var r = q.ExecuteReader();
            while (r.Read()) formals.Add((r.IsDBNull(0) ? null : r.GetString(0), r.IsDBNull(1) ? null : r.GetString(1)));
        }
        static bool Same(string formal, Param p) => string.Equals(formal, "p_" + p.Name.TrimStart('@'), StringComparison.OrdinalIgnoreCase);
        var (number, error) = formals.Count == 0 ? (2812, $"Could not find stored procedure '{proc}'.")
            : ps.FirstOrDefault(p => !formals.Any(f => Same(f.name, p))) is { } extra ? (8145, $"{extra.Name} is not a parameter for procedure {proc}.")
            : (0, null);
        if (error != null)
        {
            t.ErrorToken(number, 16, error, proc);
            return false;
        }

        var cmd = new MySqlCommand { Connection = db };
        var sql = new StringBuilder();
        var args = new List<string>();
        var outputs = new List<Param>();
        for (int i = 0; i < formals.Count && formals[i].name != null; i++)
        {
            var p = ps.FirstOrDefault(p => Same(formals[i].name, p)); // missing or DEFAULT: NULL
            cmd.Parameters.AddWithValue("@a" + i, p?.Value ?? DBNull.Value);
            if (formals[i].mode == "IN") { args.Add("@a" + i); continue; }
            sql.Append($"SET @o{outputs.Count} = @a{i}; ");
            args.Add("@o" + outputs.Count);
            outputs.Add((p?.Status & 1) == 1 ? p : null);
        }
        cmd.CommandText = sql + $"CALL `{proc}`({string.Join(", ", args)})";
        if (!Counted(Execute(cmd, t, Tokens.DoneInProc, proc), t)) return false;

        // A procedure's own RETURN value is not read from MariaDB, so the status is always 0,
        // unlike SQL Server, which sends the value the procedure returned.
        t.W.Write((byte)0x79); t.W.Write(0); // RETURNSTATUS 0
        if (outputs.Count == 0) return true;
        using var get = new MySqlCommand("SELECT " + string.Join(", ", outputs.Select((_, k) => "@o" + k)), db);
        using var values = get.ExecuteReader();
        values.Read();
        for (int k = 0; k < outputs.Count; k++)
        {
            if (outputs[k] is not { } p) continue;
            t.W.Write((byte)0xAC); // RETURNVALUE, in the type the client declared
            t.W.Write((ushort)ps.IndexOf(p));
            t.W.Write(Tokens.BVarChar(p.Name));
            t.W.Write((byte)1); t.W.Write(0); t.W.Write((ushort)1);
            p.Type.Write(t.W);
            p.Type.WriteValue(t.W, values.GetValue(k));
        }
        return true;
    }

    static bool Counted(long? count, Tokens t)
    {
        if (count >= 0) t.DoneToken(Tokens.DoneInProc, Tokens.More | Tokens.Count, 0, count.Value);
        return count != null;
    }

    void TransactionRequest(byte[] m, Tokens t)
    {
        int request = BitConverter.ToUInt16(m, BitConverter.ToInt32(m, 0));
        // Only begin, commit and rollback are served. The isolation level and transaction name of
        // a begin request are ignored, and savepoints (request 9) end in an error, whereas SQL
        // Server serves all of these.
        var (sql, change) = request switch
        {
            5 => ("START TRANSACTION", 8),
            7 => ("COMMIT", 9),
            8 => ("ROLLBACK", 10),
            _ => throw new NotSupportedException($"transaction request {request}"),
        };
        new MySqlCommand(sql, db).ExecuteNonQuery();
        var id = BitConverter.GetBytes(request == 5 ? ++transactionId : transactionId);
        t.EnvChange((byte)change, Tokens.BVarByte(request == 5 ? id : []), Tokens.BVarByte(request == 5 ? [] : id));
        t.DoneToken(Tokens.Done, 0, 0, 0);
    }
}
