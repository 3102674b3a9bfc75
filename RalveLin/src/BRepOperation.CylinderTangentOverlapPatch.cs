/*
 * Repairs and rounds B-rep shells through nested helper classes of BRepOperation. kh.fsl closes an
 * open shell. It chains the open edges into one loop, checks that they lie on a support face and
 * on one of the end cylinders, and cuts a patch face from that cylinder. fsm installs the open
 * edges on the patch and reports pcurve orientations. fsl flips the patch until every edge runs
 * opposite to its source face, then sews it in. kx, ky, la, lb, lc and le hold shared state for
 * edge-rounding paths: tracing, edge and face predicates, arc construction, closed-chain search,
 * parameter-space loop building, and checks on a finished candidate shell.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class kh
        {

            /// <summary>
            /// Tries to close the shell's open loop with a single cylindrical patch. The patch is
            /// built and oriented first, and each open edge is then shared with its matching patch
            /// edge. Returns true and replaces shell only when every step succeeds. Any failed step
            /// traces a reason and returns false, leaving shell unchanged.
            /// </summary>
            internal bool fsl(ref Shell shell)
            {
                // Scope holds the ordered open edges, the patch face and the patch tolerance. It
                // is passed by ref to fsm, which reads all three.
                OpenPatchBoundaryScope a = default;

                Edge[] openEdges = shell?.OpenEdges;
                // Acceptance is the largest of the exact boundary tolerance, 100 times precision
                // and 1e-5. For example, with precision 1e-8 the middle term is 1e-6, so the floor
                // of 1e-5 wins unless exactBoundaryTolerance is larger.
                double boundaryAcceptance = Math.Max(
                    exactBoundaryTolerance,
                    Math.Max(precision * 100.0, 1.0e-5));
                // Open edges must form one ordered chain before any surface is tested. A null
                // shell is traced with count 0.
                if (!TryChainOpenEdges(openEdges, boundaryAcceptance, out a.orderedOpenEdges))
                {
                    TraceTwoExistingEnds("tangent-overlap reject: open loop ordering count=" +
                        (openEdges != null ? openEdges.Length : 0).ToString());
                    return false;
                }

                Face supportFace = null;
                // Candidates are tried in order, plane first. The first face whose surface lies
                // within acceptance of every open edge is used. A null face or a face without a
                // surface is skipped because matches starts false.
                Face[] supportCandidates = new Face[] { planeFace, extrusionFace };
                for (int i = 0; i < supportCandidates.Length; ++i)
                {
                    Face candidate = supportCandidates[i];
                    bool matches = candidate?.Surface != null;
                    for (int j = 0; matches && j < a.orderedOpenEdges.Count; ++j)
                        matches = SampledSurfaceDistance(a.orderedOpenEdges[j].Curve3D, candidate.Surface) <=
                            boundaryAcceptance;
                    if (matches)
                    {
                        supportFace = candidate;
                        break;
                    }
                }
                if (supportFace == null)
                {
                    TraceTwoExistingEnds("tangent-overlap reject: no common support surface");
                    return false;
                }

                Face cylinderFace = null;
                // Same test over the end cylinders: the first cylinder that carries every open
                // edge within acceptance becomes the surface the patch is cut from.
                for (int c = 0; c < endCylinders.Length; ++c)
                {
                    Face candidate = endCylinders[c];
                    bool matches = candidate?.Surface != null;
                    for (int j = 0; matches && j < a.orderedOpenEdges.Count; ++j)
                        matches = SampledSurfaceDistance(a.orderedOpenEdges[j].Curve3D, candidate.Surface) <=
                            boundaryAcceptance;
                    if (matches)
                    {
                        cylinderFace = candidate;
                        break;
                    }
                }
                if (cylinderFace == null)
                {
                    TraceTwoExistingEnds("tangent-overlap reject: no coincident cylinder");
                    return false;
                }

                Face originalCylinder = cylinderFace;
                // Patch tolerance scales with radius, capped at 1e-5 and floored at 1000 times
                // eps. Radius 0.1 gives 2e-6, while radius 10 gives 2e-4, which is capped to 1e-5.
                a.patchBoundaryTolerance = Math.Max(
                    Precision.eps * 1000.0,
                    Math.Min(Math.Abs(radius) * 2.0e-5, 1.0e-5));
                ICurve[] boundaryCurves = new ICurve[a.orderedOpenEdges.Count];
                for (int i = 0; i < a.orderedOpenEdges.Count; ++i)
                    boundaryCurves[i] = a.orderedOpenEdges[i].Curve3D;

                // The patch outline is cut from the cylinder by the open edges' 3D curves, in
                // chain order.
                SimpleShape patchShape = MakeProjectedCutShape(
                    originalCylinder,
                    boundaryCurves);
                if (patchShape == null)
                {
                    TraceTwoExistingEnds("tangent-overlap reject: patch shape");
                    return false;
                }

                // The patch gets a clone of the cylinder surface, so reversing its orientation
                // below is done on the patch face rather than through the original cylinder face.
                a.patchFace = Face.MakeFace(originalCylinder.Surface.Clone(), patchShape);
                if (a.patchFace == null)
                {
                    TraceTwoExistingEnds("tangent-overlap reject: patch face");
                    return false;
                }
                a.patchFace.CopyAttributes(originalCylinder);

                Edge[] patchEdges;
                Face[] patchFaces;
                bool[] sameOrientations;

                // First pass installs the open edges on the patch and reports, per edge, whether
                // the patch pcurve runs the same way as the source pcurve.
                if (!fsm(out patchEdges, out patchFaces, out sameOrientations, ref a))
                {
                    TraceTwoExistingEnds("tangent-overlap reject: prepare patch boundaries");
                    return false;
                }

                // Both flags start true and each edge clears one of them, so after the loop at
                // most one can still be true for a non-empty edge list.
                bool allSame = true;
                bool allOpposite = true;
                for (int i = 0; i < sameOrientations.Length; ++i)
                {
                    allSame &= sameOrientations[i];
                    allOpposite &= !sameOrientations[i];
                }
                // A mix means the patch cannot be made to use every edge opposite to its source
                // face by a single flip, so it is rejected.
                if (!allSame && !allOpposite)
                {
                    TraceTwoExistingEnds("tangent-overlap reject: mixed boundary orientations");
                    return false;
                }

                // Two faces that share an edge must traverse it in opposite directions. If all
                // agree, the patch is reversed, its boundaries are rebuilt, and every edge must
                // now be opposite or the repair fails.
                if (allSame)
                {
                    a.patchFace.ReverseOrientation();
                    if (!fsm(out patchEdges, out patchFaces, out sameOrientations, ref a))
                        return false;
                    for (int i = 0; i < sameOrientations.Length; ++i)
                        if (sameOrientations[i])
                            return false;
                }

                // Each source edge is merged with the patch edge at the same index. This relies on
                // fsm filling its arrays in the order of orderedOpenEdges.
                for (int i = 0; i < a.orderedOpenEdges.Count; ++i)
                {
                    Edge sourceEdge = a.orderedOpenEdges[i];
                    Face sourceFace = sourceEdge.PrimaryFace ?? sourceEdge.SecondaryFace;
                    if (!IxviToSharePreparedExactBoundary(
                        sourceFace,
                        sourceEdge,
                        patchFaces[i],
                        patchEdges[i],
                        sourceEdge.Curve3D,
                        a.patchBoundaryTolerance,
                        out _,
                        out string shareReason))
                    {
                        TraceTwoExistingEnds("tangent-overlap reject: share " + i.ToString() + " " +
                            shareReason);
                        return false;
                    }
                }

                // The patch is appended before the shell is built. On failure it is removed again,
                // so resultFaces is left as it was before this call.
                resultFaces.Add(a.patchFace);
                Shell repaired = Shell.MakeShell(resultFaces.ToArray(), false);
                if (repaired == null)
                {
                    resultFaces.RemoveAt(resultFaces.Count - 1);
                    return false;
                }
                // The caller's shell is replaced only here, after a successful build.
                shell = repaired;

                TraceTwoExistingEnds("repaired exact tangent-overlap patch edges=" +
                    a.orderedOpenEdges.Count.ToString() +
                    " support=" + originalCylinder.Surface.GetType().Name +
                    " overlap-support=" + supportFace.Surface.GetType().Name +
                    " cylinder=" + cylinderFace.Surface.GetType().Name);
                return true;
            }

            /// <summary>
            /// Installs every ordered open edge's 3D curve as a boundary on the patch face, filling
            /// three arrays parallel to orderedOpenEdges. For each edge it resolves the forward
            /// sense of the source pcurve and of the new patch pcurve, and requires both residuals
            /// to be within patchBoundaryTolerance. Returns false on the first edge that fails.
            /// </summary>
            internal bool fsm(
                out Edge[] patchEdges,
                out Face[] patchFaces,
                out bool[] sameOrientations,
                ref OpenPatchBoundaryScope a)
            {
                // The output arrays are recreated on every call, so a second call after the patch
                // is reversed replaces results from the first.
                patchEdges = new Edge[a.orderedOpenEdges.Count];
                patchFaces = new Face[a.orderedOpenEdges.Count];
                sameOrientations = new bool[a.orderedOpenEdges.Count];
                for (int i = 0; i < a.orderedOpenEdges.Count; ++i)
                {
                    Edge sourceEdge = a.orderedOpenEdges[i];
                    Face sourceFace = sourceEdge.PrimaryFace ?? sourceEdge.SecondaryFace;
                    // Residuals start at MaxValue and the reason at null. Because the condition
                    // below short-circuits, the trace then shows which stage was never reached.
                    double installResidual = double.MaxValue;
                    string installReason = null;
                    bool hasSourceOrientation = false;
                    double openResidual = double.MaxValue;
                    bool hasPatchOrientation = false;
                    double patchResidual = double.MaxValue;
                    // An edge with neither a primary nor a secondary face cannot be resolved and
                    // fails immediately.
                    if (sourceFace == null ||
                        !IxviToSetBoundaryCurve(
                            new Face[] { a.patchFace },
                            sourceEdge.Curve3D,
                            a.patchFace.Surface,
                            null,
                            a.patchBoundaryTolerance,
                            out patchEdges[i],
                            out patchFaces[i],
                            out installResidual,
                            out installReason) ||
                        !IxviToTryResolvePCurveForward(
                            sourceFace,
                            sourceEdge.Curve2D(sourceFace),
                            sourceEdge.Curve3D,
                            out hasSourceOrientation,
                            out openResidual) ||
                        !IxviToTryResolvePCurveForward(
                            patchFaces[i],
                            patchEdges[i].Curve2D(patchFaces[i]),
                            sourceEdge.Curve3D,
                            out hasPatchOrientation,
                            out patchResidual) ||
                        openResidual > a.patchBoundaryTolerance ||
                        patchResidual > a.patchBoundaryTolerance)
                    {
                        TraceTwoExistingEnds("tangent-overlap patch boundary " + i.ToString() +
                            " rejected openResidual=" + openResidual.ToString("G17") +
                            " patchResidual=" + patchResidual.ToString("G17") +
                            " installResidual=" + installResidual.ToString("G17") +
                            " reason=" + (installReason ?? "none"));
                        return false;
                    }
                    // True when source and patch pcurves have the same forward flag relative to
                    // the shared 3D curve, that is, both faces walk the edge the same way.
                    sameOrientations[i] = hasSourceOrientation == hasPatchOrientation;
                    TraceTwoExistingEnds("prepared tangent overlap patch " + i.ToString() +
                        " residuals=" + openResidual.ToString("G17") + "," +
                        patchResidual.ToString("G17"));
                }
                return true;
            }
        }
        /// <summary>
        /// Shared state for rounding a vertical corner. Its fields are filled by the caller and
        /// read by the helper predicates and builders below.
        /// </summary>
        private sealed class kx
        {
            public bool trace;
            public Edge[] sourceEdges;
            public Face[] selectedFaces;
            public Edge selected;
            public Vertex topVertex;
            public Face[] sideFaces;
            public Face[] incidentCylinders;
            public Vertex bottomVertex;
            public Face bottomFace;
            public Face[] cylinderFaces;
            public Edge oldCorner;
            public double radius;
            public double pointTolerance;
            public GeoVector up;
            public Dictionary<string, ICurve> boundaryCurves;
            public ISurface[] resultSurfaces;
            public List<(string key, bool sameDirection)>[] faceLoops;
            public Face[] sourceFaces;
            public ICurve2D[][] facePCurves;
            public Face[] resultFaces;

            /// <summary>
            /// Writes to standard error only when trace is set, tagged with the vertical-corner
            /// prefix.
            /// </summary>
            internal void fta(string message)
            {
                if (trace)
                    Console.Error.WriteLine(
                        "[RoundEdges vertical-corner] " + message);
            }

            /// <summary>
            /// Logs the reason and returns null, so a caller can reject with a single return
            /// statement.
            /// </summary>
            internal Shell ftb(string reason)
            {
                fta("reject: " + reason);
                return null;
            }

            /// <summary>
            /// Collects the faces on either side of every source edge that ends at the given
            /// vertex. Only sourceEdges are scanned, and the set removes faces seen from several
            /// edges.
            /// </summary>
            internal HashSet<Face> ftc(Vertex vertex)
            {
                HashSet<Face> result = new HashSet<Face>();
                for (int e = 0; e < sourceEdges.Length; ++e)
                {
                    Edge edge = sourceEdges[e];
                    if (edge == null ||
                        (!ReferenceEquals(edge.Vertex1, vertex) &&
                         !ReferenceEquals(edge.Vertex2, vertex)))
                        continue;
                    if (edge.PrimaryFace != null)
                        result.Add(edge.PrimaryFace);
                    if (edge.SecondaryFace != null)
                        result.Add(edge.SecondaryFace);
                }
                return result;
            }

            /// <summary>
            /// Accepts a planar face that is neither of the two selected faces. selectedFaces must
            /// hold at least two entries.
            /// </summary>
            internal bool ftd(Face face)
            {
                return !ReferenceEquals(face, selectedFaces[0]) &&
                    !ReferenceEquals(face, selectedFaces[1]) &&
                    face.Surface is PlaneSurface;
            }

            /// <summary>
            /// Matches an edge touching the top vertex that joins the two cylinder faces, in either
            /// primary/secondary order.
            /// </summary>
            internal bool fte(Edge edge)
            {
                return edge != null &&
                    BRepOperation.EdgeTouchesVertex(edge, topVertex) &&
                    ((ReferenceEquals(edge.PrimaryFace, cylinderFaces[0]) &&
                      ReferenceEquals(edge.SecondaryFace, cylinderFaces[1])) ||
                     (ReferenceEquals(edge.SecondaryFace, cylinderFaces[0]) &&
                      ReferenceEquals(edge.PrimaryFace, cylinderFaces[1])));
            }

            internal bool ftf(Edge edge)
            {
                return !ReferenceEquals(edge, selected) &&
                    !ReferenceEquals(edge, oldCorner);
            }

            /// <summary>
            /// Builds a circular arc around center from start to end, with both axes of length
            /// radius and a sweep strictly between 0 and pi. Both points must lie within 10 times
            /// pointTolerance of radius from center, or the result is null.
            /// </summary>
            internal Ellipse ftg(
                GeoPoint center,
                GeoPoint start,
                GeoPoint end,
                out GeoVector secondAxis,
                out double sweep)
            {
                secondAxis = GeoVector.NullVector;
                sweep = 0.0;
                GeoVector firstAxis = start - center;
                GeoVector endVector = end - center;
                if (firstAxis.IsNullVector() || endVector.IsNullVector())
                    return null;
                if (Math.Abs(firstAxis.Length - radius) >
                        pointTolerance * 10.0 ||
                    Math.Abs(endVector.Length - radius) >
                        pointTolerance * 10.0)
                    return null;

                // The cross product with up gives an in-plane axis perpendicular to the start
                // direction. It is null when the start direction is parallel to up.
                secondAxis = firstAxis ^ up;
                if (secondAxis.IsNullVector())
                    return null;
                secondAxis.Length = radius;
                // Dividing by radius squared turns dot products into cosine and sine, because both
                // axes have length close to radius.
                double cosine = endVector * firstAxis / (radius * radius);
                double sine = endVector * secondAxis / (radius * radius);
                sweep = Math.Atan2(sine, cosine);
                // For firstAxis (r,0,0) and up (0,0,1), secondAxis is (0,-r,0). An end at (0,r,0)
                // then gives sine -1 and sweep -pi/2. Reversing the axis makes sine 1 and sweep
                // pi/2, so the arc turns toward end.
                if (sweep <= Precision.eps || sweep > Math.PI)
                {
                    secondAxis.Reverse();
                    sine = endVector * secondAxis / (radius * radius);
                    sweep = Math.Atan2(sine, cosine);
                }
                // A half circle or a degenerate arc is still rejected after the flip.
                if (sweep <= Precision.eps || sweep >= Math.PI)
                    return null;

                Ellipse result = Ellipse.Construct();
                result.SetEllipseArcCenterAxis(
                    center,
                    firstAxis,
                    secondAxis,
                    0.0,
                    sweep);
                return result;
            }

            /// <summary>
            /// Checks that a curve lies on a surface. It samples 17 points at parameters 0, 1/16 up
            /// to 1, projects each to uv and back, and fails if any point moves more than 20 times
            /// pointTolerance or if projection throws.
            /// </summary>
            internal bool fth(ICurve curve, ISurface surface)
            {
                if (curve == null || surface == null)
                    return false;
                for (int i = 0; i <= 16; ++i)
                {
                    GeoPoint point = curve.PointAt(i / 16.0);
                    GeoPoint2D uv;
                    try
                    {
                        uv = surface.PositionOf(point);
                    }
                    catch
                    {
                        return false;
                    }
                    if ((surface.PointAt(uv) | point) >
                        pointTolerance * 20.0)
                        return false;
                }
                return true;
            }

            /// <summary>
            /// Orders the given keys into one closed chain of boundary curves. It needs at least
            /// three distinct keys, all present in boundaryCurves; otherwise it returns null, as it
            /// does when no chain closes. The result is a copy of the search path.
            /// </summary>
            internal List<(string key, bool sameDirection)> fti(
                IEnumerable<string> sourceKeys)
            {
                ClosedCurveChainSearch a = default;
                a.keys = sourceKeys?.Distinct().ToList();
                if (a.keys == null ||
                    a.keys.Count < 3 ||
                    a.keys.Any(key => !boundaryCurves.ContainsKey(key)))
                    return null;

                a.path = new List<(string key, bool sameDirection)>();
                a.used = new HashSet<string>();
                a.startPoint = GeoPoint.Invalid;
                if (!ftk(GeoPoint.Invalid, ref a))
                    return null;
                return new List<(string key, bool sameDirection)>(a.path);
            }

            /// <summary>
            /// Depth-first backtracking. Each unused key is tried forward and then reversed, and
            /// must start within pointTolerance of the current end. The path succeeds once it uses
            /// all keys and ends back at its first start point.
            /// </summary>
            internal bool ftk(GeoPoint currentEnd, ref ClosedCurveChainSearch a)
            {
                // With every key placed, only closure decides: for example, with A from P to Q, B
                // from R to Q and C from R to P, the path becomes A forward, B reversed, C
                // forward, ending at P.
                if (a.path.Count == a.keys.Count)
                    return a.startPoint.IsValid &&
                        (currentEnd | a.startPoint) <= pointTolerance;

                foreach (string key in a.keys)
                {
                    if (a.used.Contains(key))
                        continue;
                    ICurve curve = boundaryCurves[key];
                    for (int orientation = 0;
                         orientation < 2;
                         ++orientation)
                    {
                        bool sameDirection = orientation == 0;
                        GeoPoint start = sameDirection
                            ? curve.StartPoint
                            : curve.EndPoint;
                        GeoPoint end = sameDirection
                            ? curve.EndPoint
                            : curve.StartPoint;
                        // The first segment has no predecessor, so any start is allowed and the
                        // Invalid currentEnd is never compared.
                        if (a.path.Count > 0 &&
                            (start | currentEnd) > pointTolerance)
                            continue;
                        GeoPoint oldStart = a.startPoint;
                        if (a.path.Count == 0)
                            a.startPoint = start;
                        a.path.Add((key, sameDirection));
                        a.used.Add(key);
                        if (ftk(end, ref a))
                            return true;
                        // Undoing the add, the used mark and the start point leaves the search
                        // state as it was before this branch, so the next orientation or key
                        // starts clean.
                        a.used.Remove(key);
                        a.path.RemoveAt(a.path.Count - 1);
                        a.startPoint = oldStart;
                    }
                }
                return false;
            }

            /// <summary>
            /// Builds parameter-space curves for a run of count segments of one face loop, starting
            /// at offset, on that face's result surface. The run must close in 3D and have the sign
            /// of area asked for: positive for an outer loop, negative for a hole. On success it
            /// copies the curves into facePCurves at the same offset; that array must already hold
            /// offset plus count slots.
            /// </summary>
            internal bool ftl(
                int faceIndex,
                int offset,
                int count,
                bool hole,
                bool allowReverse)
            {
                ISurface surface = resultSurfaces[faceIndex];
                List<(string key, bool sameDirection)> segments =
                    faceLoops[faceIndex].GetRange(offset, count);
                ICurve2D[] loop = new ICurve2D[segments.Count];
                for (int i = 0; i < segments.Count; ++i)
                {
                    ICurve curve = boundaryCurves[segments[i].key];
                    ICurve2D projected;
                    try
                    {
                        string key = segments[i].key;
                        // For a face that has a source face, a key starting with O reuses that
                        // source edge's pcurve, taking the edge index from the text after the O.
                        // The pcurve is cloned and reversed when the edge is not forward on that
                        // face. Other keys are projected onto the surface.
                        if (faceIndex < sourceFaces.Length &&
                            key.StartsWith("O", StringComparison.Ordinal))
                        {
                            Edge sourceEdge = sourceEdges[int.Parse(key.Substring(1))];
                            projected = sourceEdge.Curve2D(sourceFaces[faceIndex]).Clone();
                            if (!sourceEdge.Forward(sourceFaces[faceIndex]))
                                projected.Reverse();
                        }
                        else
                        {
                            projected = surface.GetProjectedCurve(curve, 0.0);
                        }
                    }
                    catch
                    {
                        return false;
                    }
                    if (projected == null)
                        return false;

                    GeoPoint start = surface.PointAt(projected.StartPoint);
                    GeoPoint end = surface.PointAt(projected.EndPoint);
                    // Whichever way the curve was obtained, its direction is set again by
                    // comparing its mapped endpoints with the 3D curve's start and end, then
                    // flipped once more for a reversed segment.
                    double sameError = Math.Max(
                        start | curve.StartPoint,
                        end | curve.EndPoint);
                    double reversedError = Math.Max(
                        start | curve.EndPoint,
                        end | curve.StartPoint);
                    if (reversedError < sameError)
                        projected.Reverse();
                    if (!segments[i].sameDirection)
                        projected.Reverse();

                    if (i > 0)
                    {
                        GeoPoint2D previous = loop[i - 1].EndPoint;
                        GeoPoint2D next = projected.StartPoint;
                        double moveU = 0.0;
                        double moveV = 0.0;
                        // Periodic parameters are shifted by whole periods to meet the previous
                        // end. With UPeriod 2pi, previous u 0.1 and next u 6.3, the rounded ratio
                        // is -1, so the segment moves by -2pi to about 0.017.
                        if (surface.IsUPeriodic && surface.UPeriod > Precision.eps)
                            moveU = Math.Round(
                                (previous.x - next.x) / surface.UPeriod) *
                                surface.UPeriod;
                        if (surface.IsVPeriodic && surface.VPeriod > Precision.eps)
                            moveV = Math.Round(
                                (previous.y - next.y) / surface.VPeriod) *
                                surface.VPeriod;
                        if (moveU != 0.0 || moveV != 0.0)
                            projected.Move(moveU, moveV);
                    }
                    loop[i] = projected;
                }

                // Closure is checked in 3D through the surface, including the step from the last
                // segment back to the first, with 10 times pointTolerance.
                for (int i = 0; i < loop.Length; ++i)
                {
                    int next = (i + 1) % loop.Length;
                    GeoPoint uv = surface.PointAt(loop[i].EndPoint);
                    GeoPoint nextUv = surface.PointAt(loop[next].StartPoint);
                    if ((uv | nextUv) > pointTolerance * 10.0)
                        return false;
                }

                double signedArea;
                try
                {
                    // Any exception, a non-finite area or an area within eps of zero rejects the
                    // loop.
                    signedArea = Border.SignedArea(loop);
                }
                catch
                {
                    return false;
                }
                if (!double.IsFinite(signedArea) ||
                    Math.Abs(signedArea) <= Precision.eps)
                    return false;

                // A positive area on a hole or a negative area on an outer loop is the wrong
                // winding. The run is reversed in place in faceLoops, with each direction flipped,
                // and rebuilt once with reversal disabled so it cannot recurse again.
                if ((signedArea < 0.0) != hole)
                {
                    if (!allowReverse)
                        return false;
                    List<(string key, bool sameDirection)> reversedSegments =
                        segments.AsEnumerable().Reverse()
                            .Select(item => (item.key, !item.sameDirection))
                            .ToList();
                    for (int i = 0; i < count; ++i)
                        faceLoops[faceIndex][offset + i] = reversedSegments[i];
                    return ftl(
                        faceIndex,
                        offset,
                        count,
                        hole,
                        false);
                }
                Array.Copy(loop, 0, facePCurves[faceIndex], offset, count);
                return true;
            }

            /// <summary>
            /// Returns a clone of the source face at index i, leaving the stored face untouched.
            /// </summary>
            internal Face ftm(int i)
            {
                return (Face)sourceFaces[i].Clone();
            }

            /// <summary>
            /// Returns a clone of the result face at index i.
            /// </summary>
            internal Face ftn(int i)
            {
                return (Face)resultFaces[i].Clone();
            }

        }
        /// <summary>
        /// Predicates for one side face, chosen by sideIndex, that read shared corner state from
        /// outer.
        /// </summary>
        private sealed class ky
        {
            public int sideIndex;
            public kx outer;

            /// <summary>
            /// Matches a straight edge at the top vertex, other than the selected edge, that lies
            /// between this side face and one of the incident cylinders, on either the primary or
            /// the secondary side.
            /// </summary>
            internal bool ftp(Edge edge)
            {
                return edge != null &&
                    !ReferenceEquals(edge, outer.selected) &&
                    edge.Curve3D is Line &&
                    BRepOperation.EdgeTouchesVertex(edge, outer.topVertex) &&
                    ((ReferenceEquals(
                          edge.PrimaryFace,
                          outer.sideFaces[sideIndex]) &&
                      outer.incidentCylinders.Contains(
                          BRepOperation.GetOtherFace(
                              edge,
                              outer.sideFaces[sideIndex]))) ||
                     (ReferenceEquals(
                          edge.SecondaryFace,
                          outer.sideFaces[sideIndex]) &&
                      outer.incidentCylinders.Contains(
                          BRepOperation.GetOtherFace(
                              edge,
                              outer.sideFaces[sideIndex]))));
            }

            /// <summary>
            /// Matches a straight edge at the bottom vertex that joins this side face and the
            /// bottom face, in either order.
            /// </summary>
            internal bool ftq(Edge edge)
            {
                return edge != null &&
                    edge.Curve3D is Line &&
                    BRepOperation.EdgeTouchesVertex(edge, outer.bottomVertex) &&
                    ((ReferenceEquals(
                          edge.PrimaryFace,
                          outer.sideFaces[sideIndex]) &&
                      ReferenceEquals(
                          edge.SecondaryFace,
                          outer.bottomFace)) ||
                     (ReferenceEquals(
                          edge.SecondaryFace,
                          outer.sideFaces[sideIndex]) &&
                      ReferenceEquals(
                          edge.PrimaryFace,
                          outer.bottomFace)));
            }
        }
        /// <summary>
        /// State for rounding a box's top loop. It is shared by the loop builder ftx and the
        /// candidate check fty.
        /// </summary>
        private sealed class lb
        {
            public bool trace;
            public Edge[] topOutline;
            public ISurface[] resultSurfaces;
            public List<(string key, bool sameDirection)>[] faceLoops;
            public Dictionary<string, ICurve> boundaryCurves;
            public double pointTolerance;
            public ICurve2D[][] facePCurves;
            public Shell toRound;
            public double localPrecision;
            public Edge[] edges;
            public bool[] activeCorner;
            public int expectedFaceCount;
            public double radius;
            public bool[] selectedEdge;
            public double[] edgeLengths;
            public GeoVector[] topInward;
            public bool[] doubleFilletCorner;

            internal void TraceBoxLoop(string message)
            {
                if (trace)
                    Console.Error.WriteLine(
                        "[RoundEdges box-loop] " + message);
            }

            /// <summary>
            /// Logs the rejection reason with the box-loop prefix and returns null.
            /// </summary>
            internal Shell ftv(string reason)
            {
                TraceBoxLoop("reject: " + reason);
                return null;
            }

            /// <summary>
            /// True for edges that are not part of the top outline.
            /// </summary>
            internal bool ftw(Edge edge)
            {
                return !topOutline.Contains(edge);
            }

            /// <summary>
            /// Builds parameter-space curves for a face's whole loop and stores the array as
            /// facePCurves for that face. Unlike ftl, every segment is projected, closure uses
            /// pointTolerance without a factor, and only a positive outer-loop area is accepted.
            /// </summary>
            internal bool ftx(int faceIndex, bool allowReverse)
            {
                ISurface surface = resultSurfaces[faceIndex];
                List<(string key, bool sameDirection)> segments =
                    faceLoops[faceIndex];
                ICurve2D[] loop = new ICurve2D[segments.Count];
                for (int i = 0; i < segments.Count; ++i)
                {
                    ICurve curve = boundaryCurves[segments[i].key];
                    ICurve2D projected;
                    try
                    {
                        projected = surface.GetProjectedCurve(curve, 0.0);
                    }
                    catch
                    {
                        return false;
                    }
                    if (projected == null)
                        return false;

                    GeoPoint start;
                    GeoPoint end;
                    try
                    {
                        start = surface.PointAt(projected.StartPoint);
                        end = surface.PointAt(projected.EndPoint);
                    }
                    catch
                    {
                        return false;
                    }
                    double sameError = Math.Max(
                        start | curve.StartPoint,
                        end | curve.EndPoint);
                    double reversedError = Math.Max(
                        start | curve.EndPoint,
                        end | curve.StartPoint);
                    // Direction is set by comparing the mapped endpoints with the 3D curve's ends,
                    // then flipped for a segment marked as reversed.
                    if (reversedError < sameError)
                        projected.Reverse();
                    if (!segments[i].sameDirection)
                        projected.Reverse();

                    if (i > 0)
                    {
                        GeoPoint2D previous = loop[i - 1].EndPoint;
                        GeoPoint2D next = projected.StartPoint;
                        double moveU = 0.0;
                        double moveV = 0.0;
                        if (surface.IsUPeriodic &&
                            surface.UPeriod > Precision.eps)
                            moveU = Math.Round(
                                (previous.x - next.x) / surface.UPeriod) *
                                surface.UPeriod;
                        if (surface.IsVPeriodic &&
                            surface.VPeriod > Precision.eps)
                            moveV = Math.Round(
                                (previous.y - next.y) / surface.VPeriod) *
                                surface.VPeriod;
                        // Shifts by whole periods so the segment starts next to the previous end,
                        // using a translated copy instead of moving the curve itself.
                        if (moveU != 0.0 || moveV != 0.0)
                            projected = projected.GetModified(
                                ModOp2D.Translate(moveU, moveV));
                    }
                    loop[i] = projected;
                }

                for (int i = 0; i < loop.Length; ++i)
                {
                    int next = (i + 1) % loop.Length;
                    GeoPoint uv = surface.PointAt(loop[i].EndPoint);
                    GeoPoint nextUv = surface.PointAt(loop[next].StartPoint);
                    if ((uv | nextUv) > pointTolerance)
                        return false;
                }

                double signedArea;
                try
                {
                    signedArea = Border.SignedArea(loop);
                }
                catch
                {
                    return false;
                }
                if (!double.IsFinite(signedArea) ||
                    Math.Abs(signedArea) <= Precision.eps)
                    return false;

                // A negative area is fixed by replacing the face's loop list with its reverse,
                // each direction flipped, and retrying once without further reversal.
                if (signedArea < 0.0)
                {
                    if (!allowReverse)
                        return false;

                    faceLoops[faceIndex] = segments.AsEnumerable()
                        .Reverse()
                        .Select(item => (item.key, !item.sameDirection))
                        .ToList();
                    return ftx(faceIndex, false);
                }

                facePCurves[faceIndex] = loop;
                return true;
            }

            /// <summary>
            /// Accepts a rounded candidate only if it passes, in order: topology counts, closure
            /// and consistency; exactly six planes and one cylinder per rounded edge; a volume
            /// close to the source volume minus the predicted removal; and strict validation. Any
            /// exception rejects it.
            /// </summary>
            internal Shell fty(Shell candidate)
            {
                if (candidate == null)
                    return null;
                double sourceVolume = 0.0;
                try
                {
                    // If the source volume throws, it stays 0, and the volume check later compares
                    // against the negated removal alone.
                    sourceVolume = Math.Abs(toRound.Volume(localPrecision));
                }
                catch
                {
                }

                try
                {
                    // Vertices are recomputed before the counts, because the edge and face counts
                    // are read from the candidate shell.
                    candidate.RecalcVertices();
                    // Expected edges are the 12 box edges, plus one per rounded edge, plus one per
                    // active corner. For example, 2 rounded edges and 1 active corner give 15.
                    int expectedEdgeCount =
                        12 +
                        edges.Length +
                        activeCorner.Count(value => value);
                    if (candidate.Faces.Length != expectedFaceCount ||
                        candidate.Edges.Length != expectedEdgeCount ||
                        candidate.OpenEdges.Length != 0 ||
                        !candidate.IsClosed ||
                        !candidate.CheckConsistency())
                    {
                        TraceBoxLoop("candidate topology rejected faces=" +
                            candidate.Faces.Length.ToString() + " edges=" +
                            candidate.Edges.Length.ToString() + " open=" +
                            candidate.OpenEdges.Length.ToString());
                        return null;
                    }

                    int planeFaces = candidate.Faces.Count(face =>
                        face.Surface is PlaneSurface);
                    int cylindricalFaces = candidate.Faces.Count(face =>
                        face.Surface is CylindricalSurface);
                    if (planeFaces != 6 || cylindricalFaces != edges.Length)
                    {
                        TraceBoxLoop("candidate analytic surface counts rejected");
                        return null;
                    }

                    double actualVolume = Math.Abs(
                        candidate.Volume(localPrecision));
                    // Rounding one edge removes length times r squared times (1 minus pi/4), the
                    // square minus the quarter disk; at r 1 that is about 0.2146 per unit length.
                    // The corner constant r cubed times (5/3 minus pi/2), about 0.0959 for r 1, is
                    // subtracted from the removal.
                    double sector = radius * radius * (1.0 - Math.PI / 4.0);
                    double corner = radius * radius * radius * (5.0 / 3.0 - Math.PI / 2.0);
                    double expectedVolume = 0.0;
                    // Only indices 0 to 3 are visited, so the edge arrays are read as the four
                    // sides of the top loop, with previous wrapping from 0 to 3.
                    for (int e = 0; e < 4; ++e)
                    {
                        if (selectedEdge[e])
                            expectedVolume += edgeLengths[e] * sector;
                        if (!activeCorner[e])
                            continue;

                        int previous = (e + 3) % 4;
                        // The dot product is clamped to plus or minus 0.9999999 and the sine is
                        // floored at the square root of 1e-7, so nearly parallel inward directions
                        // cannot divide by zero.
                        double dot = Math.Max(
                            -0.9999999,
                            Math.Min(
                                0.9999999,
                                topInward[previous] * topInward[e]));
                        double sine = Math.Sqrt(Math.Max(1.0e-7, 1.0 - dot * dot));
                        // For perpendicular inward directions the dot is 0, so cornerFactor is 0
                        // and only the double-fillet term 1/sine, equal to 1 there, contributes.
                        double cornerFactor = -dot / sine;
                        double cornerArea = 0.5 * cornerFactor *
                            ((selectedEdge[previous] ? 1.0 : 0.0) +
                             (selectedEdge[e] ? 1.0 : 0.0));
                        if (doubleFilletCorner[e])
                            cornerArea += 1.0 / sine;
                        expectedVolume -= cornerArea * corner;
                    }
                    double sourceExpected = sourceVolume - expectedVolume;
                    double longestEdge = edgeLengths.Max();
                    // Tolerance is the larger of a relative 1e-6 and ten times precision times the
                    // longest edge. For an expected volume of 1000, the relative term gives 1e-3.
                    double volumeTolerance = Math.Max(
                        Math.Abs(sourceExpected) * 1.0e-6,
                        localPrecision * longestEdge * 10.0);
                    if (!double.IsFinite(actualVolume) ||
                        actualVolume <= Precision.eps ||
                        Math.Abs(actualVolume - sourceExpected) >
                            volumeTolerance)
                    {
                        TraceBoxLoop("candidate volume rejected actual=" +
                            actualVolume.ToString("G17") + " expected=" +
                            sourceExpected.ToString("G17") + " tolerance=" +
                            volumeTolerance.ToString("G17"));
                        return null;
                    }

                    if (!BRepDiagnostics.ValidateShellStrict(
                        candidate,
                        localPrecision,
                        out string candidateDiag))
                    {
                        TraceBoxLoop("candidate strict validation rejected: " +
                            candidateDiag);
                        return null;
                    }

                    TraceBoxLoop("accepted faces=" + expectedFaceCount.ToString() +
                        " edges=" + expectedEdgeCount.ToString() +
                        " volume=" + actualVolume.ToString("G17"));
                    return candidate;
                }
                catch (Exception exception)
                {
                    TraceBoxLoop("candidate exception " + exception.GetType().Name);
                    return null;
                }
            }
        }
        /// <summary>
        /// Links a set of changed support faces to shared vertical-corner state.
        /// </summary>
        private sealed class la
        {
            public HashSet<Face> changedSupports;
            public kx ftr;

            /// <summary>
            /// True when the source face at index i of the linked state is among the changed
            /// supports.
            /// </summary>
            internal bool ftt(int i)
            {
                return changedSupports.Contains(ftr.sourceFaces[i]);
            }
        }
        /// <summary>
        /// State for the constant-section rounded-wall path: source shell, wall axis, tolerance and
        /// radius.
        /// </summary>
        private sealed class lc
        {
            public System.Action<string> trace;
            public Shell source;
            public GeoVector axis;
            public double tolerance;
            public double radius;

            /// <summary>
            /// Traces the reason with the constant-section prefix and returns null.
            /// </summary>
            internal Shell ftz(string reason)
            {
                trace?.Invoke("constant-section rounded-wall: " + reason);
                return null;
            }

            /// <summary>
            /// Finds the only planar face of the source whose normal is parallel to the axis and
            /// that holds all given points, both by plane distance and by face containment within
            /// 10 times tolerance. Returns null if there is no such face or more than one.
            /// </summary>
            internal Face fua(GeoPoint[] points)
            {
                Face support = null;
                foreach (Face face in source.Faces)
                {
                    if (!(face?.Surface is PlaneSurface plane))
                        continue;
                    GeoVector normal = plane.Plane.Normal;
                    if (normal.IsNullVector())
                        continue;
                    normal.Norm();
                    // The normal is normalized first, so the 0.99999999 bound compares a direction
                    // cosine against the axis.
                    if (Math.Abs(normal * axis) < 0.99999999)
                        continue;
                    bool supportsAll = true;
                    for (int i = 0; i < points.Length; ++i)
                    {
                        if (Math.Abs(plane.Plane.Distance(points[i])) >
                                tolerance * 10.0 ||
                            !BRepOperation.FaceContainsPoint3D(
                                face,
                                points[i],
                                tolerance * 10.0))
                        {
                            supportsAll = false;
                            break;
                        }
                    }
                    if (!supportsAll)
                        continue;
                    if (support != null)
                        return null;
                    support = face;
                }
                return support;
            }

            /// <summary>
            /// True when the support face has a straight edge, other than the selected edge, that
            /// runs parallel to the axis and whose face on the other side is a cylinder. Null edges
            /// and zero-length lines are skipped.
            /// </summary>
            internal bool fub(Face supportFace, Edge selectedEdge)
            {
                if (supportFace == null)
                    return false;
                foreach (Edge neighbor in supportFace.AllEdges)
                {
                    if (neighbor == null || ReferenceEquals(neighbor, selectedEdge))
                        continue;
                    if (!(neighbor.Curve3D is Line line))
                        continue;
                    GeoVector direction = line.EndPoint - line.StartPoint;
                    if (direction.IsNullVector())
                        continue;
                    // Parallel means the absolute cosine with the axis differs from 1 by at most
                    // 1e-8; this treats either direction along the axis as parallel.
                    double parallel = Math.Abs(
                        Math.Abs(direction.Normalized * axis) - 1.0);
                    if (parallel > 1.0e-8)
                        continue;
                    Face other = neighbor.OtherFace(supportFace);
                    if (other?.Surface is ICylinder)
                        return true;
                }
                return false;
            }

            /// <summary>
            /// Accepts a cylindrical face whose radius matches this radius within 10 times
            /// tolerance, comparing magnitudes so that sign does not matter.
            /// </summary>
            internal bool fuc(Face face)
            {
                return face?.Surface is ICylinder cylinder &&
                    Math.Abs(Math.Abs(cylinder.Radius) - Math.Abs(radius)) <=
                        tolerance * 10.0;
            }
        }
        /// <summary>
        /// State for the consumed planar strip path, including a result shell and an edge predicate
        /// held in fud.
        /// </summary>
        private sealed class le
        {
            public System.Action<string> trace;
            public double radius;
            public double tolerance;
            public Shell result;
            public System.Func<Edge, bool> fud;

            /// <summary>
            /// Traces the reason with the planar-strip prefix and returns null.
            /// </summary>
            internal Shell fue(string reason)
            {
                trace?.Invoke("consumed planar strip: " + reason);
                return null;
            }
        }
    }
}
