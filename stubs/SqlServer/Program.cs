// Stand-in for Microsoft SQL Server (TDS over SQLite) used to run the program here; not a real SQL Server.
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] args)
    {
        int port = 1433; string db = "sqlserver.db"; var init = new List<string>();
        for (int i = 0; i < args.Length; i++)
        {
            if (args[i] == "--port") port = int.Parse(args[++i]);
            else if (args[i] == "--db") db = args[++i];
            else if (args[i] == "--init") init.Add(args[++i]);
        }
        var cs = new Microsoft.Data.Sqlite.SqliteConnectionStringBuilder { DataSource = db, Pooling = false, DefaultTimeout = 60 }.ToString();
        Engine.ConnectionString = cs;
        foreach (var f in init)
        {
            var s = new Engine("master");
            var sink = new ConsoleSink();
            s.ExecuteBatch(File.ReadAllText(f), null, sink);
            s.Dispose();
            if (sink.Failed) { Console.Error.WriteLine($"init script {f} failed"); return 1; }
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, database {db}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new TdsConnection(client).Run()) { IsBackground = true }.Start();
        }
    }

    class ConsoleSink : ISink
    {
        public bool Failed;
        public void Result(List<Col> cols, List<object[]> rows) { }
        public void Done(long count, bool hasCount, bool select) { }
        public void Error(int number, string message) { Failed = true; Console.Error.WriteLine(message); }
    }
}
