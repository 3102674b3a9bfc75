/*
 * Exercises LocalCadClient against a one-shot named pipe server. Each test starts ServeOnce on a
 * pipe named after a fresh GUID, the same name the SessionInfo from Session carries. The server is
 * left running while the client call connects and sends its request, then awaited to inspect what
 * the client sent. The tests cover the request envelope and the decoding of both a result page and
 * an error reply.
 */
using System.IO.Pipes;
using System.Text.Json;
using CyneVia.Api;

namespace CyneVia.Api.Tests;

/// <summary>
/// The client talks to a pipe server in the test that serves one request per connection, framed
/// and enveloped as LocalCadServer does.
/// </summary>
public class LocalCadClientTests
{
    private static SessionInfo Session(string id) => new(id, "CyneVia.Api." + id, 1, 0, 1, "CyneVia");

    private static async Task<BridgeRequest> ServeOnce(string pipeName, Func<BridgeRequest, BridgeResponse> reply)
    {
        // Byte mode suffices because LocalProtocol frames carry their own length prefix.
        using var pipe = new NamedPipeServerStream(pipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
        // The 30-second limit makes a client that never connects fail the test rather than hang
        // it.
        await pipe.WaitForConnectionAsync(new CancellationTokenSource(TimeSpan.FromSeconds(30)).Token);
        var request = await LocalProtocol.ReadAsync<BridgeRequest>(pipe, CancellationToken.None);
        await LocalProtocol.WriteAsync(pipe, reply(request), CancellationToken.None);
        return request;
    }

    [Fact]
    public async Task Entities_are_requested_by_method_name_and_the_page_is_read_from_the_result()
    {
        var id = Guid.NewGuid().ToString("N");
        var document = new DocumentInfo("doc", "drawing.jdc", 3, 1, false, false);
        var page = new EntityPage(document, [new EntityInfo("e1", "Line", "0", new Bounds3(new(0, 0, 0), new(1, 1, 0)))], 1, 0);
        // Not awaited here: the pipe is created before ServeOnce's first await, so it already
        // listens when the client connects below.
        var server = ServeOnce("CyneVia.Api." + id, _ => new BridgeResponse(JsonSerializer.SerializeToElement(page, LocalProtocol.Json), null));

        var result = await new LocalCadClient(Session(id)).GetEntitiesAsync(new EntityQuery("doc", 3, 0, 10));

        var request = await server;
        Assert.Equal(1, request.ApiVersion);
        Assert.Equal("entities", request.Method);
        // Parameters arrive as a JSON element; read back with the same options, they equal the
        // query by record value.
        Assert.Equal(new EntityQuery("doc", 3, 0, 10), request.Parameters.Deserialize<EntityQuery>(LocalProtocol.Json));
        Assert.Equal("e1", Assert.Single(result.Entities).Id);
        Assert.Equal(1, result.Total);
    }

    [Fact]
    public async Task An_error_reply_surfaces_as_CadApiException_with_code_message_and_licence_detail()
    {
        var id = Guid.NewGuid().ToString("N");
        var restriction = new LicenseRestriction("sheetmetal", "sheet.plate", "Free", ["STD", "Pro"]);
        // A reply with a null result and an error set takes the client's error path.
        var server = ServeOnce("CyneVia.Api." + id, _ => new BridgeResponse(null,
            new BridgeError("license_required", "Sheet metal needs STD or Pro.") { LicenseRestriction = restriction }));

        var error = await Assert.ThrowsAsync<CadApiException>(() => new LocalCadClient(Session(id)).GetJobAsync("job-1"));

        Assert.Equal("job", (await server).Method);
        Assert.Equal("license_required", error.Code);
        Assert.Equal("Sheet metal needs STD or Pro.", error.Message);
        Assert.Equal("Free", error.LicenseRestriction.CurrentPlan);
        Assert.Equal(["STD", "Pro"], error.LicenseRestriction.RequiredPlans);
    }
}
