/*
 * Adds a round of a given radius along a circular edge where a flat face meets a cylinder, by
 * fusing a ring-shaped tool solid into a copy of the shell. TryCreate checks the edge geometry and
 * revolves a closed profile (a quarter arc plus four lines) about the cylinder axis. It clips that
 * ring with a box spanning the edge's extent and unites the clipped piece with a clone of the
 * source. RebuildToroidalSections then replaces edge curves on the resulting torus faces whose 2D
 * and 3D forms disagree. The result is kept only after strict validation and a 2D/3D edge check;
 * any failure returns false with result left null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin;

internal static class ConcaveCylinderEndFillet
{
    /// <summary>
    /// Shared distance tolerance for the geometry checks, the minimum radius and the 2D/3D gap
    /// tests.
    /// </summary>
    private const double Tol = 1e-6;

    internal static bool TryCreate(GeoObject.Shell source, Edge edge, double radius, out GeoObject.Shell? result)
    {
        result = null;
        try
        {
            // Rejects a missing shell, an edge with fewer than two faces, and a radius that is
            // non-finite or not above Tol.
            if (source == null || edge?.SecondaryFace == null || !double.IsFinite(radius) || radius <= Tol) return false;

            var planar = edge.Faces.FirstOrDefault(f => f.Surface is GeoObject.PlaneSurface);
            var plane = planar?.Surface as GeoObject.PlaneSurface;
            if (plane == null) return false;
            // The face on the other side of the edge must be a true cylinder.
            var cylinder = edge.OtherFace(planar!)?.Surface as GeoObject.CylindricalSurface;
            if (cylinder == null || !cylinder.IsRealCylinder) return false;

            var axis = plane.GetNormal(GeoPoint2D.Origin).Normalized;
            // The plane must be perpendicular to the cylinder axis, and the cylinder radius must
            // exceed twice the round radius, leaving room for the arc centre at major - minor.
            if (!Precision.SameDirection(axis, cylinder.Axis) || cylinder.RadiusX <= radius * 2.0) return false;

            var origin = plane.Plane.Intersect(cylinder.Location, cylinder.Axis);
            var contact = edge.Curve3D.PointAt(0.5);
            var radial = (contact - origin).Normalized;
            // The cylinder normal at the edge midpoint must point straight back toward the axis,
            // opposite to radial; otherwise the edge is rejected.
            if (cylinder.GetNormal(cylinder.PositionOf(contact)).Normalized * radial > -0.9999999999) return false;
            var n1 = edge.PrimaryFace.Surface.GetNormal(edge.PrimaryFace.Surface.PositionOf(contact)).Normalized;
            var n2 = edge.SecondaryFace.Surface.GetNormal(edge.SecondaryFace.Surface.PositionOf(contact)).Normalized;
            // Triple product of the two face normals with the edge tangent, oriented for the
            // primary face; only a value near -1 (a concave corner) passes the check below.
            var convex = (n1 ^ n2) * ((edge.Forward(edge.PrimaryFace) ? 1 : -1) * edge.Curve3D.DirectionAt(0.5).Normalized);
            if (convex > -0.999999) return false;

            var major = cylinder.RadiusX;
            var minor = radius;
            // Samples 33 points (t = 0, 1/32, ..., 1) to confirm the edge lies on the circle of
            // radius major in the plane.
            foreach (var t in Enumerable.Range(0, 33).Select(i => i / 32.0))
            {
                var p = edge.Curve3D.PointAt(t);
                if (Math.Abs((p | origin) - major) > Tol || Math.Abs((p - origin) * axis) > Tol) return false;
            }

            // Each vertex must touch exactly one face besides the edge's own two; both such faces
            // must be planes with the same normal lying perpendicular to the axis.
            var planarVertex1 = Adjacent(planar!, edge.Vertex1);
            var planarVertex2 = Adjacent(planar!, edge.Vertex2);
            if (planarVertex1?.Surface is not GeoObject.PlaneSurface endPlane1 ||
                planarVertex2?.Surface is not GeoObject.PlaneSurface endPlane2 ||
                !Precision.SameDirection(endPlane1.Normal, endPlane2.Normal) ||
                Math.Abs(endPlane1.Normal.Normalized * axis) > 1e-10) return false;
            // radialEnd measures position between the two end planes; lateral is the in-plane
            // direction across them.
            var radialEnd = endPlane1.Normal.Normalized;
            var lateral = axis ^ radialEnd;
            var start = (edge.Vertex1.Position - origin) * radialEnd;
            var end = (edge.Vertex2.Position - origin) * radialEnd;
            var height = Math.Abs(end - start);
            // Requires more than two round diameters between the end planes, and an arc shorter
            // than half the circumference.
            if (height <= minor * 2.0 || edge.Curve3D.Length >= major * Math.PI) return false;

            // Small overlap margin that lets the tool reach into the host. Example: minor 1,
            // height 20 gives min(0.25, 2) = 0.25.
            var inset = Math.Min(minor * 0.25, height * 0.10);
            // Profile points in (radial, axial) terms with major 10, minor 1, inset 0.25: arc
            // centre (9, 1), crown (10, 1), endOnFace (9, 0), end2 (9, -0.25), edge2 (10.25,
            // -0.25), edge3 (10.25, 1).
            var contactOnFace = origin + (major - minor) * radial + minor * axis;
            var crown = origin + major * radial + minor * axis;
            var endOnFace = origin + (major - minor) * radial;
            var end2 = endOnFace - inset * axis;
            var edge2 = origin + (major + inset) * radial - inset * axis;
            var edge3 = origin + (major + inset) * radial + minor * axis;
            var quarter = GeoObject.Ellipse.Construct();
            // With x along radial and y along -axis, angles 0 to pi/2 run the arc from crown down
            // to endOnFace, so the four lines after it close the loop back to crown.
            quarter.SetArcPlaneCenterRadiusAngles(new Plane(contactOnFace, radial, -axis), contactOnFace, minor, 0.0, Math.PI / 2.0);
            var profile = GeoObject.Path.FromSegments(new GeoObject.ICurve[]
            {
                quarter,
                GeoObject.Line.TwoPoints(endOnFace, end2),
                GeoObject.Line.TwoPoints(end2, edge2),
                GeoObject.Line.TwoPoints(edge2, edge3),
                GeoObject.Line.TwoPoints(edge3, crown)
            }, true);
            // A full turn about the axis through origin gives a closed ring solid; anything else
            // aborts.
            if (GeoObject.Make3D.MakeRevolution(profile, origin, axis, 2.0 * Math.PI, null) is not GeoObject.Solid tool)
            {
                return Reject("revolution failed");
            }

            // Edge samples projected on lateral; widening by 2 minor on each side gives the
            // lateral width of the clip box.
            var radii = Enumerable.Range(0, 33).Select(i => (edge.Curve3D.PointAt(i / 32.0) - origin) * lateral).ToArray();
            var clipMin = radii.Min() - 2.0 * minor;
            var clipMax = radii.Max() + 2.0 * minor;
            var clipBase = origin + Math.Min(start, end) * radialEnd + clipMin * lateral - (inset + minor * 0.1) * axis;
            // The box spans the end planes along radialEnd, and axially from -(inset + 0.1 minor)
            // to 1.1 minor, enclosing the tool's axial range of -inset to minor.
            var clip = GeoObject.Make3D.MakeBox(clipBase, height * radialEnd, (clipMax - clipMin) * lateral, (minor + inset + minor * 0.2) * axis);
            var clipped = GeoObject.Solid.Intersect(tool, clip);
            if (clipped == null || clipped.Length != 1) return Reject($"clipping strip count={clipped?.Length}");
            if (!GeoObject.BRepDiagnostics.ValidateSolidStrict(clipped[0], Tol, out var stripReason)) return Reject($"clipped strip: {stripReason}");

            // Unites with a clone, so the caller's shell is not modified, even when the method
            // fails later.
            var host = GeoObject.Solid.MakeSolid((GeoObject.Shell)source.Clone());
            var united = GeoObject.Solid.Unite(host, clipped[0]);
            if (united == null || united.Shells.Length != 1) return Reject("union failed");
            // Revolving the quarter arc yields a torus centred minor above origin with tube radius
            // minor and major radius major - minor.
            if (!RebuildToroidalSections(united.Shells[0], origin + minor * axis, major - minor, minor, axis))
                return Reject("exact toroidal section failed");
            if (!GeoObject.BRepDiagnostics.ValidateSolidStrict(united, Tol, out var reason))
            {
                return Reject($"union: {reason}");
            }
            // Final check: every edge's 2D curve, mapped through its face surface at 33
            // parameters, must lie within Tol of the 3D curve.
            foreach (var face in united.Shells[0].Faces)
            {
                foreach (var boundaryEdge in face.AllEdges)
                {
                    for (int i = 0; i <= 32; i++)
                    {
                        var mapped = boundaryEdge.Curve2D(face).PointAt(i / 32.0);
                        var gap = boundaryEdge.Curve3D.DistanceTo(face.Surface.PointAt(mapped));
                        if (gap > Tol)
                        {
                            return Reject("union boundary mismatch gap=" + gap.ToString("R") +
                                " face=" + Array.IndexOf(united.Shells[0].Faces, face).ToString() +
                                " support=" + face.Surface.GetType().Name +
                                " curve=" + boundaryEdge.Curve3D.GetType().Name + " t=" + (i / 32.0).ToString("R") +
                                " endpoints=" + boundaryEdge.Curve3D.StartPoint + " / " + boundaryEdge.Curve3D.EndPoint);
                        }
                    }
                }
            }
            result = united.Shells[0];
            return true;
        }
        catch (Exception ex) when (ex is not OutOfMemoryException)
        {
            // Exceptions are swallowed and become a false result; the trace goes to stderr only
            // when this variable equals 1.
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                Console.Error.WriteLine("[ConcaveCylinderEnd] " + ex);
            return false;
        }

        // Returns the single face at v that is not one of the edge's faces, or null when there are
        // none or several.
        GeoObject.Face? Adjacent(GeoObject.Face f, Vertex v)
        {
            var others = v.Faces.Where(x => !edge.Faces.Contains(x)).ToArray();
            return others.Length == 1 ? others[0] : null;
        }

        // Logs the reason under the same variable as the catch block and returns false so callers
        // can write return Reject(...).
        bool Reject(string reason)
        {
            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                Console.Error.WriteLine("[ConcaveCylinderEnd] " + reason);
            return false;
        }
    }

    /// <summary>
    /// Rewrites, in place, the boundary edges between the given torus and end planes perpendicular
    /// to the axis, so their 3D curve and both 2D curves come from the same sampled points. Returns
    /// false only when a qualifying edge cannot be rebuilt.
    /// </summary>
    private static bool RebuildToroidalSections(GeoObject.Shell shell, GeoPoint center, double major, double minor, GeoVector axis)
    {
        foreach (var tor in shell.Faces.Where(f => f.Surface is GeoObject.ToroidalSurface).ToArray())
        {
            var tubeSurface = (GeoObject.ToroidalSurface)tor.Surface;
            if (Math.Abs(tubeSurface.MajorRadius - major) > Tol || Math.Abs(tubeSurface.MinorRadius - minor) > Tol ||
                (tubeSurface.Location | center) > Tol)
            {
                continue;
            }
            // Torus faces whose edges already agree with every adjacent surface at 33 samples are
            // left unchanged.
            bool needsReplacement = tor.AllEdges.Any(e => e.Faces.Any(f => Enumerable.Range(0, 33).Any(i =>
                e.Curve3D.DistanceTo(f.Surface.PointAt(e.Curve2D(f).PointAt(i / 32.0))) > Tol)));
            if (!needsReplacement)
            {
                continue;
            }
            foreach (var end in tor.AllEdges)
            {
                var other = end.OtherFace(tor);
                if (other?.Surface is not GeoObject.PlaneSurface plane ||
                    Math.Abs(plane.GetNormal(GeoPoint2D.Origin).Normalized * axis) > 1e-10)
                {
                    continue;
                }
                var startUv = tubeSurface.PositionOf(end.Curve3D.StartPoint);
                var endUv = tubeSurface.PositionOf(end.Curve3D.EndPoint);
                // Shifts endUv by the surface period so that it lies next to startUv and the v
                // span is the short one.
                GeoObject.SurfaceHelper.AdjustPeriodic(tubeSurface, new BoundingRect(startUv), ref endUv);
                // A span under 0.01 or over pi is treated as degenerate or ambiguous, and the
                // fillet fails.
                if (Math.Abs(endUv.y - startUv.y) < 0.01 || Math.Abs(endUv.y - startUv.y) > Math.PI) return false;
                var points = new List<GeoPoint>();
                var a = BoundingRect.EmptyBoundingRect;
                var b = BoundingRect.EmptyBoundingRect;
                for (int i = 0; i <= 64; i++)
                {
                    var t = i / 64.0;
                    // For each v step, takes the torus curve at that fixed v and intersects it
                    // with the end plane.
                    if (tubeSurface.FixedV(startUv.y + (endUv.y - startUv.y) * t, 0.0, 2.0 * Math.PI) is not GeoObject.Ellipse meridian)
                        return false;
                    var hits = meridian.PlaneIntersection(plane.Plane);
                    if (hits == null || hits.Length == 0) return false;
                    // When the curve meets the plane more than once, the hit closest to the old
                    // edge at the same t is used; the first and last hits must reproduce the old
                    // endpoints.
                    var p = hits.OrderBy(h => h | end.Curve3D.PointAt(t)).First();
                    if ((i == 0 && (p | end.Curve3D.StartPoint) > Tol) || (i == 64 && (p | end.Curve3D.EndPoint) > Tol))
                        return false;
                    points.Add(p);
                    var uv = tubeSurface.PositionOf(p);
                    // Adjusting each uv against the rect built so far keeps the torus parameter
                    // range continuous across the period seam.
                    if (!a.IsEmpty()) GeoObject.SurfaceHelper.AdjustPeriodic(tubeSurface, a, ref uv);
                    a.MinMax(uv);
                    b.MinMax(plane.PositionOf(p));
                }
                // A single curve fitted on both surfaces gives the 3D curve and a parameter curve
                // on each.
                var replacement = new InterpolatedDualSurfaceCurve(tubeSurface, a, plane, b, points);
                var forward = end.Forward(end.PrimaryFace);
                var reverseSecond = end.Forward(end.SecondaryFace);
                // Picks the torus or plane parameter curve for each side, clones it, and reverses
                // it where the edge runs backward on that face.
                var firstSegment = (end.PrimaryFace == tor ? replacement.CurveOnSurface1 : replacement.CurveOnSurface2).Clone();
                var secondSegment = (end.SecondaryFace == tor ? replacement.CurveOnSurface1 : replacement.CurveOnSurface2).Clone();
                if (!forward) firstSegment.Reverse();
                if (!reverseSecond) secondSegment.Reverse();
                // The 3D curve is replaced before both face uses are reset with matching 2D curves
                // and orientation.
                end.Curve3D = replacement;
                end.SetPrimary(end.PrimaryFace, firstSegment, forward);
                end.SetSecondary(end.SecondaryFace, secondSegment, reverseSecond);
            }
        }
        return true;
    }
}
