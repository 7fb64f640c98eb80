// A stand-in for Microsoft SQL Server used only for running the project here: a TDS server on 127.0.0.1
// that System.Data.SqlClient reaches, keeping each database in a SQLite file made from db/schema.sql.
// Start: dotnet run --project stubs/sqlserver -- --port 14330 --data ./sqldata --schema db/schema.sql
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

static class Program
{
    /// <summary>The database a login without Database= gets, as on SQL Server.</summary>
    public const string DefaultDatabase = "master";

    static int Main(string[] args)
    {
        int port = 14330;
        string data = "sqldata", schema = null;
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--data": data = args[i + 1]; break;
                case "--schema": schema = args[i + 1]; break;
                default: Console.Error.WriteLine($"unknown option {args[i]}"); return 2;
            }
        }
        if (args.Length % 2 != 0) { Console.Error.WriteLine("usage: --port N --data FOLDER --schema FILE"); return 2; }
        schema ??= FindSchema();
        if (schema == null || !File.Exists(schema)) { Console.Error.WriteLine("db/schema.sql not found; pass --schema"); return 2; }

        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        Database.DataDir = Path.GetFullPath(data);
        Database.SchemaPath = Path.GetFullPath(schema);
        Directory.CreateDirectory(Database.DataDir);

        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port} (data {Database.DataDir}, schema {Database.SchemaPath})");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            new Thread(new Session(client).Run) { IsBackground = true }.Start();
        }
    }

    /// <summary>db/schema.sql in the repository that holds this program (searched upward from here and from the build output).</summary>
    static string FindSchema()
    {
        foreach (var start in new[] { Directory.GetCurrentDirectory(), AppContext.BaseDirectory })
            for (var d = new DirectoryInfo(start); d != null; d = d.Parent)
            {
                var f = Path.Combine(d.FullName, "db", "schema.sql");
                if (File.Exists(f)) return f;
            }
        return null;
    }
}
