/*
 * Turns the picked objects into a preview mesh of two-node boundaries, one numbered body per
 * object, without meshing them. Each object's edges, or the object itself when it is a curve, are
 * sampled into straight pieces. All objects share one node list, so endpoints that coincide after
 * rounding become the same node. The dimension is passed through to the result unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
namespace RalveLin.Analysis;

/// <summary>
/// The outline of the objects picked for an analysis, shown before they are meshed: every edge of a solid or face
/// and every curve as straight pieces (two-node boundaries), one body per object.
/// </summary>
public static class AnalysisSourcePreview
{
    /// <summary>Pieces per curved edge; a line stays one piece.</summary>
    private const int CurveSegments = 24;

    public static AnalysisMesh Create(IEnumerable<IGeoObject> objects, int dimension)
    {
        if (objects == null) throw new ArgumentNullException(nameof(objects));
        var points = new List<double[]>();
        var index = new Dictionary<(double, double, double), int>();
        var boundaries = new List<AnalysisBoundary>();
        var names = new List<string>();
        int Node(GeoPoint p)
        {
            // Rounding to 9 decimals merges points that are equal up to that precision; the first
            // point seen keeps its exact coordinates.
            var key = (Math.Round(p.x, 9), Math.Round(p.y, 9), Math.Round(p.z, 9));
            if (!index.TryGetValue(key, out int i))
            {
                i = points.Count;
                index[key] = i;
                points.Add(new[] { p.x, p.y, p.z });
            }
            return i;
        }
        foreach (IGeoObject item in objects)
        {
            // Bodies are numbered from 1, so an unnamed third object that is a Face is named "Face
            // 3".
            int body = names.Count + 1;
            names.Add(item is Solid solid && !string.IsNullOrEmpty(solid.Name) ? solid.Name : item.GetType().Name + " " + body);
            foreach (ICurve curve in Curves(item))
            {
                // Samples are evenly spaced in the curve parameter from 0 to 1, so with 24 pieces,
                // k = 12 samples at 0.5.
                int pieces = curve is Line ? 1 : CurveSegments;
                int previous = Node(curve.PointAt(0.0));
                for (int k = 1; k <= pieces; k++)
                {
                    int next = Node(curve.PointAt((double)k / pieces));
                    // Consecutive samples that round to the same node, as on a zero-length curve,
                    // add no boundary.
                    if (next != previous) boundaries.Add(new AnalysisBoundary { Group = body, Body = body, Nodes = new[] { previous, next } });
                    previous = next;
                }
            }
        }
        return new AnalysisMesh { Dimension = dimension, Points = points.ToArray(), Boundaries = boundaries.ToArray(), BodyNames = names.ToArray() };
    }

    private static IEnumerable<ICurve> Curves(IGeoObject item)
    {
        switch (item)
        {
            case Solid solid: return solid.Edges.Select(e => e.Curve3D).Where(c => c != null);
            case Face face: return face.AllEdges.Select(e => e.Curve3D).Where(c => c != null);
            // Distinct drops repeated edge entries gathered from several faces before they are
            // sampled.
            case Shell shell: return shell.Faces.SelectMany(f => f.AllEdges).Distinct().Select(e => e.Curve3D).Where(c => c != null);
            case ICurve curve: return new[] { curve };
            default: return Enumerable.Empty<ICurve>();
        }
    }
}
