/*
 * Holds the state records that the CAD API service passes around while it works. A layer snapshot
 * can be captured and applied with an undo step. File and job entries each carry their own
 * cancellation source. Worker input and output records carry requests and geometry as strings. An
 * input session is tied to the project and view that were active when it was created.
 */
using System.IO.Pipes;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Xml.Linq;
using CyneVia.Api;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace CyneVia.Automation;

/// <summary>Implements the external CAD API surface.</summary>
public sealed partial class CadApiService :
    ICadApi, ICadModelApi, ICadWorkspaceApi, ICadFileApi, ICadInputApi,
    ICadInteractionApi, ICadJobApi, ICadAutomationApi, IDisposable {
    private sealed class Handle {
        /// <summary>
        /// Each Handle gets a new GUID string in "D" format (hyphenated) at construction, so
        /// separate handles get distinct ids.
        /// </summary>
        public string Id { get; } = Guid.NewGuid().ToString("D");
    }
    public sealed record LayerState(bool Exists, ColorDef Color, LinePattern Pattern,
        LineWidth Width, bool Locked, int Transparency, Layer Current) {
        /// <summary>
        /// The caller supplies exists instead of Capture working it out, so the same snapshot shape
        /// can describe a layer that is not in the list.
        /// </summary>
        public static LayerState Capture(Project project, Layer layer, bool exists)
            => new(exists, layer.ColorDef, layer.LinePattern, layer.LineWidth, layer.Locked,
                layer.Transparency, project.LayerList.Current);
    }
    public sealed class LayerChange(Project project, Layer layer) {
        public void Apply(LayerState state) {
            // A layer counts as present only if a lookup by name returns this same instance, so a
            // different layer with the same name makes before.Exists false.
            LayerState before = LayerState.Capture(project, layer, project.LayerList.Find(layer.Name) == layer);
            // The prior state is recorded as an undo step before any field changes, along with
            // this change and its Apply method name.
            project.Undo.AddUndoStep(new ReversibleChange(this, nameof(Apply), before));
            // The layer is added or removed only when existence flips, so applying Exists=true to
            // a listed layer adds nothing.
            if (state.Exists && !before.Exists)
                project.LayerList.Add(layer);
            if (!state.Exists && before.Exists)
                project.LayerList.Remove(layer);
            // Style fields are written even when the layer is being removed, so the removed layer
            // keeps the snapshot's values.
            layer.ColorDef = state.Color;
            layer.LinePattern = state.Pattern;
            layer.LineWidth = state.Width;
            layer.Locked = state.Locked;
            layer.Transparency = state.Transparency;
            project.LayerList.Current = state.Current;
            project.IsModified = true;
        }
    }
    private sealed class FileWork {
        public required FileOperationInfo Info;
        public required string Signature;
        public required long SourceVersion;
        public required string OriginalName;
        public required string TargetStamp;
        public required bool Overwrite;
        public readonly CancellationTokenSource Cancellation = new();
    }
    public sealed record FileWorkerInput(string SnapshotPath, string StagedPath, string FinalPath,
        string Format, int Background, IfcFileOptions? Ifc, Point3? BasePoint, string? MaterialFileName);
    public sealed record FileWorkerOutput(string[] Warnings, string? ErrorCode = null, string? Message = null);
    private sealed class InputSession {
        public readonly CadInputRequest Request;
        public readonly string Signature;
        public readonly Project Project;
        public readonly IView View;
        public CadInputResult Result;
        public ApiInputAction? Action;
        public InputSession(CadInputRequest request, string signature, DocumentInfo document, IFrame frame) {
            Request = request;
            Signature = signature;
            // The project and active view are read once here, so the session stays bound to that
            // view even if the frame's active view changes.
            Project = frame.Project;
            View = frame.ActiveView;
            // A new session's result starts with status "waiting".
            Result = new(request.OperationId, request.Kind, "waiting", document);
        }
    }
    private sealed class WorkJob {
        public required JobInfo Info;
        public required OperationRequest Request;
        public required string Signature;
        public required string[] SourceIds;
        public readonly CancellationTokenSource Cancellation = new();
        public IGeoObject[]? Result;
        /// <summary>
        /// Consumed starts empty rather than null.
        /// </summary>
        public string[] Consumed = [];
        public JsonElement? Data;
    }
    public sealed record WorkerInput(OperationRequest Request, string[] SourceIds, string[] Geometry,
        string? HatchStyle = null);
    public sealed record WorkerOutput(string[] Geometry, string[] Consumed, string? ErrorCode = null,
        string? Message = null, JsonElement? Data = default);

    private sealed partial record WorkspaceResult(IGeoObject[] Objects, string[] Consumed,
        JsonElement? Data = default);
}
