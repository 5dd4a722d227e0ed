// Stand-in for Microsoft SQL Server: start-up. Listens on 127.0.0.1 for TDS clients, keeps its data in a SQLite file
// and runs the given T-SQL scripts at start.
//   dotnet run --project stubs/SqlServer -- --port 14330 --data /some/file.db --script db/schema.sql [--script more.sql]
using System.Net;
using System.Net.Sockets;
using SqlServerStandIn;

int port = 14330; string data = "sqlserver.db"; var scripts = new List<string>();
for (int i = 0; i + 1 < args.Length; i += 2)
    switch (args[i])
    {
        case "--port": port = int.Parse(args[i + 1]); break;
        case "--data": data = args[i + 1]; break;
        case "--script": scripts.Add(args[i + 1]); break;
        default: Console.Error.WriteLine("usage: --port N --data file.db [--script file.sql]..."); return 2;
    }
if (Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_LOG") is { Length: > 0 } log)
    Console.SetError(TextWriter.Synchronized(new StreamWriter(log, true) { AutoFlush = true }));
var engine = new Engine(Path.GetFullPath(data));
foreach (var s in scripts) engine.RunScript(File.ReadAllText(s));
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port} (data {data})");
while (true)
{
    var client = listener.AcceptTcpClient();
    client.NoDelay = true;
    new Thread(() => new TdsConnection(client, engine).Run()) { IsBackground = true }.Start();
}
