/*
 * Every public method is a one-line wrapper that pairs a server method name with a result type and
 * passes its argument to Call. Call does all of the work: it serializes the argument, exchanges
 * one framed message over a new pipe, and turns the reply into either the typed result or a
 * CadApiException. The only state is the session, which is fixed at construction. Each call uses
 * its own stream, so calls share no connection, and no call has to come before another.
 */
using System.IO.Pipes;
using System.Text.Json;

namespace CyneVia.Api;

/// <summary>
/// Client side of the local pipe protocol: each call opens the session's pipe, sends one
/// BridgeRequest and reads one BridgeResponse, as the server serves one request per connection.
/// A BridgeError comes back as CadApiException with its code, message and licence detail.
/// </summary>
public sealed class LocalCadClient : ICadInputApi, ICadFileApi
{
    /// <summary>
    /// The server serves one connection at a time, so a connect may wait for a request in flight,
    /// whose budget is 25 seconds for read and execute plus 2 for the write.
    /// </summary>
    private const int ConnectTimeoutMilliseconds = 30_000;
    /// <summary>
    /// Supplies the pipe name for every connection and the id shown in connection_failed messages;
    /// it is set once and never replaced.
    /// </summary>
    private readonly SessionInfo session;

    public LocalCadClient(SessionInfo session)
    {
        // A null session is rejected here, so Call can read PipeName and Id without checking.
        ArgumentNullException.ThrowIfNull(session);
        this.session = session;
    }

    /// <summary>
    /// The method string picks the server handler. Parameters go through the same
    /// LocalProtocol.Json options as the frames, so a null argument is sent as a JSON null and a
    /// plain string argument such as a job id is sent as a JSON string.
    /// </summary>
    private async Task<T> Call<T>(string method, object? parameters, CancellationToken ct)
    {
        // Declared outside the try so that only connect, write and read failures are mapped to
        // connection_failed; errors found in the reply itself are raised afterwards and keep their
        // own codes.
        BridgeResponse response;
        try
        {
            // "." is the local machine. The using declaration disposes the pipe when the try block
            // ends, before the response is examined.
            using var pipe = new NamedPipeClientStream(".", session.PipeName, PipeDirection.InOut, PipeOptions.Asynchronous);
            // An elapsed timeout throws TimeoutException and is mapped below. Cancellation through
            // ct throws OperationCanceledException, which is not caught and reaches the caller
            // unchanged.
            await pipe.ConnectAsync(ConnectTimeoutMilliseconds, ct);
            // The request always carries API version 1, the only version FindSessions accepts. A
            // message_too_large error from WriteAsync is a CadApiException and passes through
            // unmapped.
            await LocalProtocol.WriteAsync(pipe, new BridgeRequest(1, method, JsonSerializer.SerializeToElement(parameters, LocalProtocol.Json)), ct);
            // A pipe closed mid-frame ends ReadExactlyAsync with EndOfStreamException, an
            // IOException, so it is reported as connection_failed. An invalid length prefix raises
            // invalid_message from ReadAsync instead.
            response = await LocalProtocol.ReadAsync<BridgeResponse>(pipe, ct);
        }
        // A closed window or a dropped connection is reported like any other API error, so the
        // caller can tell the user to choose the session again.
        catch (Exception error) when (error is IOException or TimeoutException)
        {
            throw new CadApiException("connection_failed", "CAD session " + session.Id + " did not answer: " + error.Message);
        }
        // An error wins over any result in the same response. The licence restriction is copied so
        // callers can explain a refused feature.
        if (response.Error is { } e) throw new CadApiException(e.Code, e.Message) { LicenseRestriction = e.LicenseRestriction };
        // A missing result, or one that deserializes to null such as a JSON null, becomes
        // invalid_message instead of a null return. An empty array is not null, so it is returned.
        return response.Result is { } result && result.Deserialize<T>(LocalProtocol.Json) is { } value
            ? value : throw new CadApiException("invalid_message", "The response holds no result.");
    }

