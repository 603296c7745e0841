// Stand-in for SQL Server for this project's tests and runs: one client connection — PRELOGIN
// (no encryption), LOGIN7 against the stand-in's users, SQL batches, RPC sp_executesql,
// transaction manager requests and ATTENTION.
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

sealed class Session
{
    readonly TcpClient client;
    readonly int spid;
    PacketStream ps;
    Engine engine;
    string loginDb;
    bool loggedIn;

    public Session(TcpClient client, int spid) { this.client = client; this.spid = spid; }

    public void Run()
    {
        try
        {
            using (client)
            {
                ps = new PacketStream(client.GetStream());
                while (true)
                {
                    var m = ps.Read();
                    if (m == null) break;
                    if (trace) Console.Error.WriteLine($"[{spid}] <- {m.Type:X2} {Convert.ToHexString(m.Data)}");
                    if (!Handle(m)) break;
                }
            }
        }
        catch (IOException) { }
        catch (ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine($"session {spid}: {e}"); }
        finally { engine?.Dispose(); }
    }

    static readonly bool trace = Environment.GetEnvironmentVariable("STANDIN_TRACE") == "1";

    void Send(TokenWriter w)
    {
        var data = w.ToArray();
        if (trace) Console.Error.WriteLine($"[{spid}] -> {Convert.ToHexString(data)}");
        ps.Write(0x04, data);
    }

    bool Handle(TdsMessage m)
    {
        if (m.Type == 0x12) { Prelogin(); return true; }
        if (m.Type == 0x10) return Login(m.Data);
        if (!loggedIn) return false;
        if ((m.Status & 0x18) != 0)
        {
            // reset connection (pooled reuse): session options and database back to the login's
            engine.Reset();
            if ((m.Status & 0x10) == 0 && engine.TranCount > 0) engine.Rollback(null);
            if (!engine.DbName.Equals(loginDb, StringComparison.OrdinalIgnoreCase) && Databases.Find(loginDb) != null) engine.Use(loginDb);
        }
        var w = new TokenWriter();
        switch (m.Type)
        {
            case 0x01: Batch(m.Data, w); break;
            case 0x03: Rpc(m.Data, w); break;
            case 0x0E: Transaction(m.Data, w); break;
            // Attention gets a DONE with the attention bit straight away, but nothing is
            // cancelled: each request runs to completion before the next message is read, whereas
            // SQL Server stops the running batch.
            case 0x06: w.Done(0xFD, 0x20, 0, 0); break;
            default:
                w.Message(true, 4002, 1, 16, $"The incoming tabular data stream (TDS) protocol stream is incorrect (packet type {m.Type}).");
                w.Done(0xFD, 0x02, 0, 0);
                break;
        }
        Send(w);
        return true;
    }

