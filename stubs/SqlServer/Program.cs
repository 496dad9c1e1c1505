// Stand-in for Microsoft SQL Server, for running the data parts on machines without it.
// It is not SQL Server: it speaks the part of TDS that SqlClient uses (PRELOGIN without
// encryption, LOGIN7, SQL batches, RPC sp_executesql, transaction requests) on 127.0.0.1, and
// hands the relational work to PostgreSQL through Npgsql, turning the T-SQL that the parts send
// into PostgreSQL (TSql.cs). Written from what the parts send, not from any product's source.
// Settings: appsettings.txt beside the program, or --port=, --postgres=, --schema= arguments.
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

public static class Program
{
    public static async Task<int> Main(string[] args)
    {
        var settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        var file = Path.Combine(AppContext.BaseDirectory, "appsettings.txt");
        if (!File.Exists(file)) file = "appsettings.txt";
        if (File.Exists(file))
            foreach (var line in File.ReadAllLines(file))
                if (line.Contains('=') && !line.TrimStart().StartsWith('#'))
                    settings[line[..line.IndexOf('=')].Trim()] = line[(line.IndexOf('=') + 1)..].Trim();
        foreach (var a in args.Where(a => a.StartsWith("--") && a.Contains('=')))
            settings[a[2..a.IndexOf('=')]] = a[(a.IndexOf('=') + 1)..];

        string pg = settings["postgres"];
        Engine.Prepare(pg);
        if (settings.TryGetValue("schema", out var schema) && schema != "")
        {
            await using var cnn = new Npgsql.NpgsqlConnection(pg);
            await cnn.OpenAsync();
            var session = new Engine(cnn);
            session.Run(File.ReadAllText(schema), new Dictionary<string, object>(), (_, _) => { }, _ => { });
            Console.WriteLine($"schema {schema} run");
        }

        var listener = new TcpListener(IPAddress.Loopback, int.Parse(settings["port"]));
        listener.Start();
        Console.WriteLine($"listening on 127.0.0.1:{settings["port"]}");
        while (true)
        {
            var client = await listener.AcceptTcpClientAsync();
            _ = Task.Run(() => new TdsSession(client, pg).Serve());
        }
    }
}
