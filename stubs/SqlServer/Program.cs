// Stand-in for Microsoft SQL Server, for 001's SqlDbUtilities (System.Data.SqlClient under Mono).
// It listens on 127.0.0.1, speaks the part of the TDS protocol that SqlClient needs for a plain
// connection (pre-login without encryption, login, SQL batches, sp_executesql RPC calls, results,
// row counts and errors) and hands the SQL on to SQLite (Microsoft.Data.Sqlite), one in-memory
// database per database name, kept while the stand-in runs. Logins are not checked.
//
// Usage: dotnet SqlServerStandIn.dll [--port N]
//   --port 0 (the default) takes a free port; the first line printed is "listening on 127.0.0.1:PORT".
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

public static class Program
{
    public static void Main(string[] args)
    {
        int port = 0;
        for (int i = 0; i < args.Length; i++)
        {
            if (args[i] == "--port" && i + 1 < args.Length) port = int.Parse(args[++i]);
        }
        var engine = new Engine();
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("listening on 127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
        Console.Out.Flush();
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var session = new Session(client, engine);
            new Thread(session.Run) { IsBackground = true }.Start();
        }
    }
}
