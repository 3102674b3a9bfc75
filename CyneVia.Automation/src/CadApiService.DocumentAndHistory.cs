/*
 * Runs CAD document operations for an automation API on the form's thread, with optimistic
 * concurrency and idempotent retries. Each public call goes through Dispatch, which marshals work
 * onto the UI thread, and then through Current, which checks the active drawing and resets
 * per-document state when the project or model changes. A revision counter advances on model,
 * layer and undo-history changes, and every edit request must name the current documentId and
 * revision. Replay checks operation IDs before any change and Remember records them afterwards, so
 * a repeated request returns its stored result. Section planes and a temporary contour highlight
 * are also handled here.
 */
using CyneVia.Api;
using RalveLin;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using System.Windows.Forms;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.IO.Compression;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.Json;
using Actions = RalveLin.Actions;

namespace CyneVia.Automation
{
/// <summary>All CAD access occurs on the form thread.</summary>
public sealed partial class CadApiService:  ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi, ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi {
    /// <summary>
    /// Creates a new section plane when EntityId is null and otherwise edits the existing block
    /// with that ID. Width and height must both lie in 1e-6..1e9. An existing block must read back
    /// as a section plane. Activating a plane requires every section-plane block in the model to be
    /// editable.
    /// </summary>
    private IGeoObject[] SetSectionPlane(SectionPlaneParameters p) { var origin = DefinedPlane(p.Origin,p.Normal,p.XDirection); Number(p.Width,1e-6,1e9); Number(p.Height,1e-6,1e9); var adding=p.EntityId==null; Plane defined=default; double width=0,height=0; bool active=false,live=false,flipped=false;
      RalveLin.GeoObject.Block block = adding ? AutomationDirectEditing.CreateSectionPlane(origin,p.Width,p.Height) : (ResolveEntities([p.EntityId!],1,false).Single() as RalveLin.GeoObject.Block ?? throw Invalid("Choose a section plane."));
      // All refusals, including a locked current layer for a new plane, happen before Atomic runs,
      // so a rejected request adds nothing to the model.
      if(!adding){RequireEditable([block]);if(!AutomationDirectEditing.ReadSectionPlane(block,out defined,out width,out height,out active,out live,out flipped))throw Invalid("Choose a section plane.");} if(p.Active)RequireEditable(model.OfType<RalveLin.GeoObject.Block>().Where(b=>AutomationDirectEditing.ReadSectionPlane(b,out _,out _,out _,out _,out _,out _)).Cast<RalveLin.GeoObject.IGeoObject>().ToArray()); if(adding&&project.LayerList.Current?.Locked==true)throw new CadApiException("layer_locked","Current layer is locked."); if(adding)project.SetDefaults(block); Atomic(()=>{if(adding)AddObjects([block]);AutomationDirectEditing.UpdateSectionPlane(model,block,origin,p.Width,p.Height,p.Live,p.Flipped,p.Active);}); return new IGeoObject[] { block }; }
    /// <summary>
    /// The candidate list must hold 1..1000 distinct IDs including the seed, each must exist in
    /// objects, and every candidate must be a curve. The outline must lie in the plane built from
    /// Origin, Normal and XDirection. Used keeps candidate order, so candidates [a,b,c] with c and
    /// a consumed give [a,c].
    /// </summary>
    static (ICurve Outline,string[] Used,Plane Plane) ResolveContour(ContourMeasureParameters p,Dictionary<string,IGeoObject> objects){if(p.CandidateIds==null||p.CandidateIds.Length<1||p.CandidateIds.Length>1000||!p.CandidateIds.Contains(p.SeedId)||p.CandidateIds.Distinct().Count()!=p.CandidateIds.Length)throw Invalid("Specify distinct candidate IDs including the seed.");
      var input=p.CandidateIds.Select(id=>objects.TryGetValue(id,out var o)?o:throw Invalid("Unknown contour candidate.")).ToArray(); if(objects[p.SeedId] is not ICurve seed || input.Any(o=>o is not ICurve))throw Invalid("Contour candidates must be curves.");
      var plane=DefinedPlane(p.Origin,p.Normal,p.XDirection); ICurve[] used=[]; var outline=AutomationDirectEditing.ResolveContour(seed,input,out used); if(!outline.IsInPlane(plane))throw Invalid("The recognized contour must lie in the supplied plane."); return (outline,p.CandidateIds.Where(id=>used.Any(c=>c==objects[id])).ToArray(),plane);}
    /// <summary>
    /// Lists every block in the model that reads back as a section plane, each described by
    /// DescribeSectionPlane.
    /// </summary>
    object InspectSectionPlanes()=>model.OfType<RalveLin.GeoObject.Block>().Where(b=>AutomationDirectEditing.ReadSectionPlane(b,out _,out _,out _,out _,out _,out _)).Select(DescribeSectionPlane).ToArray();
    /// <summary>
    /// Removes the painter from the view it was installed on and repaints that view. Both fields
    /// are nulled either way, so a call with nothing installed does no harm. A failed install that
    /// left only contourView set is also handled.
    /// </summary>
    private void ClearContourHighlight() {
        if (contourView != null && contourPainter != null) {
            contourView.RemovePaintHandler(PaintBuffer.DrawingAspect.Action, contourPainter);
            contourView.InvalidateAll();
        }
        contourView = null;
        contourPainter = null;
    }

