// Stand-in for a network ESC/POS receipt printer (raw TCP, port 9100), used only to run the project here.
// Each connection's bytes are kept in a new file in the output folder; the file's name is printed.
// Start: dotnet run --project stubs/printer -- [--port 9100] [--out <folder>]
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

int port = 9100;
string output = Path.Combine(Path.GetTempPath(), "printer-out");
for (int i = 0; i + 1 < args.Length; i += 2)
{
    if (args[i] == "--port") port = int.Parse(args[i + 1]);
    else if (args[i] == "--out") output = args[i + 1];
}
Directory.CreateDirectory(output);
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"printer stand-in listening on 127.0.0.1:{port}, jobs in {output}");
int job = 0;
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    string file = Path.Combine(output, $"job-{DateTime.Now:yyyyMMdd-HHmmss-fff}-{Interlocked.Increment(ref job)}.bin");
    _ = Task.Run(async () =>
    {
        var bytes = new MemoryStream();
        using (client)
            await client.GetStream().CopyToAsync(bytes);
        File.WriteAllBytes(file, bytes.ToArray());
        Console.WriteLine(file);
    });
}
