// Stand-in for SQL Server for this project's tests and runs: the databases, one SQLite file each
// (<data folder>/<name>.sqlite), with the database id, collation and creation date kept inside.
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

static class Databases
{
    static readonly object gate = new();
    static readonly Dictionary<string, int> generations = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// This collation is fixed, while a real SQL Server uses the server collation chosen at setup.
    /// </summary>
    public const string DefaultCollation = "SQL_Latin1_General_CP1_CI_AS";

    public static string Find(string name)
    {
        if (!ValidName(name)) return null;
        foreach (var f in Directory.GetFiles(Server.DataDir, "*.sqlite"))
            if (Path.GetFileNameWithoutExtension(f).Equals(name, StringComparison.OrdinalIgnoreCase)) return f;
        return null;
    }

    public static string NameOf(string path) => Path.GetFileNameWithoutExtension(path);

    public static List<string> All() => Directory.GetFiles(Server.DataDir, "*.sqlite").OrderBy(f => f, StringComparer.OrdinalIgnoreCase).ToList();

    static bool ValidName(string n) =>
        !string.IsNullOrWhiteSpace(n) && n.Length <= 128 && n.IndexOfAny(new[] { '/', '\\', ':', '\0', '*', '?', '"', '<', '>', '|' }) < 0 && n != "." && n != "..";

    public static int Generation(string name) { lock (gate) return generations.TryGetValue(name, out var g) ? g : 0; }

    public static SqliteConnection OpenFile(string path, SqliteOpenMode mode = SqliteOpenMode.ReadWrite)
    {
        var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Mode = mode, Pooling = false, DefaultTimeout = 30 }.ToString());
        c.Open();
        return c;
    }

    public static string Meta(string path, string key)
    {
        using var c = OpenFile(path);
        using var cmd = c.CreateCommand();
        cmd.CommandText = "SELECT value FROM __standin_meta WHERE name = $k";
        cmd.Parameters.AddWithValue("$k", key);
        return cmd.ExecuteScalar() as string;
    }

    public static void SetMeta(SqliteConnection c, string key, string value)
    {
        using var cmd = c.CreateCommand();
        cmd.CommandText = "INSERT OR REPLACE INTO __standin_meta(name, value) VALUES ($k, $v)";
        cmd.Parameters.AddWithValue("$k", key);
        cmd.Parameters.AddWithValue("$v", value);
        cmd.ExecuteNonQuery();
    }

    public static long? Id(string name)
    {
        var p = Find(name);
        return p == null ? null : long.Parse(Meta(p, "id") ?? "0", CultureInfo.InvariantCulture);
    }

    public static void EnsureMaster()
    {
        if (Find("master") == null) CreateFile("master", null, 1);
    }

    public static void Create(string name, string collation)
    {
        lock (gate)
        {
            if (!ValidName(name)) throw new SqlError(102, 15, $"Incorrect syntax near '{name}'.");
            if (Find(name) != null) throw new SqlError(1801, 16, $"Database '{name}' already exists. Choose a different database name.");
            int id = Math.Max(4, All().Select(p => int.Parse(Meta(p, "id") ?? "0", CultureInfo.InvariantCulture)).DefaultIfEmpty(0).Max()) + 1;
            CreateFile(name, collation, id);
        }
    }

    static void CreateFile(string name, string collation, int id)
    {
        using var c = OpenFile(Path.Combine(Server.DataDir, name + ".sqlite"), SqliteOpenMode.ReadWriteCreate);
        using (var cmd = c.CreateCommand())
        {
            cmd.CommandText = "PRAGMA journal_mode=WAL; CREATE TABLE __standin_meta(name TEXT PRIMARY KEY, value TEXT);";
            cmd.ExecuteNonQuery();
        }
        SetMeta(c, "id", id.ToString(CultureInfo.InvariantCulture));
        SetMeta(c, "collation", collation ?? DefaultCollation);
        SetMeta(c, "created", Values.FormatDate(DateTime.Now));
    }

    public static void Drop(string name)
    {
        lock (gate)
        {
            var p = Find(name);
            if (p == null || name.Equals("master", StringComparison.OrdinalIgnoreCase))
                throw new SqlError(3701, 11, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.");
            foreach (var f in new[] { p, p + "-wal", p + "-shm" }) if (File.Exists(f)) File.Delete(f);
            generations[name] = Generation(name) + 1;
        }
    }
}