    /// <summary>
    /// Clear=true only removes the highlight. Otherwise each candidate ID is paired with the entity
    /// at the same position and the contour is resolved as for a measurement. Its outline is
    /// painted over the active model view until cleared or until a model or layer change removes
    /// it. No entities are returned.
    /// </summary>
    private IGeoObject[] HighlightContour(ContourHighlightParameters p) {
        if (p.Clear) {
            ClearContourHighlight();
            return [];
        }
        var contour = p.Contour ?? throw Invalid("Provide a contour or Clear=true.");
        var targets = ResolveEntities(contour.CandidateIds, 1000, false);
        var target = (IGeoObject)ResolveContour(contour, contour.CandidateIds.Zip(targets).ToDictionary(a => a.First, a => a.Second)).Outline;
        // The old highlight is removed before the new view is captured, so no stale handler stays
        // on a previous view.
        ClearContourHighlight();
        contourView = frameAccessor().ActiveView;
        // contourView is already assigned when this throws, but contourPainter is null, so
        // ClearContourHighlight leaves that view alone.
        if (contourView is not ModelView) throw new CadApiException("unsupported_view", "Activate model space to highlight a model contour.");
        // Select mode makes SelectColor apply. The previous mode is restored even if painting
        // throws.
        contourPainter = new PaintView((_, __, paint) => {
            bool oldSelect = paint.SelectMode;
            paint.SelectMode = true;
            try {
                paint.SelectColor = Color.LimeGreen;
                target.PaintTo3D(paint);
            } finally {
                paint.SelectMode = oldSelect;
            }
        });
        contourView.SetPaintHandler(PaintBuffer.DrawingAspect.Action, contourPainter);
        contourView.InvalidateAll();
        return [];
    }

    /// <summary>
    /// Stores the control whose thread owns all CAD access, plus callbacks for the current frame,
    /// document availability and UI idleness.
    /// </summary>
    public CadApiService(Control dispatcher, Func<IFrame> getFrame, Func<bool> documentAvailable, Func<bool> interactionAllowed) {
        uiControl = dispatcher; frameAccessor = getFrame; uiAvailable = documentAvailable; uiIdle = interactionAllowed;
    }

    /// <summary>
    /// Continuations run asynchronously, so awaiting code never resumes inline on the UI thread.
    /// Cancellation is checked only just before work starts. A disposed service, a control without
    /// a handle, or BeginInvoke failing while the window closes all yield cad_closed. When the
    /// caller is already on the UI thread, the work runs synchronously.
    /// </summary>
    private Task<T> Dispatch<T>(Func<T> work, CancellationToken ct) {
        var result = new TaskCompletionSource<T>(TaskCreationOptions.RunContinuationsAsynchronously);
        void run() {
            if (ct.IsCancellationRequested) result.TrySetCanceled(ct);
            else try { result.TrySetResult(work()); } catch (Exception e) { result.TrySetException(e); }
        }
        if (disposed || uiControl.IsDisposed || !uiControl.IsHandleCreated) result.TrySetException(new CadApiException("cad_closed", "The CAD window is unavailable."));
        else if (uiControl.InvokeRequired) { try { uiControl.BeginInvoke(run); } catch (InvalidOperationException) { result.TrySetException(new CadApiException("cad_closed", "The CAD window is closing.")); } }
        else run();
        return result.Task;
    }