    void Prelogin()
    {
        // VERSION, ENCRYPTION = 2 (not supported), INSTOPT, THREADID, MARS = 0
        var opts = new (byte token, byte[] data)[]
        {
            (0, new byte[] { 10, 50, 0x06, 0x40, 0, 0 }),
            (1, new byte[] { 2 }),
            (2, new byte[] { 0 }),
            (3, Array.Empty<byte>()),
            (4, new byte[] { 0 }),
        };
        var ms = new MemoryStream();
        int off = opts.Length * 5 + 1;
        foreach (var (tok, data) in opts)
        {
            ms.WriteByte(tok);
            ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off);
            ms.WriteByte((byte)(data.Length >> 8)); ms.WriteByte((byte)data.Length);
            off += data.Length;
        }
        ms.WriteByte(0xFF);
        foreach (var (_, data) in opts) ms.Write(data);
        ps.Write(0x04, ms.ToArray());
    }

    bool Login(byte[] d)
    {
        int U16(int p) => d[p] | (d[p + 1] << 8);
        string Str(int p) => Encoding.Unicode.GetString(d, U16(p), U16(p + 2) * 2);
        int packetSize = BitConverter.ToInt32(d, 8);
        bool integrated = (d[25] & 0x80) != 0;
        string user = Str(40);
        var pw = new byte[U16(46) * 2];
        Array.Copy(d, U16(44), pw, 0, pw.Length);
        for (int i = 0; i < pw.Length; i++) { int b = pw[i] ^ 0xA5; pw[i] = (byte)(((b & 0x0F) << 4) | (b >> 4)); }
        string password = Encoding.Unicode.GetString(pw);
        string db = Str(68);
        // An empty database name falls back to master here, where SQL Server uses the login's
        // default database.
        if (db.Length == 0) db = "master";

        var w = new TokenWriter();
        if (integrated || !Server.Users.TryGetValue(user, out var expected) || expected != password)
        {
            w.Message(true, 18456, 1, 14, $"Login failed for user '{user}'.");
            w.Done(0xFD, 0x02, 0, 0);
            Send(w);
            return false;
        }
        if (Databases.Find(db) == null)
        {
            w.Message(true, 4060, 1, 11, $"Cannot open database \"{db}\" requested by the login. The login failed.");
            w.Message(true, 18456, 1, 14, $"Login failed for user '{user}'.");
            w.Done(0xFD, 0x02, 0, 0);
            Send(w);
            return false;
        }
        engine = new Engine(spid);
        engine.Use(db);
        loginDb = engine.DbName;
        loggedIn = true;
        packetSize = Math.Clamp(packetSize == 0 ? 4096 : packetSize, 512, 32767);
        w.EnvChange(1, engine.DbName, "master");
        w.Message(false, 5701, 2, 0, $"Changed database context to '{engine.DbName}'.");
        w.EnvChangeBytes(7, TokenWriter.Collation, Array.Empty<byte>());
        w.EnvChange(2, "us_english", "");
        w.Message(false, 5703, 1, 0, "Changed language setting to us_english.");
        w.LoginAck();
        w.EnvChange(4, packetSize.ToString(), "4096");
        w.Done(0xFD, 0, 0, 0);
        Send(w);
        ps.PacketSize = packetSize;
        return true;
    }

    void Batch(byte[] d, TokenWriter w)
    {
        var r = new TdsReader(d);
        r.SkipAllHeaders();
        string sql = Encoding.Unicode.GetString(d, r.Pos, d.Length - r.Pos);
        int before = w.Length;
        engine.Execute(sql, null, w, inProc: false);
        if (w.Length == before) w.Done(0xFD, 0, 0, 0);
        w.EndLastDone();
    }

    static readonly string[] ProcIds = { "", "sp_cursor", "sp_cursoropen", "sp_cursorprepare", "sp_cursorexecute", "sp_cursorprepexec", "sp_cursorunprepare", "sp_cursorfetch", "sp_cursoroption", "sp_cursorclose", "sp_executesql", "sp_prepare", "sp_execute", "sp_prepexec", "sp_prepexecrpc", "sp_unprepare" };

    void Rpc(byte[] d, TokenWriter w)
    {
        var r = new TdsReader(d);
        r.SkipAllHeaders();
        while (true)
        {
            int nameLen = r.U16();
            string proc;
            if (nameLen == 0xFFFF) { int id = r.U16(); proc = id < ProcIds.Length ? ProcIds[id] : "#" + id; }
            else proc = Encoding.Unicode.GetString(r.Bytes(nameLen * 2));
            r.U16(); // option flags
            var args = new List<(string Name, object Value)>();
            bool ok = true;
            try
            {
                while (r.More && d[r.Pos] != 0x80 && d[r.Pos] != 0xFF && d[r.Pos] != 0xFE)
                {
                    string name = r.BVarChar();
                    r.U8(); // status flags
                    args.Add((name, r.ParamValue()));
                }
            }
            catch (SqlError e)
            {
                w.Error(e);
                ok = false;
            }
            if (ok)
            {
                string p = proc.StartsWith("[") ? proc.Trim('[', ']') : proc;
                if (p.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase)) p = p[4..];
                // Only sp_executesql is run; any other procedure, whether named or given by id
                // (sp_prepare, sp_cursoropen and the rest), gets error 2812, where SQL Server
                // would execute it.
                if (p.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) && args.Count > 0 && args[0].Value is string stmt)
                {
                    var prms = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    // The second argument, the parameter declaration list, is skipped without
                    // being parsed, and parameter status flags are ignored, so declared types and
                    // OUTPUT parameters have no effect here, unlike SQL Server.
                    foreach (var (n, v) in args.Skip(2)) prms[n.ToLowerInvariant()] = v;
                    ok = engine.Execute(stmt, prms, w, inProc: true);
                }
                else
                {
                    w.Message(true, 2812, 62, 16, $"Could not find stored procedure '{proc}'.");
                    ok = false;
                }
            }
            bool next = r.More && (d[r.Pos] == 0x80 || d[r.Pos] == 0xFF);
            w.ReturnStatus(ok ? 0 : -6);
            w.Done(0xFE, (ok ? 0 : 0x02) | (next ? 0x01 : 0), 0, 0);
            if (!next) break;
            r.U8();
        }
    }

    void Transaction(byte[] d, TokenWriter w)
    {
        var r = new TdsReader(d);
        r.SkipAllHeaders();
        int type = r.U16();
        try
        {
            switch (type)
            {
                case 5: // begin
                    // The isolation level byte and the transaction name are read and ignored here;
                    // SQL Server applies the requested isolation level to the new transaction.
                    r.U8(); r.BVarChar();
                    if (engine.TranCount > 0) throw new SqlError(3902, 16, "A transaction is already active on this connection.");
                    engine.Begin(w);
                    break;
                case 7: // commit
                case 8: // rollback
                    {
                        r.BVarChar();
                        int flags = r.More ? r.U8() : 0;
                        if (type == 7)
                        {
                            if (engine.TranCount > 1) engine.TranCount = 1;
                            engine.Commit(w);
                        }
                        else engine.Rollback(w);
                        if ((flags & 1) != 0) { r.U8(); r.BVarChar(); engine.Begin(w); }
                        break;
                    }
                default:
                    throw new SqlError(8509, 16, "Distributed transactions and savepoints are not supported by the SQL Server stand-in.");
            }
            w.Done(0xFD, 0, 0, 0);
        }
        catch (SqlError e)
        {
            w.Error(e);
            w.Done(0xFD, 0x02, 0, 0);
        }
        catch (Microsoft.Data.Sqlite.SqliteException e)
        {
            w.Error(Engine.Map(e));
            w.Done(0xFD, 0x02, 0, 0);
        }
    }
}
