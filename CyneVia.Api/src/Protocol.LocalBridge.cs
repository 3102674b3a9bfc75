/*
 * Frames JSON messages on a stream as a 4-byte little-endian length followed by the UTF-8 JSON
 * body, with a 1 MiB cap enforced on both write and read. Requests, responses and errors travel as
 * the records below, written with WriteAsync on one side and read with ReadAsync on the other.
 * Live sessions are found by scanning a per-user sessions directory for JSON files whose process
 * is still running.
 */
using System.Buffers.Binary;
using System.Diagnostics;
using System.Text.Json;

namespace CyneVia.Api;

public sealed record SessionInfo(string Id, string PipeName, int ProcessId, long ProcessStartUtcTicks, int ApiVersion, string Application);
public sealed record BridgeRequest(int ApiVersion, string Method, JsonElement Parameters);
public sealed record BridgeError(string Code, string Message) { public LicenseRestriction? LicenseRestriction { get; init; } }
public sealed record BridgeResponse(JsonElement? Result, BridgeError? Error);
public sealed record SelectionRequest(int Offset = 0, int Limit = 256);

public static class LocalProtocol
{
    /// <summary>
    /// Web defaults use camelCase names and case-insensitive reading, so both ends must share these
    /// options.
    /// </summary>
    public static readonly JsonSerializerOptions Json = new(JsonSerializerDefaults.Web);
    public const int MaximumMessageBytes = 1_048_576;
    public static string SessionsDirectory => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CyneVia", "Automation", "Sessions");
    public static string AddinsDirectory => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CyneVia", "Addins");
    public static async Task WriteAsync<T>(Stream stream, T value, CancellationToken ct)
    {
        var data = JsonSerializer.SerializeToUtf8Bytes(value, Json);
        if (data.Length > MaximumMessageBytes) throw new CadApiException("message_too_large", "Message exceeds 1 MiB.");
        // The length goes first so the reader knows how many body bytes to wait for; a 300-byte
        // body gets the prefix 2C 01 00 00.
        var size = new byte[4]; BinaryPrimitives.WriteInt32LittleEndian(size, data.Length);
        await stream.WriteAsync(size, ct); await stream.WriteAsync(data, ct); await stream.FlushAsync(ct);
    }
    public static async Task<T> ReadAsync<T>(Stream stream, CancellationToken ct)
    {
        var size = new byte[4]; await stream.ReadExactlyAsync(size, ct);
        var n = BinaryPrimitives.ReadInt32LittleEndian(size);
        // A zero, negative or oversized prefix is rejected before the buffer is allocated, so a
        // corrupt length cannot force a huge allocation.
        if (n is < 1 or > MaximumMessageBytes) throw new CadApiException("invalid_message", "Invalid message length.");
        var data = new byte[n]; await stream.ReadExactlyAsync(data, ct);
        var v = JsonSerializer.Deserialize<T>(data, Json);
        // A body that is the JSON literal null deserializes to null and is refused here.
        return v is null ? throw new CadApiException("invalid_message", "Empty message.") : v;
    }
    public static SessionInfo[] FindSessions()
    {
        if (!Directory.Exists(SessionsDirectory)) return [];
        var sessions = new List<SessionInfo>();
        foreach (var file in Directory.EnumerateFiles(SessionsDirectory, "*.json"))
        {
            try
            {
                var session = JsonSerializer.Deserialize<SessionInfo>(File.ReadAllText(file), Json);
                // A null result or any other API version skips the file.
                if (session?.ApiVersion != 1) continue;
                using var process = Process.GetProcessById(session.ProcessId);
                // Matching the start time rejects a stale file whose process id was reused by a
                // later process. Another process reads the start time a few milliseconds off on
                // Linux, so it must match within a second rather than to the tick.
                if (!process.HasExited && Math.Abs(process.StartTime.ToUniversalTime().Ticks - session.ProcessStartUtcTicks) < TimeSpan.TicksPerSecond) sessions.Add(session);
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or JsonException or ArgumentException or InvalidOperationException or System.ComponentModel.Win32Exception) { }
        }
        // Sorting gives callers the same order each time for the same set of sessions.
        return sessions.OrderBy(s => s.ProcessId).ThenBy(s => s.Id).ToArray();
    }
}