    /// <summary>
    /// Without allowLayout, the view must be the active model's ModelView at exactly 1 mm per unit
    /// (within 1e-12). allowLayout also accepts a LayoutView, or an AnimatedView on the active
    /// model. editing additionally requires an idle UI with the selection action running.
    /// </summary>
    private IFrame Current(bool editing = false, bool allowLayout = false) {
        var frame = frameAccessor();
        if (!uiAvailable() || frame?.Project == null || frame.ActiveView?.Model == null) throw new CadApiException("no_document", "Open a drawing first.");
        if (!(allowLayout && (frame.ActiveView is LayoutView || (frame.ActiveView is AnimatedView && frame.ActiveView.Model == frame.Project.GetActiveModel()))) && (frame.ActiveView is not ModelView || frame.ActiveView.Model != frame.Project.GetActiveModel() || Math.Abs(DrawingUnits.CoordinateMillimetersPerUnit(frame) - 1) > 1e-12)) throw new CadApiException("unsupported_view", "Activate the drawing's model space.");
        var newModel = frame.Project.GetActiveModel();
        // Switching to another project or model unhooks the old handlers and issues a new
        // documentId with revision 0. Cached results, jobs, launched commands, input sessions and
        // handles are dropped, so IDs and revisions from the previous drawing fail validation.
        if (!ReferenceEquals(project, frame.Project) || !ReferenceEquals(model, newModel)) {
            Unhook(); project = frame.Project; model = newModel;
            documentId = Guid.NewGuid().ToString("D"); revision = 0;
            // Recording the current heads keeps SyncHistory from counting the history that already
            // existed as a change.
            undoHead = project.Undo.PeekLastUndoStep(); redoHead = project.Undo.PeekLastRedoStep();
            completed.Clear();
            foreach(var j in jobs.Values){j.Cancellation.Cancel();j.Result=null;}jobs.Clear();launched.Clear();inputSessions.Clear();
            handles = new();entityHandles.Clear();
            model.GeoObjectAddedEvent += Changed; model.GeoObjectRemovedEvent += Changed;
            model.GeoObjectsAddedEvent += ChangedMany; model.GeoObjectsRemovedEvent += ChangedMany; model.GeoObjectDidChangeEvent += ChangedObject;
            project.LayerList.LayerStateChangedEvent += LayerChanged; project.ProjectModifiedEvent += FileDocumentChanged; project.ProjectSavedEvent += FileDocumentChanged;
        }
        if (editing) { if (!uiIdle() || frame.ActiveAction is not SelectObjectsAction) throw new CadApiException("cad_busy", "Finish or cancel the current CAD command/dialog first."); }
        SyncHistory();
        return frame;
    }

    /// <summary>
    /// Any model or layer change advances the revision, which invalidates requests prepared against
    /// the older state. It also drops the contour highlight, which may no longer match the
    /// geometry.
    /// </summary>
    private void Changed(IGeoObject _) { revision++; ClearContourHighlight(); }
    private void ChangedMany(IGeoObject[] _) { revision++; ClearContourHighlight(); }
    private void ChangedObject(IGeoObject _, GeoObjectChange __) { revision++; ClearContourHighlight(); }
    private void LayerChanged(RalveLin.Attribute.LayerList _, Layer __) { revision++; ClearContourHighlight(); }

    /// <summary>
    /// Detects undo or redo done outside this service by comparing the head steps by reference. A
    /// change in either head advances the revision once per call.
    /// </summary>
    private void SyncHistory() {
        var u = project.Undo.PeekLastUndoStep(); var r = project.Undo.PeekLastRedoStep();
        if (!ReferenceEquals(u, undoHead) || !ReferenceEquals(r, redoHead)) revision++;
        undoHead = u; redoHead = r;
    }

    /// <summary>
    /// History is synced first so the reported revision includes any undo or redo done in the UI.
    /// </summary>
    private DocumentInfo Snapshot() {
        SyncHistory();
        return new DocumentInfo(documentId, project.FileName, revision, model.Count, project.Undo.CanUndo(), project.Undo.CanRedo(), "mm", "WCS");
    }

    public Task<DocumentInfo> GetDocumentAsync(CancellationToken cancellationToken = default) => Dispatch(() => { Current(allowLayout: true); return Snapshot(); }, cancellationToken);

    /// <summary>
    /// limit must be 1..1000. An offset past the end returns an empty page, but the total count is
    /// still reported. For example, 300 selected with offset 256 and limit 256 returns 44 entities.
    /// </summary>
    public Task<SelectionInfo> GetSelectionAsync(int offset = 0, int limit = 256, CancellationToken cancellationToken = default)
        => Dispatch(() => {
            var frame = Current();
            if (offset < 0 || limit < 1 || limit > 1000) throw Invalid("Selection offset must be >= 0 and limit must be 1..1000.");
            if (frame.ActiveAction is not SelectObjectsAction) throw new CadApiException("cad_busy", "Finish the active command before reading the selection.");
            var selected = frame.SelectedObjects ?? new GeoObjectList();
            return new SelectionInfo(Snapshot(), selected.Cast<IGeoObject>().Skip(offset).Take(limit).Select(Describe).ToArray(), selected.Count, offset);
        }, cancellationToken);

