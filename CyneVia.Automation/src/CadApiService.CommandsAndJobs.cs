/*
 * Lists and launches interactive CAD commands under plan permissions, draws temporary preview
 * geometry for input sessions that are waiting, runs background calculations in a separate worker
 * process, and builds paper layouts. The public methods wrap their work in Dispatch, and the
 * worker results come back through Dispatch as well. License checks call the host-supplied
 * PermissionEvaluator and CurrentPlanProvider delegates, which must be set before any
 * feature-restricted command or operation is checked. A job started by StartOperationAsync is
 * calculated by RunWorkerAsync, which exchanges JSON files with the worker, and it reaches the
 * drawing only through CommitJobAsync.
 */
using CyneVia.Api;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO.Pipes;
using System.Linq;
using System.Security.Principal;
using System.Security.Cryptography;
using System.Text.Json;
using Path = System.IO.Path;

namespace CyneVia.Automation;
public sealed partial class CadApiService : ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi, ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi
{
    /// <summary>
    /// Loads the command catalog from an embedded XML resource, one tuple for each Command element
    /// in document order. A missing Id or Group attribute casts to a null string rather than
    /// throwing.
    /// </summary>
    private static (string Id, string Group)[] ReadCommands()
    {
        using Stream? stream = typeof(CadApiService).Assembly.GetManifestResourceStream("CyneVia.Automation.Commands.xml");
        return [.. System.Xml.Linq.XDocument.Load(stream!).Root!.Elements("Command").Select(element => ((string)element.Attribute("Id")!, (string)element.Attribute("Group")!))];
    }
    /// <summary>
    /// Returns null when the command can run, otherwise the first reason that blocks it, checked in
    /// this order: no launcher delegate, a denied license feature, then the solid boolean commands,
    /// which are redirected to a worker operation.
    /// </summary>
    private string? CommandReason(string id, string group)
    {
        if (InteractiveCommandLauncher is null) return "This host has no interactive command dispatcher.";
        if (CommandFeature(id, group) is { } feature && !PermissionEvaluator!(feature)) return LicenseError(feature, id).Message;
        if (id is "MenuId.Constr.Solid.Fuse" or "MenuId.Constr.Solid.Difference" or "MenuId.Constr.Solid.Intersect") return "Use the solid.boolean worker operation.";
        return null;
    }
    /// <summary>
    /// Group wins over id. A command in group "Analysis" maps to "analysis" whatever its id.
    /// "MenuId.Export.SVG" in any other group maps to "exchange". Null means no license is needed.
    /// </summary>
    private static string? CommandFeature(string id, string group) => group == "SheetMetal" ? "sheetmetal" : group == "Analysis" ? "analysis" : id is "MenuId.Export.IFC" or "MenuId.Export.SVG" ? "exchange" : null;
    private void RequireCommandPermission(string id, string group)
    {
        if (CommandFeature(id, group) is { } feature && !PermissionEvaluator!(feature)) throw LicenseError(feature, id);
    }
    /// <summary>
    /// The denial is computed apart from the reason, so a license denial reports code
    /// license_required and the other blocks report command_unavailable.
    /// </summary>
    public Task<InteractiveCommandInfo[]> GetInteractiveCommandsAsync(CancellationToken cancellationToken = default) => Dispatch(() => InteractiveCommands.Select(command =>
    {
        (string id, string group) = command;
        string? reason = CommandReason(id, group);
        bool denied = CommandFeature(id, group) is { } feature && !PermissionEvaluator!(feature);
        return new InteractiveCommandInfo(id, group, reason is null, reason) { UnavailableCode = denied ? "license_required" : reason is null ? null : "command_unavailable", LicenseRestriction = denied ? Denial(CommandFeature(id, group)!, id) : null };
    }).ToArray(), cancellationToken);
    public Task<InteractiveCommandResult> LaunchInteractiveCommandAsync(InteractiveCommandRequest r, CancellationToken cancellationToken = default) => Dispatch(() =>
    {
        ArgumentNullException.ThrowIfNull(r);
        Current(true, false);
        string body = JsonSerializer.Serialize(r, LocalProtocol.Json);
        // Makes the call idempotent: the same operation ID with an identical serialized request
        // returns the cached result, and a different request under that ID is a conflict.
        if (launched.TryGetValue(r.OperationId, out var previous))
        {
            if (previous.Item1 != body) throw new CadApiException("operation_conflict", "Operation ID was reused.");
            return previous.Item2;
        }
        // An ID already recorded by Replay for this document cannot be reused for an interactive
        // launch. The "interactive:" prefix keeps these keys apart from other request bodies.
        if (Replay(r.DocumentId, r.OperationId, "interactive:" + body) is not null) throw new CadApiException("operation_conflict", "Operation ID was already used.");
        ValidateTarget(r.DocumentId, r.ExpectedRevision);
        (string Id, string Group) command = InteractiveCommands.SingleOrDefault(item => item.Item1 == r.CommandId);
        if (command.Id is null) throw Invalid("Command is not registered.");
        RequireCommandPermission(command.Id, command.Group);
        if (CommandReason(command.Id, command.Group) is { } reason) throw new CadApiException("command_unavailable", reason);
        InteractiveCommandResult result = new(r.CommandId, "queued", "CAD画面で操作を完了してください。保存・作図・解析などの完了通知ではありません。");
        // The cap applies only to new operation IDs, because replays have already returned above.
        // Nothing in this method removes entries.
        if (launched.Count >= 256) throw new CadApiException("command_limit", "Reopen the drawing before launching further interactive commands.");
        launched.Add(r.OperationId, (body, result));
        // The command runs later on the UI thread. The caller gets the "queued" result straight
        // away, and that result does not mean the command finished.
        uiControl.BeginInvoke(new Action(() =>
        {
            try
            {
                // The document, revision or permissions can change between queueing and execution,
                // so every check runs again here. Failures can only be logged, because the result
                // has already been returned and cached.
                Current(true, false);
                ValidateTarget(r.DocumentId, r.ExpectedRevision);
                if (CommandReason(command.Id, command.Group) is { } later) throw new CadApiException("command_unavailable", later);
                InteractiveCommandLauncher!(r.CommandId);
            }
            catch (Exception exception) { AddinCatalog.Log($"Interactive command {r.CommandId}: {exception.Message}"); }
        }));
        return result;
    }, cancellationToken);
    public Task<CyneVia.Api.CadInputResult> UpdateInputPreviewAsync(CyneVia.Api.InputPreviewRequest r, CancellationToken cancellationToken = default) => Dispatch(() =>
    {
        ArgumentNullException.ThrowIfNull(r);
        InputSession session = FindInput(r.InputId);
        InspectInput(session);
        // Once the session is no longer waiting, its final result is returned and the preview is
        // left alone.
        if (session.Result.State != "waiting") return session.Result;
        if (session.Request.Kind is not ("point" or "corner" or "distance" or "angle")) throw Invalid("Preview requires point-based input.");
        // The limit covers lines and circles together: 200 lines plus 57 circles is 257 and is
        // rejected.
        if (r.Lines is null || r.Circles is null || r.Lines.Length + r.Circles.Length > 256) throw Invalid("Preview accepts at most 256 lines/circles.");
        List<IGeoObject> preview = [];
        // Lines no longer than 1e-6 are skipped silently instead of being rejected.
        foreach (LineDefinition definition in r.Lines) { if (definition is null) throw Invalid("Null preview line."); GeoPoint start = Point(definition.Start), end = Point(definition.End); if (start.Distance(end) > 1e-6) { Line line = Line.Construct(); line.SetTwoPoints(start, end); preview.Add(line); } }
        // The circle lies in the plane through its center with the given normal. Its radius is
        // bounded to 1e-6 through 1e9.
        foreach (CircleDefinition definition in r.Circles) { if (definition is null) throw Invalid("Null preview circle."); Number(definition.Radius, 1e-6, 1e9); Ellipse circle = Ellipse.Construct(); circle.SetCirclePlaneCenterRadius(new Plane(Point(definition.Center), Vector(definition.Normal, true)), Point(definition.Center), definition.Radius); preview.Add(circle); }
        // Replaces the whole preview with this batch, so an empty request clears it.
        session.Action.SetCustomPreview([.. preview]);
        return session.Result;
    }, cancellationToken);
    /// <summary>
    /// Host-supplied callbacks. Code in this class dereferences the permission and plan delegates
    /// with the null-forgiving operator.
    /// </summary>
    public Action<string>? InteractiveCommandLauncher { get; set; }
    public Func<string, bool>? PermissionEvaluator { get; set; }
    public Func<string>? CurrentPlanProvider { get; set; }
    private LicenseRestriction Denial(string feature, string operation) => new(feature, operation, CurrentPlanProvider!(), ["STD", "Pro"], false);
    private CadApiException LicenseError(string feature, string operation) => new("license_required", $"'{operation}' は現在のプラン ({CurrentPlanProvider!()}) では利用できません。有効なSTDまたはProライセンスが必要です。 This API requires an active STD or Pro license. MCP remains available; choose an available operation from cad_get_capabilities. Retrying does not remove this restriction.") { LicenseRestriction = Denial(feature, operation) };
    /// <summary>
    /// Operations outside the restricted prefixes, and permitted ones, pass through unchanged. A
    /// denied operation comes back as a copy marked unavailable, with the same message and
    /// restriction a call would throw.
    /// </summary>
    private OperationInfo WithPermission(OperationInfo operation) { if (RestrictedFeature(operation.Name) is not { } feature || PermissionEvaluator!(feature)) return operation; return operation with { Available = false, UnavailableCode = "license_required", UnavailableReason = LicenseError(feature, operation.Name).Message, LicenseRestriction = Denial(feature, operation.Name) }; }
    /// <summary>
    /// Ordinal prefix match: "sheet.flange" maps to "sheetmetal", "analysis.mass" maps to
    /// "analysis", and anything else needs no license.
    /// </summary>
    private string? RestrictedFeature(string operation) => operation.StartsWith("sheet.", StringComparison.Ordinal) ? "sheetmetal" : operation.StartsWith("analysis.", StringComparison.Ordinal) ? "analysis" : null;
    private void RequirePermission(string operation) { if (RestrictedFeature(operation) is { } feature && !PermissionEvaluator!(feature)) throw LicenseError(feature, operation); }
    private WorkJob Job(string id) => jobs.TryGetValue(id, out WorkJob? job) ? job : throw new CadApiException("job_not_found", "Unknown or expired job.");
    public Task<JobInfo> StartOperationAsync(StartOperationRequest request, CancellationToken cancellationToken = default) => Dispatch(new StartOperationScope { request = request, service = this }.Start, cancellationToken);
    public Task<JobInfo> GetJobAsync(string jobId, CancellationToken cancellationToken = default) => Dispatch(() => Job(jobId).Info, cancellationToken);
    /// <summary>
    /// Only running or ready jobs change. Cancelling the token also wakes RunWorkerAsync wherever
    /// it is waiting, and clearing Result leaves nothing for a later commit. Finished, failed or
    /// already cancelled jobs are returned unchanged.
    /// </summary>
    public Task<JobInfo> CancelJobAsync(string jobId, CancellationToken cancellationToken = default) => Dispatch(() => { WorkJob job = Job(jobId); if (job.Info.State is "running" or "ready") { job.Cancellation.Cancel(); job.Result = null; job.Info = job.Info with { State = "cancelled", Stage = "cancelled", Message = "Calculation discarded; drawing unchanged." }; } return job.Info; }, cancellationToken);
    public Task<EditResult> CommitJobAsync(CommitJobRequest request, CancellationToken cancellationToken = default) => Dispatch(new JobCommit { request = request, service = this }.Commit, cancellationToken);
    private async Task RunWorkerAsync(WorkJob job, WorkerInput input, int seconds)
    {
        // Each job gets its own temp folder named after its ID. The entered flag makes sure the
        // finally block releases WorkerSlot only if it was acquired.
        string folder = Path.Combine(Path.GetTempPath(), "CyneVia-API", job.Info.Id); bool entered = false;
        WorkerOutput? output = null; Exception? error = null;
        try
        {
            try
            {
                // WorkerSlot limits how many workers run at once. If the job is cancelled while
                // waiting, the wait throws before entered is set.
                await WorkerSlot.WaitAsync(job.Cancellation.Token).ConfigureAwait(false); entered = true;
                // A running job moves to the calculating stage; a job cancelled while waiting for
                // the worker slot keeps its state.
                JobProgress progress = new() { job = job }; await Dispatch(progress.MarkCalculating, job.Cancellation.Token).ConfigureAwait(false);
                Directory.CreateDirectory(folder); string inputFile = Path.Combine(folder, "input.json"), outputFile = Path.Combine(folder, "output.json");
                await File.WriteAllTextAsync(inputFile, JsonSerializer.Serialize(input, LocalProtocol.Json), job.Cancellation.Token).ConfigureAwait(false);
                string exe = Path.Combine(Path.GetDirectoryName(typeof(CadApiService).Assembly.Location)!, "CyneVia.Automation.Worker.exe"); if (!File.Exists(exe)) throw new CadApiException("worker_unavailable", "Install the automation worker beside CyneVia.Automation.dll.");
                // The worker receives the input and output paths as its two arguments. It runs
                // hidden, with both console streams redirected.
                ProcessStartInfo info = new(exe){UseShellExecute=false,CreateNoWindow=true,WorkingDirectory=Path.GetDirectoryName(exe)!,RedirectStandardOutput=true,RedirectStandardError=true}; info.ArgumentList.Add(inputFile); info.ArgumentList.Add(outputFile);
                using Process process = Process.Start(info) ?? throw new IOException("Could not start worker.");
                // Both streams are drained at once so the worker cannot block on a full pipe. The
                // linked deadline fires on either job cancellation or the time limit.
                Task stdout = Drain(process.StandardOutput), stderr = Drain(process.StandardError); using CancellationTokenSource deadline = CancellationTokenSource.CreateLinkedTokenSource(job.Cancellation.Token); deadline.CancelAfter(TimeSpan.FromSeconds(seconds));
                // After the kill, the method waits for exit and for the drains to finish, then
                // tells the two causes apart: a cancelled job token means cancellation, otherwise
                // the time limit ran out.
                try { await process.WaitForExitAsync(deadline.Token).ConfigureAwait(false); } catch (OperationCanceledException) { try { if (!process.HasExited) process.Kill(true); } catch (InvalidOperationException) { } await process.WaitForExitAsync().ConfigureAwait(false); await Task.WhenAll(stdout, stderr).ConfigureAwait(false); if (job.Cancellation.IsCancellationRequested) throw new OperationCanceledException(job.Cancellation.Token); throw new CadApiException("operation_timeout", "Calculation exceeded its time limit. Drawing unchanged."); }
                // Output larger than 200,000,000 bytes counts as no usable output, just like a
                // missing file.
                await Task.WhenAll(stdout, stderr).ConfigureAwait(false); job.Cancellation.Token.ThrowIfCancellationRequested(); if (!File.Exists(outputFile) || new FileInfo(outputFile).Length > 200_000_000) throw new CadApiException("worker_failed", "Worker returned no usable output.");
                string raw = await File.ReadAllTextAsync(outputFile, job.Cancellation.Token).ConfigureAwait(false); output = JsonSerializer.Deserialize<WorkerOutput>(raw, LocalProtocol.Json) ?? throw new IOException("Invalid worker result.");
                // An error code reported by the worker becomes the job's own error code.
                if (output.ErrorCode is not null) throw new CadApiException(output.ErrorCode, output.Message ?? "Calculation failed.");
                // A nonzero exit code, more than 1000 geometry items, or a consumed ID outside the
                // job's source IDs rejects the whole result.
                if (process.ExitCode != 0 || output.Geometry.Length > 1000 || output.Consumed.Except(job.SourceIds).Any()) throw new IOException("Invalid worker result.");
                IGeoObject[] objects = [.. output.Geometry.Select(g => JsonSerialize.FromString(g) as IGeoObject ?? throw new IOException("Invalid geometry result."))];
                // A cancelled job drops the late result. Output with data completes the job;
                // geometry makes it ready, and the commit checks that the drawing did not change.
                await Dispatch(new JobCompletion { objects = objects, output = output, owner = new JobProgress { job = job } }.Complete, job.Cancellation.Token).ConfigureAwait(false);
            }
            catch (Exception exception) { error = exception; }
            // Failures of every kind, cancellation included, go through JobFailure. Passing
            // CancellationToken.None lets this dispatch run even though the job token is
            // cancelled, and an error here can only be traced.
            if (error is not null)
            {
                try { await Dispatch(new JobFailure { ex = error, owner = new JobProgress { job = job } }.Fail, CancellationToken.None).ConfigureAwait(false); } catch (Exception exception) { Trace.WriteLine(exception.Message); }
            }
        }
        finally
        {
            // Cleanup runs on every path. Deletion errors are ignored, and because the folder
            // delete is not recursive, an unexpected leftover file keeps the folder in place.
            if (entered) WorkerSlot.Release(); foreach (string name in new[] { "input.json", "output.json" }) try { File.Delete(Path.Combine(folder, name)); } catch (IOException) { }
            try { if (Directory.Exists(folder)) Directory.Delete(folder, false); } catch (IOException) { }
        }
    }
    /// <summary>
    /// The layer is always copied, so a target that does not implement ILayer throws. Color, line
    /// pattern and line width are copied only when both objects support them.
    /// </summary>
    private static void CopyAppearance(IGeoObject target, IGeoObject source) { ((ILayer)target).Layer = ((ILayer)source).Layer; if (target is IColorDef color && source is IColorDef sourceColor) color.ColorDef = sourceColor.ColorDef; if (target is ILinePattern pattern && source is ILinePattern sourcePattern) pattern.LinePattern = sourcePattern.LinePattern; if (target is ILineWidth width && source is ILineWidth sourceWidth) width.LineWidth = sourceWidth.LineWidth; }
    private IGeoObject[] CreateLayout(LayoutCreateParameters p)
    {
        // Layout views can only be attached to the desktop FrameImpl frame.
        IFrame frame0 = frameAccessor!(); if (frame0 is not FrameImpl frame) throw Invalid("Layout creation requires the desktop CAD frame.");
        // The name must be non-blank, at most 128 characters, free of control characters, and
        // different from every existing layout name.
        if (string.IsNullOrWhiteSpace(p.Name) || p.Name.Length > 128 || p.Name.Any(char.IsControl) || Enumerable.Range(0, project!.LayoutCount).Any(i => project.GetLayout(i).Name == p.Name)) throw Invalid("Provide a unique printable layout name.");
        Number(p.Width, 10, 5000); Number(p.Height, 10, 5000); if (p.Views is null || p.Views.Length > 32 || p.Objects is null || p.Objects.Length > 2000 || p.Dimensions is null || p.Dimensions.Length > 500) throw Invalid("Layout batch limits exceeded.");
        if (project.LayerList.Current?.Locked == true) throw new CadApiException("layer_locked", "Current layer is locked.");
        RalveLin.Layout layout = new(project) { Name = p.Name, PaperWidth = p.Width, PaperHeight = p.Height };
        foreach (LayoutViewParameters view in p.Views)
        {
            GeoVector n = Vector(view.Direction, true), up = Vector(view.Up, true);
            // Comparing the cross product with the product of the lengths makes the parallel test
            // independent of scale: direction (0,0,1) with up (0,0,2) gives a zero cross product
            // and is rejected.
            if ((n ^ up).Length <= 1e-10 * n.Length * up.Length) throw Invalid("View up must not be parallel to direction.");
            Number(view.Scale, 1e-6, 1000);
            GeoPoint paper = Point(view.PaperOrigin), modelOrigin = Point(view.ModelOrigin); LayoutRectangle r = view.Clip ?? throw Invalid("View clipping rectangle is required.");
            // The clip rectangle must lie within the paper and have positive width and height.
            Number(r.Left, 0, p.Width); Number(r.Right, 0, p.Width); Number(r.Bottom, 0, p.Height); Number(r.Top, 0, p.Height); if (r.Right <= r.Left || r.Top <= r.Bottom) throw Invalid("View clipping rectangle must have positive area.");
            if (view.VisibleLayers is null || view.VisibleLayers.Length > 1000) throw Invalid("Specify visible layer names.");
            Layer[] layers = [.. view.VisibleLayers.Select(name => project.LayerList.Find(name) ?? throw Invalid($"Unknown layer: {name}"))];
            Projection projection = new(n, up) { Display = view.Display switch { "hiddenLines" => Projection.DisplayMode.HiddenLines, "shaded" => Projection.DisplayMode.Shaded, "wireframe" => Projection.DisplayMode.Wireframe, _ => throw Invalid("Display must be hiddenLines, shaded or wireframe.") } };
            // The offsets put the model origin on the paper origin. With scale 0.5, the origin
            // projecting to (100,40) and paper point (150,100), the offsets are (100,80), and
            // 0.5·100+100 gives 150 again.
            GeoPoint2D origin = projection.ProjectUnscaled(modelOrigin); projection.SetPlacement(view.Scale, paper.x - view.Scale * origin.x, paper.y - view.Scale * origin.y);
            layout.AddPatch(model, projection, Border.MakeRectangle(r.Left, r.Right, r.Bottom, r.Top));
            // Each patch starts with no visible layers and then gets exactly the listed ones, so
            // an empty list shows nothing.
            int patch = layout.PatchCount - 1; foreach (Layer visible in project.LayerList) layout.RemoveVisibleLayer(patch, visible); foreach (Layer show in layers) layout.AddVisibleLayer(patch, show);
        }
        // Project defaults apply only to the built objects; dimensions are added afterwards
        // without them.
        List<IGeoObject> paperObjects = [.. p.Objects.Select(BuildGeometry)]; foreach (IGeoObject item in paperObjects) project.SetDefaults(item); foreach (LayoutDimensionParameters d in p.Dimensions) paperObjects.Add(BuildPaperDimension(d));
        LayoutView layoutView = new(layout, project); bool attached = false; Func<bool>? toggle = null;
        // Every call flips the attachment and records itself as the undo step, so undo and redo
        // call it again to flip back. Before detaching an active layout view, the frame switches
        // to the first model view.
        toggle = () => { project.Undo.AddUndoStep(new ReversibleChange(toggle!)); if (attached) { if (ReferenceEquals(frame.ActiveView, layoutView)) frame.ActiveView = frame.AllViews.OfType<ModelView>().First(); frame.RemoveView(layoutView); } else frame.AddView(layoutView); attached = !attached; project.IsModified = true; return true; };
        // Attaching the view, adding the layout to the project and adding the paper objects happen
        // as one atomic step.
        Atomic(() => { toggle!(); project.AddLayout(layout); layout.PaperModel.Add(new GeoObjectList(paperObjects)); });
        // The layout's content lives in its paper model, so no model objects are returned, but the
        // revision still advances.
        revision++; return [];
    }
}
