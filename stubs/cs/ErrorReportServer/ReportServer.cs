// Stand-in for the error report server at AppConfig.ErrorReportingUrl (outside code that can't be had here):
// takes the reports that ErrorReportService POSTs, checks X-App-Id and, as BuildSignatureHeaders makes it,
// X-Signature = hex HMACSHA256(secret, "X-Timestamp.X-Nonce.hex SHA256(body)"); stores each accepted report
// as a .json file in a folder and answers 200, else 401.
// Start: dotnet run --project stubs/cs/ErrorReportServer -- <port> <folder> <appId> <secret>
using System.Net;
using System.Security.Cryptography;
using System.Text;

namespace ErrorReportServer;

public static class ReportServer
{
    public static async Task Main(string[] args)
    {
        Start(int.Parse(args[0]), args[1], args[2], args[3]);
        Console.WriteLine($"Listening on http://127.0.0.1:{args[0]}/, reports go to {Path.GetFullPath(args[1])}");
        await Task.Delay(Timeout.Infinite);
    }

    /// <summary>Serves on 127.0.0.1 at <paramref name="port"/> until the listener returned is closed.</summary>
    public static HttpListener Start(int port, string folder, string appId, string secret)
    {
        Directory.CreateDirectory(folder);
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Start();
        _ = Task.Run(async () =>
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await listener.GetContextAsync(); }
                catch { return; }
                var request = context.Request;
                using var body = new MemoryStream();
                await request.InputStream.CopyToAsync(body);
                var signed = $"{request.Headers["X-Timestamp"]}.{request.Headers["X-Nonce"]}.{Hex(SHA256.HashData(body.ToArray()))}";
                var accepted = request.HttpMethod == "POST" && request.Headers["X-App-Id"] == appId &&
                    request.Headers["X-Signature"] == Hex(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(signed)));
                var file = Path.Combine(folder, Guid.NewGuid().ToString("N") + ".json");
                if (accepted) File.WriteAllBytes(file, body.ToArray());
                Console.WriteLine(accepted ? $"stored {file}" : "refused: wrong app id or signature");
                context.Response.StatusCode = accepted ? 200 : 401;
                context.Response.Close();
            }
        });
        return listener;
    }

    private static string Hex(byte[] bytes) => Convert.ToHexString(bytes).ToLowerInvariant();
}
