/*
 * Exposes an ICadApi host to local clients over a named pipe, answering one request per
 * connection. The constructor makes a random id, builds the SessionInfo around it, writes that as
 * a JSON descriptor in the sessions directory and starts Listen on a background task. Listen
 * accepts a client, reads one BridgeRequest, routes it through Execute to the host or to one of
 * its optional interfaces, and writes back a BridgeResponse holding either a JSON result or an
 * error code. Dispose cancels the shared stopping token, which ends the loop; both Dispose and the
 * loop's exit delete the descriptor.
 */
using System.Diagnostics;
using System.IO.Pipes;
using System.Text.Json;
using CyneVia.Api;

namespace CyneVia.Automation;

/// <summary>
/// Listens only on a per-user named pipe and removes its session descriptor when it stops.
/// </summary>
public sealed class LocalCadServer : IDisposable
{
    /// <summary>
    /// The host API. Optional capabilities are found by type tests on this one object, in the
    /// accessors at the end of the class.
    /// </summary>
    private readonly ICadApi api;
    /// <summary>
    /// Shared by Dispose and Listen. Cancelling it is how the loop is told to end, and it is linked
    /// into every per-request timeout.
    /// </summary>
    private readonly CancellationTokenSource stopping = new();
    /// <summary>
    /// Full path of the published descriptor file, named after the session id.
    /// </summary>
    private readonly string descriptor;

    public SessionInfo Session { get; }
    /// <summary>
    /// Finishes when the listening loop exits. Dispose does not wait for it, so callers that need
    /// the pipe and descriptor gone should await this.
    /// </summary>
    public Task Completion { get; }

    public LocalCadServer(ICadApi api, string? sessionsDirectory = null)
    {
        this.api = api;
        // The "N" format gives 32 hex digits with no hyphens, so the same id can go into both the
        // pipe name and the file name.
        string id = Guid.NewGuid().ToString("N");
        using Process current = Process.GetCurrentProcess();
        Session = new(id, $"CyneVia.Api.{id}", Environment.ProcessId,
            current.StartTime.ToUniversalTime().Ticks, 1, "CyneVia");
        // CreateDirectory does nothing if the directory already exists, so repeated servers can
        // share it.
        Directory.CreateDirectory(sessionsDirectory ?? LocalProtocol.SessionsDirectory);
        descriptor = Path.Combine(sessionsDirectory ?? LocalProtocol.SessionsDirectory, $"{id}.json");

        // Ownership of the first pipe instance passes to the listening task, so an unexpected
        // failure cannot leak a live pipe instance.
        NamedPipeServerStream pipe = NewPipe();
        try
        {
            // Writing to a temporary name and then moving it means the final descriptor name only
            // appears once the whole JSON has been written.
            File.WriteAllText(descriptor + ".tmp", JsonSerializer.Serialize(Session, LocalProtocol.Json));
            File.Move(descriptor + ".tmp", descriptor, overwrite: true);
            // Listening starts only after the descriptor is in place. If any earlier step throws,
            // the constructor fails and Completion is never set.
            Completion = Task.Run(() => Listen(pipe));
        }
        catch
        {
            // Until Task.Run succeeds the constructor still owns the pipe, so it must release it
            // before rethrowing.
            pipe.Dispose();
            throw;
        }
    }

    /// <summary>
    /// At most one server instance of this name may exist. A new instance can only be bound after
    /// the previous one is disposed, which is why Listen reuses or disposes each instance before
    /// making another.
    /// </summary>
    private NamedPipeServerStream NewPipe() => new(Session.PipeName, PipeDirection.InOut, 1,
        PipeTransmissionMode.Byte, PipeOptions.Asynchronous | (PipeOptions)0x20000000 /* CurrentUserOnly, absent from net48 */);

