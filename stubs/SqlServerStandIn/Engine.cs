// Stand-in for SQL Server for this project's tests and runs: one session's database state and the
// execution of T-SQL statements on SQLite, with their results written as TDS tokens.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

sealed class Engine : IDisposable
{
    const int More = 0x01, ErrorBit = 0x02, Count = 0x10;
    public readonly int Spid;
    public string DbName;
    string dbPath;
    int dbGen;
    SqliteConnection conn;
    public int TranCount;
    public long TxDescriptor;
    long txCounter;
    public bool FmtOnly, NoBrowse, NoCount;
    IDictionary<string, object> prms;
    long schemaVersion = -1;
    HashSet<string> textColumns;
    List<string> tableNames = new();
    readonly Dictionary<string, Dictionary<string, (string Type, bool NotNull)>> tableInfo = new(StringComparer.OrdinalIgnoreCase);
    // CREATE SYNONYM's names (kept in the database's __standin_meta as synonym:<name>), read as their tables
    readonly Dictionary<string, string> synonyms = new(StringComparer.OrdinalIgnoreCase);

    public Engine(int spid) { Spid = spid; }

    public void Dispose() => conn?.Dispose();

    // ---------- databases ----------

    public void Use(string name)
    {
        var path = Databases.Find(name) ?? throw new SqlError(911, 16, $"Database '{name}' does not exist. Make sure that the name is entered correctly.");
        if (TranCount > 0 && !path.Equals(dbPath)) throw new SqlError(3902, 16, "USE cannot change the database inside a transaction in the SQL Server stand-in.");
        conn?.Dispose();
        conn = null;
        Open(path);
    }

    void Open(string path)
    {
        conn = Databases.OpenFile(path);
        dbPath = path;
        DbName = Databases.NameOf(path);
        dbGen = Databases.Generation(DbName);
        schemaVersion = -1;
        tableInfo.Clear();
        Exec("PRAGMA busy_timeout=30000; PRAGMA foreign_keys=ON;");
        synonyms.Clear();
        using (var syn = conn.CreateCommand())
        {
            syn.CommandText = "SELECT substr(name, 9), value FROM __standin_meta WHERE name LIKE 'synonym:%'";
            using var r = syn.ExecuteReader();
            while (r.Read()) synonyms[r.GetString(0)] = r.GetString(1);
        }
        RegisterFunctions();
        Exec($@"CREATE TEMP TABLE sys_databases(name nvarchar(128) COLLATE NOCASE, database_id int, state tinyint, state_desc nvarchar(60), collation_name nvarchar(128), create_date datetime, user_access tinyint, is_read_only bit);
CREATE TEMP TABLE sys_sysdatabases(name nvarchar(128) COLLATE NOCASE, dbid smallint, crdate datetime, filename nvarchar(260), status int, cmptlevel tinyint);
CREATE TEMP VIEW sysdatabases AS SELECT * FROM sys_sysdatabases;
CREATE TEMP TABLE sysfiles(fileid smallint, groupid smallint, size int, maxsize int, growth int, status int, perf int, name nchar(128), filename nchar(260));
CREATE TEMP VIEW sys_sysfiles AS SELECT * FROM sysfiles;
CREATE TEMP VIEW sys_tables AS SELECT name COLLATE NOCASE AS name, rowid AS object_id, 1 AS schema_id, 'U' AS type, 'USER_TABLE' AS type_desc, 0 AS is_ms_shipped FROM main.sqlite_master WHERE type = 'table' AND substr(name, 1, 7) <> 'sqlite_' AND substr(name, 1, 10) <> '__standin_';
CREATE TEMP VIEW sys_objects AS SELECT name, object_id, schema_id, type, type_desc, is_ms_shipped FROM sys_tables;
CREATE TEMP VIEW information_schema_tables AS SELECT '{DbName.Replace("'", "''")}' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sys_tables;");
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "INSERT INTO sysfiles VALUES (1, 1, 0, -1, 10, 2, 0, $n, $f), (2, 0, 0, -1, 10, 66, 0, $l, $f)";
        cmd.Parameters.AddWithValue("$n", DbName);
        cmd.Parameters.AddWithValue("$l", DbName + "_log");
        cmd.Parameters.AddWithValue("$f", path);
        cmd.ExecuteNonQuery();
    }

    void CheckAlive()
    {
        if (conn == null || Databases.Generation(DbName) == dbGen && File.Exists(dbPath)) return;
        conn.Dispose();
        conn = null;
        TranCount = 0;
        Open(Databases.Find(DbName) ?? Databases.Find("master"));
    }

    void Exec(string sql)
    {
        using var cmd = conn.CreateCommand();
        cmd.CommandText = sql;
        cmd.ExecuteNonQuery();
    }

