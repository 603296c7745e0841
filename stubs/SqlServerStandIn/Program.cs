// Stand-in for SQL Server for this project's tests and runs: a small TDS 7.4 server on
// 127.0.0.1 that keeps each database in one SQLite file and checks SQL logins against its own
// users. Usage:
//   SqlServerStandIn --data DIR [--port 1433] [--user NAME:PASSWORD]... [--users FILE]
// FILE holds one NAME:PASSWORD a line.
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

static class Server
{
    public const string ServerName = "SQLSTANDIN";
    public static string DataDir;
    public static readonly Dictionary<string, string> Users = new(StringComparer.OrdinalIgnoreCase);

    static int Main(string[] args)
    {
        int port = 1433;
        for (int i = 0; i < args.Length; i++)
        {
            string Next() => i + 1 < args.Length ? args[++i] : throw new ArgumentException("missing value after " + args[i]);
            switch (args[i])
            {
                case "--port": port = int.Parse(Next()); break;
                case "--data": DataDir = Path.GetFullPath(Next()); break;
                case "--user": AddUser(Next()); break;
                case "--users": foreach (var l in File.ReadAllLines(Next())) if (l.Trim().Length > 0 && !l.StartsWith('#')) AddUser(l.Trim()); break;
                default: Console.Error.WriteLine("unknown argument " + args[i]); return 2;
            }
        }
        if (DataDir == null || Users.Count == 0)
        {
            Console.Error.WriteLine("usage: SqlServerStandIn --data DIR [--port 1433] --user NAME:PASSWORD [--users FILE]");
            return 2;
        }
        Directory.CreateDirectory(DataDir);
        Databases.EnsureMaster();
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, data in {DataDir}");
        int spid = 50;
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            int id = Interlocked.Increment(ref spid);
            new Thread(() => new Session(client, id).Run()) { IsBackground = true }.Start();
        }
    }

    static void AddUser(string s)
    {
        int p = s.IndexOf(':');
        if (p <= 0) throw new ArgumentException("user must be NAME:PASSWORD: " + s);
        Users[s[..p]] = s[(p + 1)..];
    }
}
