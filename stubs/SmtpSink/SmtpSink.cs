// Stand-in for an SMTP server (NOT a mail server): a small SMTP sink for EmailProvider's mails.
// Listens on 127.0.0.1:<port>, speaks what System.Net.Mail sends (EHLO/HELO, MAIL, RCPT, DATA, RSET, NOOP, QUIT;
// no AUTH, no STARTTLS) and writes each received message to <folder>/<time>-<n>.eml, nothing is relayed.
// Run: dotnet run --project stubs/SmtpSink -- [port] [folder]
//      (or ELBEVEX_SMTP_SINK_PORT / ELBEVEX_SMTP_SINK_DIR; defaults 2525 and ./smtp-sink-mail),
//      then point the product at it: ELBEVEX_SMTP_HOST=127.0.0.1 ELBEVEX_SMTP_PORT=2525.
// In-process (tests): using var sink = SmtpSink.Start(0, folder); sink.Port is the port it got.
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace ElbeVex.Stubs;

/// <summary>
/// Accepts SMTP sessions on loopback, each on its own task, and answers each command line in a
/// small state machine keyed on the envelope sender and recipients. After DATA, it writes the
/// message body to a .tmp file and then renames it to .eml.
/// </summary>
public sealed class SmtpSink : IDisposable
{
    private readonly TcpListener _listener;
    private readonly CancellationTokenSource _stop = new();
    private int _messageCounter;

    private SmtpSink(TcpListener listener, string folder)
    {
        _listener = listener;
        Folder = folder;
        Port = ((IPEndPoint)listener.LocalEndpoint).Port;
    }

    public int Port { get; }

    public string Folder { get; }

    public static SmtpSink Start(int port, string folder)
    {
        Directory.CreateDirectory(folder);
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        var sink = new SmtpSink(listener, Path.GetFullPath(folder));
        _ = Task.Run(sink.AcceptLoopAsync);
        return sink;
    }

    public static async Task<int> Main(string[] args)
    {
        string? portText = args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("ELBEVEX_SMTP_SINK_PORT");
        string folder = args.Length > 1 ? args[1] : Environment.GetEnvironmentVariable("ELBEVEX_SMTP_SINK_DIR") ?? "smtp-sink-mail";
        int port = int.TryParse(portText, out var p) ? p : 2525;

        using var sink = Start(port, folder);
        Console.WriteLine($"SMTP sink listening on 127.0.0.1:{sink.Port}, writing messages to {sink.Folder}");

        var stopped = new TaskCompletionSource();
        Console.CancelKeyPress += (_, e) => { e.Cancel = true; stopped.TrySetResult(); };
        AppDomain.CurrentDomain.ProcessExit += (_, _) => stopped.TrySetResult();
        await stopped.Task;
        return 0;
    }

    public void Dispose()
    {
        _stop.Cancel();
        _listener.Stop();
    }

    private async Task AcceptLoopAsync()
    {
        while (!_stop.IsCancellationRequested)
        {
            TcpClient client;
            try
            {
                client = await _listener.AcceptTcpClientAsync(_stop.Token);
            }
            catch
            {
                return;
            }

            _ = Task.Run(() => HandleSessionAsync(client));
        }
    }

    private async Task HandleSessionAsync(TcpClient client)
    {
        using var _ = client;
        try
        {
            var stream = client.GetStream();
            // Latin-1 keeps every byte of the message as it came.
            using var reader = new StreamReader(stream, Encoding.Latin1);
            using var writer = new StreamWriter(stream, Encoding.Latin1) { NewLine = "\r\n", AutoFlush = true };

            string? sender = null;
            var recipients = new List<string>();

            await writer.WriteLineAsync("220 127.0.0.1 SMTP sink ready");

            string? line;
            while ((line = await reader.ReadLineAsync(_stop.Token)) != null)
            {
                string verb = line.Split(' ', 2)[0].ToUpperInvariant();
                string argument = line.Length > verb.Length ? line[(verb.Length + 1)..].Trim() : string.Empty;

                switch (verb)
                {
                    case "EHLO":
                        await writer.WriteLineAsync("250-127.0.0.1");
                        await writer.WriteLineAsync("250 8BITMIME");
                        break;
                    case "HELO":
                        await writer.WriteLineAsync("250 127.0.0.1");
                        break;
                    case "MAIL":
                        sender = ExtractAddress(argument);
                        recipients.Clear();
                        await writer.WriteLineAsync("250 OK");
                        break;
                    case "RCPT":
                        // Any sender and recipient text is accepted without a syntax or domain
                        // check, whereas a real SMTP server answers a malformed or unknown address
                        // with an error reply.
                        if (sender == null)
                        {
                            await writer.WriteLineAsync("503 MAIL first");
                            break;
                        }

                        recipients.Add(ExtractAddress(argument));
                        await writer.WriteLineAsync("250 OK");
                        break;
                    case "DATA":
                        if (sender == null || recipients.Count == 0)
                        {
                            await writer.WriteLineAsync("503 MAIL and RCPT first");
                            break;
                        }

                        await writer.WriteLineAsync("354 End data with <CR><LF>.<CR><LF>");
                        string? file = await ReceiveMessageAsync(reader, sender, recipients);
                        if (file == null)
                            return;

                        await writer.WriteLineAsync("250 OK queued as " + Path.GetFileNameWithoutExtension(file));
                        sender = null;
                        recipients.Clear();
                        break;
                    case "RSET":
                        sender = null;
                        recipients.Clear();
                        await writer.WriteLineAsync("250 OK");
                        break;
                    case "NOOP":
                        await writer.WriteLineAsync("250 OK");
                        break;
                    case "QUIT":
                        await writer.WriteLineAsync("221 Bye");
                        return;
                    default:
                        await writer.WriteLineAsync("502 Command not implemented");
                        break;
                }
            }
        }
        catch (Exception ex) when (ex is IOException or OperationCanceledException or ObjectDisposedException)
        {
            // Client went away or the sink is stopping.
        }
    }

    private async Task<string?> ReceiveMessageAsync(StreamReader reader, string sender, List<string> recipients)
    {
        var message = new StringBuilder();
        message.Append("X-Envelope-From: ").Append(sender).Append("\r\n");
        message.Append("X-Envelope-To: ").Append(string.Join(", ", recipients)).Append("\r\n");

        string? line;
        while ((line = await reader.ReadLineAsync(_stop.Token)) != null)
        {
            // Only a line that starts with two dots loses its first dot here. RFC 5321 removes the
            // first dot of any line longer than one character that begins with a period, so a line
            // such as ".x" is kept unchanged here.
            if (line == ".")
            {
                string name = $"{DateTime.UtcNow:yyyyMMdd-HHmmss-fff}-{Interlocked.Increment(ref _messageCounter)}";
                string tempPath = Path.Combine(Folder, name + ".tmp");
                string finalPath = Path.Combine(Folder, name + ".eml");
                await File.WriteAllTextAsync(tempPath, message.ToString(), Encoding.Latin1);
                File.Move(tempPath, finalPath);
                return finalPath;
            }

            // Undo dot-stuffing.
            message.Append(line.StartsWith("..", StringComparison.Ordinal) ? line[1..] : line).Append("\r\n");
        }

        return null;
    }

    private static string ExtractAddress(string argument)
    {
        int start = argument.IndexOf('<');
        int end = argument.IndexOf('>', start + 1);
        if (start >= 0 && end > start)
            return argument[(start + 1)..end];

        int colon = argument.IndexOf(':');
        return colon >= 0 ? argument[(colon + 1)..].Trim() : argument;
    }
}
