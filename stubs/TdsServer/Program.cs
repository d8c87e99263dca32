// Stand-in for Microsoft SQL Server (which can't be had here): a small TDS 7.4 server on
// 127.0.0.1:1433 that System.Data.SqlClient connects to. It answers PRELOGIN without encryption,
// takes LOGIN7, SQL batches, sp_executesql RPC calls with typed parameters and transaction manager
// requests, hands every statement (translated by Translator.cs) to a real MariaDB through
// MySqlConnector, and sends the results back as COLMETADATA/ROW/DONE tokens, or ERROR tokens with
// SQL Server's error numbers. Usage: TdsServer [--load DATABASE FILE...]; settings through the
// environment: TDS_PORT (1433), TDS_MARIADB_HOST (127.0.0.1), TDS_MARIADB_PORT (3306).
using System.Data.SqlTypes;
using System.Net;
using System.Net.Sockets;
using System.Text;
using MySqlConnector;

namespace TdsServer;

public static class Program
{
    public static string Env(string name, string def) => Environment.GetEnvironmentVariable(name) is { Length: > 0 } v ? v : def;

    public static string MariaDb(string user, string password, string database)
    {
        var b = new MySqlConnectionStringBuilder
        {
            Server = Env("TDS_MARIADB_HOST", "127.0.0.1"),
            Port = uint.Parse(Env("TDS_MARIADB_PORT", "3306")),
            UserID = user,
            Password = password,
            AllowUserVariables = true,
            Pooling = false,
            DefaultCommandTimeout = 0,
            ConvertZeroDateTime = true,
            CharacterSet = "utf8mb4",
        };
        if (!string.IsNullOrEmpty(database) && !database.Equals("master", StringComparison.OrdinalIgnoreCase)) b.Database = database;
        return b.ConnectionString;
    }

    public static void Prepare(MySqlConnection c)
    {
        using var cmd = new MySqlCommand("SET SESSION sql_mode='ANSI_QUOTES,STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION', SESSION tx_isolation='READ-COMMITTED'", c);
        cmd.ExecuteNonQuery();
    }

    public static int Main(string[] args)
    {
        if (args.Length >= 2 && args[0] == "--load") return Load(args[1], args.Skip(2));
        // Only the loopback address is listened on, so no other machine can connect, whereas SQL
        // Server with TCP enabled listens on the machine's network addresses.
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(Env("TDS_PORT", "1433")));
        listener.Start();
        Console.WriteLine("TdsServer listening on 127.0.0.1:" + Env("TDS_PORT", "1433"));
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => { try { new Session(client).Run(); } catch (Exception ex) { Console.Error.WriteLine(ex.Message); } finally { client.Close(); } }) { IsBackground = true }.Start();
        }
    }

    /// <summary>Runs each schema file's statements, translated, in the database; a table that already
    /// exists (error 1050) is skipped, so loading twice is harmless.</summary>
    static int Load(string database, IEnumerable<string> files)
    {
        using var c = new MySqlConnection(MariaDb(Env("TDS_USER", "sa"), Env("TDS_PASSWORD", "TdsStub.1"), database));
        c.Open();
        Prepare(c);
        int failed = 0;
        foreach (var f in files)
            foreach (var st in Translator.Split(File.ReadAllText(f)))
            {
                string sql = Translator.Translate(st);
                try { using var cmd = new MySqlCommand(sql, c); cmd.ExecuteNonQuery(); }
                catch (MySqlException ex) when (ex.Number == 1050 || ex.Number == 1061 || ex.Number == 1060) { }
                catch (MySqlException ex) { failed++; Console.Error.WriteLine(Path.GetFileName(f) + ": " + ex.Message + "\n  " + sql); }
            }
        return failed == 0 ? 0 : 1;
    }
}

/// <summary>One client connection: reads TDS messages and answers them.</summary>
public class Session
{
    const byte SqlBatch = 1, Rpc = 3, Attention = 6, TransactionManager = 14, Login7 = 16, PreLogin = 18;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static long nextTransaction;

    readonly NetworkStream net;
    int packetSize = 4096;
    MySqlConnection db;
    long transaction;
    MemoryStream outBuf = new();
    BinaryWriter w;

    public Session(TcpClient client) { net = client.GetStream(); w = new BinaryWriter(outBuf, Encoding.Unicode); }

    // ---- packets ----
    byte[] ReadFull(int n)
    {
        var b = new byte[n]; int o = 0;
        while (o < n) { int r = net.Read(b, o, n - o); if (r <= 0) throw new EndOfStreamException(); o += r; }
        return b;
    }

    (byte type, byte[] data) ReadMessage()
    {
        var body = new MemoryStream(); byte type;
        while (true)
        {
            var h = ReadFull(8);
            type = h[0];
            // A pooled connection handed out again (RESETCONNECTION) loses its open transaction.
            if ((h[1] & 0x08) != 0 && transaction != 0) { Run("ROLLBACK"); transaction = 0; }
            int len = (h[2] << 8) | h[3];
            body.Write(ReadFull(len - 8));
            if ((h[1] & 1) != 0) break;
        }
        return (type, body.ToArray());
    }

