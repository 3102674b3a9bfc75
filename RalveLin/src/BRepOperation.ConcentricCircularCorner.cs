/*
 * Builds and traces corner patches for fillets. One helper logs, for tracing only, every edge
 * owned by exactly one face of a given face set, with its surface, curve types, direction and
 * endpoints. The other tries to cover a corner bounded by three circular arcs with a common center
 * and radius by a bounded spherical face. It returns null whenever a check fails or an exception
 * occurs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// Boundary representation with tree data structure to speed up the operations.
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private static void IxviToTraceOpenTopologyEdges(string label, IEnumerable<GeoObject.Face> sourceFaces)
        {
            if (!IxviToTraceFilletEnabled || sourceFaces == null)
            {
                return;
            }

            // Duplicate faces are dropped first; otherwise an edge of a face listed twice would
            // get two owners and would not be reported as open.
            List<GeoObject.Face> faces = new List<GeoObject.Face>();
            foreach (var face in sourceFaces)
            {
                if (face != null && !faces.Contains(face))
                {
                    faces.Add(face);
                }
            }

            Dictionary<Edge, List<int>> owners = new();
            for (int i = 0; i < faces.Count; i++)
            {
                // An edge that appears more than once in one face's AllEdges is counted for that
                // face only once.
                HashSet<Edge> seenInFace = new();
                foreach (var edge in faces[i].AllEdges ?? Array.Empty<Edge>())
                {
                    if (edge == null || !seenInFace.Add(edge))
                    {
                        continue;
                    }
                    if (!owners.TryGetValue(edge, out var list))
                    {
                        list = new List<int>();
                        owners.Add(edge, list);
                    }
                    list.Add(i);
                }
            }

            int openCount = 0;
            foreach (var kvp in owners)
            {
                // Only edges with exactly one owning face are open; edges shared by two or more
                // faces are skipped.
                if (kvp.Value.Count != 1)
                {
                    continue;
                }
                Edge edge = kvp.Key;
                int faceIndex = kvp.Value[0];
                GeoObject.Face face = faces[faceIndex];
                // A missing vertex is reported as the origin rather than aborting the trace.
                GeoPoint s = edge.Vertex1?.Position ?? GeoPoint.Origin;
                GeoPoint e = edge.Vertex2?.Position ?? GeoPoint.Origin;
                // The ordinal grows only for open edges, so the three trace lines of one edge
                // share a number; order follows dictionary enumeration.
                int edgeOrdinal = openCount++;
                IxviToTraceFillet(
                    "open-edge[" + edgeOrdinal.ToString() +
                    "] face=" + faceIndex.ToString() +
                    " surface=" + face.Surface.GetType().Name +
                    " curve3D=" + (edge.Curve3D?.GetType().Name ?? "null") +
                    " pcurve=" + (edge.Curve2D(face)?.GetType().Name ?? "null") +
                    " forward=" + edge.Forward(face).ToString());
                IxviToTraceFillet("open-edge[" + edgeOrdinal.ToString() + "] start=" + s.ToString());
                IxviToTraceFillet("open-edge[" + edgeOrdinal.ToString() + "] end=" + e.ToString());
            }
        }

        private static GeoObject.Face? TryMakeConcentricCircularCornerForIxviTo(GeoObject.ICurve[] boundaries, double radius)
        {
            if (boundaries == null || boundaries.Length != 3 || radius <= Precision.eps)
            {
                return null;
            }

            // OfType drops non-ellipse boundaries, so any other curve type leaves fewer than three
            // and fails here.
            var ellipseBoundaries = boundaries.OfType<GeoObject.Ellipse>().ToArray();
            if (ellipseBoundaries.Length != 3 || ellipseBoundaries.Any(arc => !arc.IsCircle))
            {
                return null;
            }

            GeoPoint center = ellipseBoundaries[0].Center;
            // The tolerance scales with the radius, e.g. radius 10 gives 1e-8, but never goes
            // below Precision.eps.
            double exactTolerance = Math.Max(Precision.eps, radius * 1e-9);
            if (ellipseBoundaries.Any(arc => (arc.Center | center) > exactTolerance || Math.Abs(arc.Radius - radius) > exactTolerance))
            {
                return null;
            }

            try
            {
                GeoVector normal = ellipseBoundaries[0].StartPoint - center;
                GeoVector reference = ellipseBoundaries[0].EndPoint - center;
                // This equals start minus end of the first arc, its chord direction, which is null
                // when the arc is closed.
                GeoVector secondAxis = normal - reference;
                if (secondAxis.IsNullVector())
                {
                    return null;
                }
                secondAxis.Norm();
                GeoVector radialSum = GeoVector.NullVector;
                foreach (var arc in ellipseBoundaries)
                {
                    radialSum += arc.PointAt(0.5) - center;
                }
                // Removes the component of the summed arc midpoints along secondAxis and negates
                // it. The result is orthogonal to the chord and points away from the midpoints.
                GeoVector firstAxis = -(radialSum - radialSum * secondAxis * secondAxis);
                if (firstAxis.IsNullVector())
                {
                    return null;
                }
                firstAxis.Norm();
                // The cross product completes a right-handed frame; secondAxis is passed to the
                // sphere as its third axis.
                GeoVector thirdAxis = secondAxis ^ firstAxis;

                GeoObject.SphericalSurface sphere = new GeoObject.SphericalSurface(
                    center,
                    radius * firstAxis,
                    radius * thirdAxis,
                    radius * secondAxis);
                BoundingRect bounds = BoundingRect.EmptyBoundingRect;
                foreach (var arc in ellipseBoundaries)
                {
                    // Each arc is sampled at 17 points, from parameter 0 to 1 in steps of 1/16.
                    const int samples = 16;
                    for (int i = 0; i <= samples; ++i)
                    {
                        GeoPoint point = arc.PointAt(i / (double)samples);
                        GeoPoint2D parameter = sphere.PositionOf(point);
                        // The first sample fixes the periodic branch, and later samples are
                        // shifted into it so u does not jump by 2π.
                        if (!bounds.IsEmpty())
                        {
                            GeoObject.SurfaceHelper.AdjustPeriodic(sphere, bounds, ref parameter);
                        }
                        // A sample is rejected if the round trip through the sphere misses the arc
                        // point, or if its y is within 1e-6 of ±π/2.
                        if ((sphere.PointAt(parameter) | point) > exactTolerance ||
                            Math.Abs(parameter.y) > Math.PI / 2.0 - 1e-6)
                        {
                            return null;
                        }
                        bounds.MinMax(parameter);
                    }
                }
                // The patch must span less than π in u and less than π−1e-6 in v.
                if (bounds.Width >= Math.PI || bounds.Height >= Math.PI - 1e-6)
                {
                    return null;
                }
                // Bounds are set before projection so the projected pcurves land in this parameter
                // range.
                sphere.SetBounds(bounds);

                var projectedPcurves = ellipseBoundaries
                    .Select(arc => sphere.GetProjectedCurve(arc, 0.0))
                    .ToArray();
                if (projectedPcurves.Any(curve => curve == null))
                {
                    return null;
                }

                foreach (var pcurve in projectedPcurves)
                {
                    GeoObject.SurfaceHelper.AdjustPeriodic(sphere, bounds, pcurve);
                }

                // Orders and orients the three pcurves into one closed border; null means they do
                // not chain.
                Shapes.Border? border = Shapes.Border.FromUnorientedList(projectedPcurves, true);
                if (border == null)
                {
                    return null;
                }

                GeoObject.Face face = GeoObject.Face.MakeFace(sphere, new Shapes.SimpleShape(border));
                if (face == null || !face.CheckConsistency())
                {
                    return null;
                }

                return face;
            }
            catch
            {
                // Any exception is treated like a failed check and yields null.
                return null;
            }
        }
    }

}