    private EntityInfo Describe(IGeoObject item) => Describe(item, item);
    /// <summary>
    /// item supplies the type, layer and bounds, while identity supplies the ID. The box is null
    /// when any bound is non-finite. Each identity gets the same Handle on every call, and
    /// entityHandles maps the ID back to it.
    /// </summary>
    private EntityInfo Describe(IGeoObject item, IGeoObject identity) {
        var b = item.GetBoundingCube();
        var box = double.IsFinite(b.Xmin) && double.IsFinite(b.Xmax) && double.IsFinite(b.Ymin) && double.IsFinite(b.Ymax) && double.IsFinite(b.Zmin) && double.IsFinite(b.Zmax)
            ? new Bounds3(new Point3(b.Xmin, b.Ymin, b.Zmin), new Point3(b.Xmax, b.Ymax, b.Zmax)) : null;
        string id = handles.GetValue(identity, _ => new Handle()).Id;
        entityHandles[id] = new(identity);
        return new EntityInfo(id, item.GetType().Name, item.Layer?.Name, box);
    }

    /// <summary>
    /// Replay runs before ValidateTarget, so a retry of a finished operation returns its stored
    /// result even after the revision has moved on. The layer, undo, count and geometry checks all
    /// run before the model is touched. All objects are added as one atomic undo step.
    /// </summary>
    public Task<EditResult> CreateGeometryAsync(CreateGeometryRequest request, CancellationToken cancellationToken = default)
        => Dispatch(() => {
            ArgumentNullException.ThrowIfNull(request);
            var frame = Current(editing: true);
            var signature = "create:" + JsonSerializer.Serialize(request, LocalProtocol.Json);
            if (Replay(request.DocumentId, request.OperationId, signature) is { } replayed) return replayed;
            ValidateTarget(request.DocumentId, request.ExpectedRevision);
            if(project.LayerList.Current?.Locked==true)throw new CadApiException("layer_locked","The current layer is locked.");
            if (project.Undo.MaxUndoSteps == 0) throw new CadApiException("undo_disabled", "Enable Undo in CAD settings before creating geometry through the API.");
            // Both arrays must be present and their combined length must be 1..1000. For example,
            // 3 lines and 0 circles passes, but 0 and 0 fails.
            if (request.Lines == null || request.Circles == null || request.Lines.Length + request.Circles.Length is < 1 or > 1000) throw Invalid("Provide 1..1000 lines/circles in total (use empty arrays for unused types).");
            var objects = new List<IGeoObject>();
            foreach (var d in request.Lines) {
                if (d == null) throw Invalid("Null line.");
                var a = Point(d.Start); var b = Point(d.End);
                if (a.Distance(b) <= 1e-6) throw Invalid("Line endpoints must differ by more than 0.000001 mm.");
                var line = RalveLin.GeoObject.Line.Construct(); line.SetTwoPoints(a, b); objects.Add(line);
            }
            foreach (var d in request.Circles) {
                if (d == null) throw Invalid("Null circle.");
                // The normal is read through Point and used only as a direction, and the circle's
                // plane passes through the centre.
                var c = Point(d.Center); var n = Point(d.Normal);
                if (!double.IsFinite(d.Radius) || d.Radius <= 1e-6 || d.Radius > 1000000000) throw Invalid("Circle radius must be finite and between 0.000001 and 1000000000 mm.");
                var v = new GeoVector(n.x, n.y, n.z); if (v.Length <= 1e-12) throw Invalid("Circle normal must be nonzero.");
                var circle = RalveLin.GeoObject.Ellipse.Construct(); circle.SetCirclePlaneCenterRadius(new RalveLin.Plane(c, v), c, d.Radius); objects.Add(circle);
            }
            // Each object gets the current colour and the project defaults. One invalid object
            // rejects the whole request.
            foreach (var item in objects) {
                if (item is IColorDef color) color.ColorDef = project.ColorList.Current;
                project.SetDefaults(item);
                if (!item.HasValidData()) throw Invalid("Invalid geometry.");
            }
            // IDs are assigned before insertion, so the result can list exactly these objects.
            var entities = objects.Select(Describe).ToArray();
            var wasModified = project.IsModified;
            try {
                // An object whose Owner is not the model after Add aborts the atomic step. The
                // catch restores the previous modified flag before rethrowing.
                project.Undo.ExecuteAtomic(() => {
                    foreach (var item in objects) {
                        model.Add(item);
                        if (item.Owner != model) throw new CadApiException("insertion_rejected", "The drawing rejected an object.");
                    }
                });
            } catch {
                project.IsModified = wasModified;
                throw;
            }
            // The result is remembered before selection and repaint, so failures there are only
            // traced and do not fail the edit.
            var result = new EditResult(Snapshot(), entities, true);
            Remember(request.OperationId, signature, result);
            try {
                if (request.SelectCreated) frame.SelectedObjects = new GeoObjectList(objects.ToArray());
                frame.ActiveView.InvalidateAll();
            } catch (Exception e) { Trace.WriteLine("[Automation presentation] " + e); }
            return result;
        }, cancellationToken);

