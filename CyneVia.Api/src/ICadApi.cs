/*
 * Declares the asynchronous CAD automation surface as a chain of interfaces, each extending the
 * one before it. The chain runs from base document, selection, geometry and undo/redo calls,
 * through entity queries and edits, generic operations, background jobs and workspace queries, to
 * interactive commands. ICadInputApi and ICadFileApi each extend ICadInteractionApi separately, so
 * implementing one does not bring in the other's members. Every method returns a Task and takes an
 * optional CancellationToken last.
 */
using System.Threading;
using System.Threading.Tasks;

namespace CyneVia.Api;

public interface ICadApi
{
    Task<DocumentInfo> GetDocumentAsync(CancellationToken cancellationToken = default);
    /// <summary>
    /// With the defaults, a call asks for up to 256 entries starting at offset 0. Reading further
    /// means passing a larger offset.
    /// </summary>
    Task<SelectionInfo> GetSelectionAsync(int offset = 0, int limit = 256, CancellationToken cancellationToken = default);
    Task<EditResult> CreateGeometryAsync(CreateGeometryRequest request, CancellationToken cancellationToken = default);
    /// <summary>
    /// Undo and redo share the HistoryRequest type and, like the other edits, report through
    /// EditResult.
    /// </summary>
    Task<EditResult> UndoAsync(HistoryRequest request, CancellationToken cancellationToken = default);
    Task<EditResult> RedoAsync(HistoryRequest request, CancellationToken cancellationToken = default);
}

/// <summary>
/// Adds entity-level queries and edits on top of the base document calls.
/// </summary>
public interface ICadModelApi : ICadApi
{
    Task<EntityPage> GetEntitiesAsync(EntityQuery request, CancellationToken cancellationToken = default);
    Task<EntityDetailsResult> GetEntityDetailsAsync(EntityDetailsRequest request, CancellationToken cancellationToken = default);
    /// <summary>
    /// Selection changes use the same EntityEditRequest type as deletion.
    /// </summary>
    Task<EditResult> SetSelectionAsync(EntityEditRequest request, CancellationToken cancellationToken = default);
    Task<EditResult> CreateCurvesAsync(CreateCurvesRequest request, CancellationToken cancellationToken = default);
    Task<EditResult> TranslateEntitiesAsync(TranslateEntitiesRequest request, CancellationToken cancellationToken = default);
    Task<EditResult> DeleteEntitiesAsync(EntityEditRequest request, CancellationToken cancellationToken = default);
}

/// <summary>
/// Adds discovery calls, for capabilities and a per-operation schema keyed by a string name, next
/// to the generic ExecuteOperationAsync.
/// </summary>
public interface ICadAutomationApi : ICadModelApi
{
    Task<CapabilityInfo> GetCapabilitiesAsync(CancellationToken cancellationToken = default);
    Task<OperationSchema> GetOperationSchemaAsync(string operation, CancellationToken cancellationToken = default);
    Task<TopologyPage> GetTopologyAsync(TopologyRequest request, CancellationToken cancellationToken = default);
    Task<AttributePage> GetAttributesAsync(EntityDetailsRequest request, CancellationToken cancellationToken = default);
    Task<LayerPage> GetLayersAsync(DocumentRequest request, CancellationToken cancellationToken = default);
    Task<EditResult> ExecuteOperationAsync(OperationRequest request, CancellationToken cancellationToken = default);
}

/// <summary>
/// StartOperationAsync returns a JobInfo, and GetJobAsync and CancelJobAsync then take a string job
/// id. CommitJobAsync is the only job call here that returns an EditResult.
/// </summary>
public interface ICadJobApi : ICadAutomationApi
{
    Task<JobInfo> StartOperationAsync(StartOperationRequest request, CancellationToken cancellationToken = default);
    Task<JobInfo> GetJobAsync(string jobId, CancellationToken cancellationToken = default);
    Task<JobInfo> CancelJobAsync(string jobId, CancellationToken cancellationToken = default);
    Task<EditResult> CommitJobAsync(CommitJobRequest request, CancellationToken cancellationToken = default);
}

public interface ICadWorkspaceApi : ICadJobApi
{
    Task<QueryResult> QueryAsync(QueryRequest request, CancellationToken cancellationToken = default);
    /// <summary>
    /// Job output is read in pages through JobDataRequest, apart from the JobInfo that GetJobAsync
    /// returns.
    /// </summary>
    Task<JobDataPage> GetJobDataAsync(JobDataRequest request, CancellationToken cancellationToken = default);
}

public interface ICadInteractionApi : ICadWorkspaceApi
{
    /// <summary>
    /// Commands come back as a plain array, not a page.
    /// </summary>
    Task<InteractiveCommandInfo[]> GetInteractiveCommandsAsync(CancellationToken cancellationToken = default);
    Task<InteractiveCommandResult> LaunchInteractiveCommandAsync(InteractiveCommandRequest request, CancellationToken cancellationToken = default);
}

/// <summary>
/// Input sessions follow the job pattern. StartInputAsync opens one, Get and Cancel address it by a
/// string input id, and each call returns CadInputResult.
/// </summary>
public interface ICadInputApi : ICadInteractionApi
{
    Task<CadInputResult> StartInputAsync(CadInputRequest request, CancellationToken cancellationToken = default);
    Task<CadInputResult> GetInputAsync(string inputId, CancellationToken cancellationToken = default);
    Task<CadInputResult> CancelInputAsync(string inputId, CancellationToken cancellationToken = default);
    Task<CadInputResult> UpdateInputPreviewAsync(InputPreviewRequest request, CancellationToken cancellationToken = default);
    /// <summary>
    /// Region selection returns the same SelectionInfo type as GetSelectionAsync.
    /// </summary>
    Task<SelectionInfo> SelectRegionAsync(SelectionRegionRequest request, CancellationToken cancellationToken = default);
}

/// <summary>
/// Sibling of ICadInputApi. Save and export each return a FileOperationInfo, and later lookups and
/// cancellation take a string operation id.
/// </summary>
public interface ICadFileApi : ICadInteractionApi
{
    Task<FileFormatInfo[]> GetFileFormatsAsync(CancellationToken cancellationToken = default);
    Task<FileOperationInfo> SaveDocumentAsync(SaveDocumentRequest request, CancellationToken cancellationToken = default);
    Task<FileOperationInfo> ExportDocumentAsync(ExportDocumentRequest request, CancellationToken cancellationToken = default);
    Task<FileOperationInfo> GetFileOperationAsync(string operationId, CancellationToken cancellationToken = default);
    Task<FileOperationInfo> CancelFileOperationAsync(string operationId, CancellationToken cancellationToken = default);
}
