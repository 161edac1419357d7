// Stand-in for SQL Server: a TDS 7.4 server on loopback in front of SQLite, one SQLite file per
// database name in the data folder. It serves what the project's callers send through
// System.Data.SqlClient: PRELOGIN without encryption, LOGIN7 with a SQL login, SQL batches and
// sp_executesql, results, row counts and errors, SELECT @@VERSION and BACKUP DATABASE.
// Usage: SqlServer <port> <data folder>
using System.Net;
using System.Net.Sockets;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public static class Program
{
    public static int Main(string[] args)
    {
        if (args.Length < 2)
        {
            Console.Error.WriteLine("usage: SqlServer <port> <data folder>");
            return 2;
        }
        var dataDir = Path.GetFullPath(args[1]);
        Directory.CreateDirectory(dataDir);
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{((IPEndPoint)listener.LocalEndpoint).Port}, data in {dataDir}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            var session = new TdsSession(client, dataDir);
            new Thread(session.Run) { IsBackground = true }.Start();
        }
    }
}