    public Task<EditResult> UndoAsync(HistoryRequest request, CancellationToken cancellationToken = default) => History(request, false, cancellationToken);
    public Task<EditResult> RedoAsync(HistoryRequest request, CancellationToken cancellationToken = default) => History(request, true, cancellationToken);

    /// <summary>
    /// Serves both UndoAsync and RedoAsync. The direction is part of the signature, so one
    /// operationId cannot serve both. Animation must be stopped, and the selection is cleared
    /// before the step runs. When a step is applied, Snapshot also sees new history heads and may
    /// advance the revision again, so callers should use the returned revision.
    /// </summary>
    private Task<EditResult> History(HistoryRequest request, bool redo, CancellationToken ct)
        => Dispatch(() => {
            ArgumentNullException.ThrowIfNull(request);
            var frame = Current(editing: true, allowLayout: true);
            RequireAnimationStopped();
            var signature = (redo ? "redo:" : "undo:") + JsonSerializer.Serialize(request, LocalProtocol.Json);
            if (Replay(request.DocumentId, request.OperationId, signature) is { } replayed) return replayed;
            ValidateTarget(request.DocumentId, request.ExpectedRevision);
            frame.SelectedObjects = new GeoObjectList();
            var changed = redo ? project.Undo.RedoLastStep() : project.Undo.UndoLastStep();
            if (changed) revision++;
            var result = new EditResult(Snapshot(), [], changed);
            Remember(request.OperationId, signature, result);
            try { frame.ActiveView.InvalidateAll(); } catch (Exception e) { Trace.WriteLine(e); }
            return result;
        }, ct);

    /// <summary>
    /// The request must name the active documentId and the exact current revision.
    /// </summary>
    private void ValidateTarget(string id, long expected) {
        if (id != documentId) throw new CadApiException("document_changed", "The target drawing is no longer active. Read document information again.");
        if (expected != revision) throw new CadApiException("revision_conflict", "The drawing changed. Read its current state before editing.");
    }

    /// <summary>
    /// Rejects an ID already owned by input sessions, drawing opens, file output, interactive
    /// commands or jobs, and any ID that is not a D-format UUID. Returns the stored result for a
    /// known ID with an identical signature. Returns null for a new ID. Fails when a known ID
    /// arrives with a different request.
    /// </summary>
    private EditResult? Replay(string id, string operationId, string signature) {
        if (inputSessions.ContainsKey(operationId)) throw new CadApiException("operation_conflict", "Operation ID belongs to a user input session.");
        if (documentOpens.ContainsKey(operationId)) throw new CadApiException("operation_conflict", "Operation ID belongs to opening a drawing.");
        if (fileWork.ContainsKey(operationId)) throw new CadApiException("operation_conflict", "Operation ID belongs to file output.");
        if (launched.ContainsKey(operationId)) throw new CadApiException("operation_conflict", "Operation ID belongs to an interactive command.");
        // This check comes before the format check, so a stale document fails with
        // document_changed even when the ID is malformed.
        if (id != documentId) throw new CadApiException("document_changed", "The target drawing is no longer active.");
        if (!Guid.TryParseExact(operationId, "D", out _)) throw Invalid("operationId must be a UUID in D format.");
        if (jobs.Values.Any(j => j.Request.OperationId == operationId)) throw new CadApiException("operation_conflict", "operationId is reserved by a computation job. Use a separate commit ID.");
        if (!completed.TryGetValue(operationId, out var previous)) return null;
        if (previous.Signature != signature) throw new CadApiException("operation_conflict", "This operationId was already used for a different request.");
        return previous.Result;
    }

    /// <summary>
    /// Keeps at most 256 results. At the cap, the key that Keys enumerates first is evicted.
    /// Callers reach this only after Replay found no entry for the ID.
    /// </summary>
    private void Remember(string id, string signature, EditResult result) {
        if (completed.Count >= 256) completed.Remove(completed.Keys.First());
        completed.Add(id, (signature, result));
    }
}
}
