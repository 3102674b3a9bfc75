using System.Diagnostics;
using System.Text.Json;
using CyneVia.Api;

namespace CyneVia.Api.Tests;

/// <summary>
/// Session files are written into the real sessions directory under fresh ids and removed again;
/// only those ids are looked at in the listing.
/// </summary>
public class FindSessionsTests
{
    private static string Write(int processId, long startTicks)
    {
        var id = Guid.NewGuid().ToString("N");
        Directory.CreateDirectory(LocalProtocol.SessionsDirectory);
        File.WriteAllText(Path.Combine(LocalProtocol.SessionsDirectory, id + ".json"),
            JsonSerializer.Serialize(new SessionInfo(id, "CyneVia.Api." + id, processId, startTicks, 1, "CyneVia"), LocalProtocol.Json));
        return id;
    }

    private static bool Listed(string id)
    {
        try { return LocalProtocol.FindSessions().Any(s => s.Id == id); }
        finally { File.Delete(Path.Combine(LocalProtocol.SessionsDirectory, id + ".json")); }
    }

    [Fact]
    public void A_live_session_is_listed_though_its_start_time_was_read_milliseconds_apart()
    {
        using var current = Process.GetCurrentProcess();
        // Another runtime reading the same start time on Linux lands about 10 ms off.
        var id = Write(current.Id, current.StartTime.ToUniversalTime().Ticks + TimeSpan.FromMilliseconds(10).Ticks);
        Assert.True(Listed(id));
    }

    [Fact]
    public void A_session_of_an_exited_process_is_refused()
    {
        using var child = Process.Start(new ProcessStartInfo("sleep", "30") { UseShellExecute = false });
        var startTicks = child.StartTime.ToUniversalTime().Ticks;
        child.Kill();
        child.WaitForExit();
        var id = Write(child.Id, startTicks);
        Assert.False(Listed(id));
    }

    [Fact]
    public void A_process_id_reused_by_a_later_process_is_refused()
    {
        using var current = Process.GetCurrentProcess();
        var id = Write(current.Id, current.StartTime.ToUniversalTime().Ticks - TimeSpan.FromMinutes(5).Ticks);
        Assert.False(Listed(id));
    }
}