    private async Task Listen(NamedPipeServerStream? first)
    {
        // Holds an instance that can be reused. Null means the next iteration must create a fresh
        // pipe.
        NamedPipeServerStream? next = first;
        try
        {
            while (!stopping.IsCancellationRequested)
            {
                // Taking the instance out of next passes its ownership to this iteration; the
                // inner finally then disposes it unless it is handed back.
                NamedPipeServerStream pipe = next ?? NewPipe();
                next = null;
                try
                {
                    // Cancelling stopping while this waits throws here and reaches the catch that
                    // returns from the loop.
                    await pipe.WaitForConnectionAsync(stopping.Token);
                    using CancellationTokenSource timeout =
                        CancellationTokenSource.CreateLinkedTokenSource(stopping.Token);
                    // The 25-second budget covers reading the request and running it together;
                    // because it is linked, Dispose also cancels it.
                    timeout.CancelAfter(TimeSpan.FromSeconds(25));
                    BridgeResponse response;
                    try
                    {
                        BridgeRequest request = await LocalProtocol.ReadAsync<BridgeRequest>(pipe, timeout.Token);
                        // Any version other than 1 is rejected before dispatch and becomes an
                        // api_version error through the CadApiException catch below.
                        if (request.ApiVersion is not 1) throw new CadApiException("api_version", "Unsupported API version.");
                        // WaitAsync lets the timeout end the wait even if the host call ignores
                        // the token. The result is serialised with the protocol's options and the
                        // error half stays null.
                        response = new(
                            JsonSerializer.SerializeToElement(await Execute(request, timeout.Token)
                                .WaitAsync(timeout.Token), LocalProtocol.Json), null);
                    }
                    catch (CadApiException error)
                    {
                        // Host errors keep their own code and message, plus any license
                        // restriction, so the client sees them unchanged.
                        response = new(null, new(error.Code, error.Message)
                            { LicenseRestriction = error.LicenseRestriction });
                    }
                    catch (Exception error) when (
                        error is JsonException or ArgumentException)
                    {
                        // JsonException covers a malformed request or parameters;
                        // ArgumentException covers values the host rejects.
                        response = new(null, new("invalid_argument", error.Message));
                    }
                    catch (OperationCanceledException)
                    {
                        // Reached when the 25-second timeout or stopping cancels the read or
                        // execution. These typed catches must stay above the general one, or they
                        // would be logged as operation_failed.
                        response = new(null, new("timeout", "CAD is busy or the request was cancelled. Retry an edit with its identical operationId/request."));
                    }
                    catch (Exception error)
                    {
                        // Only unexpected failures are logged with the full exception; the client
                        // gets just the message.
                        AddinCatalog.Log("API request: " + error);
                        response = new(null, new("operation_failed", error.Message));
                    }
                    using CancellationTokenSource writeTimeout =
                        CancellationTokenSource.CreateLinkedTokenSource(stopping.Token);
                    // The write gets its own 2-second budget, so a client that never reads the
                    // answer holds the loop for at most that long.
                    writeTimeout.CancelAfter(TimeSpan.FromSeconds(2));
                    // Each request that was read reaches this point with exactly one response,
                    // whether success or error.
                    await LocalProtocol.WriteAsync(pipe, response, writeTimeout.Token);
                    // The answered instance is kept, disconnected, for the next client: on Mono a pipe is a
                    // socket, and disposing it resets a client that already connected to it.
                    pipe.Disconnect(); next = pipe;
                }
                catch (OperationCanceledException) when (stopping.IsCancellationRequested) { return; }
                catch (Exception error) when (error is IOException or OperationCanceledException or CadApiException)
                {
                    // A peer may connect and disappear without a message. Rebind the endpoint.
                    continue;
                }
                finally { if (next != pipe) pipe.Dispose(); }
            }
        }
        catch (Exception error)
        {
            // Reached only by failures outside the per-connection handling, such as creating a new
            // pipe. The loop ends and the finally still runs.
            AddinCatalog.Log("Local API server stopped: " + error);
        }
        finally
        {
            // Removing the descriptor stops clients from finding a session that no longer listens.
            // Dispose deletes it as well, so an IOException here is ignored.
            try { File.Delete(descriptor); } catch (IOException) { }
            // Non-null only when the loop ended while holding an answered instance kept for reuse.
            next?.Dispose();
        }
    }