    void Flush(byte type = 4)
    {
        var data = outBuf.ToArray();
        outBuf.SetLength(0);
        int max = packetSize - 8, off = 0; byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off);
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(off + n >= data.Length ? 1 : 0);
            // The SPID bytes (4 and 5) stay zero in every packet sent, while SQL Server puts the
            // session's process id there.
            p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = id++;
            Array.Copy(data, off, p, 8, n);
            net.Write(p, 0, p.Length);
            off += n;
        } while (off < data.Length);
    }

    // ---- token writers ----
    void BVarChar(string s) { s ??= ""; if (s.Length > 255) s = s[..255]; w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
    void UsVarChar(string s) { s ??= ""; w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

    void EnvChange(byte type, byte[] newValue, byte[] oldValue)
    {
        w.Write((byte)0xE3); w.Write((ushort)(3 + newValue.Length + oldValue.Length));
        w.Write(type); w.Write((byte)newValue.Length); w.Write(newValue); w.Write((byte)oldValue.Length); w.Write(oldValue);
    }

    void EnvChange(byte type, string newValue, string oldValue)
    {
        var n = Encoding.Unicode.GetBytes(newValue); var o = Encoding.Unicode.GetBytes(oldValue);
        w.Write((byte)0xE3); w.Write((ushort)(3 + n.Length + o.Length));
        w.Write(type); w.Write((byte)newValue.Length); w.Write(n); w.Write((byte)oldValue.Length); w.Write(o);
    }

    void Done(byte token, ushort status, ushort curCmd, long count)
    {
        w.Write(token); w.Write(status); w.Write(curCmd); w.Write(count);
    }

    void Error(int number, string message, byte cls = 16)
    {
        var body = new MemoryStream(); var bw = new BinaryWriter(body);
        bw.Write(number); bw.Write((byte)1); bw.Write(cls);
        bw.Write((ushort)message.Length); bw.Write(Encoding.Unicode.GetBytes(message));
        bw.Write((byte)9); bw.Write(Encoding.Unicode.GetBytes("TdsServer"));
        bw.Write((byte)0); bw.Write(1);
        w.Write((byte)0xAA); w.Write((ushort)body.Length); w.Write(body.ToArray());
    }

    /// <summary>Gives a MariaDB error the number SQL Server uses for the same fault.</summary>
    static int MapError(MySqlException ex) => ex.Number switch
    {
        1062 => 2627, 1146 => 208, 1054 => 207, 1064 => 102, 1451 or 1452 => 547, 1048 => 515,
        1213 => 1205, 1205 => 1222, 1406 => 8152, 1264 or 1690 => 8115, 1365 => 8134, 1050 => 2714,
        1045 => 18456, 1049 => 4060, 1292 or 1366 => 245, 1136 => 213, 1051 => 3701, 1091 => 3728,
        _ => 50000
    };

    /// <summary>Writes a MariaDB error as SQL Server's error, number and message text, for the statement st
    /// (the code reads the table name out of the message, e.g. table "dbo.Orders" of error 547).</summary>
    void Fail(MySqlException ex, List<Tok> st)
    {
        // A MariaDB error with no entry in MapError gets 50000, the number SQL Server gives to
        // RAISERROR messages without a number of their own, not the number SQL Server would raise
        // for that fault.
        int n = MapError(ex);
        string m = ex.Message, verb = st == null || st.Count == 0 ? "" : st[0].T.ToUpperInvariant();
        string table = "";
        if (st != null)
            for (int i = 0; i + 1 < st.Count; i++)
                if (st[i].Is("into") || (i == 0 && (st[0].Is("update") || st[0].Is("delete")) && !st[1].Is("from")) || (i == 1 && st[0].Is("delete") && st[1].Is("from")) || (i == 0 && st[0].Is("insert") && !st[1].Is("into")))
                { table = st[i + 1].T.Trim('`', '[', ']'); if (table.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 3 < st.Count) table = st[i + 3].T.Trim('`', '[', ']'); break; }
        System.Text.RegularExpressions.Match g;
        if (ex.Number == 1062 && (g = System.Text.RegularExpressions.Regex.Match(m, @"Duplicate entry '(.*)' for key '(?:.*\.)?(.*)'")).Success)
        {
            string key = g.Groups[2].Value, value = g.Groups[1].Value;
            bool index = false;
            try
            {
                using var c = new MySqlCommand("SELECT TABLE_NAME, INDEX_COMMENT FROM information_schema.STATISTICS WHERE TABLE_SCHEMA=DATABASE() AND INDEX_NAME=@k AND (@k<>'PRIMARY' OR TABLE_NAME=@t) LIMIT 1", db);
                c.Parameters.AddWithValue("@k", key); c.Parameters.AddWithValue("@t", table);
                using var r = c.ExecuteReader();
                if (r.Read()) { table = r.GetString(0); index = r.GetString(1) == "index"; }
            }
            catch (MySqlException) { }
            if (index) { n = 2601; m = $"Cannot insert duplicate key row in object 'dbo.{table}' with unique index '{key}'. The duplicate key value is ({value})."; }
            else m = $"Violation of {(key == "PRIMARY" ? "PRIMARY KEY" : "UNIQUE KEY")} constraint '{(key == "PRIMARY" ? "PK_" + table : key)}'. Cannot insert duplicate key in object 'dbo.{table}'. The duplicate key value is ({value}).";
        }
        else if ((ex.Number == 1451 || ex.Number == 1452) && (g = System.Text.RegularExpressions.Regex.Match(m, @"\([`""]([^`""]*)[`""]\.[`""]([^`""]*)[`""], CONSTRAINT [`""]([^`""]*)[`""] FOREIGN KEY \([`""]([^`""]*)[`""].*?\) REFERENCES [`""]([^`""]*)[`""] \([`""]([^`""]*)[`""]")).Success)
            m = ex.Number == 1451
                ? $"The {verb} statement conflicted with the REFERENCE constraint \"{g.Groups[3].Value}\". The conflict occurred in database \"{g.Groups[1].Value}\", table \"dbo.{g.Groups[2].Value}\", column '{g.Groups[4].Value}'."
                : $"The {verb} statement conflicted with the FOREIGN KEY constraint \"{g.Groups[3].Value}\". The conflict occurred in database \"{g.Groups[1].Value}\", table \"dbo.{g.Groups[5].Value}\", column '{g.Groups[6].Value}'.";
        else if (ex.Number == 1146 && (g = System.Text.RegularExpressions.Regex.Match(m, @"Table '(?:[^.']*\.)?([^']*)'")).Success) m = $"Invalid object name '{g.Groups[1].Value}'.";
        else if (ex.Number == 1054 && (g = System.Text.RegularExpressions.Regex.Match(m, @"Unknown column '([^']*)'")).Success) m = $"Invalid column name '{g.Groups[1].Value}'.";
        else if (ex.Number == 1048 && (g = System.Text.RegularExpressions.Regex.Match(m, @"Column '([^']*)'")).Success) m = $"Cannot insert the value NULL into column '{g.Groups[1].Value}', table 'dbo.{table}'; column does not allow nulls. {verb} fails.";
        else if (n == 1205) m = "Transaction was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction.";
        Error(n, m);
    }

    // ---- main loop ----
    public void Run()
    {
        while (true)
        {
            (byte type, byte[] data) m;
            try { m = ReadMessage(); } catch (Exception) { break; }
            switch (m.type)
            {
                case PreLogin: PreLoginAnswer(); break;
                case Login7: if (!Login(m.data)) return; break;
                case SqlBatch: Batch(m.data); break;
                case Rpc: RpcCall(m.data); break;
                case TransactionManager: Tm(m.data); break;
                // Messages are read one at a time, so an attention is seen only after the request
                // it should cancel has already finished. It is just acknowledged with a DONE
                // carrying the attention flag, whereas SQL Server stops the running request.
                case Attention: Done(0xFD, 0x20, 0, 0); Flush(); break;
                default: Error(50000, "Unsupported TDS message " + m.type); Done(0xFD, 2, 0, 0); Flush(); break;
            }
        }
        db?.Dispose();
    }

    void PreLoginAnswer()
    {
        // VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator
        byte[][] opts = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0, 0, 0, 0 }, new byte[] { 0 } };
        int off = opts.Length * 5 + 1;
        for (int i = 0; i < opts.Length; i++)
        {
            w.Write((byte)i); w.Write((byte)(off >> 8)); w.Write((byte)off); w.Write((byte)0); w.Write((byte)opts[i].Length);
            off += opts[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (var o in opts) w.Write(o);
        Flush();
    }

    static string LoginString(byte[] d, int at, bool password = false)
    {
        int off = BitConverter.ToUInt16(d, at), len = BitConverter.ToUInt16(d, at + 2) * 2;
        var b = new byte[len]; Array.Copy(d, off, b, 0, len);
        if (password) for (int i = 0; i < b.Length; i++) { byte x = (byte)(b[i] ^ 0xA5); b[i] = (byte)((x << 4) | (x >> 4)); }
        return Encoding.Unicode.GetString(b);
    }

    bool Login(byte[] d)
    {
        int requested = BitConverter.ToInt32(d, 8);
        string user = LoginString(d, 40), password = LoginString(d, 44, true), database = LoginString(d, 68);
        bool featureExt = (d[27] & 0x10) != 0;
        try
        {
            // The user and password are checked by MariaDB rather than by SQL Server logins, so
            // any account MariaDB accepts may log in. A login to "master" opens no MariaDB
            // database at all (see MariaDb).
            db = new MySqlConnection(Program.MariaDb(user, password, database));
            db.Open();
            Program.Prepare(db);
        }
        catch (MySqlException ex)
        {
            int n = ex.Number == 1049 ? 4060 : 18456;
            Error(n, n == 4060 ? "Cannot open database \"" + database + "\" requested by the login. The login failed." : "Login failed for user '" + user + "'.", 14);
            Done(0xFD, 2, 0, 0); Flush();
            return false;
        }
        if (requested >= 512 && requested <= 32767) packetSize = requested;
        EnvChange(1, string.IsNullOrEmpty(database) ? "master" : database, "");
        EnvChange(7, Collation, Array.Empty<byte>());
        EnvChange(4, packetSize.ToString(), "4096");
        // LOGINACK: interface 1, TDS 7.4, program name, version 15.0.2000
        var prog = Encoding.Unicode.GetBytes("Microsoft SQL Server");
        w.Write((byte)0xAD); w.Write((ushort)(1 + 4 + 1 + prog.Length + 4));
        w.Write((byte)1); w.Write(new byte[] { 0x74, 0, 0, 4 }); w.Write((byte)(prog.Length / 2)); w.Write(prog);
        w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
        // The feature extension is acknowledged with only its terminator, so no feature the client
        // asked for is granted, where SQL Server acknowledges each feature it supports.
        if (featureExt) w.Write(new byte[] { 0xAE, 0xFF });
        Done(0xFD, 0, 0, 0);
        Flush();
        return true;
    }

    static int SkipHeaders(byte[] d) => d.Length >= 4 ? BitConverter.ToInt32(d, 0) : 0;

    void Batch(byte[] d)
    {
        int h = SkipHeaders(d);
        string sql = Encoding.Unicode.GetString(d, h, d.Length - h);
        Execute(sql, null, false);
        Flush();
    }

    // ---- transactions ----
    void Run(string sql) { using var c = new MySqlCommand(sql, db); c.ExecuteNonQuery(); }

    void Begin()
    {
        Run("START TRANSACTION");
        transaction = Interlocked.Increment(ref nextTransaction);
        EnvChange(8, BitConverter.GetBytes(transaction), Array.Empty<byte>());
    }

    void End(bool commit)
    {
        Run(commit ? "COMMIT" : "ROLLBACK");
        EnvChange((byte)(commit ? 9 : 10), Array.Empty<byte>(), BitConverter.GetBytes(transaction));
        transaction = 0;
    }

    void Tm(byte[] d)
    {
        int p = SkipHeaders(d);
        int type = BitConverter.ToUInt16(d, p); p += 2;
        try
        {
            switch (type)
            {
                case 5:
                    {
                        byte iso = d[p++];
                        // Snapshot isolation (5) is run as REPEATABLE READ here, not as SQL
                        // Server's row-versioned snapshot isolation.
                        string level = iso switch { 1 => "READ UNCOMMITTED", 3 => "REPEATABLE READ", 4 => "SERIALIZABLE", 5 => "REPEATABLE READ", _ => "READ COMMITTED" };
                        Run("SET TRANSACTION ISOLATION LEVEL " + level);
                        Begin();
                        break;
                    }
                case 7:
                case 8:
                    {
                        int n = d[p++]; string name = Encoding.Unicode.GetString(d, p, n * 2); p += n * 2;
                        byte flags = p < d.Length ? d[p++] : (byte)0;
                        if (type == 8 && name.Length > 0) { Run("ROLLBACK TO SAVEPOINT `" + name + "`"); break; }
                        End(type == 7);
                        if ((flags & 1) != 0) Begin();
                        break;
                    }
                case 9:
                    {
                        int n = d[p++]; string name = Encoding.Unicode.GetString(d, p, n * 2);
                        Run("SAVEPOINT `" + name + "`");
                        break;
                    }
                // Only begin, commit, rollback and save requests are served. SQL Server's other
                // transaction manager requests, such as distributed or promoted transactions, get
                // error 50000 here.
                default: Error(50000, "Unsupported transaction request " + type); Done(0xFD, 2, 0, 0); Flush(); return;
            }
            Done(0xFD, 0, 0, 0);
        }
        catch (MySqlException ex) { Fail(ex, null); Done(0xFD, 2, 0, 0); }
        Flush();
    }

    // ---- statements ----
    /// <summary>Runs each statement of a batch and writes its result tokens. In an RPC, DONEINPROC
    /// closes each statement; RETURNSTATUS and DONEPROC follow.</summary>
    void Execute(string sql, List<MySqlParameter> parameters, bool rpc)
    {
        byte doneToken = rpc ? (byte)0xFF : (byte)0xFD;
        var statements = Translator.Split(sql);
        bool failed = false;
        for (int s = 0; s < statements.Count; s++)
        {
            var st = statements[s];
            ushort more = (ushort)(s == statements.Count - 1 && !rpc ? 0 : 1);
            try { Statement(st, parameters, doneToken, more); }
            catch (Exception ex)
            {
                if (ex is MySqlException my) Fail(my, st); else Error(50000, ex.Message);
                Done(doneToken, (ushort)(2 | more), 0, 0);
                failed = true;
                break;
            }
        }
        if (statements.Count == 0 && !rpc) Done(0xFD, 0, 0, 0);
        if (rpc)
        {
            w.Write((byte)0x79); w.Write(failed ? 1 : 0);
            Done(0xFE, 0, 0xE0, 0);
        }
    }

    void Statement(List<Tok> st, List<MySqlParameter> parameters, byte doneToken, ushort more)
    {
        string first = st[0].T.ToLowerInvariant(), second = st.Count > 1 ? st[1].T.ToLowerInvariant() : "";
        if ((first == "begin" && second.StartsWith("tran")) || (first == "begin" && st.Count == 1)) { Begin(); Done(doneToken, more, 0xD4, 0); return; }
        if (first == "commit") { if (transaction != 0) End(true); else Run("COMMIT"); Done(doneToken, more, 0xD5, 0); return; }
        if (first == "rollback") { if (transaction != 0) End(false); else Run("ROLLBACK"); Done(doneToken, more, 0xD6, 0); return; }
        // These SET options are acknowledged and otherwise ignored. SET NOCOUNT ON, for example,
        // does not drop the row counts from the DONE tokens as it does in SQL Server, and
        // XACT_ABORT, LOCK_TIMEOUT or DATEFORMAT change nothing.
        if (first == "set" && (second is "nocount" or "xact_abort" or "quoted_identifier" or "arithabort" or "dateformat" or "language" or "datefirst" or "concat_null_yields_null" or "implicit_transactions" or "textsize" or "deadlock_priority" or "lock_timeout" || second.StartsWith("ansi_")))
        { Done(doneToken, more, 0xB9, 0); return; }
        if (first == "if" && If(st, parameters, doneToken, more)) return;
        if (first == "update" && UpdateOutput(st, parameters, doneToken, more)) return;
        using var cmd = Command(Translator.Translate(st), parameters);
        using var r = cmd.ExecuteReader();
        ushort curCmd = first switch { "insert" => 0xC3, "update" => 0xC5, "delete" => 0xC4, "select" => 0xC1, _ => 0xC6 };
        while (true)
        {
            if (r.FieldCount > 0)
            {
                long rows = Rows(r);
                bool next = r.NextResult();
                Done(doneToken, (ushort)(0x10 | (next ? 1 : more)), first == "select" ? (ushort)0xC1 : curCmd, rows);
                if (!next) return;
            }
            else if (!r.NextResult()) break;
        }
        int affected = r.RecordsAffected;
        Done(doneToken, (ushort)((affected >= 0 ? 0x10 : 0) | more), curCmd, Math.Max(affected, 0));
    }

    MySqlCommand Command(string sql, List<MySqlParameter> parameters)
    {
        var cmd = new MySqlCommand(sql, db);
        if (parameters != null) foreach (var p in parameters) cmd.Parameters.Add(p.Clone());
        return cmd;
    }

    /// <summary>UPDATE table SET .. OUTPUT inserted.a, deleted.b .. [WHERE ..], which MariaDB lacks: the
    /// rows before the change are kept in a temporary table "deleted", the update runs, and the output
    /// columns are read from the table (as "inserted") joined to "deleted" on the primary key.
    /// False when the statement has no OUTPUT.</summary>
    bool UpdateOutput(List<Tok> st, List<MySqlParameter> parameters, byte doneToken, ushort more)
    {
        int o = -1, e, d = 0;
        for (int i = 0; i < st.Count && o < 0; i++) { if (st[i].Is("(")) d++; else if (st[i].Is(")")) d--; else if (d == 0 && st[i].Is("output")) o = i; }
        if (o < 0) return false;
        for (e = o + 1, d = 0; e < st.Count; e++) { if (st[e].Is("(")) d++; else if (st[e].Is(")")) d--; else if (d == 0 && (st[e].Is("where") || st[e].Is("from"))) break; }
        int ti = st.Count > 3 && st[1].T.Trim('`', '[', ']').Equals("dbo", StringComparison.OrdinalIgnoreCase) && st[2].Is(".") ? 3 : 1;
        string table = st[ti].T.Trim('`', '[', ']');
        var keys = new List<string>();
        using (var k = new MySqlCommand("SELECT COLUMN_NAME FROM information_schema.KEY_COLUMN_USAGE WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME=@t AND CONSTRAINT_NAME='PRIMARY' ORDER BY ORDINAL_POSITION", db))
        {
            k.Parameters.AddWithValue("@t", table);
            using var kr = k.ExecuteReader();
            while (kr.Read()) keys.Add("inserted.`" + kr.GetString(0) + "` = deleted.`" + kr.GetString(0) + "`");
        }
        // SQL Server's OUTPUT works on any table, but here the old and new rows are matched by
        // primary key, so an UPDATE with OUTPUT on a table without one fails.
        if (keys.Count == 0) throw new InvalidOperationException("UPDATE .. OUTPUT needs a primary key on " + table);
        var where = st.GetRange(e, st.Count - e);
        var before = new List<Tok> { new("SELECT", 'w', false), new("*", 'o', true), new("FROM", 'w', true), new("`" + table + "`", 'q', true) };
        before.AddRange(where);
        var update = st.GetRange(0, o); update.AddRange(where);
        var output = new List<Tok> { new("SELECT", 'w', false) };
        output.AddRange(st.GetRange(o + 1, e - o - 1));
        bool own = transaction == 0;
        if (own) Run("START TRANSACTION");
        try
        {
            Run("DROP TEMPORARY TABLE IF EXISTS deleted");
            using (var c = Command("CREATE TEMPORARY TABLE deleted " + Translator.Translate(before) + " FOR UPDATE", parameters)) c.ExecuteNonQuery();
            using (var c = Command(Translator.Translate(update), parameters)) c.ExecuteNonQuery();
            using (var c = Command(Translator.Translate(output) + " FROM `" + table + "` AS inserted JOIN deleted ON " + string.Join(" AND ", keys), parameters))
            using (var r = c.ExecuteReader())
            {
                long rows = Rows(r);
                Done(doneToken, (ushort)(0x10 | more), 0xC5, rows);
            }
            Run("DROP TEMPORARY TABLE deleted");
            if (own) Run("COMMIT");
        }
        catch { if (own) Run("ROLLBACK"); throw; }
        return true;
    }

    /// <summary>IF [NOT] EXISTS (query) statement [ELSE statement]: the condition is asked of the
    /// database, then the chosen statement runs. False when the IF has another form.</summary>
    bool If(List<Tok> st, List<MySqlParameter> parameters, byte doneToken, ushort more)
    {
        int i = st.Count > 1 && st[1].Is("not") ? 2 : 1;
        // Only IF [NOT] EXISTS (query) is interpreted, with one statement per branch, while SQL
        // Server accepts any boolean condition.
        if (i + 1 >= st.Count || !st[i].Is("exists") || !st[i + 1].Is("(")) return false;
        int close = i + 1, d = 0;
        for (; close < st.Count; close++) { if (st[close].Is("(")) d++; else if (st[close].Is(")") && --d == 0) break; }
        int el = close + 1; d = 0;
        for (; el < st.Count; el++) { if (st[el].Is("(")) d++; else if (st[el].Is(")")) d--; else if (d == 0 && st[el].Is("else")) break; }
        var cond = new List<Tok> { new Tok("SELECT", 'w', false) };
        cond.AddRange(st.GetRange(1, close));
        using (var cmd = Command(Translator.Translate(cond), parameters))
        {
            var branch = Convert.ToInt64(cmd.ExecuteScalar()) != 0 ? st.GetRange(close + 1, el - close - 1) : st.GetRange(Math.Min(el + 1, st.Count), Math.Max(0, st.Count - el - 1));
            if (branch.Count == 0) Done(doneToken, more, 0xC6, 0);
            else Statement(branch, parameters, doneToken, more);
        }
        return true;
    }

    enum Kind { Int, Bit, Dec, Flt, Real, Str, Date, Guid, Bin }

    long Rows(MySqlDataReader r)
    {
        int n = r.FieldCount;
        var kinds = new Kind[n]; var scale = new byte[n]; var intLen = new byte[n];
        var schema = r.GetColumnSchema();
        w.Write((byte)0x81); w.Write((ushort)n);
        for (int i = 0; i < n; i++)
        {
            var t = r.GetFieldType(i);
            var col = schema[i];
            w.Write(0); w.Write((ushort)(0x0001 | (col.IsAutoIncrement == true ? 0x10 : 0)));
            if (t == typeof(int) || t == typeof(short) || t == typeof(sbyte) || t == typeof(byte) || t == typeof(ushort) ||
                t == typeof(long) || t == typeof(uint) || t == typeof(ulong))
            {
                // COUNT(*) and other computed BIGINTs come back as int, as SQL Server gives them.
                bool computed = string.IsNullOrEmpty(col.BaseColumnName);
                byte len = t == typeof(int) || t == typeof(ushort) ? (byte)4 : t == typeof(short) || t == typeof(sbyte) ? (byte)2 : t == typeof(byte) ? (byte)1 : computed && t == typeof(long) ? (byte)4 : (byte)8;
                if (t == typeof(ulong) && !computed) { kinds[i] = Kind.Dec; scale[i] = 0; w.Write((byte)0x6A); w.Write((byte)17); w.Write((byte)38); w.Write((byte)0); }
                else { kinds[i] = Kind.Int; intLen[i] = len; w.Write((byte)0x26); w.Write(len); }
            }
            else if (t == typeof(bool)) { kinds[i] = Kind.Bit; w.Write((byte)0x68); w.Write((byte)1); }
            else if (t == typeof(decimal))
            {
                kinds[i] = Kind.Dec;
                scale[i] = (byte)Math.Min(28, Math.Max(0, col.NumericScale ?? 0));
                byte prec = (byte)Math.Min(38, Math.Max(scale[i] + 1, col.NumericPrecision ?? 38));
                w.Write((byte)0x6A); w.Write((byte)17); w.Write(prec); w.Write(scale[i]);
            }
            else if (t == typeof(double)) { kinds[i] = Kind.Flt; w.Write((byte)0x6D); w.Write((byte)8); }
            else if (t == typeof(float)) { kinds[i] = Kind.Real; w.Write((byte)0x6D); w.Write((byte)4); }
            else if (t == typeof(DateTime) || t == typeof(DateTimeOffset)) { kinds[i] = Kind.Date; w.Write((byte)0x6F); w.Write((byte)8); }
            else if (t == typeof(Guid)) { kinds[i] = Kind.Guid; w.Write((byte)0x24); w.Write((byte)16); }
            else if (t == typeof(byte[])) { kinds[i] = Kind.Bin; w.Write((byte)0xA5); w.Write((ushort)0xFFFF); }
            else
            {
                kinds[i] = Kind.Str;
                bool big = (col.ColumnSize ?? 0) > 4000;
                scale[i] = (byte)(big ? 1 : 0);
                // Every remaining column, TIME included, goes out as NVARCHAR(4000) or
                // NVARCHAR(MAX) with one fixed collation, whatever its type and collation in
                // MariaDB.
                w.Write((byte)0xE7); w.Write((ushort)(big ? 0xFFFF : 8000)); w.Write(Collation);
            }
            BVarChar(r.GetName(i));
        }
        long count = 0;
        while (r.Read())
        {
            count++;
            w.Write((byte)0xD1);
            for (int i = 0; i < n; i++)
            {
                object v = r.GetValue(i);
                bool isNull = v is DBNull || v == null;
                switch (kinds[i])
                {
                    case Kind.Int:
                        if (isNull) { w.Write((byte)0); break; }
                        w.Write(intLen[i]);
                        long l = Convert.ToInt64(v);
                        if (intLen[i] == 1) w.Write((byte)l); else if (intLen[i] == 2) w.Write((short)l); else if (intLen[i] == 4) w.Write((int)l); else w.Write(l);
                        break;
                    case Kind.Bit: if (isNull) w.Write((byte)0); else { w.Write((byte)1); w.Write((byte)(Convert.ToBoolean(v) ? 1 : 0)); } break;
                    case Kind.Dec:
                        if (isNull) { w.Write((byte)0); break; }
                        {
                            var sd = SqlDecimal.ConvertToPrecScale(new SqlDecimal(Convert.ToDecimal(v)), 38, scale[i]);
                            w.Write((byte)17); w.Write((byte)(sd.IsPositive ? 1 : 0));
                            foreach (int part in sd.Data) w.Write(part);
                        }
                        break;
                    case Kind.Flt: if (isNull) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToDouble(v)); } break;
                    case Kind.Real: if (isNull) w.Write((byte)0); else { w.Write((byte)4); w.Write(Convert.ToSingle(v)); } break;
                    case Kind.Date:
                        if (isNull) { w.Write((byte)0); break; }
                        {
                            DateTime dt = v is DateTimeOffset o ? o.DateTime : (DateTime)v;
                            int days = (dt.Date - new DateTime(1900, 1, 1)).Days;
                            long ticks = (long)Math.Round(dt.TimeOfDay.Ticks / 10000.0 * 0.3);
                            if (ticks >= 300L * 86400) { days++; ticks = 0; }
                            w.Write((byte)8); w.Write(days); w.Write((uint)ticks);
                        }
                        break;
                    case Kind.Guid: if (isNull) w.Write((byte)0); else { w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); } break;
                    case Kind.Bin: Plp(isNull ? null : (byte[])v); break;
                    case Kind.Str:
                        {
                            byte[] b = isNull ? null : Encoding.Unicode.GetBytes(v is TimeSpan ts ? ts.ToString() : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                            if (scale[i] == 1) Plp(b);
                            else if (b == null) w.Write((ushort)0xFFFF);
                            else { w.Write((ushort)b.Length); w.Write(b); }
                        }
                        break;
                }
            }
        }
        return count;
    }

    void Plp(byte[] b)
    {
        if (b == null) { w.Write(ulong.MaxValue); return; }
        w.Write((ulong)b.Length);
        if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
        w.Write(0);
    }

    // ---- RPC ----
    class Reader
    {
        public byte[] D; public int P;
        public byte U8() => D[P++];
        public ushort U16() { var v = BitConverter.ToUInt16(D, P); P += 2; return v; }
        public int I32() { var v = BitConverter.ToInt32(D, P); P += 4; return v; }
        public byte[] Bytes(int n) { var b = new byte[n]; Array.Copy(D, P, b, 0, n); P += n; return b; }
        public byte[] PlpBytes()
        {
            ulong total = BitConverter.ToUInt64(D, P); P += 8;
            if (total == ulong.MaxValue) return null;
            var m = new MemoryStream();
            while (true) { int n = I32(); if (n == 0) break; m.Write(D, P, n); P += n; }
            return m.ToArray();
        }
    }

    void RpcCall(byte[] d)
    {
        var rd = new Reader { D = d, P = SkipHeaders(d) };
        int nameLen = rd.U16(); string proc; int procId = 0;
        if (nameLen == 0xFFFF) { procId = rd.U16(); proc = "#" + procId; }
        else proc = Encoding.Unicode.GetString(rd.Bytes(nameLen * 2));
        rd.U16();
        var values = new List<(string name, object value)>();
        try
        {
            while (rd.P < d.Length)
            {
                if (d[rd.P] == 0xFF || d[rd.P] == 0x80) break;
                int n = rd.U8(); string name = Encoding.Unicode.GetString(rd.Bytes(n * 2)); rd.U8();
                values.Add((name, Value(rd)));
            }
        }
        catch (Exception ex)
        {
            Error(50000, "Cannot read parameters: " + ex.Message); Done(0xFE, 2, 0, 0); Flush(); return;
        }
        // sp_executesql (id 10) is the only procedure that runs, and its parameter declaration
        // string, the second value, is never read. sp_prepare, sp_execute and any user procedure
        // get error 2812 here, where SQL Server would run them.
        if (procId == 10 || proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            string sql = values.Count > 0 ? values[0].value as string : "";
            var ps = new List<MySqlParameter>();
            for (int i = 2; i < values.Count; i++) ps.Add(new MySqlParameter(values[i].name.StartsWith("@") ? values[i].name : "@" + values[i].name, values[i].value ?? DBNull.Value));
            Execute(sql ?? "", ps, true);
        }
        else
        {
            Error(2812, "Could not find stored procedure '" + proc + "'.");
            Done(0xFE, 2, 0, 0);
        }
        Flush();
    }

    static DateTime Base1900 = new(1900, 1, 1);

    static object Value(Reader rd)
    {
        byte type = rd.U8();
        switch (type)
        {
            case 0x1F: return null;
            case 0x30: return rd.U8();
            case 0x32: return rd.U8() != 0;
            case 0x34: return BitConverter.ToInt16(rd.Bytes(2));
            case 0x38: return rd.I32();
            case 0x7F: return BitConverter.ToInt64(rd.Bytes(8));
            case 0x3B: return BitConverter.ToSingle(rd.Bytes(4));
            case 0x3E: return BitConverter.ToDouble(rd.Bytes(8));
            case 0x3D: return Dt(rd.Bytes(8));
            case 0x3C: return Money(rd.Bytes(8));
            case 0x7A: return rd.I32() / 10000m;
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                {
                    rd.U8();
                    int len = rd.U8(); if (len == 0) return null;
                    var b = rd.Bytes(len);
                    return type switch
                    {
                        0x26 => len switch { 1 => b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => (object)BitConverter.ToInt64(b) },
                        0x68 => b[0] != 0,
                        0x6D => len == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
                        0x6E => len == 4 ? BitConverter.ToInt32(b) / 10000m : Money(b),
                        0x6F => len == 4 ? Base1900.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)) : Dt(b),
                        _ => new Guid(b)
                    };
                }
            case 0x6A: case 0x6C:
                {
                    rd.U8(); rd.U8(); byte sc = rd.U8();
                    int len = rd.U8(); if (len == 0) return null;
                    bool pos = rd.U8() == 1; var b = rd.Bytes(len - 1);
                    var parts = new int[4]; for (int i = 0; i < b.Length / 4; i++) parts[i] = BitConverter.ToInt32(b, i * 4);
                    return new SqlDecimal(38, sc, pos, parts).Value;
                }
            case 0x28:
                {
                    int len = rd.U8(); if (len == 0) return null;
                    var b = rd.Bytes(3); return new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16);
                }
            case 0x29: case 0x2A: case 0x2B:
                {
                    byte sc = rd.U8();
                    int len = rd.U8(); if (len == 0) return null;
                    var b = rd.Bytes(len);
                    int tl = type == 0x29 ? len : type == 0x2A ? len - 3 : len - 5;
                    long t = 0; for (int i = tl - 1; i >= 0; i--) t = t << 8 | b[i];
                    for (int i = sc; i < 7; i++) t *= 10;
                    if (type == 0x29) return new TimeSpan(t);
                    var dt = new DateTime(1, 1, 1).AddDays(b[tl] | b[tl + 1] << 8 | b[tl + 2] << 16).AddTicks(t);
                    return type == 0x2A ? dt : dt.AddMinutes(BitConverter.ToInt16(b, tl + 3));
                }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                {
                    int max = rd.U16();
                    bool text = type != 0xA5 && type != 0xAD, unicode = type == 0xE7 || type == 0xEF;
                    if (text) rd.Bytes(5);
                    byte[] b;
                    if (max == 0xFFFF) b = rd.PlpBytes();
                    else { int len = rd.U16(); b = len == 0xFFFF ? null : rd.Bytes(len); }
                    if (b == null) return null;
                    return !text ? b : unicode ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
                }
            case 0x63: case 0x23: case 0x22:
                {
                    rd.I32();
                    if (type != 0x22) rd.Bytes(5);
                    int len = rd.I32(); if (len == -1) return null;
                    var b = rd.Bytes(len);
                    return type == 0x22 ? b : type == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.Latin1.GetString(b);
                }
            case 0xF1:
                {
                    // XML parameters bound to a schema collection are refused here, though SQL
                    // Server accepts them.
                    if (rd.U8() != 0) throw new NotSupportedException("xml schema");
                    var b = rd.PlpBytes(); return b == null ? null : Encoding.Unicode.GetString(b);
                }
            // Parameter types not handled above, such as sql_variant, table-valued or user-defined
            // types, are refused, though SQL Server accepts them.
            default: throw new NotSupportedException("parameter type 0x" + type.ToString("X2"));
        }
    }

    static DateTime Dt(byte[] b) => Base1900.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3));
    static decimal Money(byte[] b) => ((long)BitConverter.ToInt32(b, 0) << 32 | BitConverter.ToUInt32(b, 4)) / 10000m;
}