    public Task<DocumentInfo> GetDocumentAsync(CancellationToken cancellationToken = default) => Call<DocumentInfo>("document", null, cancellationToken);
    /// <summary>
    /// The default limit of 256 matches the SelectionRequest default; callers that need more, as
    /// ToolCommand does with 1000, must pass it.
    /// </summary>
    public Task<SelectionInfo> GetSelectionAsync(int offset = 0, int limit = 256, CancellationToken cancellationToken = default) => Call<SelectionInfo>("selection", new SelectionRequest(offset, limit), cancellationToken);
    public Task<EditResult> CreateGeometryAsync(CreateGeometryRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("create", request, cancellationToken);
    public Task<EditResult> UndoAsync(HistoryRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("undo", request, cancellationToken);
    public Task<EditResult> RedoAsync(HistoryRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("redo", request, cancellationToken);

    public Task<EntityPage> GetEntitiesAsync(EntityQuery request, CancellationToken cancellationToken = default) => Call<EntityPage>("entities", request, cancellationToken);
    public Task<EntityDetailsResult> GetEntityDetailsAsync(EntityDetailsRequest request, CancellationToken cancellationToken = default) => Call<EntityDetailsResult>("entity_details", request, cancellationToken);
    /// <summary>
    /// Shares EntityEditRequest with DeleteEntitiesAsync, so both name the document, the expected
    /// revision and the entity ids in the same shape.
    /// </summary>
    public Task<EditResult> SetSelectionAsync(EntityEditRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("set_selection", request, cancellationToken);
    public Task<EditResult> CreateCurvesAsync(CreateCurvesRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("create_curves", request, cancellationToken);
    public Task<EditResult> TranslateEntitiesAsync(TranslateEntitiesRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("translate", request, cancellationToken);
    public Task<EditResult> DeleteEntitiesAsync(EntityEditRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("delete", request, cancellationToken);

    public Task<CapabilityInfo> GetCapabilitiesAsync(CancellationToken cancellationToken = default) => Call<CapabilityInfo>("capabilities", null, cancellationToken);
    /// <summary>
    /// The operation name itself is the whole parameter payload, sent as a JSON string.
    /// </summary>
    public Task<OperationSchema> GetOperationSchemaAsync(string operation, CancellationToken cancellationToken = default) => Call<OperationSchema>("operation_schema", operation, cancellationToken);
    public Task<TopologyPage> GetTopologyAsync(TopologyRequest request, CancellationToken cancellationToken = default) => Call<TopologyPage>("topology", request, cancellationToken);
    /// <summary>
    /// Takes the same request type as GetEntityDetailsAsync, so one batch of ids can be sent to
    /// both, as ToolCommand.Duplicates does.
    /// </summary>
    public Task<AttributePage> GetAttributesAsync(EntityDetailsRequest request, CancellationToken cancellationToken = default) => Call<AttributePage>("attributes", request, cancellationToken);
    public Task<LayerPage> GetLayersAsync(DocumentRequest request, CancellationToken cancellationToken = default) => Call<LayerPage>("layers", request, cancellationToken);
    public Task<EditResult> ExecuteOperationAsync(OperationRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("operation", request, cancellationToken);

    public Task<JobInfo> StartOperationAsync(StartOperationRequest request, CancellationToken cancellationToken = default) => Call<JobInfo>("start_operation", request, cancellationToken);
    public Task<JobInfo> GetJobAsync(string jobId, CancellationToken cancellationToken = default) => Call<JobInfo>("job", jobId, cancellationToken);
    /// <summary>
    /// Returns the job's state after the cancel request, which may still differ from cancelled.
    /// </summary>
    public Task<JobInfo> CancelJobAsync(string jobId, CancellationToken cancellationToken = default) => Call<JobInfo>("cancel_job", jobId, cancellationToken);
    public Task<EditResult> CommitJobAsync(CommitJobRequest request, CancellationToken cancellationToken = default) => Call<EditResult>("commit_job", request, cancellationToken);

    public Task<QueryResult> QueryAsync(QueryRequest request, CancellationToken cancellationToken = default) => Call<QueryResult>("query", request, cancellationToken);
    public Task<JobDataPage> GetJobDataAsync(JobDataRequest request, CancellationToken cancellationToken = default) => Call<JobDataPage>("job_data", request, cancellationToken);

    /// <summary>
    /// The result is an array, so an empty list comes back as an empty array rather than an error.
    /// </summary>
    public Task<InteractiveCommandInfo[]> GetInteractiveCommandsAsync(CancellationToken cancellationToken = default) => Call<InteractiveCommandInfo[]>("interactive_commands", null, cancellationToken);
    public Task<InteractiveCommandResult> LaunchInteractiveCommandAsync(InteractiveCommandRequest request, CancellationToken cancellationToken = default) => Call<InteractiveCommandResult>("interactive_launch", request, cancellationToken);

    public Task<CadInputResult> StartInputAsync(CadInputRequest request, CancellationToken cancellationToken = default) => Call<CadInputResult>("input_start", request, cancellationToken);
    public Task<CadInputResult> GetInputAsync(string inputId, CancellationToken cancellationToken = default) => Call<CadInputResult>("input_status", inputId, cancellationToken);
    public Task<CadInputResult> CancelInputAsync(string inputId, CancellationToken cancellationToken = default) => Call<CadInputResult>("input_cancel", inputId, cancellationToken);
    public Task<CadInputResult> UpdateInputPreviewAsync(InputPreviewRequest request, CancellationToken cancellationToken = default) => Call<CadInputResult>("input_preview", request, cancellationToken);
    public Task<SelectionInfo> SelectRegionAsync(SelectionRegionRequest request, CancellationToken cancellationToken = default) => Call<SelectionInfo>("selection_region", request, cancellationToken);

    public Task<FileFormatInfo[]> GetFileFormatsAsync(CancellationToken cancellationToken = default) => Call<FileFormatInfo[]>("file_formats", null, cancellationToken);
    public Task<FileOperationInfo> SaveDocumentAsync(SaveDocumentRequest request, CancellationToken cancellationToken = default) => Call<FileOperationInfo>("file_save", request, cancellationToken);
    public Task<FileOperationInfo> ExportDocumentAsync(ExportDocumentRequest request, CancellationToken cancellationToken = default) => Call<FileOperationInfo>("file_export", request, cancellationToken);
    /// <summary>
    /// The status call takes the operation id that the save and export calls report, and is sent as
    /// a bare JSON string like the job calls.
    /// </summary>
    public Task<FileOperationInfo> GetFileOperationAsync(string operationId, CancellationToken cancellationToken = default) => Call<FileOperationInfo>("file_status", operationId, cancellationToken);
    public Task<FileOperationInfo> CancelFileOperationAsync(string operationId, CancellationToken cancellationToken = default) => Call<FileOperationInfo>("file_cancel", operationId, cancellationToken);
}
