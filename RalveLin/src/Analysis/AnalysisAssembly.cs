using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using RalveLin.Shapes;
using RalveLin.GeoObject;

namespace RalveLin.Analysis;

/// <summary>
/// Several solids prepared for one mesh: their names and the contact faces between them.
/// </summary>
public sealed class AnalysisAssembly
{
    public string[] BodyNames { get; set; } = [];
    public AnalysisContact[] Contacts { get; set; } = [];

    /// <summary>Imprints the contacts of the solids on each other, writes the assembly geometry into
    /// <paramref name="folder"/> and returns the bodies and contacts found.</summary>
    /// <remarks>
    /// Contacts are found between planar faces of two different solids that lie in one plane with opposite normals
    /// and overlap with a positive area; each contact gets its own group, from 1. The native mesher's assembly file
    /// (an OCC BREP of the imprinted solids) can't be written here, so nothing is written into the folder.
    /// </remarks>
    public static AnalysisAssembly PrepareGeometry(IGeoObject[] solids, string folder)
    {
        var bodies = solids.Select(s => s as Solid ?? throw new ArgumentException("閉じたソリッドを選択してください。")).ToArray();
        var contacts = new List<AnalysisContact>();
        double size = bodies.Select(b => b.GetBoundingCube().Size).DefaultIfEmpty(1).Max();
        double tolerance = Math.Max(1e-6, size * 1e-9);
        for (int i = 0; i < bodies.Length; i++)
            for (int j = i + 1; j < bodies.Length; j++)
                foreach (var first in bodies[i].Shells.SelectMany(s => s.Faces))
                    foreach (var second in bodies[j].Shells.SelectMany(s => s.Faces))
                    {
                        if (first.Surface is not PlaneSurface a || second.Surface is not PlaneSurface b) continue;
                        GeoVector na = a.Plane.Normal.Normalized, nb = b.Plane.Normal.Normalized;
                        if (first.OrientedOutward != second.OrientedOutward) nb = -nb;
                        if (na * nb > -1 + 1e-9 || Math.Abs(na * (b.Plane.Location - a.Plane.Location)) > tolerance) continue;
                        // The second face's outline is carried into the first face's parameter plane by the affine map
                        // of the two planes.
                        var source = new[] { new GeoPoint2D(0, 0), new GeoPoint2D(1, 0), new GeoPoint2D(0, 1) };
                        var target = source.Select(p => a.PositionOf(b.PointAt(p))).ToArray();
                        var overlap = SimpleShape.Intersect(first.Area, second.Area.GetModified(ModOp2D.Fit(source, target, true)), tolerance);
                        if (overlap == null || !(overlap.Area > tolerance * tolerance)) continue;
                        contacts.Add(new AnalysisContact
                        {
                            Group = contacts.Count + 1, Body1 = i + 1, Body2 = j + 1, Area = overlap.Area,
                            Outline = overlap.SimpleShapes.SelectMany(shape => shape.Outline.Segments).Select(c =>
                            {
                                var points = new[] { 0.0, 0.5, 1.0 }.Select(t => a.PointAt(c.PointAt(t)));
                                return points.SelectMany(p => new[] { p.x, p.y, p.z }).ToArray();
                            }).ToArray()
                        });
                    }
        return new AnalysisAssembly
        {
            BodyNames = bodies.Select((b, i) => string.IsNullOrEmpty(b.Name) ? "ソリッド" + (i + 1) : b.Name).ToArray(),
            Contacts = contacts.ToArray()
        };
    }

    /// <summary>Joins the meshes of the bodies at the contacts, except the excluded contact groups.</summary>
    /// <remarks>
    /// The mesher meshes the imprinted solids as one conforming mesh, so the bodies share the nodes of their
    /// contact faces; at an excluded contact the second body gets its own copies of those nodes and the bodies
    /// are no longer joined there.
    /// </remarks>
    public AnalysisMesh Connect(AnalysisMesh mesh, int[] excludedContactGroups)
    {
        var excluded = new HashSet<int>(excludedContactGroups ?? []);
        var points = mesh.Points.ToList();
        foreach (var contact in Contacts.Where(c => excluded.Contains(c.Group)))
        {
            var copies = new Dictionary<int, int>();
            foreach (var b in mesh.Boundaries.Where(b => b.Group == contact.Group))
                foreach (int node in b.Nodes)
                    if (!copies.ContainsKey(node)) { copies[node] = points.Count; points.Add((double[])mesh.Points[node].Clone()); }
            for (int e = 0; e < mesh.Elements.Length; e++)
                if (mesh.ElementBodies.Length == mesh.Elements.Length && mesh.ElementBodies[e] == contact.Body2)
                    mesh.Elements[e] = mesh.Elements[e].Select(n => copies.TryGetValue(n, out int copy) ? copy : n).ToArray();
        }
        mesh.Points = points.ToArray();
        mesh.BodyNames = BodyNames;
        mesh.Contacts = Contacts.Select(c => new AnalysisContact { Group = c.Group, Body1 = c.Body1, Body2 = c.Body2, Area = c.Area, Outline = c.Outline, Enabled = !excluded.Contains(c.Group) }).ToArray();
        return mesh;
    }
}
