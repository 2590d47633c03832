// Stand-in for SQL Server (no T-SQL server can be had here): listens on 127.0.0.1:<port> and serves the product's database
// from SQLite files, one per database name, in <data folder>; a database not seen before is created from the schema files.
// Usage: SqlServer <data folder> <schema.sql> [<port>]   (extra schema files may follow the port)
using System.Net;
using System.Net.Sockets;

var dataDir = args.Length > 0 ? args[0] : "data";
var schema = args.Length > 1 ? args[1] : "schema.sql";
int port = args.Length > 2 ? int.Parse(args[2]) : 14330;
var server = new Server(dataDir, new[] { schema }.Concat(args.Skip(3)));
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + port);
while (true)
{
    var client = listener.AcceptTcpClient();
    client.NoDelay = true;
    new Thread(() => new TdsConnection(client, server).Run()) { IsBackground = true }.Start();
}