    object Scalar(string sql, params (string, object)[] ps)
    {
        using var cmd = conn.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (n, v) in ps) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
        return cmd.ExecuteScalar();
    }

    void RefreshCatalog(string sql)
    {
        if (sql.IndexOf("sys_databases", StringComparison.OrdinalIgnoreCase) < 0 && sql.IndexOf("sysdatabases", StringComparison.OrdinalIgnoreCase) < 0) return;
        Exec("DELETE FROM temp.sys_databases; DELETE FROM temp.sys_sysdatabases;");
        foreach (var p in Databases.All())
        {
            string name = Databases.NameOf(p);
            long id = long.Parse(Databases.Meta(p, "id") ?? "0", CultureInfo.InvariantCulture);
            string created = Databases.Meta(p, "created");
            using var cmd = conn.CreateCommand();
            cmd.CommandText = "INSERT INTO temp.sys_databases VALUES ($n, $i, 0, 'ONLINE', $c, $d, 0, 0); INSERT INTO temp.sys_sysdatabases VALUES ($n, $i, $d, $f, 0, 100);";
            cmd.Parameters.AddWithValue("$n", name);
            cmd.Parameters.AddWithValue("$i", id);
            cmd.Parameters.AddWithValue("$c", Databases.Meta(p, "collation") ?? Databases.DefaultCollation);
            cmd.Parameters.AddWithValue("$d", (object)created ?? DBNull.Value);
            cmd.Parameters.AddWithValue("$f", p);
            cmd.ExecuteNonQuery();
        }
    }

    void CheckSchema()
    {
        long v = (long)Scalar("PRAGMA schema_version");
        if (v == schemaVersion) return;
        schemaVersion = v;
        tableInfo.Clear();
        textColumns = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var tables = tableNames = new List<string>();
        using (var cmd = conn.CreateCommand())
        {
            cmd.CommandText = "SELECT name FROM main.sqlite_master WHERE type = 'table'";
            using var r = cmd.ExecuteReader();
            while (r.Read()) tables.Add(r.GetString(0));
        }
        foreach (var t in tables)
            foreach (var (col, info) in TableInfo(t))
                if (IsTextType(info.Type)) textColumns.Add(col);
    }

    static bool IsTextType(string t)
    {
        t = t.ToUpperInvariant();
        return t.Contains("CHAR") || t.Contains("TEXT") || t.Contains("CLOB");
    }

    Dictionary<string, (string Type, bool NotNull)> TableInfo(string table)
    {
        if (tableInfo.TryGetValue(table, out var d)) return d;
        d = new(StringComparer.OrdinalIgnoreCase);
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "SELECT name, type, \"notnull\" FROM pragma_table_info($t)";
        cmd.Parameters.AddWithValue("$t", table);
        using var r = cmd.ExecuteReader();
        while (r.Read()) d[r.GetString(0)] = (r.GetString(1), r.GetInt64(2) != 0);
        tableInfo[table] = d;
        return d;
    }

    // ---------- functions ----------

    static readonly ConcurrentDictionary<(string, char?), Regex> likeCache = new();

    static bool? Like(string value, string pattern, char? escape)
    {
        if (value == null || pattern == null) return null;
        var re = likeCache.GetOrAdd((pattern, escape), k =>
        {
            var sb = new StringBuilder("^");
            string p = k.Item1;
            for (int i = 0; i < p.Length; i++)
            {
                char c = p[i];
                if (k.Item2 == c && i + 1 < p.Length) { sb.Append(Regex.Escape(p[++i].ToString())); continue; }
                if (c == '%') sb.Append(".*");
                else if (c == '_') sb.Append('.');
                else if (c == '[')
                {
                    int e = p.IndexOf(']', i + 2);
                    if (e < 0) { sb.Append("\\["); continue; }
                    string set = p.Substring(i + 1, e - i - 1);
                    bool neg = set.StartsWith('^') && set.Length > 1;
                    if (neg) set = set[1..];
                    sb.Append('[').Append(neg ? "^" : "").Append(set.Replace("\\", "\\\\").Replace("[", "\\[")).Append(']');
                    i = e;
                }
                else sb.Append(Regex.Escape(c.ToString()));
            }
            // LIKE matching here is always case-insensitive, whatever the collation. SQL Server
            // follows the collation of the column or database.
            return new Regex(sb.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
        });
        return re.IsMatch(value);
    }

    /// <summary>
    /// The style argument is never used, so CONVERT with a style formats dates and numbers the same
    /// way as without one. SQL Server uses the style to choose the date or number format.
    /// </summary>
    static object ConvertTo(string type, object v, object style)
    {
        if (v == null || v is DBNull) return null;
        string t = type.Replace(" ", "");
        int p = t.IndexOf('(');
        string name = p < 0 ? t : t[..p];
        try
        {
            switch (name)
            {
                case "datetime": case "smalldatetime": case "datetime2": case "datetimeoffset":
                    return Values.FormatDate(v is string s ? ParseDate(s) : throw new FormatException());
                case "date":
                    return Values.FormatDate((v is string s2 ? ParseDate(s2) : throw new FormatException()).Date);
                case "int": case "bigint": case "smallint": case "tinyint":
                    return v switch { long l => l, double d => (long)Math.Truncate(d), string s3 => long.Parse(s3.Trim(), CultureInfo.InvariantCulture), _ => throw new FormatException() };
                case "bit":
                    return Values.ToBool(v) ? 1L : 0L;
                case "float": case "real": case "money": case "smallmoney": case "decimal": case "numeric":
                    {
                        double d = v switch { long l => l, double x => x, string s4 => double.Parse(s4.Trim(), CultureInfo.InvariantCulture), _ => throw new FormatException() };
                        var c = Col.FromDecl(t);
                        return c?.Kind == Kind.Decimal ? Math.Round(d, c.Scale) : d;
                    }
                case "nvarchar": case "varchar": case "nchar": case "char": case "ntext": case "text": case "sysname":
                    {
                        string s5 = Values.ToText(v);
                        var c = Col.FromDecl(t);
                        if (c != null && c.Size > 0 && s5.Length > c.Size) s5 = s5[..c.Size];
                        return s5;
                    }
                case "uniqueidentifier":
                    return Guid.Parse(Values.ToText(v)).ToString("D").ToUpperInvariant();
                case "varbinary": case "binary": case "image":
                    // Text becomes UTF-16 bytes, two per character, whatever its declared type.
                    // SQL Server converts varchar through its code page, usually one byte per
                    // character, and gives UTF-16 only for nvarchar.
                    return v is byte[] ? v : Encoding.Unicode.GetBytes(Values.ToText(v));
            }
        }
        catch (FormatException)
        {
            throw new InvalidOperationException($"Conversion failed when converting the value '{Values.ToText(v)}' to data type {name}.");
        }
        throw new InvalidOperationException($"Type {type} is not a defined system type.");
    }

    static DateTime ParseDate(string s)
    {
        s = s.Trim();
        string[] formats = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss.FFFFFFF", "MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss.FFFFFFF" };
        if (DateTime.TryParseExact(s, formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out var d)) return d;
        return DateTime.Parse(s, CultureInfo.InvariantCulture);
    }

    static DateTime AsDate(object v) => v is string s ? ParseDate(s) : throw new InvalidOperationException("Conversion failed when converting date and/or time from character string.");

    static DateTime DateAdd(string part, long n, DateTime d) => part switch
    {
        "year" or "yy" or "yyyy" => d.AddYears((int)n),
        "quarter" or "qq" or "q" => d.AddMonths((int)n * 3),
        "month" or "mm" or "m" => d.AddMonths((int)n),
        "dayofyear" or "dy" or "y" or "day" or "dd" or "d" or "weekday" or "dw" => d.AddDays(n),
        "week" or "wk" or "ww" => d.AddDays(7 * n),
        "hour" or "hh" => d.AddHours(n),
        "minute" or "mi" or "n" => d.AddMinutes(n),
        "second" or "ss" or "s" => d.AddSeconds(n),
        "millisecond" or "ms" => d.AddMilliseconds(n),
        _ => throw new InvalidOperationException($"'{part}' is not a recognized dateadd option."),
    };

    static long DateDiff(string part, DateTime a, DateTime b) => part switch
    {
        "year" or "yy" or "yyyy" => b.Year - a.Year,
        "quarter" or "qq" or "q" => (b.Year - a.Year) * 4 + (b.Month - 1) / 3 - (a.Month - 1) / 3,
        "month" or "mm" or "m" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "dayofyear" or "dy" or "y" or "day" or "dd" or "d" => (long)(b.Date - a.Date).TotalDays,
        "week" or "wk" or "ww" => ((long)(b.Date - a.Date).TotalDays + (int)a.DayOfWeek) / 7,
        "hour" or "hh" => (long)(Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)) / TimeSpan.TicksPerHour,
        "minute" or "mi" or "n" => (Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)) / TimeSpan.TicksPerMinute,
        "second" or "ss" or "s" => (Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)) / TimeSpan.TicksPerSecond,
        "millisecond" or "ms" => (Trunc(b, TimeSpan.TicksPerMillisecond) - Trunc(a, TimeSpan.TicksPerMillisecond)) / TimeSpan.TicksPerMillisecond,
        _ => throw new InvalidOperationException($"'{part}' is not a recognized datediff option."),
    };

    static long Trunc(DateTime d, long unit) => d.Ticks / unit * unit;

    void RegisterFunctions()
    {
        conn.CreateFunction("getutcdate", () => Values.FormatDate(DateTime.UtcNow));
        conn.CreateFunction("getdate", () => Values.FormatDate(DateTime.Now));
        conn.CreateFunction("sysutcdatetime", () => Values.FormatDate(DateTime.UtcNow));
        conn.CreateFunction("sysdatetime", () => Values.FormatDate(DateTime.Now));
        conn.CreateFunction("newid", () => Guid.NewGuid().ToString("D").ToUpperInvariant());
        conn.CreateFunction<string, long?>("db_id", n => Databases.Id(n));
        conn.CreateFunction("db_id", () => Databases.Id(DbName));
        conn.CreateFunction("db_name", () => DbName);
        conn.CreateFunction<string, long?>("object_id", ObjectId);
        // The type argument is ignored, so object_id('T', 'V') still finds table T. SQL Server
        // returns null when the object is not of the given type.
        conn.CreateFunction<string, string, long?>("object_id", (n, _) => ObjectId(n));
        conn.CreateFunction<string, object>("serverproperty", p => p?.ToLowerInvariant() switch
        {
            "engineedition" => 3L,
            "productversion" => "10.50.1600.1",
            "edition" => "Express Edition",
            "servername" or "machinename" => Server.ServerName,
            "collation" => Databases.DefaultCollation,
            _ => null,
        });
        conn.CreateFunction<string, string, object>("databasepropertyex", (db, prop) =>
        {
            var path = Databases.Find(db);
            if (path == null) return null;
            return prop?.ToLowerInvariant() switch
            {
                "collation" => Databases.Meta(path, "collation"),
                "status" => "ONLINE",
                "updateability" => "READ_WRITE",
                "useraccess" => "MULTI_USER",
                _ => null,
            };
        });
        conn.CreateFunction<string, object, object>("tsql_convert", (t, v) => ConvertTo(t, v, null));
        conn.CreateFunction<string, object, object, object>("tsql_convert", (t, v, s) => ConvertTo(t, v, s));
        conn.CreateFunction<string, string, bool?>("like", (p, v) => Like(v, p, null));
        conn.CreateFunction<string, string, string, bool?>("like", (p, v, e) => Like(v, p, string.IsNullOrEmpty(e) ? null : e[0]));
        conn.CreateFunction<object, long?>("len", v => v == null || v is DBNull ? null : Values.ToText(v).TrimEnd(' ').Length);
        conn.CreateFunction<string, string, long?>("charindex", (n, h) => n == null || h == null ? null : h.IndexOf(n, StringComparison.OrdinalIgnoreCase) + 1);
        conn.CreateFunction<string, string, long, long?>("charindex", (n, h, st) => n == null || h == null ? null : st > h.Length ? 0 : h.IndexOf(n, (int)Math.Max(0, st - 1), StringComparison.OrdinalIgnoreCase) + 1);
        // Here every string counts two bytes per character, and every value that is neither binary
        // nor text counts eight. SQL Server counts varchar at one byte per character and each type
        // at its own size, such as four for int.
        conn.CreateFunction<object, long?>("datalength", v => v switch { null or DBNull => null, byte[] b => b.Length, string s => s.Length * 2, _ => 8 });
        conn.CreateFunction<string, long, object, object>("dateadd", (p, n, d) => d == null || d is DBNull ? null : Values.FormatDate(DateAdd(p, n, AsDate(d))));
        conn.CreateFunction<string, object, object, long?>("datediff", (p, a, b) => a == null || a is DBNull || b == null || b is DBNull ? null : DateDiff(p, AsDate(a), AsDate(b)));
        // Only year, month, day, hour, minute, second and weekday are recognized here; quarter,
        // dayofyear, week and millisecond, which SQL Server accepts, throw. Weekday always counts
        // Sunday as 1, which SQL Server does only while DATEFIRST is 7. SET DATEFIRST is accepted
        // here but has no effect.
        conn.CreateFunction<string, object, long?>("datepart", (p, d) => d == null || d is DBNull ? null : p switch
        {
            "year" or "yy" or "yyyy" => AsDate(d).Year,
            "month" or "mm" or "m" => AsDate(d).Month,
            "day" or "dd" or "d" => AsDate(d).Day,
            "hour" or "hh" => AsDate(d).Hour,
            "minute" or "mi" or "n" => AsDate(d).Minute,
            "second" or "ss" or "s" => AsDate(d).Second,
            "weekday" or "dw" => (int)AsDate(d).DayOfWeek + 1,
            _ => throw new InvalidOperationException($"'{p}' is not a recognized datepart option."),
        });
        conn.CreateFunction<string, object>("tsql_var", v => v switch
        {
            "TRANCOUNT" => (long)TranCount,
            "SPID" => (long)Spid,
            "VERSION" => "Microsoft SQL Server 2008 R2 (stand-in on SQLite) - 10.50.1600.1",
            "SERVERNAME" => Server.ServerName,
            _ => throw new InvalidOperationException($"Must declare the scalar variable \"@@{v}\"."),
        });
    }

    static readonly string[] CatalogObjects = { "sysdatabases", "sysfiles", "databases", "tables", "objects" };

    long? ObjectId(string name)
    {
        if (name == null) return null;
        var parts = name.Split('.').Select(x => x.Trim('[', ']', '"')).ToList();
        string obj = parts[^1];
        string schema = parts.Count > 1 ? parts[^2] : "";
        if (CatalogObjects.Contains(obj, StringComparer.OrdinalIgnoreCase) && (schema is "" or "dbo" or "sys")) return -Array.FindIndex(CatalogObjects, x => x.Equals(obj, StringComparison.OrdinalIgnoreCase)) - 100;
        if (parts.Count > 2 && parts[^3].Length > 0 && !parts[^3].Equals(DbName, StringComparison.OrdinalIgnoreCase)) return null;
        if (schema is not ("" or "dbo")) return null;
        int i = tableNames.FindIndex(x => x.Equals(obj, StringComparison.OrdinalIgnoreCase));
        // Ids here are 1000 plus the table's position in the name list read from sqlite_master.
        // They shift when an earlier table is dropped, and a later table can take a freed id. SQL
        // Server keeps an object's id for its whole life.
        return i < 0 ? null : 1000 + i;
    }

    // ---------- execution ----------

    Rewriter NewRewriter()
    {
        CheckSchema();
        return new Rewriter(c => textColumns.Contains(c), prms);
    }

    SqliteCommand Command(string sql)
    {
        var cmd = conn.CreateCommand();
        cmd.CommandText = sql;
        cmd.CommandTimeout = 0;
        if (prms != null)
            foreach (var (n, v) in prms) cmd.Parameters.AddWithValue(n, Values.ToSqlite(v));
        return cmd;
    }

    /// <summary>Runs a batch (or an sp_executesql statement); writes its results. Returns false on error.</summary>
    public bool Execute(string sql, IDictionary<string, object> parameters, TokenWriter w, bool inProc)
    {
        prms = parameters;
        // SET options made inside sp_executesql end with it, as in SQL Server
        var saved = (FmtOnly, NoBrowse, NoCount);
        try
        {
            CheckAlive();
            Run(Sql.Split(Sql.Tokenize(sql)), w, inProc);
            return true;
        }
        catch (Exception e)
        {
            var err = Map(e);
            w.Error(err);
            w.Done(inProc ? (byte)0xFF : (byte)0xFD, ErrorBit | More, 0, 0);
            return false;
        }
        finally
        {
            if (inProc) (FmtOnly, NoBrowse, NoCount) = saved;
        }
    }

    void Run(List<List<Tok>> stmts, TokenWriter w, bool inProc)
    {
        for (int i = 0; i < stmts.Count; i++)
        {
            var st = stmts[i];
            if (st[0].Is("IF"))
            {
                if (i + 1 >= stmts.Count) throw Sql.Syntax(st, st.Count);
                bool cond = Condition(st.Skip(1).ToList());
                var then = stmts[++i];
                List<Tok> other = null;
                if (i + 1 < stmts.Count && stmts[i + 1][0].Is("ELSE")) other = stmts[++i].Skip(1).ToList();
                var chosen = cond ? then : other;
                if (chosen != null && chosen.Count > 0) Statement(chosen, w, inProc);
                continue;
            }
            Statement(st, w, inProc);
        }
    }

    /// <summary>EXEC sp_executesql N'stmt' [, N'declarations' [, @p = value ...]] inside a batch.</summary>
    void ExecuteSql(List<Tok> st, TokenWriter w, bool inProc)
    {
        var args = Sql.SplitCommas(st.GetRange(2, st.Count - 2));
        if (args[0].Count != 1 || args[0][0].K != TK.Str) throw Sql.Syntax(st, 2);
        var inner = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        // The declarations argument is skipped, so each value keeps the type it was given and its
        // name is never checked against a declared list. SQL Server converts each value to its
        // declared type and rejects undeclared names. An "@p = @v OUTPUT" argument is a syntax
        // error here.
        foreach (var a in args.Skip(2))
        {
            if (a.Count != 3 || a[0].K != TK.Param || !a[1].IsOp("=")) throw Sql.Syntax(a, 0);
            var v = a[2];
            inner[a[0].T.ToLowerInvariant()] = v.K switch
            {
                TK.Param => prms != null && prms.TryGetValue(v.T.ToLowerInvariant(), out var pv) ? pv : throw new SqlError(137, 15, $"Must declare the scalar variable \"{v.T}\"."),
                TK.Str => v.T,
                TK.Num => v.T.Contains('.') ? double.Parse(v.T, CultureInfo.InvariantCulture) : long.Parse(v.T, CultureInfo.InvariantCulture),
                _ when v.Is("NULL") => null,
                _ => throw Sql.Syntax(a, 2),
            };
        }
        var outer = prms;
        prms = inner;
        try { Run(Sql.Split(Sql.Tokenize(args[0][0].T)), w, inProc); }
        finally { prms = outer; }
    }

    public static SqlError Map(Exception e)
    {
        if (e is SqlError s) return s;
        string m = e.Message;
        Match x;
        if (e is SqliteException se)
        {
            m = Regex.Replace(m, "^SQLite Error \\d+: '(.*)'\\.?$", "$1", RegexOptions.Singleline);
            if ((x = Regex.Match(m, "no such table: (?:\\w+\\.)?(.+)")).Success) return new SqlError(208, 16, $"Invalid object name '{x.Groups[1].Value}'.");
            if ((x = Regex.Match(m, "no such column: (.+)")).Success) return new SqlError(207, 16, $"Invalid column name '{x.Groups[1].Value}'.");
            // Every SQLite UNIQUE failure is reported as error 2627, naming PK_ and the table,
            // whether it comes from a primary key or from a unique index or constraint. SQL Server
            // raises 2601 for a unique index and names the actual constraint.
            if ((x = Regex.Match(m, "UNIQUE constraint failed: (\\w+)\\.")).Success) return new SqlError(2627, 14, $"Violation of PRIMARY KEY constraint 'PK_{x.Groups[1].Value}'. Cannot insert duplicate key in object 'dbo.{x.Groups[1].Value}'.");
            if ((x = Regex.Match(m, "NOT NULL constraint failed: (\\w+)\\.(\\w+)")).Success) return new SqlError(515, 16, $"Cannot insert the value NULL into column '{x.Groups[2].Value}', table '{x.Groups[1].Value}'; column does not allow nulls.");
            if (m.Contains("FOREIGN KEY constraint failed")) return new SqlError(547, 16, "The statement conflicted with a FOREIGN KEY constraint.");
            if ((x = Regex.Match(m, "(?:table|index) \"?(\\w+)\"? already exists")).Success) return new SqlError(2714, 16, $"There is already an object named '{x.Groups[1].Value}' in the database.");
            if ((x = Regex.Match(m, "duplicate column name: (\\w+)")).Success) return new SqlError(2705, 16, $"Column names in each table must be unique. Column name '{x.Groups[1].Value}' is specified more than once.");
            // a transaction whose snapshot another writer has overtaken must be run again: SQL
            // Server reports that as a deadlock victim
            if (se.SqliteExtendedErrorCode == 517) return new SqlError(1205, 13, "Transaction was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction.");
            if (se.SqliteErrorCode is 5 or 6) return new SqlError(1222, 16, "Lock request time out period exceeded.");
            if ((x = Regex.Match(m, "near \"(.*)\": syntax error")).Success) return new SqlError(102, 15, $"Incorrect syntax near '{x.Groups[1].Value}'.");
            if (m.Contains("cannot start a transaction within a transaction")) return new SqlError(3902, 16, m);
            return new SqlError(50000, 16, m);
        }
        if ((x = Regex.Match(m, "Must add values for the following parameters: (@\\w+)")).Success) return new SqlError(137, 15, $"Must declare the scalar variable \"{x.Groups[1].Value}\".");
        if (e is InvalidOperationException && m.StartsWith("Conversion failed")) return new SqlError(245, 16, m);
        if (e is InvalidOperationException) return new SqlError(50000, 16, m);
        return new SqlError(50000, 16, "SQL Server stand-in: " + e.GetType().Name + ": " + m);
    }

    bool Condition(List<Tok> cond)
    {
        var t = new List<Tok> { Tok.W("SELECT"), Tok.W("CASE"), Tok.W("WHEN"), Tok.O("(") };
        t.AddRange(cond);
        t.AddRange(new[] { Tok.O(")"), Tok.W("THEN"), Tok.W("1"), Tok.W("ELSE"), Tok.W("0"), Tok.W("END") });
        string sql = Sql.Render(NewRewriter().Rewrite(t));
        RefreshCatalog(sql);
        using var cmd = Command(sql);
        return Convert.ToInt64(cmd.ExecuteScalar()) == 1;
    }

    void Done(TokenWriter w, bool inProc, int status, int curCmd, long count) =>
        w.Done(inProc ? (byte)0xFF : (byte)0xFD, status | More | (NoCount ? 0 : status & Count), curCmd, count);

    void Statement(List<Tok> st, TokenWriter w, bool inProc)
    {
        if (synonyms.Count > 0) st = st.Select(x => x.IsName && synonyms.TryGetValue(x.T, out var to) ? new Tok(x.K, to) : x).ToList();
        string kw = st[0].Upper;
        bool exec = !FmtOnly;
        switch (kw)
        {
            case "SELECT":
                {
                    var t = NewRewriter().Rewrite(st);
                    Query(Sql.Render(t), w, inProc, TypeHints(t));
                    return;
                }
            case "INSERT": case "UPDATE": case "DELETE":
                {
                    var rw = NewRewriter();
                    var t = kw == "INSERT" ? Insert(st) : kw == "UPDATE" ? Update(st) : Delete(st);
                    string sql = Sql.Render(rw.Rewrite(t));
                    int cmdCode = kw == "INSERT" ? 0xC3 : kw == "UPDATE" ? 0xC5 : 0xC4;
                    if (!exec) { Done(w, inProc, 0, cmdCode, 0); return; }
                    using var cmd = Command(sql);
                    int n = cmd.ExecuteNonQuery();
                    Done(w, inProc, NoCount ? 0 : Count, cmdCode, n);
                    return;
                }
            case "TRUNCATE":
                if (st.Count != 3 || !st[1].Is("TABLE")) throw Sql.Syntax(st, 1);
                // Here the rows are deleted, but an AUTOINCREMENT counter in sqlite_sequence is
                // kept, so new identity values carry on past the old ones. SQL Server's TRUNCATE
                // TABLE resets the identity to its seed. It also refuses a table that a foreign
                // key references, which this DELETE does not.
                if (exec) Exec("DELETE FROM " + st[2].Render());
                Done(w, inProc, 0, 0, 0);
                return;
            case "CREATE": if (exec) Create(st); Done(w, inProc, 0, 0, 0); return;
            case "ALTER": if (exec) Alter(st); Done(w, inProc, 0, 0, 0); return;
            case "DROP": if (exec) Drop(st); Done(w, inProc, 0, 0, 0); return;
            case "SET": Set(st); Done(w, inProc, 0, 0, 0); return;
            case "USE":
                {
                    if (st.Count != 2 || !st[1].IsName) throw Sql.Syntax(st, 1);
                    string old = DbName;
                    Use(st[1].T);
                    w.EnvChange(1, DbName, old);
                    w.Message(false, 5701, 1, 0, $"Changed database context to '{DbName}'.");
                    Done(w, inProc, 0, 0, 0);
                    return;
                }
            case "BEGIN":
                if (st.Count < 2 || !st[1].IsAny("TRAN", "TRANSACTION")) throw new SqlError(102, 15, "Incorrect syntax near 'BEGIN'. (BEGIN ... END blocks are not supported by the SQL Server stand-in)");
                Begin(w);
                Done(w, inProc, 0, 0, 0);
                return;
            case "COMMIT":
                Commit(w);
                Done(w, inProc, 0, 0, 0);
                return;
            case "ROLLBACK":
                Rollback(w);
                Done(w, inProc, 0, 0, 0);
                return;
            case "EXEC": case "EXECUTE":
                if (st.Count > 2 && st[1].Is("sp_executesql")) { ExecuteSql(st, w, inProc); return; }
                throw new SqlError(2812, 16, $"Could not find stored procedure '{Sql.Near(st, 1)}'.");
            default:
                throw new SqlError(102, 15, $"Incorrect syntax near '{st[0].T}'. ({kw} is not supported by the SQL Server stand-in)");
        }
    }

    static readonly Regex PlainName = new("^[A-Za-z_][A-Za-z0-9_]*$");

    /// <summary>Declared types of the select list's expression items (SQLite has none for them):
    /// CAST/CONVERT, COUNT, date functions, CASE, MIN/MAX/SUM of a column, and columns of derived
    /// tables that are such items.</summary>
    List<string> TypeHints(List<Tok> t)
    {
        var aliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        List<List<Tok>> outer = null;
        for (int s = t.Count - 1; s >= 0; s--)
        {
            if (!t[s].Is("SELECT")) continue;
            var items = SelectItems(t, s);
            foreach (var it in items)
            {
                if (it.Count < 3 || !it[^2].Is("AS")) continue;
                var h = HintOf(it, 0, aliases);
                if (h != null) aliases[it[^1].T] = h;
            }
            if (s == 0) outer = items;
        }
        if (outer == null) return null;
        var hints = new List<string>();
        foreach (var it in outer)
        {
            if (it.Count == 0 || it[^1].IsOp("*")) return null;
            hints.Add(HintOf(it, 0, aliases));
        }
        return hints;
    }

    static List<List<Tok>> SelectItems(List<Tok> t, int s)
    {
        int a = s + 1;
        if (a < t.Count && t[a].IsAny("DISTINCT", "ALL")) a++;
        int d = 0, end = t.Count;
        for (int i = a; i < t.Count; i++)
        {
            if (t[i].IsOp("(")) d++;
            else if (t[i].IsOp(")")) { if (d == 0) { end = i; break; } d--; }
            else if (d == 0 && t[i].IsAny("FROM", "INTO", "WHERE", "GROUP", "ORDER", "LIMIT", "HAVING", "UNION", "EXCEPT", "INTERSECT")) { end = i; break; }
        }
        return Sql.SplitCommas(t.GetRange(a, end - a));
    }

    string ColumnType(string col)
    {
        foreach (var tn in tableNames)
            if (TableInfo(tn).TryGetValue(col, out var info)) return info.Type;
        return null;
    }

    string HintOf(List<Tok> it, int i, Dictionary<string, string> aliases)
    {
        if (i >= it.Count) return null;
        var f = it[i];
        if (f.IsOp("(")) return HintOf(it, i + 1, aliases);
        if (f.Is("CASE"))
        {
            int then = Sql.FindTop(it, i + 1, x => x.Is("THEN"));
            return then < 0 ? null : HintOf(it, then + 1, aliases);
        }
        if (f.IsName && (i + 1 >= it.Count || !it[i + 1].IsOp("(")))
        {
            // a column: alias.col or col, maybe of a derived table
            var col = i + 2 < it.Count && it[i + 1].IsOp(".") ? it[i + 2] : f;
            return aliases.TryGetValue(col.T, out var h) ? h : null;
        }
        if (i + 1 >= it.Count || !it[i + 1].IsOp("(")) return null;
        if (f.IsAny("max", "min", "sum"))
        {
            int j = i + 2;
            var col = j + 2 < it.Count && it[j + 1].IsOp(".") ? it[j + 2] : it[j];
            bool call = j + 1 < it.Count && it[j + 1].IsOp("(");
            string h = col.IsName && !call ? (aliases.TryGetValue(col.T, out var ah) ? ah : ColumnType(col.T)) : HintOf(it, j, aliases);
            if (h != null && f.Is("sum") && Col.FromDecl(h)?.Kind == Kind.Int && !h.Contains("bigint")) h = "int";
            return h;
        }
        return f.Is("tsql_convert") && i + 2 < it.Count && it[i + 2].K == TK.Str ? it[i + 2].T
            : f.IsAny("count", "len", "datediff", "datepart", "db_id") ? "int"
            : f.Is("count_big") ? "bigint"
            : f.IsAny("getutcdate", "getdate", "sysdatetime", "sysutcdatetime", "dateadd") ? "datetime"
            : null;
    }

    void Query(string sql, TokenWriter w, bool inProc, List<string> hints = null)
    {
        RefreshCatalog(sql);
        using var cmd = Command(sql);
        using var r = cmd.ExecuteReader();
        int n = r.FieldCount;
        var schema = r.GetSchemaTable();
        var rows = new List<object[]>();
        if (!FmtOnly)
            while (r.Read())
            {
                var v = new object[n];
                for (int i = 0; i < n; i++) v[i] = r.IsDBNull(i) ? null : r.GetValue(i);
                rows.Add(v);
            }
        var cols = new List<Col>();
        for (int i = 0; i < n; i++)
        {
            var s = schema.Rows[i];
            string bt = s["BaseTableName"] as string, bc = s["BaseColumnName"] as string;
            Col c = null;
            if (!string.IsNullOrEmpty(bt) && !string.IsNullOrEmpty(bc) && TableInfo(bt).TryGetValue(bc, out var info))
            {
                c = Col.FromDecl(info.Type);
                if (c != null)
                {
                    c.BaseTable = bt.StartsWith("sys_") || bt == "sqlite_master" || bt == "sysfiles" ? null : bt;
                    c.BaseColumn = bc;
                    c.Nullable = !info.NotNull;
                    c.Key = s["IsKey"] is true;
                    c.Identity = s["IsAutoIncrement"] is true;
                    c.Updatable = c.BaseTable != null && !c.Identity;
                }
            }
            if (c == null && hints != null && i < hints.Count && hints[i] != null) c = Col.FromDecl(hints[i]);
            c ??= Col.FromValues(rows.Select(x => x[i]));
            string name = r.GetName(i);
            // A column with no base column whose name is not a plain identifier, such as the alias
            // [Total Cost], is sent with an empty name here. SQL Server sends the alias as
            // written.
            c.Name = c.BaseColumn != null || PlainName.IsMatch(name) ? name : "";
            cols.Add(c);
        }
        w.ColMetadata(cols);
        if (NoBrowse) w.BrowseInfo(cols);
        foreach (var row in rows) w.Row(cols, row);
        Done(w, inProc, NoCount ? 0 : Count, 0xC1, rows.Count);
    }

    // ---------- transactions ----------

    byte[] Descriptor() => BitConverter.GetBytes(TxDescriptor);

    public void Begin(TokenWriter w)
    {
        if (TranCount++ > 0) return;
        // deferred: a transaction takes the database's write lock at its first write
        Exec("BEGIN");
        TxDescriptor = ((long)Spid << 32) | ++txCounter;
        w.EnvChangeBytes(8, Descriptor(), Array.Empty<byte>());
    }

    public void Commit(TokenWriter w)
    {
        if (TranCount == 0) throw new SqlError(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--TranCount > 0) return;
        Exec("COMMIT");
        w.EnvChangeBytes(9, Array.Empty<byte>(), Descriptor());
    }

    public void Rollback(TokenWriter w)
    {
        if (TranCount == 0) throw new SqlError(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        TranCount = 0;
        try { Exec("ROLLBACK"); } catch (SqliteException) { }
        w?.EnvChangeBytes(10, Array.Empty<byte>(), Descriptor());
    }

    // ---------- SET ----------

    static readonly HashSet<string> AcceptedOptions = new(StringComparer.OrdinalIgnoreCase)
    {
        "DEADLOCK_PRIORITY", "TRANSACTION", "ANSI_NULLS", "ANSI_PADDING", "ANSI_WARNINGS", "ARITHABORT", "CONCAT_NULL_YIELDS_NULL",
        "QUOTED_IDENTIFIER", "NUMERIC_ROUNDABORT", "ANSI_NULL_DFLT_ON", "ANSI_DEFAULTS", "CURSOR_CLOSE_ON_COMMIT", "TEXTSIZE", "LOCK_TIMEOUT",
        "LANGUAGE", "DATEFORMAT", "DATEFIRST", "XACT_ABORT", "IMPLICIT_TRANSACTIONS", "NOCOUNT", "FMTONLY", "NO_BROWSETABLE", "CONTEXT_INFO",
    };

    void Set(List<Tok> st)
    {
        if (st.Count < 3 || !st[1].IsName) throw Sql.Syntax(st, 1);
        var opts = new List<string>();
        int i = 1;
        while (i < st.Count && st[i].IsName && AcceptedOptions.Contains(st[i].T))
        {
            opts.Add(st[i].Upper);
            if (i + 1 < st.Count && st[i + 1].IsOp(",")) i += 2; else { i++; break; }
        }
        if (opts.Count == 0) throw new SqlError(195, 15, $"'{st[1].T}' is not a recognized SET option.");
        bool on = st[^1].Is("ON");
        if (opts.Contains("IMPLICIT_TRANSACTIONS") && on) throw new SqlError(195, 15, "SET IMPLICIT_TRANSACTIONS ON is not supported by the SQL Server stand-in.");
        // Of the accepted options, only NOCOUNT, FMTONLY and NO_BROWSETABLE change anything here.
        // Others such as XACT_ABORT, LOCK_TIMEOUT, DATEFORMAT, DATEFIRST, ANSI_NULLS and
        // TRANSACTION ISOLATION LEVEL are accepted and ignored, whereas SQL Server applies them.
        // Dates are always parsed with the fixed formats in ParseDate.
        foreach (var o in opts)
        {
            if (o == "NOCOUNT") NoCount = on;
            else if (o == "FMTONLY") FmtOnly = on;
            else if (o == "NO_BROWSETABLE") NoBrowse = on;
        }
    }

    public void Reset()
    {
        FmtOnly = NoBrowse = NoCount = false;
    }

    // ---------- DML forms ----------

    static List<Tok> Insert(List<Tok> st)
    {
        var t = new List<Tok>(st);
        if (t.Count > 1 && !t[1].Is("INTO")) t.Insert(1, Tok.W("INTO"));
        return t;
    }

    static readonly string[] NotAlias = { "LEFT", "RIGHT", "INNER", "OUTER", "FULL", "CROSS", "JOIN", "ON", "WHERE", "GROUP", "ORDER", "WITH", "AS", "HAVING", "UNION" };

    /// <summary>The table of a DELETE/UPDATE target in its FROM clause and the name that refers to
    /// that row there: the target is an alias of a table in FROM, or a table in FROM (maybe aliased).</summary>
    static (Tok Table, Tok Ref) ResolveTarget(List<Tok> from, Tok target)
    {
        int d = 0;
        for (int i = 0; i < from.Count; i++)
        {
            if (from[i].IsOp("(")) d++;
            else if (from[i].IsOp(")")) d--;
            if (d != 0 || !from[i].IsName || !(i == 0 || from[i - 1].Is("JOIN") || from[i - 1].IsOp(",") || from[i - 1].IsOp("("))) continue;
            int a = i + 1 < from.Count && from[i + 1].Is("AS") ? i + 2 : i + 1;
            Tok alias = a < from.Count && from[a].IsName && !from[a].IsAny(NotAlias) ? from[a] : null;
            bool same(Tok x) => x != null && x.T.Equals(target.T, StringComparison.OrdinalIgnoreCase);
            if (same(alias)) return (from[i], alias);
            if (same(from[i])) return (from[i], alias ?? from[i]);
        }
        // an alias inside parentheses (joins in brackets): the name before it
        for (int i = 1; i < from.Count; i++)
        {
            if (!from[i].IsName || !from[i].T.Equals(target.T, StringComparison.OrdinalIgnoreCase)) continue;
            int j = from[i - 1].Is("AS") ? i - 2 : i - 1;
            if (j >= 0 && from[j].IsName && !from[j].IsAny(NotAlias) && !from[j].IsAny("FROM", "AND", "OR", "SELECT")) return (from[j], target);
        }
        return (target, target);
    }

    static int SkipName(List<Tok> t, int i)
    {
        // dbo.T, [dbo].[T] and T
        if (i + 2 < t.Count && t[i].IsName && t[i + 1].IsOp(".") && t[i + 2].IsName) return i + 2;
        return i;
    }

    static List<Tok> Delete(List<Tok> st)
    {
        int i = 1;
        List<Tok> limit = null;
        if (i < st.Count && st[i].Is("TOP"))
        {
            if (!st[i + 1].IsOp("(")) { limit = new() { st[i + 1] }; i += 2; }
            else { int c = Sql.MatchParen(st, i + 1); limit = st.GetRange(i + 1, c - i); i = c + 1; }
        }
        if (i < st.Count && st[i].Is("FROM")) i++;
        i = SkipName(st, i);
        if (i >= st.Count || !st[i].IsName) throw Sql.Syntax(st, i);
        var target = st[i++];
        var res = new List<Tok> { Tok.W("DELETE"), Tok.W("FROM") };
        if (i < st.Count && st[i].Is("FROM"))
        {
            var from = st.GetRange(i + 1, st.Count - i - 1);
            var (table, rf) = ResolveTarget(from, target);
            res.Add(table);
            res.AddRange(new[] { Tok.W("WHERE"), Tok.W("rowid"), Tok.W("IN"), Tok.O("("), Tok.W("SELECT"), rf, Tok.O("."), Tok.W("rowid"), Tok.W("FROM") });
            res.AddRange(from);
            if (limit != null) { res.Add(Tok.W("LIMIT")); res.AddRange(limit); }
            res.Add(Tok.O(")"));
            return res;
        }
        var rest = st.GetRange(i, st.Count - i);
        res.Add(target);
        if (limit == null) { res.AddRange(rest); return res; }
        res.AddRange(new[] { Tok.W("WHERE"), Tok.W("rowid"), Tok.W("IN"), Tok.O("("), Tok.W("SELECT"), Tok.W("rowid"), Tok.W("FROM"), target });
        res.AddRange(rest);
        res.Add(Tok.W("LIMIT")); res.AddRange(limit);
        res.Add(Tok.O(")"));
        return res;
    }

    static List<Tok> Update(List<Tok> st)
    {
        int i = SkipName(st, 1);
        if (i >= st.Count || !st[i].IsName) throw Sql.Syntax(st, i);
        var target = st[i];
        int set = Sql.FindTop(st, i + 1, x => x.Is("SET"));
        if (set < 0) throw Sql.Syntax(st, i + 1);
        int from = Sql.FindTop(st, set + 1, x => x.Is("FROM"));
        int where = Sql.FindTop(st, set + 1, x => x.Is("WHERE"));
        int assignEnd = from >= 0 ? from : where >= 0 ? where : st.Count;
        var assigns = Sql.SplitCommas(st.GetRange(set + 1, assignEnd - set - 1));
        foreach (var a in assigns)
            if (a.Count > 3 && a[1].IsOp(".") && a[3].IsOp("=")) a.RemoveRange(0, 2);
        var res = new List<Tok> { Tok.W("UPDATE") };
        if (from < 0)
        {
            res.Add(target);
            res.AddRange(st.GetRange(i + 1, set - i - 1));
            res.Add(Tok.W("SET"));
            res.AddRange(Join(assigns));
            if (where >= 0) res.AddRange(st.GetRange(where, st.Count - where));
            return res;
        }
        int fromEnd = where > from ? where : st.Count;
        var fromClause = st.GetRange(from + 1, fromEnd - from - 1);
        var (utable, uref) = ResolveTarget(fromClause, target);
        res.Add(utable);
        res.AddRange(new[] { Tok.W("AS"), Tok.W("__t"), Tok.W("SET") });
        res.AddRange(Join(assigns));
        res.Add(Tok.W("FROM"));
        res.AddRange(fromClause);
        res.Add(Tok.W("WHERE"));
        if (where > from)
        {
            res.Add(Tok.O("("));
            res.AddRange(st.GetRange(where + 1, st.Count - where - 1));
            res.Add(Tok.O(")"));
            res.Add(Tok.W("AND"));
        }
        res.AddRange(new[] { Tok.W("__t"), Tok.O("."), Tok.W("rowid"), Tok.O("="), uref, Tok.O("."), Tok.W("rowid") });
        return res;
    }

    static IEnumerable<Tok> Join(List<List<Tok>> parts)
    {
        for (int i = 0; i < parts.Count; i++)
        {
            if (i > 0) yield return Tok.O(",");
            foreach (var k in parts[i]) yield return k;
        }
    }

    // ---------- DDL ----------

    static string Unquote(Tok t) => t.T;

    void Create(List<Tok> st)
    {
        if (st.Count < 3) throw Sql.Syntax(st, 1);
        if (st[1].Is("DATABASE"))
        {
            int col = Sql.FindTop(st, 3, x => x.Is("COLLATE"));
            Databases.Create(Unquote(st[2]), col > 0 && col + 1 < st.Count ? st[col + 1].T : null);
            return;
        }
        if (st[1].Is("SYNONYM"))
        {
            int f = Sql.FindTop(st, 2, x => x.Is("FOR"));
            if (f < 3 || f + 1 >= st.Count) throw Sql.Syntax(st, f < 0 ? st.Count : f);
            Databases.SetMeta(conn, "synonym:" + st[f - 1].T, st[^1].T);
            synonyms[st[f - 1].T] = st[^1].T;
            return;
        }
        var t = NewRewriter().Rewrite(st);
        if (t[1].Is("TABLE")) { CreateTable(t); return; }
        int k = 1;
        bool unique = false;
        while (k < t.Count && t[k].IsAny("UNIQUE", "CLUSTERED", "NONCLUSTERED")) { unique |= t[k].Is("UNIQUE"); k++; }
        if (k < t.Count && t[k].Is("INDEX") && k + 3 < t.Count && t[k + 2].Is("ON"))
        {
            var table = t[k + 3];
            int open = k + 4;
            if (open >= t.Count || !t[open].IsOp("(")) throw Sql.Syntax(t, open);
            int close = Sql.MatchParen(t, open);
            var sql = new StringBuilder("CREATE ").Append(unique ? "UNIQUE " : "").Append("INDEX ")
                .Append(Tok.I(table.T + "_" + t[k + 1].T).Render()).Append(" ON ").Append(table.Render()).Append(' ')
                .Append(Sql.Render(t.GetRange(open, close - open + 1)));
            Exec(sql.ToString());
            return;
        }
        throw new SqlError(102, 15, $"Incorrect syntax near '{Sql.Near(st, 1)}'. (CREATE {Sql.Near(st, 1)} is not supported by the SQL Server stand-in)");
    }

    static readonly HashSet<string> Dropped = new(StringComparer.OrdinalIgnoreCase) { "CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "SPARSE", "ASC", "DESC" };

    /// <summary>A column definition in SQLite form; identity reported separately.</summary>
    static List<Tok> ColumnDef(List<Tok> item, out bool identity, out bool inlinePk)
    {
        identity = inlinePk = false;
        var res = new List<Tok> { item[0] };
        int i = 1;
        if (i >= item.Count || !item[i].IsName) throw Sql.Syntax(item, i);
        string type = item[i++].T.ToLowerInvariant();
        if (i < item.Count && item[i].Is("PRECISION")) { type += " precision"; i++; }
        if (i < item.Count && item[i].IsOp("("))
        {
            int c = Sql.MatchParen(item, i);
            type += "(" + string.Concat(item.Skip(i + 1).Take(c - i - 1).Select(x => x.Is("max") ? "-1" : x.T)) + ")";
            i = c + 1;
        }
        res.Add(Tok.W(type));
        for (; i < item.Count; i++)
        {
            var k = item[i];
            // IDENTITY's seed and increment are skipped. Key identities start at 1 and rise by 1,
            // and identities outside the key take the rowid. SQL Server uses IDENTITY(seed,
            // increment) as written.
            if (k.Is("IDENTITY")) { identity = true; if (i + 1 < item.Count && item[i + 1].IsOp("(")) i = Sql.MatchParen(item, i + 1); continue; }
            if (k.Is("COLLATE")) { i++; continue; }
            if (Dropped.Contains(k.T) && k.K == TK.Word) continue;
            if (k.Is("PRIMARY")) inlinePk = true;
            if (k.Is("DEFAULT") && i + 1 < item.Count)
            {
                res.Add(k);
                var n = item[i + 1];
                if (n.IsOp("(")) { int c = Sql.MatchParen(item, i + 1); res.AddRange(item.GetRange(i + 1, c - i)); i = c; }
                else if (n.K == TK.Word && i + 2 < item.Count && item[i + 2].IsOp("("))
                { int c = Sql.MatchParen(item, i + 2); res.Add(Tok.O("(")); res.AddRange(item.GetRange(i + 1, c - i)); res.Add(Tok.O(")")); i = c; }
                else if (n.IsOp("-") || n.IsOp("+")) { res.Add(n); res.Add(item[i + 2]); i += 2; }
                else { res.Add(n); i++; }
                continue;
            }
            res.Add(k);
        }
        // Any COLLATE clause was dropped above, and every text and uniqueidentifier column gets
        // NOCASE. Comparisons are therefore case-insensitive even where SQL Server would apply a
        // case-sensitive collation. SQLite's NOCASE also folds only ASCII letters, while SQL
        // Server's case-insensitive collations fold all letters.
        if (IsTextType(type) || type == "uniqueidentifier") { res.Add(Tok.W("COLLATE")); res.Add(Tok.W("NOCASE")); }
        return res;
    }

    static List<Tok> TableConstraint(List<Tok> item)
    {
        var res = new List<Tok>();
        for (int i = 0; i < item.Count; i++)
        {
            var k = item[i];
            if (k.K == TK.Word && Dropped.Contains(k.T)) continue;
            if (k.Is("WITH") && i + 1 < item.Count && item[i + 1].IsOp("(")) { i = Sql.MatchParen(item, i + 1); continue; }
            if (k.Is("ON") && i + 1 < item.Count && item[i + 1].IsName && !item[i + 1].IsAny("DELETE", "UPDATE")) { i++; continue; }
            res.Add(k);
        }
        return res;
    }

    static bool IsConstraint(List<Tok> item) => item.Count > 0 && item[0].IsAny("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK");

    static List<string> PkColumns(List<Tok> c)
    {
        int p = c.FindIndex(x => x.Is("PRIMARY"));
        if (p < 0) return null;
        int open = c.FindIndex(p, x => x.IsOp("("));
        if (open < 0) return null;
        int close = Sql.MatchParen(c, open);
        return Sql.SplitCommas(c.GetRange(open + 1, close - open - 1)).Select(x => x[0].T).ToList();
    }

    void CreateTable(List<Tok> t)
    {
        var name = t[2];
        if (t.Count < 4 || !t[3].IsOp("(")) throw Sql.Syntax(t, 3);
        int close = Sql.MatchParen(t, 3);
        var items = Sql.SplitCommas(t.GetRange(4, close - 4));
        var cons = items.Where(IsConstraint).Select(TableConstraint).ToList();
        var colItems = items.Where(x => !IsConstraint(x)).ToList();
        var pkCons = cons.FirstOrDefault(c => c.Any(x => x.Is("PRIMARY")));
        var pk = pkCons != null ? PkColumns(pkCons) : null;
        var defs = new List<List<Tok>>();
        var triggers = new List<string>();
        foreach (var item in colItems)
        {
            var d = ColumnDef(item, out bool identity, out bool inlinePk);
            if (identity)
            {
                bool solePk = inlinePk || pk != null && pk.Count == 1 && pk[0].Equals(item[0].T, StringComparison.OrdinalIgnoreCase);
                if (solePk)
                {
                    d = new List<Tok> { item[0], Tok.W("INTEGER"), Tok.W("PRIMARY"), Tok.W("KEY"), Tok.W("AUTOINCREMENT"), Tok.W("NOT"), Tok.W("NULL") };
                    if (pkCons != null) cons.Remove(pkCons);
                }
                else
                {
                    // identity that is not the whole key: takes the row's rowid after insert, so scope_identity() gives it
                    for (int j = 0; j + 1 < d.Count; j++) if (d[j].Is("NOT") && d[j + 1].Is("NULL")) { d.RemoveRange(j, 2); break; }
                    string c = item[0].Render(), tn = name.Render();
                    triggers.Add($"CREATE TRIGGER {Tok.I("__standin_identity_" + name.T).Render()} AFTER INSERT ON {tn} FOR EACH ROW WHEN NEW.{c} IS NULL BEGIN UPDATE {tn} SET {c} = NEW.rowid WHERE rowid = NEW.rowid; END");
                }
            }
            defs.Add(d);
        }
        defs.AddRange(cons);
        var sql = "CREATE TABLE " + name.Render() + " (" + string.Join(", ", defs.Select(Sql.Render)) + ")";
        Exec(sql);
        foreach (var tr in triggers) Exec(tr);
    }

    static readonly string[] DatabaseOptions = { "AUTO_CLOSE", "AUTO_SHRINK", "SINGLE_USER", "MULTI_USER", "RESTRICTED_USER", "READ_COMMITTED_SNAPSHOT", "ALLOW_SNAPSHOT_ISOLATION", "RECOVERY", "AUTO_CREATE_STATISTICS", "AUTO_UPDATE_STATISTICS", "AUTO_UPDATE_STATISTICS_ASYNC", "PAGE_VERIFY", "COMPATIBILITY_LEVEL", "ANSI_NULLS", "ANSI_PADDING", "ANSI_WARNINGS", "ARITHABORT", "QUOTED_IDENTIFIER", "CONCAT_NULL_YIELDS_NULL" };

    void Alter(List<Tok> st)
    {
        if (st.Count < 3) throw Sql.Syntax(st, 1);
        if (st[1].Is("DATABASE"))
        {
            var db = st[2].T;
            var path = Databases.Find(db) ?? throw new SqlError(5011, 14, $"User does not have permission to alter database '{db}', the database does not exist, or the database is not in a state that allows access checks.");
            if (st.Count > 4 && st[3].Is("SET"))
            {
                // options that have no meaning for a SQLite file
                if (st[4].IsAny(DatabaseOptions)) return;
                throw new SqlError(5058, 16, $"Option '{st[4].T}' cannot be set in database '{db}'. (not supported by the SQL Server stand-in)");
            }
            if (st.Count == 5 && st[3].Is("COLLATE"))
            {
                using var c = Databases.OpenFile(path);
                Databases.SetMeta(c, "collation", st[4].T);
                return;
            }
            throw Sql.Syntax(st, 3);
        }
        if (!st[1].Is("TABLE")) throw Sql.Syntax(st, 1);
        var t = NewRewriter().Rewrite(st);
        var table = t[2];
        int i = 3;
        if (i < t.Count && t[i].Is("WITH") && i + 1 < t.Count && t[i + 1].IsAny("CHECK", "NOCHECK")) i += 2;
        if (i >= t.Count) throw Sql.Syntax(t, i);
        if (t[i].Is("CHECK") && i + 2 < t.Count && t[i + 1].Is("CONSTRAINT"))
        {
            // foreign keys here are always checked; the constraint must exist
            string cname = t[i + 2].T;
            bool found = cname.Equals("ALL", StringComparison.OrdinalIgnoreCase);
            found |= TableItems(table.T, out _, out _, out _).Any(x => x.Count > 1 && x[0].Is("CONSTRAINT") && x[1].T.Equals(cname, StringComparison.OrdinalIgnoreCase));
            if (!found) throw new SqlError(4917, 16, $"Constraint '{cname}' does not exist.");
            return;
        }
        if (t[i].Is("ADD"))
        {
            var items = Sql.SplitCommas(t.GetRange(i + 1, t.Count - i - 1));
            foreach (var item in items)
            {
                if (item.Count > 0 && item[0].Is("COLUMN")) item.RemoveAt(0);
                if (!IsConstraint(item))
                {
                    var d = ColumnDef(item, out bool identity, out _);
                    if (identity) throw new SqlError(102, 15, "Adding an IDENTITY column is not supported by the SQL Server stand-in.");
                    Exec("ALTER TABLE " + table.Render() + " ADD COLUMN " + Sql.Render(d));
                    continue;
                }
                var c = TableConstraint(item);
                if (c.Any(x => x.Is("FOREIGN")) || c.Any(x => x.Is("CHECK")))
                {
                    int refAt = c.FindIndex(x => x.Is("REFERENCES"));
                    if (refAt >= 0 && (refAt + 1 >= c.Count || !tableNames.Contains(c[refAt + 1].T, StringComparer.OrdinalIgnoreCase)))
                        throw new SqlError(1767, 16, $"Foreign key '{(c[0].Is("CONSTRAINT") ? c[1].T : "")}' references invalid table '{Sql.Near(c, refAt + 1)}'.");
                    // The constraint is only written into the table's stored definition, so rows
                    // already in the table are never checked against it. SQL Server checks
                    // existing rows when it adds a foreign key or check constraint, unless WITH
                    // NOCHECK is given.
                    EditTable(table.T, list => list.Add(c));
                }
                else if (c.Any(x => x.IsAny("PRIMARY", "UNIQUE")))
                {
                    int open = c.FindIndex(x => x.IsOp("("));
                    string cname = c[0].Is("CONSTRAINT") ? c[1].T : "UQ";
                    Exec($"CREATE UNIQUE INDEX {Tok.I(table.T + "_" + cname).Render()} ON {table.Render()} {Sql.Render(c.GetRange(open, Sql.MatchParen(c, open) - open + 1))}");
                }
                else throw Sql.Syntax(item, 0);
            }
            tableInfo.Clear(); schemaVersion = -1;
            return;
        }
        if (t[i].Is("ALTER") && i + 2 < t.Count && t[i + 1].Is("COLUMN"))
        {
            var def = t.GetRange(i + 2, t.Count - i - 2);
            var d = ColumnDef(def, out _, out _);
            // Only the stored declaration changes here; existing values are neither converted nor
            // checked. Narrowing a length, or adding NOT NULL to a column that holds nulls,
            // therefore succeeds. SQL Server converts each value and fails the statement when one
            // does not fit.
            EditTable(table.T, list =>
            {
                int k = list.FindIndex(x => x.Count > 0 && x[0].IsName && x[0].T.Equals(def[0].T, StringComparison.OrdinalIgnoreCase) && !IsConstraint(x));
                if (k < 0) throw new SqlError(4924, 16, $"ALTER TABLE ALTER COLUMN failed because column '{def[0].T}' does not exist in table '{table.T}'.");
                // keep the column's other clauses (key, default) and take the new type and nullability
                var old = list[k];
                var keep = new List<Tok>();
                for (int j = 2; j < old.Count; j++)
                {
                    if (old[j].Is("NOT") && j + 1 < old.Count && old[j + 1].Is("NULL")) { j++; continue; }
                    if (old[j].Is("NULL")) continue;
                    if (old[j].Is("COLLATE")) { j++; continue; }
                    if (old[j].IsOp("(") && j == 2) { j = Sql.MatchParen(old, j); continue; }
                    keep.Add(old[j]);
                }
                var nd = new List<Tok> { d[0], d[1] };
                nd.AddRange(keep);
                nd.AddRange(d.Skip(2));
                list[k] = nd;
            });
            return;
        }
        if (t[i].Is("DROP"))
        {
            if (i + 2 < t.Count && t[i + 1].Is("CONSTRAINT"))
            {
                string cname = t[i + 2].T;
                bool found = false;
                EditTable(table.T, list =>
                {
                    int k = list.FindIndex(x => x.Count > 1 && x[0].Is("CONSTRAINT") && x[1].T.Equals(cname, StringComparison.OrdinalIgnoreCase));
                    if (k >= 0) { list.RemoveAt(k); found = true; }
                });
                if (found) return;
                var ix = table.T + "_" + cname;
                if (Scalar("SELECT count(*) FROM sqlite_master WHERE type = 'index' AND name = $n", ("$n", ix)) is long n && n > 0) { Exec("DROP INDEX " + Tok.I(ix).Render()); return; }
                throw new SqlError(3728, 16, $"'{cname}' is not a constraint.");
            }
            if (i + 2 < t.Count && t[i + 1].Is("COLUMN")) { Exec("ALTER TABLE " + table.Render() + " DROP COLUMN " + t[i + 2].Render()); tableInfo.Clear(); return; }
        }
        throw Sql.Syntax(t, i);
    }

    /// <summary>Changes a table's definition in place (SQLite keeps values untyped, so a changed
    /// declaration or an added constraint needs no copy of the rows).</summary>
    /// <summary>The column definitions and constraints of a table, as SQLite keeps them.</summary>
    List<List<Tok>> TableItems(string table, out List<Tok> t, out int open, out int close)
    {
        var sql = Scalar("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = $n COLLATE NOCASE", ("$n", table)) as string
            ?? throw new SqlError(4902, 16, $"Cannot find the object \"{table}\" because it does not exist or you do not have permissions.");
        t = Sql.Tokenize(sql);
        open = t.FindIndex(x => x.IsOp("("));
        close = Sql.MatchParen(t, open);
        return Sql.SplitCommas(t.GetRange(open + 1, close - open - 1));
    }

    void EditTable(string table, Action<List<List<Tok>>> edit)
    {
        var items = TableItems(table, out var t, out int open, out _);
        edit(items);
        var cols = items.Where(x => !IsConstraint(x));
        var cons = items.Where(IsConstraint);
        string newSql = Sql.Render(t.GetRange(0, open)) + " (" + string.Join(", ", cols.Concat(cons).Select(Sql.Render)) + ")";
        long v = (long)Scalar("PRAGMA schema_version");
        using (var cmd = conn.CreateCommand())
        {
            cmd.CommandText = $"PRAGMA writable_schema=ON; UPDATE sqlite_master SET sql = $s WHERE type = 'table' AND name = $n COLLATE NOCASE; PRAGMA schema_version = {v + 1}; PRAGMA writable_schema=OFF;";
            cmd.Parameters.AddWithValue("$s", newSql);
            cmd.Parameters.AddWithValue("$n", table);
            cmd.ExecuteNonQuery();
        }
        if (TranCount == 0) { conn.Dispose(); Open(dbPath); }
        tableInfo.Clear(); schemaVersion = -1;
    }

    void Drop(List<Tok> st)
    {
        if (st.Count < 3) throw Sql.Syntax(st, 1);
        if (st[1].Is("DATABASE"))
        {
            foreach (var part in Sql.SplitCommas(st.GetRange(2, st.Count - 2)))
            {
                string name = part[0].T;
                if (name.Equals(DbName, StringComparison.OrdinalIgnoreCase))
                    throw new SqlError(3702, 16, $"Cannot drop database \"{name}\" because it is currently in use.");
                Databases.Drop(name);
            }
            return;
        }
        var t = NewRewriter().Rewrite(st);
        if (t[1].Is("TABLE")) { Exec("DROP TABLE " + Sql.Render(t.Skip(2))); return; }
        if (t[1].Is("INDEX") && t.Count == 5 && t[3].Is("ON")) { Exec("DROP INDEX " + Tok.I(t[4].T + "_" + t[2].T).Render()); return; }
        throw Sql.Syntax(st, 1);
    }
}
