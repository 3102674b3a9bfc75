/*
 * Launches the built server as a child dotnet process over stdio with the MCP client, inside a
 * temporary data home that InitializeAsync creates and DisposeAsync deletes. Each test writes
 * session files into that home's sessions directory. It then either reads the session list or
 * answers one request on the session's named pipe with a prepared bridge response, and checks how
 * the server turns that reply into a tool result. xUnit makes a new instance for each test, so
 * each test gets its own data home and server process.
 */
using System.Diagnostics;
using System.IO.Pipes;
using System.Text.Json;
using CyneVia.Api;
using ModelContextProtocol.Client;
using ModelContextProtocol.Protocol;

namespace CyneVia.Mcp.Tests;

/// <summary>
/// Starts the built server (CyneVia.Mcp/bin) over stdio with the SDK's client. The server's sessions
/// directory is moved into a temporary folder through XDG_DATA_HOME, where the tests write the
/// session file of this test process, as a running CyneVia would.
/// </summary>
public sealed class McpServerTests : IAsyncLifetime
{
    /// <summary>
    /// A new GUID per instance keeps the data homes of tests apart.
    /// </summary>
    private readonly string dataHome = Path.Combine(Path.GetTempPath(), "cynevia-mcp-tests-" + Guid.NewGuid().ToString("N"));
    private McpClient client;

    private string SessionsDirectory => Path.Combine(dataHome, "CyneVia", "Automation", "Sessions");

    public async Task InitializeAsync()
    {
        Directory.CreateDirectory(SessionsDirectory);
        // The path climbs from the test output folder to the server's Debug build, so that build
        // must exist before the tests run.
        var server = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../CyneVia.Mcp/bin/Debug/CyneVia.Mcp.dll"));
        client = await McpClient.CreateAsync(new StdioClientTransport(new StdioClientTransportOptions
        {
            Command = "dotnet",
            Arguments = [server],
            EnvironmentVariables = new Dictionary<string, string> { ["XDG_DATA_HOME"] = dataHome },
        }));
    }

    public async Task DisposeAsync()
    {
        await client.DisposeAsync();
        Directory.Delete(dataHome, true);
    }

    private SessionInfo WriteSession()
    {
        var id = Guid.NewGuid().ToString("N");
        // The id and start time of this test process are recorded as the session's owner, so the
        // session points at a process that is running.
        using var current = Process.GetCurrentProcess();
        // The pipe name is built from the same id, and ServeOnce listens on that name.
        var session = new SessionInfo(id, "CyneVia.Api." + id, current.Id, current.StartTime.ToUniversalTime().Ticks, 1, "CyneVia");
        File.WriteAllText(Path.Combine(SessionsDirectory, id + ".json"), JsonSerializer.Serialize(session, LocalProtocol.Json));
        return session;
    }

    private static async Task ServeOnce(SessionInfo session, BridgeResponse response)
    {
        // One server instance in byte mode; it serves a single request and is disposed after the
        // reply.
        using var pipe = new NamedPipeServerStream(session.PipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
        // The wait for the server to connect is limited to 30 seconds, so a call that never
        // reaches the pipe fails the test instead of hanging it.
        await pipe.WaitForConnectionAsync(new CancellationTokenSource(TimeSpan.FromSeconds(30)).Token);
        // The request is read and discarded, because only the reply matters to these tests.
        await LocalProtocol.ReadAsync<BridgeRequest>(pipe, CancellationToken.None);
        await LocalProtocol.WriteAsync(pipe, response, CancellationToken.None);
    }

    /// <summary>
    /// Single and IsType make the helper also assert that the result holds exactly one text block.
    /// </summary>
    private static string Text(CallToolResult result) => Assert.IsType<TextContentBlock>(Assert.Single(result.Content)).Text;

    [Fact]
    public async Task The_server_lists_its_36_tools()
    {
        var tools = await client.ListToolsAsync();
        // The exact count: adding or removing a tool means this number must change.
        Assert.Equal(36, tools.Count);
        Assert.Contains(tools, t => t.Name == "cad_list_sessions");
    }

    [Fact]
    public async Task A_running_session_written_by_another_process_is_listed()
    {
        var session = WriteSession();
        var result = await client.CallToolAsync("cad_list_sessions");
        Assert.Contains(session.Id, Text(result));
    }

    [Fact]
    public async Task A_tool_call_is_forwarded_over_the_session_pipe()
    {
        var session = WriteSession();
        var document = new DocumentInfo("doc", "drawing.jdc", 4, 2, true, false);
        // ServeOnce is started but not awaited, so the pipe is already listening when the tool
        // call forwards to it.
        var served = ServeOnce(session, new BridgeResponse(JsonSerializer.SerializeToElement(document, LocalProtocol.Json), null));

        var result = await client.CallToolAsync("cad_get_document", new Dictionary<string, object> { ["sessionId"] = session.Id });

        // Awaiting here surfaces any exception thrown on the pipe side.
        await served;
        Assert.NotEqual(true, result.IsError);
        Assert.Contains("\"fileName\":\"drawing.jdc\"", Text(result));
    }

    [Fact]
    public async Task A_cad_error_becomes_a_tool_error_with_code_and_message()
    {
        var session = WriteSession();
        var served = ServeOnce(session, new BridgeResponse(null, new BridgeError("cad_busy", "Finish the current command first.")));

        var result = await client.CallToolAsync("cad_get_document", new Dictionary<string, object> { ["sessionId"] = session.Id });

        await served;
        Assert.True(result.IsError);
        // The bridge error reaches the client as "code: message".
        Assert.Contains("cad_busy: Finish the current command first.", Text(result));
    }
}
