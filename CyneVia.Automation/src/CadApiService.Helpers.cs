using System.Text.Json;
using CyneVia.Api;
using RalveLin;
using RalveLin.GeoObject;

namespace CyneVia.Automation;

// Members of CadApiService that its files call and no file declared.
public sealed partial class CadApiService
{
    /// <summary>Starts the file output job; WriteFileOutput records every outcome on the job itself.</summary>
    private void RunFileAsync(FileWork job, byte[] snapshot, IfcFileOptions? ifc, Point3? basePoint, int background, int seconds)
        => _ = WriteFileOutput(job, seconds, snapshot, background, ifc!, basePoint!);

    /// <summary>
    /// True when target is reached from start through the drives start builds on (its DependsOn
    /// and, for a dual-curve drive, its two source drives).
    /// </summary>
    private static bool Cycle(IDrive? start, IDrive target, HashSet<IDrive> visited)
    {
        if (start is null) return false;
        if (ReferenceEquals(start, target)) return true;
        if (!visited.Add(start)) return false;
        return Cycle(start.DependsOn, target, visited) || start is DualCurveDrive dual && (Cycle(dual.FirstDrive, target, visited) || Cycle(dual.SecondDrive, target, visited));
    }

    /// <summary>A parent is valid when following it upwards never comes back to the drive.</summary>
    private static bool IsValidParentOf(IDrive parent, IDrive drive, HashSet<IDrive> visited) => !Cycle(parent, drive, visited);

    private static ICurve CurveResult(string id, Dictionary<string, IGeoObject> objects)
        => (objects.GetValueOrDefault(id) ?? throw new CadApiException("invalid_json", "Unknown entity.")) as ICurve ?? throw Invalid("Choose a curve.");

    private static Solid ResolveSolid(string id, Dictionary<string, IGeoObject> objects)
        => objects.GetValueOrDefault(id) as Solid ?? throw Invalid("Interference requires solids.");

    /// <summary>The solid and the faces of its single shell that the references name.</summary>
    private static (Solid, Face[]) Resolve(string id, SubobjectRef[] references, Dictionary<string, IGeoObject> objects)
    {
        var solid = objects.GetValueOrDefault(id) as Solid ?? throw Invalid("Choose a solid.");
        var shell = SingleShell(solid);
        if (references == null || references.Length < 1 || references.Length > 100 || references.Distinct().Count() != references.Length || references.Any(f => f.EntityId != id || f.Kind != "face" || f.Index < 0 || f.Index >= shell.Faces.Length)) throw Invalid("Invalid face references.");
        return (solid, references.Select(f => shell.Faces[f.Index]).ToArray());
    }

    /// <summary>The labels on the faces of the given entities, one entry per labelled face.</summary>
    private object InspectSurfaceLabels(string[] entityIds) => ResolveEntities(entityIds, 100).SelectMany(owner =>
    {
        var query = new FaceLabelQuery { owner = owner, service = this };
        return NativeTopology(owner, "face").Cast<Face>().Select((face, index) => (face, index)).Where(item => item.face.SurfaceLabels is not null).Select(item => query.DescribeFace(item.face, item.index));
    }).ToArray();

    /// <summary>
    /// Adds, replaces or removes a text/image label on a face (and the faces joined to it) as one
    /// undo step.
    /// </summary>
    private IGeoObject[] ApplySurfaceLabel(SurfaceLabelParameters p)
    {
        if (p?.Face is null || p.Face.Kind != "face" || p.Face.Revision != revision) throw Invalid("Face reference is missing, stale or not a face.");
        if (p.Mode is not ("add" or "replace" or "remove") || p.Mode != "add" && string.IsNullOrEmpty(p.LabelId)) throw Invalid("Mode must be add, replace or remove; replace and remove need labelId.");
        var owner = ResolveEntities([p.Face.EntityId], 1)[0]; RequireEditable([owner]);
        var faces = NativeTopology(owner, "face");
        if (p.Face.Index < 0 || p.Face.Index >= faces.Length) throw Invalid("Invalid subobject reference.");
        var face = (Face)faces[p.Face.Index];
        SurfaceLabel? label = null;
        if (p.Mode != "remove")
        {
            if (p.Color is null || !System.Text.RegularExpressions.Regex.IsMatch(p.Color, "^[0-9A-Fa-f]{6}$")) throw Invalid("Color must be RRGGBB.");
            try { label = SurfaceLabel.Create(face, Point(p.Center), p.Width, p.Height, p.RotationDegrees, p.Text, p.ImagePath, p.FontName, unchecked((int)0xFF000000 | Convert.ToInt32(p.Color, 16))); }
            catch (ArgumentException e) { throw Invalid(e.Message); }
            if (p.Mode == "replace") label = label.WithId(p.LabelId!);
        }
        var edit = new SurfaceLabelEdit { p = p, face = face, finalLabel = label! };
        var all = faces.Cast<Face>().ToArray(); var before = all.Select(f => f.SurfaceLabels).ToArray();
        ReversibleState(edit.Apply, () => { for (int i = 0; i < all.Length; i++) all[i].SurfaceLabels = before[i]; });
        return [];
    }

    sealed partial class JobCommit
    {
        public CommitJobRequest request;
        public CadApiService service;
    }
}
