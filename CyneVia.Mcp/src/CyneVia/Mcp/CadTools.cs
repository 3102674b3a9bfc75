/*
 * Exposes CAD session operations as MCP tools, each a thin static wrapper that forwards its
 * arguments unchanged to a LocalCadClient method. Every wrapper takes the same path: Client looks
 * up the running session by sessionId and builds a fresh client, the client call runs inside Call,
 * and Call turns CadApiException failures into McpException so the MCP caller gets either a
 * code-prefixed message or a JSON error body. No state is kept between calls, and sessions are
 * found again on every invocation. Rules about revisions, operation IDs and polling are enforced
 * on the CAD side, not in this class.
 */
using System.ComponentModel;
using System.Text.Json;
using CyneVia.Api;
using ModelContextProtocol;
using ModelContextProtocol.Server;

namespace CyneVia.Mcp;

/// <summary>
/// The McpServerToolType attribute lets the MCP server discover this class. Each McpServerTool
/// method becomes a tool: its name comes from the attribute, its Description text is what the
/// client model reads, and its ordinary parameters become the tool's input arguments. The server
/// supplies the CancellationToken parameters, so callers never pass them. ReadOnly and Destructive
/// are annotation hints published to clients.
/// </summary>
[McpServerToolType]
public static class CadTools
{
    /// <summary>
    /// Forwards the whole CadInputRequest to StartInputAsync. The CadInputResult it returns is the
    /// starting state, not the user's answer, so callers keep polling InputStatus with the same
    /// inputId.
    /// </summary>
    [McpServerTool(Name = "cad_start_input", Destructive = false), Description("Ask the USER in CAD for a point/corner/distance/angle/integer/double/string/keyword/entity/selection. This starts independent input, not a built-in drawing command. No geometry is created. Kind determines typed options. The request operationId is the inputId. Mouse snapping/rubber band, filtered click/window selection, Enter and Esc are handled in CAD. Poll cad_get_input; never invent an accepted result. Retry the exact request after transport loss.")]
    public static Task<CadInputResult> StartInput(string sessionId, CadInputRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).StartInputAsync(request, cancellationToken));
    /// <summary>
    /// Takes only the inputId string, so it is cheap to call repeatedly while polling. Each call
    /// resolves the session again, so a closed CAD window shows up here as session_not_found rather
    /// than as an input state.
    /// </summary>
    [McpServerTool(Name = "cad_get_input", ReadOnly = true), Description("Get user input state: waiting, accepted, none or cancelled. CursorPoint is only a preview. Only accepted values may drive edits. Document ID/revision bind the result to its drawing. Poll while the user is operating CAD.")]
    public static Task<CadInputResult> InputStatus(string sessionId, string inputId, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetInputAsync(inputId, cancellationToken));
    /// <summary>
    /// Marked non-destructive because only the pending input and its preview are affected. The
    /// returned CadInputResult reports the state after cancellation.
    /// </summary>
    [McpServerTool(Name = "cad_cancel_input", Destructive = false), Description("Cancel this user input and remove its transient preview without creating/deleting geometry. Idempotent for completed input.")]
    public static Task<CadInputResult> CancelInput(string sessionId, string inputId, CancellationToken cancellationToken) => Call(() => Client(sessionId).CancelInputAsync(inputId, cancellationToken));
    /// <summary>
    /// Sends an InputPreviewRequest that replaces the existing preview rather than adding to it.
    /// Any count or kind checks happen in the client or the CAD host, not in this wrapper.
    /// </summary>
    [McpServerTool(Name = "cad_update_input_preview", Destructive = false), Description("Replace a pending point input's temporary preview with up to 256 lines/circles, or empty arrays to clear. These objects are never saved and create no Undo entries. Actual user confirmation is still required.")]
    public static Task<CadInputResult> InputPreview(string sessionId, InputPreviewRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).UpdateInputPreviewAsync(request, cancellationToken));
    /// <summary>
    /// Returns the same SelectionInfo type as Selection, so the result of a region pick and a read
    /// of the current selection can be handled by one code path.
    /// </summary>
    [McpServerTool(Name = "cad_select_region", Destructive = false), Description("Select top-level entities using all/window/crossing with optional exact kind/layer lists and locked-layer policy. Region points are WCS mm projected into the current view. Hidden objects are excluded. Maximum 1000 matches. Does not change drawing geometry.")]
    public static Task<SelectionInfo> SelectRegion(string sessionId, SelectionRegionRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).SelectRegionAsync(request, cancellationToken));
    /// <summary>
    /// Returns one FileFormatInfo per format. Callers read these before building a
    /// SaveDocumentRequest or ExportDocumentRequest, so that the format value matches one the host
    /// reports.
    /// </summary>
    [McpServerTool(Name = "cad_get_file_formats", ReadOnly = true), Description("Discover automated save/export formats and current license restrictions (API 1.4). Save changes the current filename only when completed; export writes a copy. Do not guess formats. Use cad_save_document/cad_export_document then poll cad_get_file_operation.")]
    public static Task<FileFormatInfo[]> FileFormats(string sessionId, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetFileFormatsAsync(cancellationToken));
    /// <summary>
    /// Returns a FileOperationInfo whose state starts as running. The save finishes asynchronously
    /// in CAD and can only be observed through FileOperation with the same operationId.
    /// </summary>
    [McpServerTool(Name = "cad_save_document", Destructive = true), Description("Start saving the COMPLETE drawing to an absolute filePath with explicit format and overwrite (default false). Requires fresh document/revision and UUID operationId. Returns running, not saved: poll cad_get_file_operation until completed/failed/cancelled. Only completed changes the current filename and clears dirty state. Retry identical requests with the SAME operationId; never blindly submit another ID. No dialogs; Free restrictions apply.")]
    public static Task<FileOperationInfo> SaveDocument(string sessionId, SaveDocumentRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).SaveDocumentAsync(request, cancellationToken));
    /// <summary>
    /// Shares the FileOperationInfo polling path with SaveDocument, so FileOperation and
    /// CancelFileOperation serve both saves and exports.
    /// </summary>
    [McpServerTool(Name = "cad_export_document", Destructive = true), Description("Start export to an absolute filePath with explicit format and overwrite (default false). Does not change drawing filename/dirty state/Undo. Null entityIds exports whole project; explicit IDs export a selection with optional WCS-mm basePoint. STEP/mesh/SVG/IFC use active model; IFC is ONE component. Check cad_get_file_formats first. Poll cad_get_file_operation; running is NOT completion. Same operationId only for identical retries. Errors preserve destination; licensed formats require STD/Pro.")]
    public static Task<FileOperationInfo> ExportDocument(string sessionId, ExportDocumentRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).ExportDocumentAsync(request, cancellationToken));
    /// <summary>
    /// Read-only poll keyed by operationId. Because the session is resolved per call, polling must
    /// use the sessionId that started the operation; another window's session is asked separately
    /// and is not the originating session.
    /// </summary>
    [McpServerTool(Name = "cad_get_file_operation", ReadOnly = true), Description("Poll file output by operationId in the originating CAD session. Only state=completed confirms success (filePath, bytes, sha256, warnings). failed/cancelled includes error.code/message/licenseRestriction and MUST be reported to the user as unsuccessful. No geometry-job commit is needed; do not call cad_commit_job. A completed result is historical and is never a request to rewrite the file.")]
    public static Task<FileOperationInfo> FileOperation(string sessionId, string operationId, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetFileOperationAsync(operationId, cancellationToken));
    /// <summary>
    /// Forwards only the operationId. The returned FileOperationInfo may not yet show a terminal
    /// state, which is why a follow-up FileOperation query is needed.
    /// </summary>
    [McpServerTool(Name = "cad_cancel_file_operation", Destructive = false), Description("Cancel a running file save/export before destination commit. Stops its worker; the previous destination remains. completed operations cannot be undone by this tool. Query its terminal state after cancellation.")]
    public static Task<FileOperationInfo> CancelFileOperation(string sessionId, string operationId, CancellationToken cancellationToken) => Call(() => Client(sessionId).CancelFileOperationAsync(operationId, cancellationToken));
    /// <summary>
    /// Lists InteractiveCommandInfo entries whose IDs are the values that Launch accepts.
    /// </summary>
    [McpServerTool(Name = "cad_get_interactive_commands", ReadOnly = true), Description("List registered CAD GUI command IDs and availability. These launch interactive tools/dialogs; they are NOT automated geometry APIs. Prefer cad_get_capabilities for headless parameterized operations.")]
    public static Task<InteractiveCommandInfo[]> Commands(string sessionId, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetInteractiveCommandsAsync(cancellationToken));
    /// <summary>
    /// Returns an InteractiveCommandResult rather than an EditResult, because the launched command
    /// runs under the user's control and reports no committed edit.
    /// </summary>
    [McpServerTool(Name = "cad_launch_interactive_command", Destructive = true), Description("Launch a registered CAD GUI command for the user to complete manually. May open dialogs or begin selection. queued is NOT success/completion of drawing/saving/printing. Prefer automated operations when available. Requires current document/revision and unique operationId; retry identical request only.")]
    public static Task<InteractiveCommandResult> Launch(string sessionId, InteractiveCommandRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).LaunchInteractiveCommandAsync(request, cancellationToken));
    /// <summary>
    /// One tool serves many query kinds. The kind and the ID list travel inside QueryRequest and
    /// are interpreted by the host, so this wrapper does no per-kind checking and returns one
    /// QueryResult shape for all of them.
    /// </summary>
    [McpServerTool(Name = "cad_query", ReadOnly = true), Description("Inspect exact geometry (including spline poles/knots), named blocks, sheet-metal rules/defaults, model/layout/animation views (kind=views), layouts, editable layout view parameters (kind=layoutViews), native section planes (kind=sectionPlanes), animation drives/schedules (kind=animations), paper annotations, face decals (kind=surfaceLabels) or named line width/pattern definitions and current styles. Kind geometry/sheet/surfaceLabels: explicit 1..100 IDs. Kind blocks/sheetDefaults/views/layouts/layoutViews/layoutAnnotations/sectionPlanes/animations/styles: empty IDs. surfaceLabels returns face references, label IDs and placement for face.label; pixels are embedded in JDC. layoutAnnotations returns paper object indices and geometry; use only with the same revision. WCS mm except paper annotations in paper mm. Query statuses distinguish unsupported and too_large. Drafting rules: prefer native text leaders for feature notes (R, hole counts, slots, chamfers) instead of separate Text and Line objects. Use layout.annotations with explicit text, anchor and landing points. Dimension circle/arc location or pitch from exact geometric centers when that is the intended dimension; do not substitute tangent endpoints merely because the resulting projected number is identical. Use center marks/centerlines where helpful. Overall, tangent and edge dimensions remain appropriate when specified. Respect the source drawing and explicit user instructions, including requests to preserve an existing dimension. Use measured native dimensions, preserve view scale, and inspect the rendered layout with view.capture.")]
    public static Task<QueryResult> Query(string sessionId, QueryRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).QueryAsync(request, cancellationToken));

    /// <summary>
    /// Pages through the results of data jobs started with StartOperation. JobDataRequest carries
    /// the job reference and the paging values, and the drawing is not touched.
    /// </summary>
    [McpServerTool(Name = "cad_get_job_data", ReadOnly = true), Description("Read completed worker-data job: section summary or items, limit 1..256. Data jobs do not modify the drawing or require commit; results describe the sourceRevision captured at start.")]
    public static Task<JobDataPage> JobData(string sessionId, JobDataRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetJobDataAsync(request, cancellationToken));

    /// <summary>
    /// Starting a job only schedules work. The returned JobInfo is polled with Job, and any change
    /// to the drawing happens later through CommitJob. The method signature spans two lines only
    /// for layout.
    /// </summary>
    [McpServerTool(Name = "cad_start_operation", Destructive = false), Description("Start an isolated worker calculation on detached geometry. Does not change the drawing. Discover worker operation and parameter schema first. Poll cad_get_job; commit a ready result explicitly. Requires source document/revision and unique operationId; retry identical requests. Timeout 1..1800 seconds. Modeling rule: when one physical part is built from multiple solids, you must unite its connected pieces with solid.boolean (kind=union) once that part's machining and any downstream use of the separate pieces are complete, during construction rather than only after the whole assembly. Verify a successful single-solid result and refresh entity IDs/revision after commit. Keep distinct physical parts separate, including separate instances of identical parts, nuts, washers and moving parts. Honor an explicit request to keep pieces separate. Do not add bridges or alter dimensions to join disconnected pieces without user authorization. If union fails, preserve the inputs and report the unresolved union; a block/group or overlapping solids is not a completed Boolean union.")]
    public static Task<JobInfo> StartOperation(string sessionId, StartOperationRequest request,
        CancellationToken cancellationToken) => Call(() => Client(sessionId).StartOperationAsync(request, cancellationToken));

    /// <summary>
    /// Reports a JobInfo state. A ready job is the precondition for CommitJob, and a completed data
    /// job is the precondition for JobData.
    /// </summary>
    [McpServerTool(Name = "cad_get_job", ReadOnly = true), Description("Get worker state: running, ready, failed, cancelled, committed, or completed (read-only data). A ready result has not changed the drawing yet; use cad_get_job_data for completed data jobs.")]
    public static Task<JobInfo> Job(string sessionId, string jobId, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetJobAsync(jobId, cancellationToken));

    /// <summary>
    /// Forwards the jobId and returns the updated JobInfo. It applies both to running jobs and to
    /// ready results that have not been committed.
    /// </summary>
    [McpServerTool(Name = "cad_cancel_job", Destructive = false), Description("Cancel an owned computation or discard its uncommitted ready result. Leaves drawing geometry unchanged.")]
    public static Task<JobInfo> CancelJob(string sessionId, string jobId, CancellationToken cancellationToken) => Call(() => Client(sessionId).CancelJobAsync(jobId, cancellationToken));

    /// <summary>
    /// The only job tool that returns an EditResult, because this is the step that changes the
    /// drawing. CommitJobRequest carries its own fresh operationId, separate from the one used when
    /// the job was started.
    /// </summary>
    [McpServerTool(Name = "cad_commit_job", Destructive = true), Description("Apply a ready worker result as ONE Undo step. Fails if drawing changed since job start. Consumes only explicitly documented source objects. Requires a fresh commit operationId; identical retries do not duplicate results.")]
    public static Task<EditResult> CommitJob(string sessionId, CommitJobRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).CommitJobAsync(request, cancellationToken));

    /// <summary>
    /// The CapabilityInfo returned supplies the operation names that OperationSchema,
    /// StartOperation and Operation expect.
    /// </summary>
    [McpServerTool(Name = "cad_get_capabilities", ReadOnly = true), Description("List operations implemented by this CAD host, required parameter record, execution mode, and availability. Check before issuing an operation; do not guess operation names. Modeling rule: when one physical part is built from multiple solids, you must unite its connected pieces with solid.boolean (kind=union) once that part's machining and any downstream use of the separate pieces are complete, during construction rather than only after the whole assembly. Verify a successful single-solid result and refresh entity IDs/revision after commit. Keep distinct physical parts separate, including separate instances of identical parts, nuts, washers and moving parts. Honor an explicit request to keep pieces separate. Do not add bridges or alter dimensions to join disconnected pieces without user authorization. If union fails, preserve the inputs and report the unresolved union; a block/group or overlapping solids is not a completed Boolean union.")]
    public static Task<CapabilityInfo> Capabilities(string sessionId, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetCapabilitiesAsync(cancellationToken));

    /// <summary>
    /// Takes the operation name as a plain string and returns its OperationSchema, which is used to
    /// shape the parameters of an OperationRequest.
    /// </summary>
    [McpServerTool(Name = "cad_get_operation_schema", ReadOnly = true), Description("Get JSON Schema for a registered operation's parameters. Use this after capability discovery and before constructing cad_execute_operation parameters. Parameter names are camelCase; only listed fields are accepted.")]
    public static Task<OperationSchema> OperationSchema(string sessionId, string operation, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetOperationSchemaAsync(operation, cancellationToken));

    /// <summary>
    /// TopologyRequest carries the entity, the kind and the paging values. The references returned
    /// are tied to the revision current at the time of the call.
    /// </summary>
    [McpServerTool(Name = "cad_get_topology", ReadOnly = true), Description("List faces/edges/vertices of a top-level solid/shell/face. References expire when the document revision changes. Explicit kind and paging; limit 256.")]
    public static Task<TopologyPage> Topology(string sessionId, TopologyRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetTopologyAsync(request, cancellationToken));

    /// <summary>
    /// Shares EntityDetailsRequest with Details, so the same ID list can be sent to both to get the
    /// geometry and the styling of the same entities.
    /// </summary>
    [McpServerTool(Name = "cad_get_attributes", ReadOnly = true), Description("Read color mode, line style/width, layer and lock state for explicit top-level entity IDs.")]
    public static Task<AttributePage> Attributes(string sessionId, EntityDetailsRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetAttributesAsync(request, cancellationToken));

    /// <summary>
    /// Takes a DocumentRequest rather than a bare sessionId, so the host can reject a stale
    /// document ID or revision.
    /// </summary>
    [McpServerTool(Name = "cad_get_layers", ReadOnly = true), Description("List drawing layers and available line pattern/width names. Requires current document ID and revision.")]
    public static Task<LayerPage> Layers(string sessionId, DocumentRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetLayersAsync(request, cancellationToken));

    /// <summary>
    /// General entry point for registered operations. The operation name and its parameters travel
    /// in OperationRequest, and the result comes back as the same EditResult used by the direct
    /// edit tools.
    /// </summary>
    [McpServerTool(Name = "cad_execute_operation", Destructive = true), Description("Execute a registered operation. Geometry edits are one Undo step; view.activate and document.open do not create Undo entries. Native document.open requires saved changes; from Home use documentId empty and expectedRevision 0. Obtain operation names from cad_get_capabilities and use their documented parameter records (camelCase). Requires current document ID/revision and a fresh operationId UUID. Retry identical request after connection loss. Unknown fields and unregistered operations are rejected.")]
    public static Task<EditResult> Operation(string sessionId, OperationRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).ExecuteOperationAsync(request, cancellationToken));

    /// <summary>
    /// Calls LocalProtocol.FindSessions on every tool call and builds a new LocalCadClient from the
    /// match. Nothing is cached, so a window opened or closed between calls is seen at once.
    /// SingleOrDefault returns null when no session has the ID, which becomes an McpException; it
    /// throws InvalidOperationException if more than one session shares the ID. Every tool calls
    /// Client inside the lambda given to Call, so this lookup runs within Call's try block.
    /// McpException is not a CadApiException, so it passes through untouched.
    /// </summary>
    private static LocalCadClient Client(string sessionId) => new(LocalProtocol.FindSessions().SingleOrDefault(s => s.Id == sessionId) ?? throw new McpException("session_not_found: List CAD sessions and choose the target window explicitly."));

    /// <summary>
    /// Shared wrapper that runs a client call and translates CAD API errors into MCP errors. The
    /// operation is passed as a delegate, so both the session lookup and the request happen inside
    /// the try.
    /// </summary>
    private static async Task<T> Call<T>(Func<Task<T>> operation)
    {
        // Only CadApiException is translated; any other exception propagates as thrown. Without a
        // license restriction the message is plain text: Code "c" and Message "m" give "c: m".
        // With a restriction, the error becomes a JSON object with code, message and
        // licenseRestriction, serialized with the LocalProtocol.Json options, so a client can
        // parse out the restriction detail.
        try { return await operation(); }
        catch (CadApiException e) { throw new McpException(e.LicenseRestriction == null ? e.Code + ": " + e.Message : JsonSerializer.Serialize(new { code = e.Code, message = e.Message, licenseRestriction = e.LicenseRestriction }, LocalProtocol.Json)); }
    }
    /// <summary>
    /// The only tool that needs no sessionId and does not go through Call. It returns the
    /// SessionInfo array synchronously, and its Id values are what every other tool expects as
    /// sessionId.
    /// </summary>
    [McpServerTool(Name = "cad_list_sessions", ReadOnly = true), Description("List running CyneVia windows for the current Windows user. Choose an explicit sessionId before accessing a drawing.")]
    public static SessionInfo[] Sessions() => LocalProtocol.FindSessions();

    /// <summary>
    /// Returns the DocumentInfo whose document ID and revision the edit tools expect in their
    /// requests.
    /// </summary>
    [McpServerTool(Name = "cad_get_document", ReadOnly = true), Description("Get the target drawing's document ID, current revision, object count and Undo/Redo state. Coordinates/lengths in this API are WCS millimetres regardless of display units.")]
    public static Task<DocumentInfo> Document(string sessionId, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetDocumentAsync(cancellationToken));

    /// <summary>
    /// offset and limit default to 0 and 256 and are passed through unchanged. No clamping happens
    /// here, so out-of-range values are left to the client or host to reject.
    /// </summary>
    [McpServerTool(Name = "cad_get_selection", ReadOnly = true), Description("Get selected objects as IDs, types, layers and WCS bounding boxes in millimetres. IDs are scoped to the open drawing session. Finish any active CAD command first. Paging limit: 1..1000.")]
    public static Task<SelectionInfo> Selection(string sessionId, int offset = 0, int limit = 256, CancellationToken cancellationToken = default) => Call(() => Client(sessionId).GetSelectionAsync(offset, limit, cancellationToken));

    /// <summary>
    /// Takes a CreateGeometryRequest with separate line and circle collections and returns an
    /// EditResult. The description is a C# raw string literal spanning the following lines.
    /// </summary>
    [McpServerTool(Name = "cad_create_geometry", Destructive = false), Description("""
Create lines and/or circles in model space as ONE undoable atomic batch. All coordinates/radii are WCS millimetres. A circle has center, radius and nonzero plane normal (use {x:0,y:0,z:1} for XY). Supply documentId/expectedRevision from a fresh document query and a new UUID operationId. Use empty arrays for unused types. Max 1000 objects. On connection loss retry the EXACT request and operationId; do not blindly repeat with a new ID.
""")]
    public static Task<EditResult> Create(string sessionId, CreateGeometryRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).CreateGeometryAsync(request, cancellationToken));

    /// <summary>
    /// Shares HistoryRequest and the EditResult return type with Redo. It acts on the drawing's
    /// history as the CAD host holds it.
    /// </summary>
    [McpServerTool(Name = "cad_undo", Destructive = true), Description("Undo the latest operation in the target drawing, including manual CAD operations. Requires current documentId and expectedRevision plus a fresh UUID operationId. This is not restricted to changes made by MCP. Retry identical requests after connection loss.")]
    public static Task<EditResult> Undo(string sessionId, HistoryRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).UndoAsync(request, cancellationToken));

    /// <summary>
    /// Same request shape, return type and error path as Undo.
    /// </summary>
    [McpServerTool(Name = "cad_redo", Destructive = true), Description("Redo the latest undone operation in the target drawing. Requires current documentId and expectedRevision plus a fresh UUID operationId. Retry identical requests after connection loss.")]
    public static Task<EditResult> Redo(string sessionId, HistoryRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).RedoAsync(request, cancellationToken));

    /// <summary>
    /// EntityQuery carries the document ID, revision and paging values. Reusing one revision across
    /// pages lets the host reject a page read after the drawing changed.
    /// </summary>
    [McpServerTool(Name = "cad_get_entities", ReadOnly = true), Description("List top-level objects in drawing order with IDs, types, layers and WCS mm bounds. Supply documentId/expectedRevision from cad_get_document. Limit 1..1000; use the same revision for all pages to prevent mixing drawing states.")]
    public static Task<EntityPage> Entities(string sessionId, EntityQuery request, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetEntitiesAsync(request, cancellationToken));

    /// <summary>
    /// Returns an EntityDetailsResult in which each entity carries its own geometry status
    /// alongside its metadata, so an unsupported or oversized entity is reported per entry.
    /// </summary>
    [McpServerTool(Name = "cad_get_entity_details", ReadOnly = true), Description("Get exact line endpoints, circle center/radius/normal, signed arc sweep in degrees, or linear polyline vertices/closure for 1..100 top-level IDs. Coordinates are WCS mm. geometryStatus=unsupported for other types, too_large if the 4096-point response budget is exceeded; metadata remains available. IDs come from selection/entities/create in this document session.")]
    public static Task<EntityDetailsResult> Details(string sessionId, EntityDetailsRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).GetEntityDetailsAsync(request, cancellationToken));

    /// <summary>
    /// Reuses EntityEditRequest, the same request type as Delete. An ID list can be selected first
    /// for a visual check and then deleted using the same shape.
    /// </summary>
    [McpServerTool(Name = "cad_set_selection", Destructive = false), Description("Replace the current CAD selection with explicit top-level entity IDs, or [] to clear. Changes highlight only; no Undo step. Requires documentId, expectedRevision and a new UUID operationId; retry the identical request after connection loss.")]
    public static Task<EditResult> SetSelection(string sessionId, EntityEditRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).SetSelectionAsync(request, cancellationToken));

    /// <summary>
    /// Parallel to Create, but for polylines and arcs in a CreateCurvesRequest. The stated limits
    /// are checked outside this wrapper.
    /// </summary>
    [McpServerTool(Name = "cad_create_curves", Destructive = false), Description("""
Create 3D linear polylines and circular arcs as ONE Undo batch. WCS mm. Closed polyline: >=3 vertices, do not repeat first at end. Arc: center/start/normal and right-hand signed sweepDegrees with 0<abs(sweep)<360; start-center perpendicular to normal. 1..1000 curves and <=4096 total polyline vertices. Empty arrays for unused types. Requires fresh document revision and UUID operationId; identical retries only.
""")]
    public static Task<EditResult> Curves(string sessionId, CreateCurvesRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).CreateCurvesAsync(request, cancellationToken));

    /// <summary>
    /// TranslateEntitiesRequest carries the IDs, the displacement, the copy flag and the
    /// selectResult option. Move and copy share one tool, chosen by that flag.
    /// </summary>
    [McpServerTool(Name = "cad_translate_entities", Destructive = true), Description("Move (copy=false) or copy (copy=true) 1..1000 explicit top-level objects by WCS mm displacement as ONE Undo batch. Preserves attributes; locked layers are rejected. Face/edge subobjects are not supported. Requires current documentId/expectedRevision and UUID operationId. Identical request retry prevents duplicate moves/copies. selectResult optionally selects results.")]
    public static Task<EditResult> Translate(string sessionId, TranslateEntitiesRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).TranslateEntitiesAsync(request, cancellationToken));

    /// <summary>
    /// Forwards the EntityEditRequest to DeleteEntitiesAsync. As with every edit tool, host
    /// rejections such as a stale revision arrive through Call as code-prefixed McpException
    /// messages.
    /// </summary>
    [McpServerTool(Name = "cad_delete_entities", Destructive = true), Description("Delete 1..1000 explicit top-level IDs as ONE Undo batch. Query/inspect intended objects first. Rejects stale revisions, removed IDs and locked layers. Requires documentId, expectedRevision and UUID operationId; use identical retries after connection loss. Returned entity metadata describes removed objects; Undo restores them.")]
    public static Task<EditResult> Delete(string sessionId, EntityEditRequest request, CancellationToken cancellationToken) => Call(() => Client(sessionId).DeleteEntitiesAsync(request, cancellationToken));
}
