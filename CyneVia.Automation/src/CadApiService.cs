/*
 * Handles workspace analysis requests and animation configuration requests against the current
 * model. Analysis requests are dispatched by operation name, and any name other than mesh or solve
 * falls through to the assembly worker. Each animation change validates its parameters and
 * captures the old state. It then hands an apply action and a restore action to ReversibleState,
 * which runs them inside Atomic and increments the revision counter. Changes to views, drives and
 * schedules require every animation view of this model to be stopped, while playback control only
 * requires the other views to be idle.
 */
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Windows.Forms;
using CyneVia.Api;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using LocalProtocol = CyneVia.Api.LocalProtocol;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi, ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi
{
    private IView? contourView;
    private PaintView? contourPainter;
    private Control? uiControl;
    private Func<IFrame> frameAccessor;
    private Func<bool> uiAvailable;
    private Func<bool> uiIdle;
    private Project project;
    private Model model;
    private string documentId;
    /// <summary>
    /// Incremented by ReversibleState after each animation configuration change, including
    /// removals.
    /// </summary>
    private long revision;
    private object? undoHead;
    private object? redoHead;
    private bool disposed;
    private readonly Dictionary<string, (string Signature, EditResult Result)> completed = new();
    /// <summary>
    /// A ConditionalWeakTable does not keep its IGeoObject keys alive, so an entry goes away once
    /// its object is collected.
    /// </summary>
    private ConditionalWeakTable<IGeoObject, Handle> handles = new();
    /// <summary>
    /// Holds each object weakly, so a handle string can outlive the object it names.
    /// </summary>
    private readonly Dictionary<string, WeakReference<IGeoObject>> entityHandles = new();
    private readonly Dictionary<string, FileWork> fileWork = new();
    private long fileDocumentVersion;
    private readonly Dictionary<string, InputSession> inputSessions = new();
    private InputSession? activeInput;
    private readonly Dictionary<string, (string, InteractiveCommandResult)> launched = new();
    private readonly Dictionary<string, WorkJob> jobs = new();
    private readonly Dictionary<string, (string, Task<EditResult>)> documentOpens = new();

    // In-memory native analysis.
    private static WorkspaceResult AnalysisWorker(OperationRequest r, Dictionary<string, IGeoObject> objects)
    {
        // Meshing accepts a dimension of 2 or 3, and a 3D mesh needs exactly one entity id; for
        // example, Dimension 3 with two ids is rejected before any work is done.
        if (r.Operation == "analysis.mesh")
        {
            var p = Parameters<AnalysisMeshParameters>(r);
            if (p.Dimension is not (2 or 3) || p.Dimension == 3 && p.EntityIds.Length != 1) throw Invalid("Dimension 2 or 3; 3D requires exactly one solid.");
            // Mesh size and tolerance go through Number with the bounds shown, and the timeout is
            // fixed at 1800 seconds regardless of the request.
            var settings = new RalveLin.Analysis.AnalysisSettings { MeshSize = Number(p.MeshSize, 1e-6, 1e9), GeometryTolerance = Number(p.Tolerance, 1e-9, 1e9), TimeoutSeconds = 1800 };
            settings.Validate();
            // Blocks synchronously on the async mesher with no cancellation, and the dictionary
            // indexer throws KeyNotFoundException for an id missing from objects.
            var mesh = RalveLin.Analysis.AnalysisWorkerProcess.MeshAsync(p.EntityIds.Select(id => objects[id]).ToArray(), p.Dimension, settings, CancellationToken.None).GetAwaiter().GetResult();
            // Creates no objects or ids; the JSON payload carries a summary (node and element
            // counts, unit mm, origin and axes) alongside the full point, element, boundary and
            // vertex-node arrays.
            return new(Array.Empty<IGeoObject>(), Array.Empty<string>(), JsonSerializer.SerializeToElement(new
            {
                mesh = new
                {
                    mesh.Dimension,
                    nodes = mesh.Points.Length,
                    elements = mesh.Elements.Length,
                    lengthUnit = "mm",
                    mesh.Origin,
                    mesh.AxisX,
                    mesh.AxisY
                },
                mesh.Points,
                mesh.Elements,
                boundaries = mesh.Boundaries,
                edgeBoundaries = mesh.EdgeBoundaries,
                mesh.VertexNodes
            }, LocalProtocol.Json));
        }
        // Solve requests are converted to a native problem before solving; any other operation
        // name is handed to AssemblyWorker.
        if (r.Operation == "analysis.solve") return SolveAnalysis(NativeProblem(Parameters<AnalysisSolveParameters>(r)));
        return AssemblyWorker(r, objects);
    }

    /// <summary>
    /// Maps each animation operation name to its handler, and an unrecognised name throws
    /// unsupported_operation.
    /// </summary>
    private IGeoObject[] AnimationOperation(OperationRequest r) => r.Operation switch
    {
        "animation.view" => SetAnimationView(Parameters<AnimationViewParameters>(r)),
        "animation.drive" => SetAnimationDrive(Parameters<AnimationDriveParameters>(r)),
        "animation.schedule" => SetAnimationSchedule(Parameters<AnimationScheduleParameters>(r)),
        "animation.control" => ControlAnimation(Parameters<AnimationControlParameters>(r)),
        _ => throw new CadApiException("unsupported_operation", "Unknown operation.")
    };
    /// <summary>
    /// The flag is set before apply runs, so restore runs whenever apply throws, even partway
    /// through; restore must therefore tolerate a partially applied state. If the exception
    /// propagates out of Atomic, the revision increment is skipped.
    /// </summary>
    private void ReversibleState(Action apply, Action restore)
    {
        bool applied = false;
        Atomic(() => { try { applied = true; apply(); } catch { if (applied) restore(); throw; } });
        revision++;
    }
    /// <summary>
    /// Only AnimatedView instances whose Model is this service's model are considered, so views of
    /// other models never block or receive changes.
    /// </summary>
    private AnimatedView[] AnimationViews() => frameAccessor().AllViews.OfType<AnimatedView>().Where(v => ReferenceEquals(v.Model, model)).ToArray();
    /// <summary>
    /// A paused animation counts as active, just like a running one.
    /// </summary>
    private void RequireAnimationStopped() { if (AnimationViews().Any(v => v.IsRunning || v.IsPaused)) throw new CadApiException("cad_busy", "Stop the animation before changing its configuration."); }
    private void RefreshAnimation() { foreach (var v in AnimationViews()) { v.RefreshConfiguration(); v.InvalidateAll(); } }
    /// <summary>
    /// Creates or updates a named animation view (camera direction, up vector, repeat mode and
    /// count, speed, visible layers), or removes it.
    /// </summary>
    private IGeoObject[] SetAnimationView(AnimationViewParameters p)
    {
        DefinitionName(p.Name); RequireAnimationStopped();
        if (p.Mode is not ("upsert" or "remove")) throw Invalid("Mode must be upsert or remove.");
        // Only the desktop frame implementation can add or remove views, so any other frame is
        // rejected.
        var frame = frameAccessor() as RalveLin.FrameImpl ?? throw Invalid("Animation views require the desktop CAD frame.");
        // SingleOrDefault throws if two animation views share a name.
        var existing = AnimationViews().SingleOrDefault(v => v.Name == p.Name);
        if (p.Mode == "remove") { if (existing is null) throw Invalid("Animation view not found."); ReversibleState(() => frame.RemoveView(existing), () => frame.AddView(existing)); return Array.Empty<IGeoObject>(); }
        // A new animation view may not take the name of any existing view, animated or not.
        if (existing is null && frame.AllViews.Any(v => v.Name == p.Name)) throw Invalid("A view with this name already exists.");
        // The cross product's length relative to the product of the two lengths is the sine of the
        // angle between them; direction (0,0,1) with up (0,0,2) gives zero and is rejected.
        var direction = Vector(p.Direction, true); var up = Vector(p.Up, true); if ((direction ^ up).Length <= 1e-10 * direction.Length * up.Length) throw Invalid("Up must not be parallel to direction.");
        var repeat = p.RepeatMode switch { "once" => AnimationRepeatMode.Once, "infinite" => AnimationRepeatMode.Infinite, "count" => AnimationRepeatMode.Count, _ => throw Invalid("Repeat mode must be once, infinite or count.") };
        // The speed is only range-checked here; the raw p.Speed is what gets applied.
        if (p.RepeatCount is < 1 or > 1000000) throw Invalid("Repeat count must be 1..1000000."); Number(p.Speed, 1e-6, 10000);
        // A null layer list means every project layer stays visible; an unknown name throws, and
        // duplicates collapse through Distinct.
        var layers = (p.VisibleLayers ?? project.LayerList.Cast<Layer>().Select(l => l.Name).ToArray()).Select(n => project.LayerList.Get(n) ?? throw Invalid($"Layer {n} was not found.")).Distinct().ToArray();
        var view = existing ?? new AnimatedView(project, model, frame) { Name = p.Name };
        // The old direction, up vector, repeat settings and visible layers are captured before the
        // change, so restore can write them back.
        var projection = view.Projection; var oldDirection = projection.Direction; var oldUp = projection.DrawingPlane.DirectionY;
        var oldRepeat = view.RepeatMode; var oldCount = view.RepeatCount; var oldSpeed = view.Speed; var oldLayers = project.LayerList.Cast<Layer>().Where(view.IsVisible).ToArray();
        // Layer visibility is set for every project layer, not only the listed ones. Other
        // animation views are reset to not running and not paused, and the view is added to the
        // frame only when it is new; restore removes it again in that case.
        ReversibleState(() => { foreach (var l in project.LayerList.Cast<Layer>()) view.SetVisible(l, layers.Contains(l)); view.RepeatMode = repeat; view.RepeatCount = p.RepeatCount; view.Speed = p.Speed; projection.SetDirection(direction, up); AnimationViews().Where(v => !ReferenceEquals(v, view)).ToList().ForEach(v => { v.IsRunning = false; v.IsPaused = false; v.RefreshConfiguration(); v.InvalidateAll(); }); view.RefreshConfiguration(); if (existing is null) frame.AddView(view); view.SelectUpdatedTab(); view.InvalidateAll(); },
            () => { foreach (var l in project.LayerList.Cast<Layer>()) view.SetVisible(l, oldLayers.Contains(l)); view.RepeatMode = oldRepeat; view.RepeatCount = oldCount; view.Speed = oldSpeed; projection.SetDirection(oldDirection, oldUp); if (existing is null) frame.RemoveView(view); view.RefreshConfiguration(); view.InvalidateAll(); });
        return Array.Empty<IGeoObject>();
    }
    private IGeoObject[] SetAnimationDrive(AnimationDriveParameters p)
    {
        // Creates or updates a named drive of kind axis, curve or dualCurve, or removes one.
        DefinitionName(p.Name); RequireAnimationStopped();
        if (p.Mode is not ("upsert" or "remove")) throw Invalid("Mode must be upsert or remove.");
        var drives = model.AllDrives; var existing = drives.SingleOrDefault(d => d.Name == p.Name);
        IDrive ResolveDrive(string name) => drives.SingleOrDefault(d => d.Name == name) ?? throw Invalid($"Drive not found: {name}");
        // Removal is refused while another drive depends on this one, a dual-curve drive uses it
        // as a source, or any schedule track references it. Otherwise its moved objects are
        // detached, and restore reattaches them.
        if (p.Mode == "remove") { if (existing is null) throw Invalid("Drive not found."); if (drives.Any(d => !ReferenceEquals(d, existing) && d.DependsOn == existing) || drives.OfType<DualCurveDrive>().Any(d => !ReferenceEquals(d, existing) && (ReferenceEquals(d.FirstDrive, existing) || ReferenceEquals(d.SecondDrive, existing))) || model.AllSchedules.Any(s => s.Tracks().Any(t => t.Drive == existing))) throw Invalid("Remove dependent drives and schedule tracks first."); var members = existing.MovedObjects.ToArray(); RequireEditable(members); ReversibleState(() => { foreach (var o in members) o.Drive = null; drives.Remove(existing); }, () => { drives.Add(existing); foreach (var o in members) o.Drive = existing; }); return Array.Empty<IGeoObject>(); }
        // The id list must be non-null, distinct and at most 500 long; an empty list is allowed
        // and yields a drive that moves nothing.
        if (p.EntityIds is null || p.EntityIds.Length > 500 || p.EntityIds.Distinct().Count() != p.EntityIds.Length) throw Invalid("Specify distinct entity IDs (maximum 500).");
        var objects = p.EntityIds.Length == 0 ? Array.Empty<IGeoObject>() : ResolveEntities(p.EntityIds, 500); RequireEditable(objects);
        // An object may already belong only to the drive being updated, never to a different one.
        if (objects.Any(o => o.Drive is not null && !ReferenceEquals(o.Drive, existing))) throw Invalid("A selected object already belongs to another drive.");
        // The existing drive's current members must be editable too, because applying the change
        // detaches them.
        if (existing is not null) RequireEditable(existing.MovedObjects.ToArray());
        // These are broad limits; the curve branch narrows both values to 0..curve length, so on a
        // 50-long curve a position of 60 is rejected there.
        Number(p.Position, -1e12, 1e12); Number(p.NullPosition, 0, 1e9);
        // Origin, axis, curve and source drives keep these defaults for kinds that do not use
        // them. A dual-curve drive needs two distinct curve drives and must omit DependsOn and
        // Position.
        ICurve? curve = null; GeoPoint origin = GeoPoint.Origin; GeoVector axis = GeoVector.ZAxis; CurveDrive? first = null, second = null; IDrive drive;
        // The axis direction is normalized before use, and every branch rejects an existing drive
        // of a different kind.
        if (p.Kind == "axis") { origin = Point(p.AxisOrigin ?? throw Invalid("AxisOrigin is required.")); axis = Vector(p.AxisDirection ?? throw Invalid("AxisDirection is required."), true).Normalized; drive = existing ?? new AxisDrive(origin, axis, 0); if (drive is not AxisDrive) throw Invalid("An existing drive cannot change kind."); }
        else if (p.Kind == "curve") { curve = ResolveEntities(new[] { p.CurveId ?? throw Invalid("CurveId is required.") }, 1).Single() as ICurve ?? throw Invalid("CurveId must reference a curve."); Number(p.NullPosition, 0, curve.Length); Number(p.Position, 0, curve.Length); drive = existing ?? new CurveDrive(curve, p.NullPosition); if (drive is not CurveDrive) throw Invalid("An existing drive cannot change kind."); }
        else if (p.Kind == "dualCurve") { if (p.DependsOn is not null || p.Position != 0) throw Invalid("A dual-curve drive is controlled by its two source drives; omit DependsOn and Position."); first = ResolveDrive(p.FirstDrive ?? throw Invalid("FirstDrive is required.")) as CurveDrive ?? throw Invalid("FirstDrive must be a curve drive."); second = ResolveDrive(p.SecondDrive ?? throw Invalid("SecondDrive is required.")) as CurveDrive ?? throw Invalid("SecondDrive must be a curve drive."); if (ReferenceEquals(first, second)) throw Invalid("Choose two distinct curve drives."); drive = existing ?? new DualCurveDrive(first, second); if (drive is not DualCurveDrive) throw Invalid("An existing drive cannot change kind."); }
        else throw Invalid("Kind must be axis, curve or dualCurve.");
        drive.Name = p.Name;
        var parent = p.DependsOn is null ? null : ResolveDrive(p.DependsOn);
        // Each cycle check starts with a fresh collection, covering the parent link and both
        // dual-curve sources.
        if (Cycle(parent, drive, new()) || Cycle(first, drive, new()) || Cycle(second, drive, new())) throw Invalid("Drive dependency cycle.");
        // A curve drive cannot list its own path curve among the objects it moves.
        if (curve is IGeoObject path && objects.Contains(path)) throw Invalid("A drive cannot move its own path.");
        // Snapshots every kind-specific property that the apply step may overwrite, so restore can
        // write them back.
        var oldObjects = drive.MovedObjects.ToArray(); var oldParent = drive.DependsOn; var oldPosition = drive.Position; var oldOrigin = (drive as AxisDrive)?.Location ?? GeoPoint.Origin; var oldAxis = (drive as AxisDrive)?.Direction ?? GeoVector.ZAxis; var oldCurve = (drive as CurveDrive)?.MoveAlong; var oldNull = (drive as CurveDrive)?.NullPosition ?? 0; var oldTangent = (drive as CurveDrive)?.Tangential ?? false; var oldFirst = (drive as DualCurveDrive)?.FirstDrive; var oldSecond = (drive as DualCurveDrive)?.SecondDrive; var oldStretch = (drive as DualCurveDrive)?.Stretch ?? false;
        // Apply detaches the old members before attaching the new ones, so an object kept in both
        // lists ends up on the drive. The drives cache is invalidated after membership changes.
        ReversibleState(() => { drive.Position = p.Position; drive.DependsOn = parent; if (!drives.Contains(drive)) drives.Add(drive); foreach (var o in oldObjects) o.Drive = null; foreach (var o in objects) o.Drive = drive; if (drive is AxisDrive a) { a.Location = origin; a.Direction = axis; } else if (drive is CurveDrive c) { c.MoveAlong = curve!; c.NullPosition = p.NullPosition; c.Tangential = p.Tangential; } else if (drive is DualCurveDrive d) { d.FirstDrive = first!; d.SecondDrive = second!; d.Stretch = p.Stretch; } drives.InvalidateCache(); RefreshAnimation(); },
            () => { if (existing is null) drives.Remove(drive); foreach (var o in new HashSet<IGeoObject>(objects.Concat(oldObjects))) o.Drive = oldObjects.Contains(o) ? drive : null; drives.InvalidateCache(); if (existing is not null) { drive.DependsOn = oldParent; drive.Position = oldPosition; if (drive is AxisDrive a) { a.Location = oldOrigin; a.Direction = oldAxis; } if (drive is CurveDrive c && oldCurve is not null) { c.MoveAlong = oldCurve; c.NullPosition = oldNull; c.Tangential = oldTangent; } if (drive is DualCurveDrive d && oldFirst is not null && oldSecond is not null) { d.FirstDrive = oldFirst; d.SecondDrive = oldSecond; d.Stretch = oldStretch; } } RefreshAnimation(); });
        return Array.Empty<IGeoObject>();
    }
    /// <summary>
    /// Builds a new schedule from the given tracks and replaces any schedule with the same name as
    /// a whole, or removes one.
    /// </summary>
    private IGeoObject[] SetAnimationSchedule(AnimationScheduleParameters p)
    {
        DefinitionName(p.Name); RequireAnimationStopped();
        if (p.Mode is not ("upsert" or "remove")) throw Invalid("Mode must be upsert or remove.");
        var schedules = model.AllSchedules; var old = schedules.Find(p.Name);
        if (p.Mode == "remove") { if (old is null) throw Invalid("Schedule not found."); ReversibleState(() => { schedules.Remove(old); RefreshAnimation(); }, () => { schedules.Add(old); RefreshAnimation(); }); return Array.Empty<IGeoObject>(); }
        // Allows 1 to 100 tracks, each naming a different drive.
        if (p.Tracks is null || p.Tracks.Length is < 1 or > 100 || p.Tracks.Select(t => t.Drive).Distinct().Count() != p.Tracks.Length) throw Invalid("Specify 1..100 distinct drive tracks.");
        var schedule = new Schedule(model.AllDrives) { Name = p.Name };
        foreach (var track in p.Tracks)
        {
            var d = model.AllDrives.SingleOrDefault(d => d.Name == track.Drive) ?? throw Invalid($"Drive not found: {track.Drive}");
            // Dual-curve drives follow their two source drives, so only those sources can carry
            // keys.
            if (d is DualCurveDrive) throw Invalid("Schedule the two source curve drives of a dual-curve drive.");
            // Each track needs 2 to 1000 keys with distinct times.
            if (track.Keys is null || track.Keys.Length is < 2 or > 1000 || track.Keys.Select(k => k.Time).Distinct().Count() != track.Keys.Length) throw Invalid("A track needs 2..1000 distinct times.");
            foreach (var k in track.Keys)
            {
                Number(k.Time, 0, 1e9); Number(k.Position, -1e12, 1e12);
                // A ToCurveEnd key ignores Position and needs a curve drive; other keys on a curve
                // drive must lie within 0..curve length.
                if (k.ToCurveEnd) { if (d is not CurveDrive c) throw Invalid("ToCurveEnd requires a curve drive."); schedule.AddPositionToCurveEnd(c, k.Time); }
                else { if (d is CurveDrive c) Number(k.Position, 0, c.MoveAlong.Length); schedule.AddPosition(d, k.Time, k.Position); }
            }
        }
        // Apply swaps the old schedule out for the new one, and restore swaps them back.
        ReversibleState(() => { if (old is not null) schedules.Remove(old); schedules.Add(schedule); RefreshAnimation(); }, () => { schedules.Remove(schedule); if (old is not null) schedules.Add(old); RefreshAnimation(); });
        return Array.Empty<IGeoObject>();
    }
    private IGeoObject[] ControlAnimation(AnimationControlParameters p)
    {
        // Starts, pauses, resumes or stops playback on a named animation view.
        var view = AnimationViews().SingleOrDefault(v => v.Name == p.View) ?? throw Invalid("Animation view not found.");
        switch (p.Action)
        {
            case "play":
                // A missing schedule name is looked up as an empty string, which fails with
                // "Schedule not found" when no schedule matches.
                var s = model.AllSchedules.Find(p.Schedule ?? "") ?? throw Invalid("Schedule not found.");
                // End defaults to the schedule's end time, and speed defaults to the view's
                // configured speed.
                double end = p.End ?? s.EndTime, speed = p.Speed ?? view.Speed;
                // Start must lie in 0..EndTime and end in start..EndTime; with EndTime 10, start 4
                // and end 4 passes these checks but fails the next line.
                Number(p.Start, 0, s.EndTime); Number(end, p.Start, s.EndTime); Number(speed, 1e-6, 10000);
                // Only one view may animate at a time, so a busy other view blocks play.
                if (end <= p.Start) throw Invalid("End must exceed start."); if (AnimationViews().Any(v => !ReferenceEquals(v, view) && (v.IsRunning || v.IsPaused))) throw new CadApiException("cad_busy", "Stop the other animation view first.");
                // The view is made active before its animation starts.
                frameAccessor().ActiveView = view; view.StartAnimation(s, p.Start, end, speed); break;
            // Pause needs a running animation that is not already paused.
            case "pause": if (!view.IsRunning || view.IsPaused) throw Invalid("Animation is not playing."); view.PauseAnimation(); break;
            case "resume": if (!view.IsPaused) throw Invalid("Animation is not paused."); view.ResumeAnimation(); break;
            // Stop is accepted in any state.
            case "stop": view.StopAnimation(); break;
            default: throw Invalid("Action must be play, pause, resume or stop.");
        }
        // Playback control never creates geometry.
        return Array.Empty<IGeoObject>();
    }
}
