/*
 * Copies faces out of solids and stitches open boundary edges of a face set into shared edges; it
 * also builds a capsule outline path and emits diagnostic traces.
 * TrySharePcurveAuthoritativeOpenEdgesForIxviTo collects open edges with their pcurves and surface
 * endpoints, then pairs them by endpoint distance and by sampling both surfaces. Each accepted
 * pair goes to TrySharePcurveAuthoritativeOpenEdgePairForIxviTo. That method builds a curve whose
 * 3D and 2D parameters agree, using sampling, Gauss-Newton refinement and a 4x4 solver. It then
 * swaps the new edge into both faces, with rollback on failure, and refreshes vertex UVs. The
 * remaining methods only read topology to trace endpoint gaps and count open edges.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text.Json;
using RalveLin.GeoObject;
using System.Data.Common;
using Svg;
using RalveLin;
using System.Numerics;
using static System.Net.Mime.MediaTypeNames;
using System.Globalization;
using MathNet.Numerics.RootFinding;
using MathNet.Numerics;

namespace RalveLin
{
    /// <summary>
    /// 立体の演算
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Builds a closed stadium-shaped outline around the segment center0-center1, shifted by
        /// translate, as four curves in loop order: a straight side, an arc around the second
        /// center, the opposite straight side, then an arc around the first center. Returns null
        /// when the radius is zero or negative (within Precision.eps), so callers must handle a
        /// missing path.
        /// </summary>
        private static RalveLin.GeoObject.Path MakeCapsulePath(GeoPoint center0, GeoPoint center1, double radius, GeoVector axis, GeoVector side, GeoVector translate)
        {
            // 長さが0なら点収束。形状不定のため nullを返す。
            if (radius <= Precision.eps)
			{
				return null;
			}

            // The translation is applied to both centers before any offset, so the whole outline
            // and the arc plane move together.
            GeoPoint point0 = center0 + translate;
            GeoPoint point1 = center1 + translate;
            // Example: center0=(0,0,0), center1=(10,0,0), side=(0,1,0), radius 2, no translation
            // gives edge0=(0,2,0), edge1=(10,2,0), edge2=(10,-2,0), edge3=(0,-2,0). line0 runs
            // 0→10 on y=2 and line1 runs back 10→0 on y=-2, so with the two arcs the four pieces
            // chain end to end.
            GeoPoint edge0 = point0 + radius * side;
            GeoPoint edge1 = point1 + radius * side;
            GeoPoint edge2 = point1 - radius * side;
            GeoPoint edge3 = point0 - radius * side;
            // This plane is used only for the two arcs; it is anchored at the translated first
            // center and spanned by axis and side.
            Plane plane = new(point0, axis, side);
            RalveLin.GeoObject.Line line0 = RalveLin.GeoObject.Line.TwoPoints(edge0, edge1);
            // The two arcs use start values PI/2 and -PI/2 with the same -PI value, so each one
            // closes the gap at its own end of the capsule.
            RalveLin.GeoObject.Ellipse arc0 = MakeCapsuleArc(plane, point1, radius, Math.PI * 0.5d, -Math.PI);
            RalveLin.GeoObject.Line line1 = RalveLin.GeoObject.Line.TwoPoints(edge2, edge3);
            RalveLin.GeoObject.Ellipse arc1 = MakeCapsuleArc(plane, point0, radius, -Math.PI * 0.5d, -Math.PI);

            RalveLin.GeoObject.Path path = RalveLin.GeoObject.Path.Construct();
            // The array order line0, arc0, line1, arc1 is the traversal order of the loop;
            // reordering it would break the end-to-start chaining.
            path.Set(new ICurve[] { line0, arc0, line1, arc1 });
            path.Flatten();
            return path;
        }

        /// <summary>
        /// Appends a clone of every non-null face of every non-null shell of the solid to result,
        /// except faces that SamePlaneForIxviToChamfer matches with excludedPlane. A null result,
        /// solid or shell array makes it return without adding anything. The solid's own faces are
        /// never added, only their clones.
        /// </summary>
        private static void AddFacesExceptPlane(List<RalveLin.GeoObject.Face> result, RalveLin.GeoObject.Solid solid, Plane excludedPlane)
        {
            if (result == null || solid == null)
            {
                return;
            }

            var shells = solid.Shells;
            if (shells == null)
            {
                return;
            }

            for (int shellIndex = 0; shellIndex < shells.Length; shellIndex++)
            {
                var shell = shells[shellIndex];
                if (shell == null)
                {
                    continue;
                }

                foreach (RalveLin.GeoObject.Face face in shell.Faces)
                {
                    if (face == null)
                    {
                        continue;
                    }

                    // Faces matched with the excluded plane are dropped here, before any clone is
                    // made.
                    if (SamePlaneForIxviToChamfer(face, excludedPlane))
                    {
                        continue;
                    }

                    // A clone that does not come back as a Face is skipped rather than added as
                    // null.
                    RalveLin.GeoObject.Face clone = face.Clone() as RalveLin.GeoObject.Face;
                    if (clone != null)
                    {
                        result.Add(clone);
                    }
                }
            }
        }

        /// <summary>
        /// Same traversal as AddFacesExceptPlane, but a face is dropped when it matches any plane
        /// in excludedPlanes. A null or empty plane list excludes nothing, so every face is cloned.
        /// </summary>
        private static void AddFacesExceptPlanes(List<RalveLin.GeoObject.Face> result, RalveLin.GeoObject.Solid solid, params Plane[] excludedPlanes)
        {
            if (result == null || solid == null)
            {
                return;
            }

            var shells = solid.Shells;
            if (shells == null)
            {
                return;
            }

            for (int shellIndex = 0; shellIndex < shells.Length; shellIndex++)
            {
                var shell = shells[shellIndex];
                if (shell == null)
                {
                    continue;
                }

                foreach (RalveLin.GeoObject.Face face in shell.Faces)
                {
                    if (face == null)
                    {
                        continue;
                    }

                    bool excluded = false;
                    if (excludedPlanes != null)
                    {
                        // The scan stops at the first matching plane; a face is excluded once, no
                        // matter how many planes match it.
                        for (int planeIndex = 0; planeIndex < excludedPlanes.Length; planeIndex++)
                        {
                            if (SamePlaneForIxviToChamfer(face, excludedPlanes[planeIndex]))
                            {
                                excluded = true;
                                break;
                            }
                        }
                    }

                    if (excluded)
                    {
                        continue;
                    }

                    RalveLin.GeoObject.Face clone = face.Clone() as RalveLin.GeoObject.Face;
                    if (clone != null)
                    {
                        result.Add(clone);
                    }
                }
            }
        }

        /// <summary>
        /// Merges pairs of open boundary edges in the face list into single shared edges and
        /// returns how many pairs were merged (one per pair, not per edge). Candidates are matched
        /// greedily in list order, and each edge joins at most one pair. The faces are changed in
        /// place through TrySharePcurveAuthoritativeOpenEdgePairForIxviTo. A null or empty list
        /// returns 0.
        /// </summary>
        private static int TrySharePcurveAuthoritativeOpenEdgesForIxviTo(List<RalveLin.GeoObject.Face> faces, double tolerance, bool trace, string diagnosticName, bool requireBothFacesNonPlanar = false)
        {
            if (faces == null || faces.Count == 0)
            {
                return 0;
            }

            // Only open boundary edges are considered; a pair is promoted only
            // when both the endpoint distances and the surface samples agree.
            double relaxedTolerance = Math.Max(Math.Max(tolerance * 100.0d, Precision.eps * 10000.0d), 1.0e-7);
            // Example: tolerance 1e-6 with a smaller Precision.eps gives relaxedTolerance 1e-4 and
            // sameParameterTolerance 1e-6; tolerance 1e-3 gives relaxedTolerance 0.1 but
            // sameParameterTolerance capped at 1e-4. A negative tolerance falls to the floors of
            // both formulas.
            double sameParameterTolerance = Math.Min(Math.Max(Math.Abs(tolerance), Precision.eps), 1.0e-4);
            // The set says whether an edge's faces both belong to this list; an edge already
            // joining two listed faces is treated as closed.
            var faceSet = new HashSet<RalveLin.GeoObject.Face>();
            for (int i = 0; i < faces.Count; i++)
            {
                if (faces[i] != null)
                {
                    faceSet.Add(faces[i]);
                }
            }

            var candidates = new List<IxviToFaceEdgeRef>();
            for (int faceIndex = 0; faceIndex < faces.Count; faceIndex++)
            {
                RalveLin.GeoObject.Face face = faces[faceIndex];
                // Faces without a surface are skipped, because candidate endpoints are evaluated
                // on the face surface.
                if (face == null || face.Surface == null)
                {
                    continue;
                }

                foreach (Edge edge in face.AllEdges)
                {
                    if (edge == null || edge.Curve3D == null)
                    {
                        continue;
                    }

                    // An edge that lists neither face slot as this face is skipped, because its
                    // pcurve on this face would not be defined.
                    if (edge.PrimaryFace != face && edge.SecondaryFace != face)
                    {
                        continue;
                    }

                    // Only edges with a missing face, or with one face outside the list, go on as
                    // candidates for stitching.
                    if (edge.PrimaryFace != null && edge.SecondaryFace != null &&
                        faceSet.Contains(edge.PrimaryFace) && faceSet.Contains(edge.SecondaryFace))
                    {
                        continue;
                    }

                    RalveLin.Curve2D.ICurve2D curveOnFace = null;
                    try
                    {
                        // A pcurve that throws or is missing makes the edge unusable, since every
                        // later check evaluates the surface through it.
                        curveOnFace = edge.Curve2D(face);
                    }
                    catch
                    {
                        curveOnFace = null;
                    }

                    if (curveOnFace == null)
                    {
                        continue;
                    }

                    try
                    {
                        // Endpoints come from the pcurve on the face surface, not from Curve3D, so
                        // matching compares what each face sees. The stored pcurve is a clone, so
                        // later edits do not alter the edge.
                        candidates.Add(new IxviToFaceEdgeRef
                        {
                            Face = face,
                            Edge = edge,
                            CurveOnFace = curveOnFace.Clone(),
                            StartPoint = face.Surface.PointAt(curveOnFace.StartPoint),
                            EndPoint = face.Surface.PointAt(curveOnFace.EndPoint),
                        });
                    }
                    catch
                    {
                        // Skip candidates whose surface samples cannot be evaluated.
                    }
                }
            }

            // Edges already merged are kept here so that no edge is used in a second pair.
            var shared = new HashSet<Edge>();
            int sharedCount = 0;

            for (int i = 0; i < candidates.Count; i++)
            {
                IxviToFaceEdgeRef first = candidates[i];
                if (first == null || shared.Contains(first.Edge))
                {
                    continue;
                }

                for (int j = i + 1; j < candidates.Count; j++)
                {
                    IxviToFaceEdgeRef second = candidates[j];
                    if (second == null || shared.Contains(second.Edge))
                    {
                        continue;
                    }

                    // A pair needs two different faces and two different edge objects.
                    if (first.Face == second.Face || first.Edge == second.Edge)
                    {
                        continue;
                    }

                    // With requireBothFacesNonPlanar set, any pair that involves a planar face is
                    // left open.
                    if (requireBothFacesNonPlanar &&
                        (first.Face.Surface is PlaneSurface || second.Face.Surface is PlaneSurface))
                    {
                        continue;
                    }

                    // The | operator yields the distance between two points. Example: first runs
                    // (0,0,0)→(1,0,0) and second runs (1,0,0)→(0,0,0), so sameDistance is 2,
                    // crossedDistance is 0, and the second edge is read reversed.
                    double sameDistance = (first.StartPoint | second.StartPoint) + (first.EndPoint | second.EndPoint);
                    double crossedDistance = (first.StartPoint | second.EndPoint) + (first.EndPoint | second.StartPoint);
                    // The Precision.eps margin keeps the unreversed reading when both sums are
                    // equal.
                    bool reverseSecond = crossedDistance + Precision.eps < sameDistance;
                    double bestEndpointDistance = reverseSecond ? crossedDistance : sameDistance;
                    // The sum of both endpoint gaps, not each gap alone, must stay within
                    // relaxedTolerance.
                    if (bestEndpointDistance > relaxedTolerance)
                    {
                        continue;
                    }

                    double maxSampleDistance;
                    // Interior samples get a looser bound than the endpoints: ten times
                    // relaxedTolerance (1e-3 for 1e-4), with a floor of Precision.eps times 1e5.
                    if (!IxviToFaceEdgeRefsMatchBySurfaceSamples(first, second, reverseSecond, Math.Max(relaxedTolerance * 10.0d, Precision.eps * 100000.0d), out maxSampleDistance))
                    {
                        if (trace)
                        {
                            Console.Error.WriteLine(diagnosticName + " pcurve-authoritative candidate skipped by samples: max=" + maxSampleDistance.ToString("R"));
                        }
                        continue;
                    }

                    string reason;
                    // On success both edges are recorded and the inner loop stops, so the first
                    // candidate pairs at most once.
                    if (TrySharePcurveAuthoritativeOpenEdgePairForIxviTo(first, second, reverseSecond, relaxedTolerance, sameParameterTolerance, trace, diagnosticName, out reason))
                    {
                        shared.Add(first.Edge);
                        shared.Add(second.Edge);
                        sharedCount++;
                        break;
                    }

                    // Rejections logged here passed both the endpoint and sample checks and failed
                    // only while building or installing the shared edge.
                    if (trace && bestEndpointDistance <= relaxedTolerance)
                    {
                        Console.Error.WriteLine(diagnosticName + " pcurve-authoritative share rejected: " + reason);
                    }
                }
            }

            return sharedCount;
        }

        /// <summary>
        /// Checks that two candidate pcurves trace the same 3D path by evaluating both surfaces at
        /// five parameters across 0..1, mirroring the second parameter when reverseSecond is set.
        /// It returns false at the first sample farther apart than tolerance, or when any
        /// evaluation throws. maxDistance reports the largest gap seen, or infinity when context is
        /// missing or an evaluation fails.
        /// </summary>
        private static bool IxviToFaceEdgeRefsMatchBySurfaceSamples(IxviToFaceEdgeRef first, IxviToFaceEdgeRef second, bool reverseSecond, double tolerance, out double maxDistance)
        {
            maxDistance = double.PositiveInfinity;
            if (first == null || second == null ||
                first.Face == null || second.Face == null ||
                first.Face.Surface == null || second.Face.Surface == null ||
                first.CurveOnFace == null || second.CurveOnFace == null)
            {
                return false;
            }

            maxDistance = 0.0d;
            double[] parameters = { 0.0d, 0.25d, 0.5d, 0.75d, 1.0d };
            for (int i = 0; i < parameters.Length; i++)
            {
                try
                {
                    double t0 = parameters[i];
                    // Example: with reverseSecond, the sample at t0=0.25 on the first curve is
                    // compared with t1=0.75 on the second.
                    double t1 = reverseSecond ? 1.0d - t0 : t0;
                    GeoPoint p0 = first.Face.Surface.PointAt(first.CurveOnFace.PointAt(t0));
                    GeoPoint p1 = second.Face.Surface.PointAt(second.CurveOnFace.PointAt(t1));
                    double d = p0 | p1;
                    if (d > maxDistance)
                    {
                        maxDistance = d;
                    }

                    // The check happens after maxDistance is updated, so a rejected pair reports
                    // the gap that failed.
                    if (d > tolerance)
                    {
                        return false;
                    }
                }
                catch
                {
                    maxDistance = double.PositiveInfinity;
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Replaces two matched open edges with one new Edge bound to both faces. It builds a
        /// same-parameter 3D curve and pcurves, lets the periodic check adjust or reject them, then
        /// creates the edge with the first face as primary. The edge is swapped into both faces'
        /// boundaries and takes the first edge's vertices. It returns false with a reason whenever
        /// a step fails; the faces are unchanged unless both replacements succeed.
        /// </summary>
        private static bool TrySharePcurveAuthoritativeOpenEdgePairForIxviTo(
            IxviToFaceEdgeRef first,
            IxviToFaceEdgeRef second,
            bool reverseSecond,
            double pairTolerance,
            double sameParameterTolerance,
            bool trace,
            string diagnosticName,
            out string reason)
        {
            reason = null;
            if (first == null || second == null ||
                first.Face == null || second.Face == null ||
                first.CurveOnFace == null || second.CurveOnFace == null ||
                first.Edge == null || second.Edge == null)
            {
                reason = "missing edge context";
                return false;
            }

            // Working copies are used so that the pcurves stored in the candidates stay untouched
            // if a later step fails.
            RalveLin.Curve2D.ICurve2D firstCurve = first.CurveOnFace.Clone();
            RalveLin.Curve2D.ICurve2D secondCurve = second.CurveOnFace.Clone();
            if (firstCurve == null || secondCurve == null)
            {
                reason = "missing pcurve clone";
                return false;
            }

            if (trace)
            {
                try
                {
                    Console.Error.WriteLine(
                        diagnosticName + " pcurve-authoritative candidate first=" +
                        first.Face.Surface.GetType().Name + " firstCurve=" + firstCurve.GetType().FullName +
                        " firstUv0=(" + firstCurve.StartPoint.x.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        "," + firstCurve.StartPoint.y.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        ") firstUv1=(" + firstCurve.EndPoint.x.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        "," + firstCurve.EndPoint.y.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        ") second=" + second.Face.Surface.GetType().Name + " secondCurve=" + secondCurve.GetType().FullName +
                        " secondUv0=(" + secondCurve.StartPoint.x.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        "," + secondCurve.StartPoint.y.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        ") secondUv1=(" + secondCurve.EndPoint.x.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        "," + secondCurve.EndPoint.y.ToString("G17", System.Globalization.CultureInfo.InvariantCulture) +
                        ") reverseSecond=" + reverseSecond.ToString());
                }
                catch
                {
                    // Tracing must never affect operation execution.
                }
            }

            RalveLin.GeoObject.ICurve curve3D;
            RalveLin.Curve2D.ICurve2D adjustedFirstCurve;
            RalveLin.Curve2D.ICurve2D adjustedSecondCurve;
            string sameParameterReason;
            // The shared curve must satisfy the same-parameter condition on both faces: the 3D
            // curve and each pcurve have to reach the same point at the same parameter.
            if (!IxviToTryBuildSameParameterSharedCurveForIxviTo(
                    first.Face,
                    firstCurve,
                    second.Face,
                    secondCurve,
                    reverseSecond,
                    sameParameterTolerance,
                    out curve3D,
                    out adjustedFirstCurve,
                    out adjustedSecondCurve,
                    out sameParameterReason))
            {
                reason = sameParameterReason;
                return false;
            }

            string preventReason;
            // This step may replace curve3D and both pcurves through ref, or reject the pair;
            // later steps use whatever it leaves.
            if (!IxviToPreventPeriodicSharedCurveInflationForIxviTo(
                    first,
                    second,
                    reverseSecond,
                    sameParameterTolerance,
                    ref curve3D,
                    ref adjustedFirstCurve,
                    ref adjustedSecondCurve,
                    out preventReason))
            {
                reason = preventReason;
                return false;
            }

            firstCurve = adjustedFirstCurve;
            secondCurve = adjustedSecondCurve;

            bool firstForward = true;
            bool secondForward = true;
            // The second face uses its pcurve in its original direction, so when the pair was
            // matched reversed, the edge runs backward on that face.
            if (reverseSecond)
            {
                secondForward = false;
            }

            Edge shared = new Edge(first.Face, curve3D);
            // The primary slot gets a further clone of the first pcurve, while the secondary slot
            // takes the adjusted second pcurve as is.
            shared.SetPrimary(first.Face, firstCurve.Clone(), firstForward);
            shared.SetSecondary(second.Face, secondCurve, secondForward);

            Vertex sharedVertex1 = null;
            Vertex sharedVertex2 = null;
            // The first edge's vertices are taken in the first face's orientation, matching the
            // forward primary pcurve. A lookup failure falls back to a new vertex at the curve
            // end. The second edge's vertices are not reused.
            try { sharedVertex1 = first.Edge.StartVertex(first.Face); } catch { sharedVertex1 = null; }
            try { sharedVertex2 = first.Edge.EndVertex(first.Face); } catch { sharedVertex2 = null; }

            // Reuse the endpoint vertices of the first edge; create new ones
            // from the shared curve where they are not available.
            shared.Vertex1 = sharedVertex1 ?? new Vertex(curve3D.StartPoint);
            shared.Vertex2 = sharedVertex2 ?? new Vertex(curve3D.EndPoint);

            if (trace)
            {
                try
                {
                    Console.Error.WriteLine(
                        diagnosticName + " pcurve-authoritative vertices first=" +
                        first.Face.Surface.GetType().Name +
                        " second=" + second.Face.Surface.GetType().Name +
                        " c0v1=" + (curve3D.StartPoint | shared.Vertex1.Position).ToString("G17") +
                        " c1v2=" + (curve3D.EndPoint | shared.Vertex2.Position).ToString("G17") +
                        " c0v2=" + (curve3D.StartPoint | shared.Vertex2.Position).ToString("G17") +
                        " c1v1=" + (curve3D.EndPoint | shared.Vertex1.Position).ToString("G17"));
                }
                catch
                {
                    // Tracing must never affect operation execution.
                }
            }

            // Both faces must accept the new edge. If only one replacement succeeds, it is
            // undone, the method returns false, and both faces keep their old edges.
            bool replacedFirst = first.Face.IxviToReplaceBoundaryEdgeReference(first.Edge, shared);
            bool replacedSecond = second.Face.IxviToReplaceBoundaryEdgeReference(second.Edge, shared);
            if (!replacedFirst || !replacedSecond)
            {
                if (replacedFirst)
                {
                    // Rollback calls the same replacement with the arguments swapped, putting the
                    // original edge back in place of the shared one.
                    first.Face.IxviToReplaceBoundaryEdgeReference(shared, first.Edge);
                }
                if (replacedSecond)
                {
                    second.Face.IxviToReplaceBoundaryEdgeReference(shared, second.Edge);
                }
                reason = "boundary reference replacement failed";
                return false;
            }

            // After both boundary references are replaced, re-orient the shared
            // edge and refresh the vertex UV positions from its pcurves.
            IxviToEnsureOrientedSharedEdge(shared, second.Face);
            // This runs after the orientation fix so the UVs are read from the final pcurves and
            // direction flags.
            IxviToRefreshSharedEdgeVertexUvFromPCurves(shared);

            // The old edges are detached from their vertices only after both faces accept the
            // shared edge, so a failed attempt leaves vertex edge lists intact. Errors here, such
            // as a null vertex, are ignored.
            try { first.Edge.Vertex1.RemoveEdge(first.Edge); } catch { }
            try { first.Edge.Vertex2.RemoveEdge(first.Edge); } catch { }
            try { second.Edge.Vertex1.RemoveEdge(second.Edge); } catch { }
            try { second.Edge.Vertex2.RemoveEdge(second.Edge); } catch { }

            if (trace)
            {
                Console.Error.WriteLine(
                    diagnosticName + " pcurve-authoritative shared " +
                    first.Face.Surface.GetType().Name + " <-> " + second.Face.Surface.GetType().Name +
                    " curve=" + curve3D.GetType().Name +
                    " sameTol=" + sameParameterTolerance.ToString("R") +
                    " pairTol=" + pairTolerance.ToString("R") +
                    " reverseSecond=" + reverseSecond.ToString());
            }

            return true;
        }

        /// <summary>
        /// Records both endpoint vertices' UV positions on the primary and the secondary face.
        /// Edges missing either vertex are left unchanged.
        /// </summary>
        private static void IxviToRefreshSharedEdgeVertexUvFromPCurves(Edge edge)
        {
            if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null)
            {
                return;
            }

            IxviToRefreshEdgeVertexUvFromPCurve(edge, edge.PrimaryFace);
            IxviToRefreshEdgeVertexUvFromPCurve(edge, edge.SecondaryFace);
        }

        /// <summary>
        /// Stores on each vertex its UV position on the given face, taken from the ends of the
        /// edge's pcurve there. When the edge runs backward on the face, the pcurve start belongs
        /// to Vertex2 and the end to Vertex1. A missing pcurve leaves the vertices unchanged, and a
        /// failing Forward lookup is treated as forward.
        /// </summary>
        private static void IxviToRefreshEdgeVertexUvFromPCurve(Edge edge, RalveLin.GeoObject.Face face)
        {
            if (edge == null || face == null)
            {
                return;
            }

            RalveLin.Curve2D.ICurve2D curveOnFace = null;
            try
            {
                curveOnFace = edge.Curve2D(face);
            }
            catch
            {
                curveOnFace = null;
            }

            if (curveOnFace == null)
            {
                return;
            }

            bool forward = true;
            try
            {
                forward = edge.Forward(face);
            }
            catch
            {
                forward = true;
            }

            try
            {
                if (forward)
                {
                    edge.Vertex1.AddPositionOnFace(face, curveOnFace.StartPoint);
                    edge.Vertex2.AddPositionOnFace(face, curveOnFace.EndPoint);
                }
                else
                {
                    edge.Vertex2.AddPositionOnFace(face, curveOnFace.StartPoint);
                    edge.Vertex1.AddPositionOnFace(face, curveOnFace.EndPoint);
                }
            }
            catch
            {
                // UV metadata is advisory; leaving the existing value is safer
                // than aborting the boolean pass here.
            }
        }

        /// <summary>
        /// Produces a 3D curve and two pcurves that share one parameterization, for an edge bounded
        /// by two faces. The two pcurves are sampled in step. If every sample already agrees and
        /// none needed refinement, the original pcurves are kept with a SurfaceCurve on the first
        /// surface. Otherwise an InterpolatedDualSurfaceCurve is fitted through the sampled and
        /// refined points. On success the second pcurve keeps its original direction on both paths.
        /// </summary>
        private static bool IxviToTryBuildSameParameterSharedCurveForIxviTo(
            RalveLin.GeoObject.Face firstFace,
            RalveLin.Curve2D.ICurve2D curveOnFirst,
            RalveLin.GeoObject.Face secondFace,
            RalveLin.Curve2D.ICurve2D curveOnSecond,
            bool reverseSecond,
            double sameParameterTolerance,
            out RalveLin.GeoObject.ICurve curve3D,
            out RalveLin.Curve2D.ICurve2D sameParameterOnFirst,
            out RalveLin.Curve2D.ICurve2D sameParameterOnSecond,
            out string reason)
        {
            curve3D = null;
            sameParameterOnFirst = null;
            sameParameterOnSecond = null;
            reason = null;

            if (firstFace == null || firstFace.Surface == null ||
                secondFace == null || secondFace.Surface == null ||
                curveOnFirst == null || curveOnSecond == null)
            {
                reason = "missing SameParameter pcurve context";
                return false;
            }

            // The floor is 1e-4. With the caller's value already capped at 1e-4, this resolves to
            // exactly 1e-4 on that path.
            double resolvedTolerance = Math.Max(Math.Abs(sameParameterTolerance), 1.0e-4);
            List<GeoPoint> relatedPoints;
            List<GeoPoint2D> firstUvs;
            List<GeoPoint2D> secondUvs;
            double maxPairGap;
            bool adjustedPcurves;
            if (!IxviToSamplePcurvePairForIxviTo(
                    firstFace,
                    curveOnFirst,
                    secondFace,
                    curveOnSecond,
                    reverseSecond,
                    resolvedTolerance,
                    out relatedPoints,
                    out firstUvs,
                    out secondUvs,
                    out maxPairGap,
                    out adjustedPcurves,
                    out reason))
            {
                return false;
            }

            if (maxPairGap <= resolvedTolerance && !adjustedPcurves)
            {
                // The 3D curve is defined through the first face's surface and pcurve, so the two
                // agree in parameter by construction.
                curve3D = new SurfaceCurve(firstFace.Surface, curveOnFirst.Clone());
                sameParameterOnFirst = curveOnFirst.Clone();
                sameParameterOnSecond = curveOnSecond.Clone();
                return true;
            }

            try
            {
                InterpolatedDualSurfaceCurve shared = new InterpolatedDualSurfaceCurve(
                    firstFace.Surface,
                    firstFace.Domain,
                    secondFace.Surface,
                    secondFace.Domain,
                    relatedPoints,
                    firstUvs,
                    secondUvs,
                    false);

                // The dual curve's pcurves both follow the first curve's direction, since the
                // second UVs were sampled in mirrored order when reversed.
                RalveLin.Curve2D.ICurve2D onFirst = shared.CurveOnSurface1;
                RalveLin.Curve2D.ICurve2D onSecond = shared.CurveOnSurface2;
                if (onFirst == null || onSecond == null)
                {
                    reason = "dual SameParameter curve returned missing pcurves";
                    return false;
                }

                sameParameterOnFirst = onFirst.Clone();
                // Reversing restores the second pcurve to its own original direction, which
                // matches secondForward=false in the caller.
                sameParameterOnSecond = reverseSecond ? onSecond.CloneReverse(true) : onSecond.Clone();
                curve3D = new SurfaceCurve(firstFace.Surface, sameParameterOnFirst.Clone());
                return true;
            }
            catch (Exception ex)
            {
                // Any exception from fitting becomes a failure reason instead of escaping into the
                // sharing loop.
                reason = "dual SameParameter curve failed: " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Walks both pcurves in step at seven evenly spaced parameters and records, for each
        /// sample, a 3D point and the UV on each face. It refines any sample whose surface points
        /// are farther apart than the tolerance. Any failed refinement or exception fails the whole
        /// sampling with a reason. maxPairGap is the largest gap after refinement, and
        /// adjustedPcurves says whether any UV was moved.
        /// </summary>
        private static bool IxviToSamplePcurvePairForIxviTo(
            RalveLin.GeoObject.Face firstFace,
            RalveLin.Curve2D.ICurve2D curveOnFirst,
            RalveLin.GeoObject.Face secondFace,
            RalveLin.Curve2D.ICurve2D curveOnSecond,
            bool reverseSecond,
            double sameParameterTolerance,
            out List<GeoPoint> averagedPoints,
            out List<GeoPoint2D> firstUvs,
            out List<GeoPoint2D> secondUvs,
            out double maxPairGap,
            out bool adjustedPcurves,
            out string reason)
        {
            averagedPoints = new List<GeoPoint>();
            firstUvs = new List<GeoPoint2D>();
            secondUvs = new List<GeoPoint2D>();
            maxPairGap = double.PositiveInfinity;
            adjustedPcurves = false;
            reason = null;

            if (firstFace == null || firstFace.Surface == null ||
                secondFace == null || secondFace.Surface == null ||
                curveOnFirst == null || curveOnSecond == null)
            {
                reason = "missing pcurve pair sample context";
                return false;
            }

            maxPairGap = 0.0d;
            try
            {
                const int sampleCount = 7;
                for (int i = 0; i < sampleCount; i++)
                {
                    // Example: i=2 gives t=1/3; with reverseSecond, the second pcurve is read at
                    // 2/3.
                    double t = i / (double)(sampleCount - 1);
                    double secondParameter = reverseSecond ? 1.0d - t : t;
                    GeoPoint2D firstUv = curveOnFirst.PointAt(t);
                    GeoPoint2D secondUv = curveOnSecond.PointAt(secondParameter);
                    GeoPoint p0 = firstFace.Surface.PointAt(firstUv);
                    GeoPoint p1 = secondFace.Surface.PointAt(secondUv);
                    double gap = p0 | p1;
                    if (gap > sameParameterTolerance)
                    {
                        GeoPoint refinedPoint;
                        double refinedGap;
                        // Refinement moves both UVs at once so that the two surfaces meet. The
                        // refined UVs replace the sampled ones, so they no longer lie on the
                        // original pcurves.
                        if (!IxviToTryRefineSurfacePairSampleForIxviTo(
                                firstFace.Surface,
                                secondFace.Surface,
                                ref firstUv,
                                ref secondUv,
                                sameParameterTolerance,
                                out refinedPoint,
                                out refinedGap))
                        {
                            reason = "surface pair SameParameter refinement failed gap=" + gap.ToString("R");
                            return false;
                        }
                        // A refined sample uses the single refined point for both sides, so its
                        // recorded gap is the gap left after refinement.
                        p0 = refinedPoint;
                        p1 = refinedPoint;
                        gap = refinedGap;
                        adjustedPcurves = true;
                    }

                    if (gap > maxPairGap)
                    {
                        maxPairGap = gap;
                    }

                    // The stored point is built from the two surface points with the two-point
                    // GeoPoint constructor.
                    averagedPoints.Add(new GeoPoint(p0, p1));
                    firstUvs.Add(firstUv);
                    secondUvs.Add(secondUv);
                }
            }
            catch (Exception ex)
            {
                reason = "pcurve pair sample failed: " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }

            // A full loop always records seven samples, so this is true whenever sampling
            // completes.
            return averagedPoints.Count >= 2;
        }

        /// <summary>
        /// Moves a UV pair on two surfaces toward a common 3D point with damped Gauss-Newton steps.
        /// The unknowns are (u0,v0,u1,v1) and the residual is S0(u0,v0)-S1(u1,v1). It stops after
        /// 12 iterations, on a failed evaluation or solve, or when no backtracked step lowers the
        /// gap. On every exit the ref UVs are set to the best pair seen, and it returns whether
        /// that best gap met the tolerance.
        /// </summary>
        private static bool IxviToTryRefineSurfacePairSampleForIxviTo(
            RalveLin.GeoObject.ISurface firstSurface,
            RalveLin.GeoObject.ISurface secondSurface,
            ref GeoPoint2D firstUv,
            ref GeoPoint2D secondUv,
            double tolerance,
            out GeoPoint point,
            out double gap)
        {
            point = GeoPoint.Origin;
            gap = double.PositiveInfinity;
            if (firstSurface == null || secondSurface == null)
            {
                return false;
            }

            GeoPoint2D bestFirstUv = firstUv;
            GeoPoint2D bestSecondUv = secondUv;
            GeoPoint bestPoint = GeoPoint.Origin;
            double bestGap = double.PositiveInfinity;
            // The tolerance never goes below 1e-7, so a zero or negative value cannot make
            // convergence impossible.
            double resolvedTolerance = Math.Max(Math.Abs(tolerance), 1.0e-7);

            for (int iteration = 0; iteration < 12; iteration++)
            {
                GeoPoint p0;
                GeoPoint p1;
                GeoVector d0u;
                GeoVector d0v;
                GeoVector d1u;
                GeoVector d1v;
                if (!IxviToEvaluateSurfacePairForIxviTo(firstSurface, secondSurface, firstUv, secondUv, out p0, out p1, out d0u, out d0v, out d1u, out d1v))
                {
                    break;
                }

                GeoVector gapVector = p0 - p1;
                double gapLength = gapVector.Length;
                // The best state is kept across iterations, so a later bad step cannot worsen the
                // returned UVs. A step accepted in the last iteration is not evaluated again, so
                // it cannot become the best.
                if (gapLength < bestGap)
                {
                    bestGap = gapLength;
                    bestFirstUv = firstUv;
                    bestSecondUv = secondUv;
                    bestPoint = new GeoPoint(p0, p1);
                }

                if (gapLength <= resolvedTolerance)
                {
                    firstUv = bestFirstUv;
                    secondUv = bestSecondUv;
                    point = bestPoint;
                    gap = bestGap;
                    return true;
                }

                // These are the Jacobian columns of the residual; the second surface's derivatives
                // are negated because its point is subtracted.
                GeoVector[] partials = { d0u, d0v, -d1u, -d1v };
                double[,] matrix = new double[4, 4];
                double[] rhs = new double[4];
                double maxDiagonal = 0.0d;
                for (int i = 0; i < 4; i++)
                {
                    // The product of two GeoVectors is used as a dot product here, giving the
                    // normal equations (JᵀJ)·step = -Jᵀ·gap.
                    rhs[i] = -(partials[i] * gapVector);
                    for (int j = 0; j < 4; j++)
                    {
                        matrix[i, j] = partials[i] * partials[j];
                    }
                    if (matrix[i, i] > maxDiagonal)
                    {
                        maxDiagonal = matrix[i, i];
                    }
                }

                // The small ridge keeps the system solvable when the columns are dependent, for
                // example at tangent surfaces or a degenerate parameter point. Example:
                // maxDiagonal 4 gives ridge 4e-10; all-zero derivatives give the floor 1e-12.
                double ridge = Math.Max(maxDiagonal * 1.0e-10, 1.0e-12);
                for (int i = 0; i < 4; i++)
                {
                    matrix[i, i] += ridge;
                }

                double[] step;
                if (!IxviToSolve4x4ForIxviTo(matrix, rhs, out step))
                {
                    break;
                }

                double alpha = 1.0d;
                bool improved = false;
                // Step lengths 1, 1/2, … down to 1/128 are tried, and the first that strictly
                // lowers the gap is taken.
                for (int backtrack = 0; backtrack < 8; backtrack++)
                {
                    GeoPoint2D candidateFirstUv = new GeoPoint2D(firstUv.x + alpha * step[0], firstUv.y + alpha * step[1]);
                    GeoPoint2D candidateSecondUv = new GeoPoint2D(secondUv.x + alpha * step[2], secondUv.y + alpha * step[3]);
                    GeoPoint q0;
                    GeoPoint q1;
                    GeoVector cd0u;
                    GeoVector cd0v;
                    GeoVector cd1u;
                    GeoVector cd1v;
                    if (IxviToEvaluateSurfacePairForIxviTo(
                            firstSurface,
                            secondSurface,
                            candidateFirstUv,
                            candidateSecondUv,
                            out q0,
                            out q1,
                            out cd0u,
                            out cd0v,
                            out cd1u,
                            out cd1v))
                    {
                        double candidateGap = q0 | q1;
                        if (candidateGap < gapLength)
                        {
                            firstUv = candidateFirstUv;
                            secondUv = candidateSecondUv;
                            improved = true;
                            break;
                        }
                    }
                    alpha *= 0.5d;
                }

                if (!improved)
                {
                    break;
                }
            }

            firstUv = bestFirstUv;
            secondUv = bestSecondUv;
            point = bestPoint;
            gap = bestGap;
            return bestGap <= resolvedTolerance;
        }

        /// <summary>
        /// Evaluates the point and both partial derivatives of each surface at the given UVs. It
        /// reports false when a derivative is invalid or evaluation throws; in that case the
        /// outputs may hold values from the first surface or the defaults.
        /// </summary>
        private static bool IxviToEvaluateSurfacePairForIxviTo(
            RalveLin.GeoObject.ISurface firstSurface,
            RalveLin.GeoObject.ISurface secondSurface,
            GeoPoint2D firstUv,
            GeoPoint2D secondUv,
            out GeoPoint firstPoint,
            out GeoPoint secondPoint,
            out GeoVector firstDu,
            out GeoVector firstDv,
            out GeoVector secondDu,
            out GeoVector secondDv)
        {
            firstPoint = GeoPoint.Origin;
            secondPoint = GeoPoint.Origin;
            firstDu = GeoVector.NullVector;
            firstDv = GeoVector.NullVector;
            secondDu = GeoVector.NullVector;
            secondDv = GeoVector.NullVector;
            try
            {
                firstSurface.DerivationAt(firstUv, out firstPoint, out firstDu, out firstDv);
                secondSurface.DerivationAt(secondUv, out secondPoint, out secondDu, out secondDv);
                return firstDu.IsValid() && firstDv.IsValid() && secondDu.IsValid() && secondDv.IsValid();
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Solves a 4x4 linear system by Gauss-Jordan elimination with partial pivoting on an
        /// augmented 4x5 matrix. It returns false when the input shape is wrong or a pivot is below
        /// 1e-30; result then stays all zeros. The inputs are not modified.
        /// </summary>
        private static bool IxviToSolve4x4ForIxviTo(double[,] matrix, double[] rhs, out double[] result)
        {
            result = new double[4];
            if (matrix == null || rhs == null ||
                matrix.GetLength(0) != 4 || matrix.GetLength(1) != 4 || rhs.Length != 4)
            {
                return false;
            }

            double[,] augmented = new double[4, 5];
            for (int i = 0; i < 4; i++)
            {
                for (int j = 0; j < 4; j++)
                {
                    augmented[i, j] = matrix[i, j];
                }
                augmented[i, 4] = rhs[i];
            }

            for (int pivotIndex = 0; pivotIndex < 4; pivotIndex++)
            {
                int pivotRow = pivotIndex;
                double pivotAbs = Math.Abs(augmented[pivotIndex, pivotIndex]);
                for (int row = pivotIndex + 1; row < 4; row++)
                {
                    double abs = Math.Abs(augmented[row, pivotIndex]);
                    if (abs > pivotAbs)
                    {
                        pivotAbs = abs;
                        pivotRow = row;
                    }
                }

                if (pivotAbs < 1.0e-30)
                {
                    return false;
                }

                if (pivotRow != pivotIndex)
                {
                    // Columns left of pivotIndex are already zero in both rows, so swapping from
                    // pivotIndex onward is enough.
                    for (int col = pivotIndex; col < 5; col++)
                    {
                        double tmp = augmented[pivotIndex, col];
                        augmented[pivotIndex, col] = augmented[pivotRow, col];
                        augmented[pivotRow, col] = tmp;
                    }
                }

                double pivot = augmented[pivotIndex, pivotIndex];
                // Normalizing the pivot row to 1 and clearing the column in every other row leaves
                // an identity on the left. Example: diagonal entries 2 with right-hand side 4 end
                // as 1 and 2.
                for (int col = pivotIndex; col < 5; col++)
                {
                    augmented[pivotIndex, col] /= pivot;
                }

                for (int row = 0; row < 4; row++)
                {
                    if (row == pivotIndex)
                    {
                        continue;
                    }

                    double factor = augmented[row, pivotIndex];
                    if (Math.Abs(factor) < 1.0e-30)
                    {
                        continue;
                    }

                    for (int col = pivotIndex; col < 5; col++)
                    {
                        augmented[row, col] -= factor * augmented[pivotIndex, col];
                    }
                }
            }

            // After full elimination the last column holds the solution directly, with no back
            // substitution.
            for (int i = 0; i < 4; i++)
            {
                result[i] = augmented[i, 4];
            }
            return true;
        }

        /// <summary>
        /// Writes one error-stream line per outline edge of a face after sharing. The line compares
        /// the pcurve ends mapped through the surface, and the Curve3D ends in the face's
        /// direction, against the edge's start and end vertices. Missing pieces show as the origin
        /// or as infinite gaps. An exception on one edge is logged and the loop moves on; the face
        /// is only read.
        /// </summary>
        private static void IxviToTraceFaceEdgeEndpointStateForIxviTo(
            RalveLin.GeoObject.Face face,
            int faceIndex,
            string diagnosticName)
        {
            if (face == null)
            {
                return;
            }

            Edge[] edges = null;
            try
            {
                // Only outline edges are traced, and a failure to read them ends the trace
                // silently.
                edges = face.OutlineEdges;
            }
            catch
            {
                edges = null;
            }

            if (edges == null)
            {
                return;
            }

            for (int edgeIndex = 0; edgeIndex < edges.Length; edgeIndex++)
            {
                Edge edge = edges[edgeIndex];
                if (edge == null)
                {
                    continue;
                }

                try
                {
                    RalveLin.Curve2D.ICurve2D pc = edge.Curve2D(face);
                    Vertex sv = edge.StartVertex(face);
                    Vertex ev = edge.EndVertex(face);
                    GeoPoint pcStart = pc == null ? GeoPoint.Origin : face.Surface.PointAt(pc.StartPoint);
                    GeoPoint pcEnd = pc == null ? GeoPoint.Origin : face.Surface.PointAt(pc.EndPoint);
                    // Curve ends are swapped when the edge runs backward on this face, so cvStart
                    // should match the start vertex for the face.
                    GeoPoint cvStart = edge.Curve3D == null ? GeoPoint.Origin : (edge.Forward(face) ? edge.Curve3D.StartPoint : edge.Curve3D.EndPoint);
                    GeoPoint cvEnd = edge.Curve3D == null ? GeoPoint.Origin : (edge.Forward(face) ? edge.Curve3D.EndPoint : edge.Curve3D.StartPoint);
                    double pcSvGap = sv == null ? double.PositiveInfinity : (pcStart | sv.Position);
                    double pcEvGap = ev == null ? double.PositiveInfinity : (pcEnd | ev.Position);
                    double cvSvGap = sv == null || edge.Curve3D == null ? double.PositiveInfinity : (cvStart | sv.Position);
                    double cvEvGap = ev == null || edge.Curve3D == null ? double.PositiveInfinity : (cvEnd | ev.Position);

                    System.Console.Error.WriteLine(
                        diagnosticName + " post-share face[" + faceIndex.ToString() + "].edge[" + edgeIndex.ToString() + "]" +
                        " face=" + (face.Surface == null ? "null" : face.Surface.GetType().Name) +
                        " primary=" + (edge.PrimaryFace == null || edge.PrimaryFace.Surface == null ? "null" : edge.PrimaryFace.Surface.GetType().Name) +
                        " secondary=" + (edge.SecondaryFace == null || edge.SecondaryFace.Surface == null ? "null" : edge.SecondaryFace.Surface.GetType().Name) +
                        " edgeCurve=" + (edge.Curve3D == null ? "null" : edge.Curve3D.GetType().Name) +
                        " forward=" + edge.Forward(face).ToString() +
                        " pcStart=" + IxviToFormatPointForTrace(pcStart) +
                        " pcEnd=" + IxviToFormatPointForTrace(pcEnd) +
                        " cvStart=" + IxviToFormatPointForTrace(cvStart) +
                        " cvEnd=" + IxviToFormatPointForTrace(cvEnd) +
                        " sv=" + (sv == null ? "null" : IxviToFormatPointForTrace(sv.Position)) +
                        " ev=" + (ev == null ? "null" : IxviToFormatPointForTrace(ev.Position)) +
                        " pcSvGap=" + pcSvGap.ToString("R") +
                        " pcEvGap=" + pcEvGap.ToString("R") +
                        " cvSvGap=" + cvSvGap.ToString("R") +
                        " cvEvGap=" + cvEvGap.ToString("R"));
                }
                catch (Exception ex)
                {
                    System.Console.Error.WriteLine(
                        diagnosticName + " post-share face[" + faceIndex.ToString() + "].edge[" + edgeIndex.ToString() + "]" +
                        " trace failed " + ex.GetType().Name + ": " + ex.Message);
                }
            }
        }

        /// <summary>
        /// The "R" format and invariant culture give round-trippable coordinates with a decimal
        /// point regardless of the system locale.
        /// </summary>
        private static string IxviToFormatPointForTrace(GeoPoint point)
        {
            return "(" +
                point.x.ToString("R", CultureInfo.InvariantCulture) + "," +
                point.y.ToString("R", CultureInfo.InvariantCulture) + "," +
                point.z.ToString("R", CultureInfo.InvariantCulture) + ")";
        }

        /// <summary>
        /// Counts open-edge conditions across the distinct edges of the faces without changing
        /// them. An edge with no secondary face counts once as secondaryMissing. Otherwise it adds
        /// one for each of its faces that is outside the array, so one edge can add two. The return
        /// value is the sum of the three out counters.
        /// </summary>
        private static int CountOpenEdgesNonMutatingForIxviTo(RalveLin.GeoObject.Face[] faces, out int secondaryMissing, out int primaryOutside, out int secondaryOutside)
        {
            secondaryMissing = 0;
            primaryOutside = 0;
            secondaryOutside = 0;
            if (faces == null || faces.Length == 0)
            {
                return 0;
            }

            HashSet<RalveLin.GeoObject.Face> faceSet =
                new HashSet<RalveLin.GeoObject.Face>(faces);
            // Collecting edges in a set ensures that an edge reached from both of its faces is
            // counted once.
            HashSet<Edge> edges = new HashSet<Edge>();
            for (int i = 0; i < faces.Length; i++)
            {
                RalveLin.GeoObject.Face face = faces[i];
                if (face == null)
                {
                    continue;
                }

                try
                {
                    foreach (Edge edge in face.AllEdges)
                    {
                        if (edge != null)
                        {
                            edges.Add(edge);
                        }
                    }
                }
                catch
                {
                    // Ignore malformed faces while tracing a candidate result.
                }
            }

            int result = 0;
            foreach (Edge edge in edges)
            {
                if (edge.SecondaryFace == null)
                {
                    secondaryMissing++;
                    result++;
                    continue;
                }

                // Example: an edge whose primary face is in the array and whose secondary face
                // belongs to another solid adds 1 to secondaryOutside and 1 to the result.
                if (!faceSet.Contains(edge.PrimaryFace))
                {
                    primaryOutside++;
                    result++;
                }

                if (!faceSet.Contains(edge.SecondaryFace))
                {
                    secondaryOutside++;
                    result++;
                }
            }

            return result;
        }
    }
}
