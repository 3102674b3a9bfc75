/*
 * Rebuilds parts of a shell's surface. It cuts a planar face along a curve that lies in it, fits
 * and orients planes for faces that are flat but may sit on a non-planar surface, finds small
 * closed loops among a set of open edges, and builds compact spherical or planar faces bounded by
 * such edges or loops. The planar split projects the face and the curve into the plane's 2D space
 * and splits the SimpleShape there. Each piece then becomes a new Face, and the whole split is
 * rejected if any piece fails its checks or the pieces do not add up to the original area.
 * Open-edge loops come either from greedy endpoint chaining or from a bounded depth-first search
 * over an endpoint graph; the search deduplicates candidates by edge set and picks them greedily
 * so that no two share an edge. All helpers are static, share no state, and report failure by
 * returning false, null or an empty list.
 */
#nullable disable
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace RalveLin.GeoObject {
    /// <summary>
    /// Represents a shell, that is a closed set of faces, or a not necessarily closed set of connected faces.
    /// </summary>
    public partial class Shell : IGeoObjectImpl, ISerializable { // ここで ITrimmedCurveOwner は実装しない!
        /// <summary>
        /// Splits a face that lies in a plane along a curve running inside it, returning at least
        /// two faces whose areas sum to the original. Returns false and leaves splitFaces null on
        /// any failure. Faces whose surface is not a PlaneSurface use the projection-based variant
        /// only.
        /// </summary>
        private static bool TrySplitPlanarFaceByInternalCurve(Face face, ICurve curve, double precision, out List<Face> splitFaces)
        {
            splitFaces = null;
            if (face == null || curve == null) return false;

            Plane plane;
            // Fails when the face cannot be fitted by a plane within 50 × precision; see
            // TryGetPlanarFacePlane.
            if (!TryGetPlanarFacePlane(face, precision, out plane)) return false;

            // A non-PlaneSurface face has parameters that do not map to the fitted plane. Its Area
            // shape lives in its own uv space, so the edges are projected onto the plane instead.
            // Such a face never uses face.Area.
            if (!(face.Surface is PlaneSurface))
            {
                return TrySplitPlanarFaceByInternalCurveOnPlane(face, curve, plane, precision, out splitFaces);
            }

            // A fresh PlaneSurface is built from the face's own plane, so the projected curve and
            // face.Area share one uv system; each result face later gets its own clone of it.
            PlaneSurface planeSurface = new PlaneSurface(plane);
            RalveLin.Curve2D.ICurve2D projectedCurve;
            try
            {
                // The curve must lie near the plane at its start, end and parameter midpoint; with
                // precision 0.001, any of these farther than 0.05 rejects the split. Only these
                // three points are tested.
                double sidePlaneTolerance = precision * 50.0;
                if (PointPlaneDistance(curve.StartPoint, plane) > sidePlaneTolerance) return false;
                if (PointPlaneDistance(curve.EndPoint, plane) > sidePlaneTolerance) return false;
                if (PointPlaneDistance(curve.PointAt(0.5), plane) > sidePlaneTolerance) return false;

                projectedCurve = planeSurface.GetProjectedCurve(curve, 0.0);
            }
            catch
            {
                return false;
            }
            // A projection no longer than precision cannot divide the face, e.g. a curve that
            // collapses to almost a point in the plane.
            if (projectedCurve == null || projectedCurve.Length <= precision) return false;

            SimpleShape faceShape;
            try
            {
                // If reading face.Area throws, the projection-based variant rebuilds the shape
                // from the edges instead of giving up.
                faceShape = face.Area;
            }
            catch
            {
                return TrySplitPlanarFaceByInternalCurveOnPlane(face, curve, plane, precision, out splitFaces);
            }
            if (faceShape == null || faceShape.Empty) return false;

            // The curve's midpoint must lie inside the face, while the endpoints checked below may
            // lie on the border; this lets a cut that runs from border to border pass.
            GeoPoint2D testPoint = projectedCurve.PointAt(0.5);
            if (!faceShape.Contains(testPoint, false)) return false;

            Border.Position startPosition = faceShape.GetPosition(projectedCurve.StartPoint, precision);
            Border.Position endPosition = faceShape.GetPosition(projectedCurve.EndPoint, precision);
            if (startPosition == Border.Position.Outside || endPosition == Border.Position.Outside) return false;

            CompoundShape split;
            try
            {
                // The curve is cloned before it is wrapped in a Border, so the split works on its
                // own copy and not on projectedCurve.
                split = faceShape.Split(new Border(projectedCurve.Clone()));
            }
            catch
            {
                return false;
            }

            // Fewer than two shapes means the curve did not divide the face.
            if (split == null || split.SimpleShapes == null || split.SimpleShapes.Length < 2) return false;

            double originalArea = Math.Abs(faceShape.Area);
            double splitArea = 0.0;
            List<Face> result = new List<Face>();
            for (int i = 0; i < split.SimpleShapes.Length; ++i)
            {
                SimpleShape shape = split.SimpleShapes[i];
                if (shape == null || shape.Empty) continue;
                double area = Math.Abs(shape.Area);
                // Slivers with area at most 10 × precision² (1e-5 when precision is 0.001) are
                // skipped and not added to splitArea, so skipping a sizeable piece makes the area
                // check below fail.
                if (area <= precision * precision * 10.0) continue;
                splitArea += area;
                // Each piece gets its own clone of the plane surface and of its shape, so the new
                // faces share no geometry objects.
                Face splitFace = Face.MakeFace((ISurface)planeSurface.Clone() as PlaneSurface, shape.Clone());
                // One bad piece aborts the whole split; no partial result is returned.
                if (splitFace == null || !splitFace.CheckConsistency() || HasNonManifoldFaceBoundary(splitFace))
                    return false;
                result.Add(splitFace);
            }

            if (result.Count < 2) return false;
            // The pieces must match the original area within max(1000 × precision², 0.01 % of the
            // area): for area 100 and precision 0.001 that is max(0.001, 0.01) = 0.01. Pieces that
            // lose or repeat a region fail here.
            if (Math.Abs(splitArea - originalArea) > Math.Max(precision * precision * 1000.0, originalArea * 0.0001))
                return false;

            splitFaces = result;
            return true;
        }

        /// <summary>
        /// Same split as TrySplitPlanarFaceByInternalCurve, but the face's 2D shape is rebuilt by
        /// projecting its edge loops onto the given plane, so the face's own surface parameters are
        /// never used. The curve may be up to 100 × precision off the plane, and its midpoint only
        /// has to be not outside, so a midpoint on the border is accepted.
        /// </summary>
        private static bool TrySplitPlanarFaceByInternalCurveOnPlane(Face face, ICurve curve, Plane plane, double precision, out List<Face> splitFaces)
        {
            splitFaces = null;
            if (face == null || curve == null) return false;

            PlaneSurface planeSurface = new PlaneSurface(plane);
            RalveLin.Curve2D.ICurve2D projectedCurve;
            try
            {
                double sidePlaneTolerance = precision * 100.0;
                if (PointPlaneDistance(curve.StartPoint, plane) > sidePlaneTolerance) return false;
                if (PointPlaneDistance(curve.EndPoint, plane) > sidePlaneTolerance) return false;
                if (PointPlaneDistance(curve.PointAt(0.5), plane) > sidePlaneTolerance) return false;
                projectedCurve = planeSurface.GetProjectedCurve(curve, 0.0);
            }
            catch
            {
                return false;
            }
            if (projectedCurve == null || projectedCurve.Length <= precision) return false;

            SimpleShape faceShape;
            // Projection fails, and so does the split, when the projected outline has area at most
            // precision².
            if (!TryProjectFaceToPlaneShape(face, plane, precision, out faceShape)) return false;

            GeoPoint2D testPoint = projectedCurve.PointAt(0.5);
            // All three points are tested with GetPosition and a tolerance; only Outside rejects.
            if (faceShape.GetPosition(testPoint, precision) == Border.Position.Outside) return false;
            if (faceShape.GetPosition(projectedCurve.StartPoint, precision) == Border.Position.Outside) return false;
            if (faceShape.GetPosition(projectedCurve.EndPoint, precision) == Border.Position.Outside) return false;

            CompoundShape split;
            try
            {
                split = faceShape.Split(new Border(projectedCurve.Clone()));
            }
            catch
            {
                return false;
            }

            if (split == null || split.SimpleShapes == null || split.SimpleShapes.Length < 2) return false;

            double originalArea = Math.Abs(faceShape.Area);
            double splitArea = 0.0;
            List<Face> result = new List<Face>();
            for (int i = 0; i < split.SimpleShapes.Length; ++i)
            {
                SimpleShape shape = split.SimpleShapes[i];
                if (shape == null || shape.Empty) continue;
                double area = Math.Abs(shape.Area);
                if (area <= precision * precision * 10.0) continue;
                splitArea += area;

                // As in the PlaneSurface branch, every piece becomes a face on a new PlaneSurface,
                // so a face from another surface type comes back as planar faces.
                Face splitFace = Face.MakeFace((ISurface)planeSurface.Clone() as PlaneSurface, shape.Clone());
                if (splitFace == null || !splitFace.CheckConsistency() || HasNonManifoldFaceBoundary(splitFace))
                    return false;
                result.Add(splitFace);
            }

            if (result.Count < 2) return false;
            if (Math.Abs(splitArea - originalArea) > Math.Max(precision * precision * 1000.0, originalArea * 0.0001))
                return false;

            splitFaces = result;
            return true;
        }

        /// <summary>
        /// Finds the plane of a flat face. A PlaneSurface gives its plane directly. Any other
        /// surface is accepted only if a 3×3 grid of surface points over its uv domain and the
        /// vertices of its triangulation both fit a plane within 50 × precision. The returned plane
        /// is the triangulation fit, turned to agree with the surface normal at the domain centre.
        /// On a false return, plane holds Plane.XYPlane or a rejected fit.
        /// </summary>
        private static bool TryGetPlanarFacePlane(Face face, double precision, out Plane plane)
        {
            plane = Plane.XYPlane;
            if (face == null) return false;

            PlaneSurface planeSurface = face.Surface as PlaneSurface;
            if (planeSurface != null)
            {
                plane = planeSurface.Plane;
                return plane.IsValid();
            }

            try
            {
                BoundingRect domain = face.Domain;
                List<GeoPoint> parameterPoints = new List<GeoPoint>(9);
                for (int ui = 0; ui < 3; ++ui)
                {
                    // Indices 0, 1 and 2 give the domain's corners, edge midpoints and centre; for
                    // a domain of [0,4]×[0,2], u takes 0, 2, 4 and v takes 0, 1, 2.
                    double u = domain.Left + (domain.Right - domain.Left) * ui / 2.0;
                    for (int vi = 0; vi < 3; ++vi)
                    {
                        double v = domain.Bottom + (domain.Top - domain.Bottom) * vi / 2.0;
                        parameterPoints.Add(face.Surface.PointAt(new GeoPoint2D(u, v)));
                    }
                }

                double error;
                bool linear;
                Plane parameterPlane = Plane.FromPoints(parameterPoints.ToArray(), out error, out linear);
                // This grid fit only gates the face. It rejects when a valid, non-linear fit has
                // an error above 50 × precision; a linear result or an invalid plane passes on to
                // the triangulation test.
                if (!linear && parameterPlane.IsValid() && error > precision * 50.0) return false;

                GeoPoint[] vertices;
                GeoPoint2D[] uvPoints;
                int[] triangles;
                BoundingCube extent;
                // Unlike the grid above, these vertices come from the face's triangulation at
                // precision 0.2, and the plane is fitted to them.
                face.GetTriangulation(0.2, out vertices, out uvPoints, out triangles, out extent);
                if (vertices == null || vertices.Length < 3 || triangles == null || triangles.Length < 3) return false;

                double trianglePlaneError;
                bool trianglePlaneLinear;
                plane = Plane.FromPoints(vertices, out trianglePlaneError, out trianglePlaneLinear);
                // Here a linear result rejects the face, as does an error above 50 × precision or
                // an invalid plane.
                if (trianglePlaneLinear || trianglePlaneError > precision * 50.0 || !plane.IsValid()) return false;

                // Keep the plane orientation indicated by the face domain center normal.
                try
                {
                    BoundingRect centerDomain = face.Domain;
                    GeoPoint2D center = centerDomain.GetCenter();
                    GeoVector faceNormal = face.Surface.GetNormal(center);
                    // A null normal or an exception leaves the fitted orientation as it is; the
                    // plane is still returned.
                    if (!faceNormal.IsNullVector())
                    {
                        faceNormal.Norm();
                        if (plane.Normal * faceNormal < 0.0) plane = new Plane(plane.Location, -plane.Normal);
                    }
                }
                catch
                {
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Two planes count as the same when their normals are parallel or anti-parallel, |n1·n2| ≥
        /// 0.999999 (about 0.08° apart), and plane2's location lies within 100 × precision of
        /// plane1. Only plane2's location is measured, so swapping the arguments can change the
        /// result for slightly tilted planes.
        /// </summary>
        private static bool SamePlanarGeometry(Plane plane1, Plane plane2, double precision)
        {
            GeoVector n1 = plane1.Normal.Normalized;
            GeoVector n2 = plane2.Normal.Normalized;
            if (Math.Abs(n1 * n2) < 0.999999) return false;
            return Math.Abs(plane1.Distance(plane2.Location)) <= precision * 100.0;
        }

        /// <summary>
        /// Decides which way a group's shared plane faces. Each face in group (indices into faces)
        /// is projected onto groupPlane. Its area counts as positive when its normal at the domain
        /// centre agrees with groupPlane.Normal and negative otherwise. Faces of area 10 agreeing
        /// and 4 opposing sum to +6, so the plane is kept; a negative sum flips the normal. The
        /// location never changes. Faces that fail projection, have a null normal or throw are
        /// skipped; if all are skipped, the plane comes back unchanged.
        /// </summary>
        private static Plane GetAreaWeightedGroupPlane(Plane groupPlane, List<Face> faces, List<int> group, double precision)
        {
            GeoVector weightedNormal = GeoVector.NullVector;
            for (int j = 0; j < group.Count; ++j)
            {
                Face face = faces[group[j]];
                try
                {
                    SimpleShape shape;
                    if (!TryProjectFaceToPlaneShape(face, groupPlane, precision, out shape)) continue;
                    BoundingRect domain = face.Domain;
                    GeoVector normal = face.Surface.GetNormal(domain.GetCenter());
                    if (normal.IsNullVector()) continue;
                    normal.Norm();
                    double signedArea = Math.Abs(shape.Area);
                    if (normal * groupPlane.Normal < 0.0) signedArea = -signedArea;
                    // Every term is a multiple of groupPlane.Normal, so only the sign of the total
                    // matters below.
                    weightedNormal += signedArea * groupPlane.Normal;
                }
                catch
                {
                }
            }

            if (!weightedNormal.IsNullVector() && weightedNormal * groupPlane.Normal < 0.0) return new Plane(groupPlane.Location, -groupPlane.Normal);
            return groupPlane;
        }

        /// <summary>
        /// Builds the face's 2D shape in the plane's uv space from its 3D edge loops rather than
        /// from its own parameters. The outline is turned to positive signed area and the holes to
        /// negative. Holes with area at most precision² are dropped, while an outline that small
        /// fails the whole projection. Any exception yields false with shape null.
        /// </summary>
        private static bool TryProjectFaceToPlaneShape(Face face, Plane plane, double precision, out SimpleShape shape)
        {
            shape = null;
            if (face == null) return false;
            try
            {
                PlaneSurface planeSurface = new PlaneSurface(plane);
                Border outline = ProjectEdgeLoopToPlaneBorder(face.OutlineEdges, face, planeSurface);
                if (outline == null || Math.Abs(outline.Area) <= precision * precision) return false;
                outline = NormalizeBorderOrientation(outline, true);

                List<Border> holes = new List<Border>();
                for (int i = 0; i < face.HoleCount; ++i)
                {
                    Border hole = ProjectEdgeLoopToPlaneBorder(face.HoleEdges(i), face, planeSurface);
                    if (hole != null && Math.Abs(hole.Area) > precision * precision)
                        holes.Add(NormalizeBorderOrientation(hole, false));
                }

                shape = new SimpleShape(outline, holes.ToArray());
                return shape != null && !shape.Empty && Math.Abs(shape.Area) > precision * precision;
            }
            catch
            {
                shape = null;
                return false;
            }
        }

        /// <summary>
        /// Returns border itself when its signed area already has the wanted sign; zero area counts
        /// as both. Otherwise it builds a new Border with the segment order and each segment
        /// reversed, which walks the same loop the other way. A square traced with area -4 and
        /// counterClockwise true comes back with area 4. On an exception the input is returned
        /// unchanged.
        /// </summary>
        private static Border NormalizeBorderOrientation(Border border, bool counterClockwise)
        {
            if (border == null) return null;
            try
            {
                double area = border.Area;
                if ((counterClockwise && area >= 0.0) || (!counterClockwise && area <= 0.0)) return border;
                ICurve2D[] segments = border.GetClonedSegments();
                Array.Reverse(segments);
                for (int i = 0; i < segments.Length; ++i) segments[i].Reverse();
                return new Border(segments);
            }
            catch
            {
                return border;
            }
        }

        /// <summary>
        /// Projects one edge loop of face into the 2D space of surface. Each 3D curve is cloned and
        /// reversed when the edge runs backward on this face, so the loop follows the face's
        /// orientation while the edge's own curve stays unchanged. A missing edge, curve or
        /// projection returns null. When the oriented list yields no Border, the unoriented builder
        /// is tried and its result, possibly null, is returned.
        /// </summary>
        private static Border ProjectEdgeLoopToPlaneBorder(Edge[] edges, Face face, PlaneSurface surface)
        {
            if (edges == null || edges.Length == 0 || face == null || surface == null) return null;
            List<RalveLin.Curve2D.ICurve2D> curves2D = new List<RalveLin.Curve2D.ICurve2D>();
            for (int i = 0; i < edges.Length; ++i)
            {
                if (edges[i] == null || edges[i].Curve3D == null) return null;
                ICurve curve = edges[i].Curve3D.Clone();
                if (!edges[i].Forward(face)) curve.Reverse();
                RalveLin.Curve2D.ICurve2D curve2D = surface.GetProjectedCurve(curve, 0.0);
                if (curve2D == null) return null;
                curves2D.Add(curve2D);
            }
            Border border = Border.FromOrientedList(curves2D.ToArray());
            if (border == null) border = Border.FromUnorientedList(curves2D.ToArray(), true);
            return border;
        }

        /// <summary>
        /// Builds a spherical face bounded by the given edges by trying each cyclic order: both
        /// directions, each start edge and two orientation variants, 4n attempts for n edges. For n
        /// = 4, direction 1 with start 2 gives the order 2, 1, 0, 3. The lowest
        /// ScoreSphericalCornerFace wins, the first one on ties. The winner is built again at the
        /// end because each attempt calls SetSecondary on the shared edges, which leaves them
        /// attached to the last face tried.
        /// </summary>
        private static Face MakeCompactSphericalCornerFace(SphericalSurface surface, IList<Edge> openEdges)
        {
            if (surface == null || openEdges == null || openEdges.Count < 3) return null;

            Edge[] bestEdges = null;
            bool bestUsePrimaryForward = false;
            double bestScore = double.MaxValue;
            int n = openEdges.Count;
            for (int direction = 0; direction < 2; ++direction)
            {
                for (int start = 0; start < n; ++start)
                {
                    Edge[] ordered = new Edge[n];
                    for (int i = 0; i < n; ++i)
                    {
                        int idx = (direction == 0) ? (start + i) % n : ((start - i) + n) % n;
                        ordered[i] = openEdges[idx];
                    }
                    for (int variant = 0; variant < 2; ++variant)
                    {
                        bool usePrimaryForward = variant != 0;
                        Face face = TryMakeSphericalCornerFace(surface, ordered, usePrimaryForward);
                        if (face == null) continue;
                        double score = ScoreSphericalCornerFace(face);
                        if (score < bestScore)
                        {
                            bestScore = score;
                            bestEdges = ordered;
                            bestUsePrimaryForward = usePrimaryForward;
                        }
                    }
                }
            }

            if (bestEdges == null) return null;
            return TryMakeSphericalCornerFace(surface, bestEdges, bestUsePrimaryForward);
        }

        /// <summary>
        /// Builds one candidate face on a clone of sourceSurface whose used area is shrunk to the
        /// edges' uv extent. Each edge becomes secondary on the new face, with its 3D curve
        /// projected onto the surface. Its orientation there equals its orientation on PrimaryFace
        /// when usePrimaryForward is true, and is the opposite otherwise. Any exception returns
        /// null.
        /// </summary>
        private static Face TryMakeSphericalCornerFace(SphericalSurface sourceSurface, Edge[] orderedEdges, bool usePrimaryForward)
        {
            if (sourceSurface == null || orderedEdges == null || orderedEdges.Length < 3) return null;
            try
            {
                SphericalSurface surface = sourceSurface.Clone() as SphericalSurface;
                if (surface == null) return null;
                SetCompactSphericalUsedArea(surface, orderedEdges);

                Face f = Face.Construct();
                for (int i = 0; i < orderedEdges.Length; ++i)
                {
                    Edge e = orderedEdges[i];
                    if (e == null || e.Curve3D == null) return null;
                    bool orientation = usePrimaryForward ? e.Forward(e.PrimaryFace) : !e.Forward(e.PrimaryFace);
                    e.SetSecondary(f, surface.GetProjectedCurve(e.Curve3D, 0.0), orientation);
                }
                f.SetSurfaceAndEdges(surface, orderedEdges);
                return f;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Lower is better. The base is the uv domain's width × height, plus 0.001 per triangle of
        /// a 0.5-precision triangulation; a failed triangulation and a failed consistency check
        /// each add 1000. A 0.5 × 0.4 domain with 120 triangles scores 0.2 + 0.12 = 0.32. A null
        /// face or an exception returns double.MaxValue.
        /// </summary>
        private static double ScoreSphericalCornerFace(Face face)
        {
            if (face == null) return double.MaxValue;
            try
            {
                BoundingRect domain = face.Domain;
                double width = Math.Abs(domain.Width);
                double height = Math.Abs(domain.Height);
                double score = width * height;

                try
                {
                    GeoPoint[] vertices;
                    GeoPoint2D[] uv;
                    int[] triangles;
                    BoundingCube extent;
                    face.GetTriangulation(0.5, out vertices, out uv, out triangles, out extent);
                    score += (triangles.Length / 3) * 0.001;
                }
                catch
                {
                    score += 1000.0;
                }

                if (!face.CheckConsistency()) score += 1000.0;
                return score;
            }
            catch
            {
                return double.MaxValue;
            }
        }

        /// <summary>
        /// Shrinks surface.usedArea to the uv region covered by the edges, for small caps only.
        /// Five points per edge (parameters 0, 0.25, 0.5, 0.75, 1) are mapped to uv. Periodic
        /// coordinates are shifted to within half a period of the running rectangle centre, so a
        /// cap across the seam does not stretch over the whole period. Nothing changes when no
        /// point could be sampled, or when the rectangle spans at least 75 % of a period.
        /// </summary>
        private static void SetCompactSphericalUsedArea(SphericalSurface surface, IEnumerable<Edge> openEdges)
        {
            if (surface == null || openEdges == null) return;

            List<GeoPoint2D> samples = new List<GeoPoint2D>();
            foreach (Edge e in openEdges)
            {
                if (e == null || e.Curve3D == null) continue;
                const int Subdivisions = 4;
                for (int i = 0; i <= Subdivisions; ++i)
                {
                    try
                    {
                        GeoPoint p = e.Curve3D.PointAt((double)i / Subdivisions);
                        samples.Add(surface.PositionOf(p));
                    }
                    catch
                    {
                    }
                }
            }
            if (samples.Count == 0) return;

            double periodU = surface.IsUPeriodic ? surface.UPeriod : 0.0;
            double periodV = surface.IsVPeriodic ? surface.VPeriod : 0.0;
            GeoPoint2D reference = samples[0];
            BoundingRect rect = BoundingRect.EmptyBoundingRect;
            for (int i = 0; i < samples.Count; ++i)
            {
                GeoPoint2D p = samples[i];
                if (periodU > 0.0) p.x = AdjustPeriodicCoordinate(p.x, reference.x, periodU);
                if (periodV > 0.0) p.y = AdjustPeriodicCoordinate(p.y, reference.y, periodV);
                rect.MinMax(p);
                // Recentring after each point makes later samples unwrap against the whole region
                // gathered so far, not only against the first sample.
                reference = rect.GetCenter();
            }
            if (rect.IsEmpty() || rect.IsInvalid()) return;

            // This fallback is for a genuinely small cap. If the UV sample spans most of the
            // spherical surface (e.g. half sphere with equatorial/planar boundary), keep it intact.
            if (periodU > 0.0 && rect.Width >= periodU * 0.75) return;
            if (periodV > 0.0 && rect.Height >= periodV * 0.75) return;

            // The margin is 5 % of the larger side but at least 100 × eps; a 0.4 × 0.2 rectangle
            // is inflated by 0.02.
            double margin = Math.Max(Precision.eps * 100.0, Math.Max(rect.Width, rect.Height) * 0.05);
            rect.Inflate(margin);
            surface.usedArea = rect;
        }

        /// <summary>
        /// Shifts value by whole periods until it lies within half a period of reference, both
        /// bounds included. With period 6.283, value 6.0 and reference 0.2, the difference 5.8
        /// exceeds 3.1415, so the result is 6.0 − 6.283 = −0.283. A period of zero or less returns
        /// value unchanged.
        /// </summary>
        private static double AdjustPeriodicCoordinate(double value, double reference, double period)
        {
            if (period <= 0.0) return value;
            while (value - reference > period / 2.0) value -= period;
            while (value - reference < -period / 2.0) value += period;
            return value;
        }

        /// <summary>
        /// Finds small closed loops among open edges. Endpoints within joinTolerance merge into
        /// shared graph nodes. A depth-first search from each edge, in both directions, then
        /// collects loops of three to eight edges that return to the start node, connect and pass
        /// the size test. Candidates are sorted and taken greedily, skipping any that share an edge
        /// with one already taken. For wallThickness 2 and precision 0.001: joinTolerance 0.01,
        /// size limit 7, length limit 16.
        /// </summary>
        private static List<ICurve[]> GetSmallOpenEdgeCurveLoops(Edge[] openEdges, double precision, double wallThickness)
        {
            List<ICurve[]> loops = new List<ICurve[]>();
            // Fewer than three edges, or a wall thickness at or below eps, returns an empty list
            // without searching.
            if (openEdges == null || openEdges.Length < 3 || wallThickness <= Precision.eps) return loops;

            double joinTolerance = Math.Max(Precision.eps, precision * 10.0);
            double smallLoopSizeLimit = Math.Max(wallThickness * 3.5, precision * 100.0);
            double smallLoopLengthLimit = Math.Max(wallThickness * 8.0, precision * 1000.0);
            int[] graphStart = new int[openEdges.Length];
            int[] graphEnd = new int[openEdges.Length];
            List<GeoPoint> nodes = new List<GeoPoint>();
            for (int i = 0; i < openEdges.Length; ++i)
            {
                // Edges without a curve get node -1 at both ends and are skipped wherever the
                // search meets them.
                if (openEdges[i] == null || openEdges[i].Curve3D == null)
                {
                    graphStart[i] = -1;
                    graphEnd[i] = -1;
                    continue;
                }
                graphStart[i] = GetOrAddOpenEdgeLoopNode(nodes, openEdges[i].Curve3D.StartPoint, joinTolerance);
                graphEnd[i] = GetOrAddOpenEdgeLoopNode(nodes, openEdges[i].Curve3D.EndPoint, joinTolerance);
            }

            // The per-edge trace is written only for graphs of 24 edges or fewer.
            if (openEdges.Length <= 24)
            {
                for (int i = 0; i < openEdges.Length; ++i)
                {
                    if (openEdges[i] == null || openEdges[i].Curve3D == null) continue;
                    TraceThick("MakeThick small graph edge[" + i.ToString() + "] " + openEdges[i].Curve3D.GetType().Name + " n=" + graphStart[i].ToString() + "->" + graphEnd[i].ToString());
                }
            }

            List<SmallOpenLoopCandidate> candidates = new List<SmallOpenLoopCandidate>();
            HashSet<string> candidateKeys = new HashSet<string>();
            // used, pathEdges and pathForward are shared by the whole recursion. Each extension
            // sets and undoes its own entry, so all three are back to their start state after each
            // seed.
            bool[] used = new bool[openEdges.Length];
            List<int> pathEdges = new List<int>();
            List<bool> pathForward = new List<bool>();
            // In order, debugCounts counts extension attempts, paths that return to the target
            // node, closed paths rejected as not connected, and connected ones rejected as not
            // small; they only feed the trace below.
            int[] debugCounts = new int[4];
            for (int startEdge = 0; startEdge < openEdges.Length; ++startEdge)
            {
                if (openEdges[startEdge] == null || openEdges[startEdge].Curve3D == null) continue;
                if (graphStart[startEdge] < 0 || graphEnd[startEdge] < 0) continue;

                used[startEdge] = true;
                pathEdges.Add(startEdge);
                pathForward.Add(true);
                // For the forward seed, the walk starts at the edge's end node and must come back
                // to its start node; the reverse seed below swaps the two. A loop can thus be
                // found from each of its edges and in both directions, and the sorted-edge key
                // keeps one copy.
                SearchSmallOpenEdgeLoops(openEdges, graphStart, graphEnd, startEdge, true, graphEnd[startEdge], graphStart[startEdge],
                    used, pathEdges, pathForward, candidates, candidateKeys, debugCounts,
                    joinTolerance, smallLoopSizeLimit, smallLoopLengthLimit, 0);
                pathEdges.Clear();
                pathForward.Clear();

                pathEdges.Add(startEdge);
                pathForward.Add(false);
                SearchSmallOpenEdgeLoops(openEdges, graphStart, graphEnd, startEdge, false, graphStart[startEdge], graphEnd[startEdge],
                    used, pathEdges, pathForward, candidates, candidateKeys, debugCounts,
                    joinTolerance, smallLoopSizeLimit, smallLoopLengthLimit, 0);
                pathEdges.Clear();
                pathForward.Clear();
                used[startEdge] = false;
            }

            // Fewer edges sort first, so a three-edge loop is taken before a longer loop that uses
            // some of the same edges; Score breaks ties.
            candidates.Sort(delegate (SmallOpenLoopCandidate first, SmallOpenLoopCandidate second)
            {
                int countCompare = first.EdgeCount.CompareTo(second.EdgeCount);
                if (countCompare != 0) return countCompare;
                return first.Score.CompareTo(second.Score);
            });

            HashSet<int> selectedEdges = new HashSet<int>();
            for (int i = 0; i < candidates.Count; ++i)
            {
                SmallOpenLoopCandidate candidate = candidates[i];
                bool overlaps = false;
                for (int j = 0; j < candidate.EdgeIndices.Length; ++j)
                {
                    if (selectedEdges.Contains(candidate.EdgeIndices[j]))
                    {
                        overlaps = true;
                        break;
                    }
                }
                if (overlaps) continue;
                loops.Add(candidate.Curves);
                for (int j = 0; j < candidate.EdgeIndices.Length; ++j) selectedEdges.Add(candidate.EdgeIndices[j]);
            }

            TraceThick("MakeThick small graph loops candidates=" + candidates.Count.ToString() + " selected=" + loops.Count.ToString() + " nodes=" + nodes.Count.ToString() + " extend=" + debugCounts[0].ToString() + " closed=" + debugCounts[1].ToString() + " connectReject=" + debugCounts[2].ToString() + " smallReject=" + debugCounts[3].ToString());
            return loops;
        }

        /// <summary>
        /// Returns the first existing node within tolerance of point, or appends point as a new
        /// node. Nodes are never averaged, so the first point seen fixes a node's position, and a
        /// point near two nodes joins the one earlier in the list.
        /// </summary>
        private static int GetOrAddOpenEdgeLoopNode(List<GeoPoint> nodes, GeoPoint point, double tolerance)
        {
            for (int i = 0; i < nodes.Count; ++i)
                if ((nodes[i] | point) <= tolerance)
                    return i;
            nodes.Add(point);
            return nodes.Count - 1;
        }

        /// <summary>
        /// Tries each unused edge touching currentNode. An edge starting there is walked forward to
        /// its end, and one ending there is walked backward to its start. An edge with both ends
        /// there is tried both ways.
        /// </summary>
        private static void SearchSmallOpenEdgeLoops(Edge[] openEdges, int[] startNodes, int[] endNodes, int seedEdge, bool seedForward,
            int currentNode, int targetNode, bool[] used, List<int> pathEdges, List<bool> pathForward,
            List<SmallOpenLoopCandidate> candidates, HashSet<string> candidateKeys, int[] debugCounts,
            double joinTolerance, double sizeLimit, double lengthLimit, int depth)
        {
            if (depth > 7) return;
            // The length is summed over the path before extending, so the edge that closes a loop
            // is not length-checked here; IsSmallOpenLoop bounds the loop afterwards.
            double pathLength = GetOpenLoopPathLength(openEdges, pathEdges);
            if (pathLength > lengthLimit) return;

            for (int edgeIndex = 0; edgeIndex < openEdges.Length; ++edgeIndex)
            {
                if (used[edgeIndex]) continue;
                if (openEdges[edgeIndex] == null || openEdges[edgeIndex].Curve3D == null) continue;

                if (startNodes[edgeIndex] == currentNode)
                {
                    TryExtendSmallOpenEdgeLoop(openEdges, startNodes, endNodes, seedEdge, seedForward, edgeIndex, true,
                        endNodes[edgeIndex], targetNode, used, pathEdges, pathForward, candidates, candidateKeys, debugCounts,
                        joinTolerance, sizeLimit, lengthLimit, depth);
                }
                if (endNodes[edgeIndex] == currentNode)
                {
                    TryExtendSmallOpenEdgeLoop(openEdges, startNodes, endNodes, seedEdge, seedForward, edgeIndex, false,
                        startNodes[edgeIndex], targetNode, used, pathEdges, pathForward, candidates, candidateKeys, debugCounts,
                        joinTolerance, sizeLimit, lengthLimit, depth);
                }
            }
        }

        /// <summary>
        /// Adds edgeIndex to the path. When nextNode is targetNode and the path has at least three
        /// edges, the loop is tested and may be recorded; otherwise the search goes on while the
        /// path has fewer than eight edges. In every case the added edge is removed and unmarked
        /// afterwards, so the caller's path is unchanged on return.
        /// </summary>
        private static void TryExtendSmallOpenEdgeLoop(Edge[] openEdges, int[] startNodes, int[] endNodes, int seedEdge, bool seedForward,
            int edgeIndex, bool forward, int nextNode, int targetNode, bool[] used, List<int> pathEdges, List<bool> pathForward,
            List<SmallOpenLoopCandidate> candidates, HashSet<string> candidateKeys, int[] debugCounts,
            double joinTolerance, double sizeLimit, double lengthLimit, int depth)
        {
            if (debugCounts != null) ++debugCounts[0];
            used[edgeIndex] = true;
            pathEdges.Add(edgeIndex);
            pathForward.Add(forward);

            if (nextNode == targetNode && pathEdges.Count >= 3)
            {
                if (debugCounts != null) ++debugCounts[1];
                ICurve[] loop = BuildOpenEdgeLoopCurves(openEdges, pathEdges, pathForward);
                bool connected = loop != null && CurvesConnect(loop, joinTolerance / 100.0);
                // IsSmallOpenLoop gets sizeLimit / 3.5 as wall thickness and joinTolerance / 100
                // as precision. It multiplies these back to a limit of max(sizeLimit,
                // joinTolerance), e.g. 7 for the limits above.
                bool small = connected && IsSmallOpenLoop(loop, sizeLimit / 3.5, joinTolerance / 100.0);
                if (!connected)
                {
                    if (debugCounts != null) ++debugCounts[2];
                }
                else if (!small && debugCounts != null)
                {
                    ++debugCounts[3];
                }
                if (loop != null && connected && small)
                {
                    // The key is the sorted edge set, so the same loop reached from another seed
                    // or direction is stored once, with the curves and orientation of the first
                    // path that found it.
                    string key = GetOpenEdgeLoopKey(pathEdges);
                    if (!candidateKeys.Contains(key))
                    {
                        candidateKeys.Add(key);
                        candidates.Add(new SmallOpenLoopCandidate(loop, pathEdges.ToArray(), GetCurveLoopLength(loop)));
                    }
                }
            }
            else if (pathEdges.Count < 8)
            {
                SearchSmallOpenEdgeLoops(openEdges, startNodes, endNodes, seedEdge, seedForward, nextNode, targetNode,
                    used, pathEdges, pathForward, candidates, candidateKeys, debugCounts,
                    joinTolerance, sizeLimit, lengthLimit, depth + 1);
            }

            pathForward.RemoveAt(pathForward.Count - 1);
            pathEdges.RemoveAt(pathEdges.Count - 1);
            used[edgeIndex] = false;
        }

        /// <summary>
        /// Clones each path edge's 3D curve and reverses those walked backward, so each curve
        /// starts where the previous one ended, within the node tolerance. The input edges are not
        /// modified. Mismatched lists or a missing curve return null.
        /// </summary>
        private static ICurve[] BuildOpenEdgeLoopCurves(Edge[] openEdges, List<int> pathEdges, List<bool> pathForward)
        {
            if (pathEdges == null || pathForward == null || pathEdges.Count != pathForward.Count) return null;
            ICurve[] loop = new ICurve[pathEdges.Count];
            for (int i = 0; i < pathEdges.Count; ++i)
            {
                ICurve curve = openEdges[pathEdges[i]]?.Curve3D?.Clone();
                if (curve == null) return null;
                if (!pathForward[i]) curve.Reverse();
                loop[i] = curve;
            }
            return loop;
        }

        /// <summary>
        /// The path [5, 2, 9] gives the key "2,5,9"; any order or starting edge of the same set
        /// gives the same key.
        /// </summary>
        private static string GetOpenEdgeLoopKey(List<int> pathEdges)
        {
            int[] values = pathEdges.ToArray();
            Array.Sort(values);
            return string.Join(",", values);
        }

        /// <summary>
        /// Sums the 3D lengths of the path's edges, ignoring any edge without a curve.
        /// </summary>
        private static double GetOpenLoopPathLength(Edge[] openEdges, List<int> pathEdges)
        {
            double length = 0.0;
            for (int i = 0; i < pathEdges.Count; ++i)
            {
                ICurve curve = openEdges[pathEdges[i]]?.Curve3D;
                if (curve != null) length += curve.Length;
            }
            return length;
        }

        private static double GetCurveLoopLength(ICurve[] loop)
        {
            double length = 0.0;
            if (loop == null) return length;
            for (int i = 0; i < loop.Length; ++i)
                if (loop[i] != null) length += loop[i].Length;
            return length;
        }

        /// <summary>
        /// Chains open edges greedily. Starting from each unused edge in its stored direction, it
        /// appends the unused edge whose start or end lies nearest the current end, reversed when
        /// its end is nearer. This repeats until the chain returns within joinTolerance of its
        /// start. A chain that cannot go on is dropped, but its edges stay marked used and never
        /// seed or join another loop. Only closed chains of at least three curves are returned.
        /// </summary>
        private static List<ICurve[]> GetOpenEdgeCurveLoops(Edge[] openEdges, double precision)
        {
            List<ICurve[]> loops = new List<ICurve[]>();
            bool[] used = new bool[openEdges.Length];
            double joinTolerance = Math.Max(Precision.eps, precision * 10.0);
            for (int startIndex = 0; startIndex < openEdges.Length; ++startIndex)
            {
                if (used[startIndex]) continue;
                if (openEdges[startIndex] == null || openEdges[startIndex].Curve3D == null) continue;

                List<ICurve> loop = new List<ICurve>();
                ICurve first = openEdges[startIndex].Curve3D.Clone();
                used[startIndex] = true;
                loop.Add(first);

                GeoPoint loopStart = first.StartPoint;
                GeoPoint currentEnd = first.EndPoint;
                bool closed = false;
                while (true)
                {
                    if ((currentEnd | loopStart) <= joinTolerance)
                    {
                        closed = true;
                        break;
                    }

                    int foundIndex = -1;
                    bool foundReverse = false;
                    double best = double.MaxValue;
                    for (int i = 0; i < openEdges.Length; ++i)
                    {
                        if (used[i]) continue;
                        if (openEdges[i] == null || openEdges[i].Curve3D == null) continue;

                        double dForward = currentEnd | openEdges[i].Curve3D.StartPoint;
                        // When the start and end distances are equal, the start wins because the
                        // test is strict, so the edge is taken forward.
                        if (dForward < best)
                        {
                            best = dForward;
                            foundIndex = i;
                            foundReverse = false;
                        }
                        double dReverse = currentEnd | openEdges[i].Curve3D.EndPoint;
                        if (dReverse < best)
                        {
                            best = dReverse;
                            foundIndex = i;
                            foundReverse = true;
                        }
                    }
                    if (foundIndex < 0 || best > joinTolerance) break;

                    ICurve next = openEdges[foundIndex].Curve3D.Clone();
                    if (foundReverse) next.Reverse();
                    used[foundIndex] = true;
                    loop.Add(next);
                    currentEnd = next.EndPoint;
                }

                if (closed && loop.Count >= 3) loops.Add(loop.ToArray());
            }
            return loops;
        }

        /// <summary>
        /// A loop counts as small when the box over each curve's start, midpoint and end has Size
        /// at most max(3.5 × wallThickness, 100 × precision), and no single curve is longer than
        /// that. Only three points per curve enter the box.
        /// </summary>
        private static bool IsSmallOpenLoop(ICurve[] loop, double wallThickness, double precision)
        {
            if (loop == null || loop.Length < 3) return false;

            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            double maxCurveLength = 0.0;
            for (int i = 0; i < loop.Length; ++i)
            {
                if (loop[i] == null) return false;
                extent.MinMax(loop[i].StartPoint);
                extent.MinMax(loop[i].PointAt(0.5));
                extent.MinMax(loop[i].EndPoint);
                maxCurveLength = Math.Max(maxCurveLength, loop[i].Length);
            }

            double sizeLimit = Math.Max(wallThickness * 3.5, precision * 100.0);
            if (!extent.IsEmpty && extent.Size > sizeLimit) return false;
            if (maxCurveLength > sizeLimit) return false;

            return true;
        }

        /// <summary>
        /// Fits a plane through each curve's start, midpoint and end, and fails when the result is
        /// linear, the fit error exceeds 10 × precision or the plane is invalid. The loop is tried
        /// as given, then reversed (curves in opposite order, each one reversed), so either winding
        /// can produce the face.
        /// </summary>
        private static Face MakePlanarFillFaceFromCurves(ICurve[] loop, double precision)
        {
            if (loop == null || loop.Length < 3) return null;
            List<GeoPoint> points = new List<GeoPoint>();
            for (int i = 0; i < loop.Length; ++i)
            {
                points.Add(loop[i].StartPoint);
                points.Add(loop[i].PointAt(0.5));
                points.Add(loop[i].EndPoint);
            }

            double distance;
            bool linear;
            Plane plane = Plane.FromPoints(points.ToArray(), out distance, out linear);
            if (linear || distance > precision * 10.0 || !plane.IsValid()) return null;

            Face result = MakePlanarFillFaceFromCurves(plane, loop);
            if (result != null) return result;

            ICurve[] flipped = new ICurve[loop.Length];
            for (int i = 0; i < loop.Length; ++i)
            {
                flipped[i] = loop[loop.Length - 1 - i].Clone();
                flipped[i].Reverse();
            }
            return MakePlanarFillFaceFromCurves(plane, flipped);
        }

        /// <summary>
        /// Projects each curve into the plane's uv space, joins them into one Border and makes a
        /// face with that outline and no holes. The face is kept only if it passes CheckConsistency
        /// and has no non-manifold boundary; otherwise, or on any exception, the result is null.
        /// </summary>
        private static Face MakePlanarFillFaceFromCurves(Plane plane, ICurve[] loop)
        {
            try
            {
                PlaneSurface surface = new PlaneSurface(plane);
                RalveLin.Curve2D.ICurve2D[] curve2Ds = new RalveLin.Curve2D.ICurve2D[loop.Length];
                for (int i = 0; i < loop.Length; ++i) curve2Ds[i] = surface.GetProjectedCurve(loop[i], 0.0);
                Border border = new Border(curve2Ds, true, true);
                Face resultFace = Face.MakeFace((ISurface)surface, new SimpleShape(border));
                return resultFace != null && resultFace.CheckConsistency() && !HasNonManifoldFaceBoundary(resultFace) ? resultFace : null;
            }
            catch
            {
                return null;
            }
        }
    }
}
