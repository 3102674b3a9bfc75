/*
 * Recognises fillet-shaped faces carried by a Coons patch, working on cloned boundaries. A band
 * has two equal circles, one a translation of the other along its plane normal, straight sides,
 * and two tangential lengthwise edges to two distinct faces. A corner has three concentric circles
 * of equal radius plus a degenerate fourth boundary, and its three neighbours are fillets of that
 * radius. ExactCylinder turns a verified band into a cylinder, and the remaining methods build on
 * TryBand and TryCorner.
 */
using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin
{
    internal static class CoonsFilletRecognition
    {
        /// <summary>
        /// Shared limit for lengths, radii and point distances; ExactCylinder uses a tighter 1e-8
        /// for its grid check.
        /// </summary>
        private const double Tolerance = 1e-6;

        private static ICurve[] Boundaries(Face face)
        {
            // Returns null for a null face or a non-Coons carrier; otherwise the array is ordered
            // bottom, right, top, left.
            if (!(face?.Surface is CoonsBoundarySurface coons)) return null;
            coons.GetBoundaryClones(out ICurve bottom, out ICurve right,
                out ICurve top, out ICurve left);
            return new ICurve[] { bottom, right, top, left };
        }

        internal static bool TryBand(Face face, out double radius, out GeoVector axis)
        {
            radius = 0.0; axis = GeoVector.NullVector;
            ICurve[] boundaries = Boundaries(face);
            if (boundaries == null) return false;
            // Profile 0 pairs bottom with top and has right and left as sides; profile 1 pairs
            // right with left and has top and bottom as sides.
            for (int profile = 0; profile < 2; ++profile)
            {
                if (!(boundaries[profile] is Ellipse first) || !first.IsCircle) continue;
                if (!(boundaries[profile + 2] is Ellipse second) || !second.IsCircle) continue;
                if (Math.Abs(first.Radius - second.Radius) > Tolerance) continue;
                GeoVector candidate = second.Center - first.Center;
                // Circles with coincident centres cannot form a band.
                if (candidate.Length <= Tolerance) continue;
                // A band fillet is one circle translated onto the other along its normal,
                // with straight side boundaries.
                bool translated = Precision.SameDirection(candidate, first.Plane.Normal, false);
                if (translated)
                {
                    // Five samples at i/4 check two things: each point of the first circle shifted
                    // by the translation lands on the second, and each side curve sits on its own
                    // chord, which makes it straight and evenly parameterised.
                    for (int i = 0; i <= 4; ++i)
                    {
                        GeoPoint p0 = first.PointAt(i / 4.0), p1 = second.PointAt(i / 4.0);
                        if ((p0 + candidate).Distance(p1) > Tolerance) translated = false;
                        foreach (int side in new[] { (profile + 1) % 4, (profile + 3) % 4 })
                        {
                            ICurve curve = boundaries[side];
                            GeoPoint a = curve.StartPoint + (i / 4.0) * (curve.EndPoint - curve.StartPoint);
                            if (a.Distance(curve.PointAt(i / 4.0)) > Tolerance) translated = false;
                        }
                    }
                }
                if (!translated) continue;
                GeoVector candidateAxis = candidate.Normalized;
                // Exactly two outline edges must run along the axis, reaching two different
                // neighbours, and every such edge must have a neighbour and be tangential.
                var spines = face.OutlineEdges.Where(
                    e => IsLengthway(e, candidateAxis)).ToArray();
                if (spines.Length != 2) continue;
                var faces = spines.Select(e => e.OtherFace(face)).Distinct().ToArray();
                if (faces.Length != 2) continue;
                if (spines.Any(e => e.OtherFace(face) == null || !e.IsTangentialEdge())) continue;
                radius = first.Radius;
                axis = candidateAxis;
                // The first profile that passes every check decides the result; a non-positive or
                // non-finite radius then returns false.
                return double.IsFinite(radius) && radius > Precision.eps;
            }
            return false;
        }

        internal static bool IsLengthway(Edge edge, GeoVector axis)
        {
            // Edges shorter than Tolerance, or whose chord is not along the axis, are rejected.
            // Otherwise the points at 1/4, 1/2 and 3/4 must lie within Tolerance of the line
            // through Vertex1 along the axis.
            if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null) return false;
            GeoVector span = edge.Vertex2.Position - edge.Vertex1.Position;
            if (span.Length <= Tolerance || !Precision.SameDirection(span, axis, false)) return false;
            for (int i = 1; i < 4; ++i)
                if (Geometry.DistPL(edge.Curve3D.PointAt(i / 4.0), edge.Vertex1.Position, axis) > Tolerance)
                    return false;
            return true;
        }

        /// <summary>
        /// A band fillet is exactly circle x translation, so it can become a cylindrical face.
        /// The replacement carrier is accepted only if a grid of points over the face's UV bounds
        /// lies on it; otherwise null is returned.
        /// </summary>
        internal static CylindricalSurface ExactCylinder(Face face)
        {
            try
            {
                if (!TryBand(face, out _, out GeoVector axis)) return null;
                // The cylinder is built from the centre and axes of the first circular boundary,
                // with the band axis as its direction.
                Ellipse profile = Boundaries(face).OfType<Ellipse>().First(e => e.IsCircle);
                var cylinder = new CylindricalSurface(profile.Center, profile.MajorAxis,
                    profile.MinorAxis, axis);
                BoundingRect box = face.GetUVBounds();
                for (int i = 0; i <= 8; ++i)
                for (int j = 0; j <= 8; ++j)
                {
                    GeoPoint2D uv = new GeoPoint2D(box.Left + box.Width * i / 8.0,
                        box.Bottom + box.Height * j / 8.0);
                    GeoPoint p = face.Surface.PointAt(uv);
                    if (cylinder.GetDistance(p) > 1e-8) return null;
                    // The orientation is checked once, at the centre sample of the 81-point grid;
                    // the cylinder is reversed if its normal points against the face normal.
                    if (i == 4 && j == 4 &&
                        cylinder.GetNormal(cylinder.PositionOf(p)) *
                        face.Surface.GetNormal(uv) < 0.0)
                        cylinder.ReverseOrientation();
                }
                return cylinder;
            }
            catch { return null; }
        }

        internal static bool TryCorner(Face face, out double radius)
        {
            radius = 0.0;
            ICurve[] boundaries = Boundaries(face);
            if (boundaries == null) return false;
            // Boundaries longer than Tolerance count as curved. Exactly three are required, all
            // circles, so the fourth must be degenerate.
            var curved = boundaries.Where(curve => curve.Length > Tolerance).ToArray();
            if (curved.Length != 3 || curved.Any(curve =>
                !(curve is Ellipse circle) || !circle.IsCircle)) return false;
            var circles = curved.Cast<Ellipse>().ToArray();
            double candidate = circles[0].Radius;
            if (!double.IsFinite(candidate) || candidate <= Precision.eps ||
                circles.Any(c => Math.Abs(c.Radius - candidate) > Tolerance ||
                    c.Center.Distance(circles[0].Center) > Tolerance)) return false;

            // Distinct faces across the outline edges; exactly three are required.
            var neighbours = face.OutlineEdges.Select(edge => edge.OtherFace(face))
                .Where(f => f != null && !ReferenceEquals(f, face)).Distinct().ToArray();
            if (neighbours.Length != 3) return false;
            foreach (Face neighbour in neighbours)
            {
                // A neighbour may be a recognised Coons band, or a surface flagged as a fillet
                // that is an arc extrusion or a cylinder; its radius must match within Tolerance.
                if (!TryBand(neighbour, out double bandRadius, out _))
                {
                    if (neighbour.Surface is ISurfaceOfArcExtrusion arc && neighbour.IsFillet())
                        bandRadius = arc.Radius;
                    else if (neighbour.Surface is ICylinder cylinder && neighbour.IsFillet())
                        bandRadius = cylinder.Radius;
                    else return false;
                }
                if (Math.Abs(candidate - bandRadius) > Tolerance) return false;
            }
            radius = candidate;
            return true;
        }

        internal static bool TryRadius(Face face, out double radius)
        {
            // Tries the band test first, then the corner test; any exception returns false with
            // radius 0.
            try { return TryBand(face, out radius, out _) || TryCorner(face, out radius); }
            catch { radius = 0.0; return false; }
        }

        /// <summary>
        /// Any spherical carrier counts as a corner without further checks.
        /// </summary>
        internal static bool IsCorner(Face face) =>
            face?.Surface is SphericalSurface || TryCorner(face, out _);

        internal static bool IsCornerConnection(Edge edge)
        {
            // The edge is a corner connection if either adjacent face is a recognised corner and
            // five samples of the edge lie within Tolerance of one of that corner's circular
            // boundaries.
            if (edge?.Curve3D == null) return false;
            foreach (Face face in new[] { edge.PrimaryFace, edge.SecondaryFace })
            {
                if (!TryCorner(face, out _)) continue;
                ICurve[] boundaries = Boundaries(face);
                for (int i = 0; i < boundaries.Length; ++i)
                {
                    Ellipse circle = boundaries[i] as Ellipse;
                    if (circle == null || !circle.IsCircle) continue;
                    ICurve boundary = boundaries[i];
                    if (Enumerable.Range(0, 5).All(j =>
                        boundary.DistanceTo(edge.Curve3D.PointAt(j / 4.0)) <= Tolerance))
                        return true;
                }
            }
            return false;
        }
    }
}
