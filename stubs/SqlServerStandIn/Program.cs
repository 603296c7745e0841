// Stand-in for SQL Server for this project's tests and runs: a small TDS 7.4 server on
// 127.0.0.1 that keeps each database in one SQLite file and checks SQL logins against its own
// users. Usage:
//   SqlServerStandIn --data DIR [--port 1433] [--browser-port 1434] [--user NAME:PASSWORD]... [--users FILE]
// FILE holds one NAME:PASSWORD a line. The browser port answers SqlClient's instance look-up
// (SSRP, UDP) for a server name with an instance (.\SQLEXPRESS) with the TCP port; 0 turns it off.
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
        int port = 1433, browserPort = 1434;
        for (int i = 0; i < args.Length; i++)
        {
            string Next() => i + 1 < args.Length ? args[++i] : throw new ArgumentException("missing value after " + args[i]);
            switch (args[i])
            {
                case "--port": port = int.Parse(Next()); break;
                case "--browser-port": browserPort = int.Parse(Next()); break;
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
        if (browserPort > 0) new Thread(() => Browser(browserPort, port)) { IsBackground = true }.Start();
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

    /// <summary>SSRP: a CLNT_UCAST_INST request (0x04, instance name) gets the TCP port.</summary>
    static void Browser(int browserPort, int port)
    {
        UdpClient udp;
        try { udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, browserPort)); }
        catch (SocketException e) { Console.Error.WriteLine($"browser port {browserPort} not available: {e.Message}"); return; }
        while (true)
        {
            IPEndPoint from = null;
            var req = udp.Receive(ref from);
            if (req.Length < 1 || req[0] != 0x04) continue;
            string inst = System.Text.Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0');
            var data = System.Text.Encoding.ASCII.GetBytes($"ServerName;{ServerName};InstanceName;{inst};IsClustered;No;Version;10.50.1600.1;tcp;{port};;");
            var resp = new byte[3 + data.Length];
            resp[0] = 0x05; resp[1] = (byte)data.Length; resp[2] = (byte)(data.Length >> 8);
            data.CopyTo(resp, 3);
            udp.Send(resp, resp.Length, from);
        }
    }

    static void AddUser(string s)
    {
        int p = s.IndexOf(':');
        if (p <= 0) throw new ArgumentException("user must be NAME:PASSWORD: " + s);
        Users[s[..p]] = s[(p + 1)..];
    }
}