    /// <summary>
    /// Routes on an exact, case-sensitive method name. The accessor is evaluated before its
    /// argument, so a host without the interface reports unsupported_operation before the
    /// parameters are parsed.
    /// </summary>
    private async Task<object> Execute(BridgeRequest request, CancellationToken ct)
    {
        switch (request.Method)
        {
            case "file_formats":
                return await Files(request).GetFileFormatsAsync(ct);
            case "file_save":
                return await Files(request).SaveDocumentAsync(Parameters<SaveDocumentRequest>(request), ct);
            case "file_export":
                return await Files(request).ExportDocumentAsync(Parameters<ExportDocumentRequest>(request), ct);
            case "file_status":
                return await Files(request).GetFileOperationAsync(Parameters<string>(request), ct);
            case "file_cancel":
                return await Files(request).CancelFileOperationAsync(Parameters<string>(request), ct);
            case "interactive_commands":
                return await Interaction(request).GetInteractiveCommandsAsync(ct);
            case "input_start":
                return await Input(request).StartInputAsync(Parameters<CadInputRequest>(request), ct);
            case "input_status":
                return await Input(request).GetInputAsync(Parameters<string>(request), ct);
            case "input_cancel":
                return await Input(request).CancelInputAsync(Parameters<string>(request), ct);
            case "input_preview":
                return await Input(request).UpdateInputPreviewAsync(Parameters<InputPreviewRequest>(request), ct);
            case "selection_region":
                return await Input(request).SelectRegionAsync(Parameters<SelectionRegionRequest>(request), ct);
            case "interactive_launch":
                return await Interaction(request).LaunchInteractiveCommandAsync(
                    Parameters<InteractiveCommandRequest>(request), ct);
            case "query":
                return await Workspace(request).QueryAsync(Parameters<QueryRequest>(request), ct);
            case "job_data":
                return await Workspace(request).GetJobDataAsync(Parameters<JobDataRequest>(request), ct);
            case "capabilities":
                return await AutomationApi(request).GetCapabilitiesAsync(ct);
            case "operation_schema":
                return await AutomationApi(request).GetOperationSchemaAsync(Parameters<string>(request), ct);
            case "topology":
                return await AutomationApi(request).GetTopologyAsync(Parameters<TopologyRequest>(request), ct);
            case "attributes":
                return await AutomationApi(request).GetAttributesAsync(Parameters<EntityDetailsRequest>(request), ct);
            case "layers":
                return await AutomationApi(request).GetLayersAsync(Parameters<DocumentRequest>(request), ct);
            case "operation":
                return await AutomationApi(request).ExecuteOperationAsync(Parameters<OperationRequest>(request), ct);
            case "start_operation":
                return await JobApi(request).StartOperationAsync(Parameters<StartOperationRequest>(request), ct);
            case "job":
                return await JobApi(request).GetJobAsync(Parameters<string>(request), ct);
            case "cancel_job":
                return await JobApi(request).CancelJobAsync(Parameters<string>(request), ct);
            case "commit_job":
                return await JobApi(request).CommitJobAsync(Parameters<CommitJobRequest>(request), ct);
            case "entities":
                return await Model(request).GetEntitiesAsync(Parameters<EntityQuery>(request), ct);
            case "entity_details":
                return await Model(request).GetEntityDetailsAsync(Parameters<EntityDetailsRequest>(request), ct);
            case "set_selection":
                return await Model(request).SetSelectionAsync(Parameters<EntityEditRequest>(request), ct);
            case "create_curves":
                return await Model(request).CreateCurvesAsync(Parameters<CreateCurvesRequest>(request), ct);
            case "translate":
                return await Model(request).TranslateEntitiesAsync(Parameters<TranslateEntitiesRequest>(request), ct);
            case "delete":
                return await Model(request).DeleteEntitiesAsync(Parameters<EntityEditRequest>(request), ct);
            case "document":
                // These remaining methods call the base ICadApi directly and need no optional
                // interface.
                return await api.GetDocumentAsync(ct);
            case "selection":
                SelectionRequest selection = Parameters<SelectionRequest>(request);
                return await api.GetSelectionAsync(selection.Offset, selection.Limit, ct);
            case "create":
                return await api.CreateGeometryAsync(Parameters<CreateGeometryRequest>(request), ct);
            case "undo":
                return await api.UndoAsync(Parameters<HistoryRequest>(request), ct);
            case "redo":
                return await api.RedoAsync(Parameters<HistoryRequest>(request), ct);
            default:
                // Turned into an error response by Listen, not a dropped connection.
                throw new CadApiException("unknown_method", "Unknown API operation.");
        }
    }

    /// <summary>
    /// Cancelling stopping makes Listen exit on its own task. File.Delete does not throw for a
    /// missing file, so deleting here and in Listen is harmless in either order.
    /// </summary>
    public void Dispose()
    {
        stopping.Cancel();
        try { File.Delete(descriptor); } catch (IOException) { }
    }

    /// <summary>
    /// A JSON null yields "Missing parameters"; a value of the wrong shape throws JsonException,
    /// which Listen maps to invalid_argument.
    /// </summary>
    private T Parameters<T>(BridgeRequest request) =>
        JsonSerializer.Deserialize<T>(request.Parameters, LocalProtocol.Json)
            ?? throw new CadApiException("invalid_argument", "Missing parameters.");

    /// <summary>
    /// Each accessor below follows the same rule: cast the host to the optional interface, or throw
    /// unsupported_operation with a message naming what is absent.
    /// </summary>
    private ICadModelApi Model(BridgeRequest request) => api as ICadModelApi
        ?? throw new CadApiException("unsupported_operation", "This CAD host does not implement the model editing API.");

    private ICadAutomationApi AutomationApi(BridgeRequest request) => api as ICadAutomationApi
        ?? throw new CadApiException("unsupported_operation", "This CAD host does not implement API v1.2.");

    private ICadJobApi JobApi(BridgeRequest request) => api as ICadJobApi
        ?? throw new CadApiException("unsupported_operation", "This CAD host does not implement worker operations.");

    private ICadFileApi Files(BridgeRequest request) => api as ICadFileApi
        ?? throw new CadApiException("unsupported_operation", "File output requires CAD API 1.4. Restart CAD with the updated build.");

    private ICadInputApi Input(BridgeRequest request) => api as ICadInputApi
        ?? throw new CadApiException("unsupported_operation", "This CAD host does not implement the input API.");

    private ICadInteractionApi Interaction(BridgeRequest request) => api as ICadInteractionApi
        ?? throw new CadApiException("unsupported_operation", "This CAD host does not implement the interaction API.");

    private ICadWorkspaceApi Workspace(BridgeRequest request) => api as ICadWorkspaceApi
        ?? throw new CadApiException("unsupported_operation", "This CAD host does not implement the workspace API.");
}
