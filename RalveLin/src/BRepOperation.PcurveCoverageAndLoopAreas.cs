/*
 * Works in a face's 2D parameter space during a boolean operation, along two paths that share
 * vertex and area helpers. The first path cancels an intersection edge whose pcurve on the face is
 * covered by a chain of the face's other edges. Each candidate pcurve is mapped onto the reference
 * pcurve's 0..1 range, the mapped intervals are checked for gapless, non-overlapping coverage, and
 * then the intersection edge and its chain are removed from the edge set, repeating until nothing
 * more cancels. The second path repairs a result outline by swapping an outline edge that spans a
 * two-edge hole for one of that hole's intersection edges, chosen by enclosed area, survival rank
 * and direction. Further helpers build complement loop collections and compare vertices by 3D or
 * on-face distance, and every trace message is written only when IxviToTraceBRepOperationEnabled
 * is set.
 */
using System;
using System.Collections.Generic;
using Wintellect.PowerCollections;
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System.Linq;
using MathNet.Numerics.LinearAlgebra;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Maps the candidate edge's pcurve onto the reference pcurve and returns the parameter
        /// interval it covers there. It samples 17 points at candidate parameters 0, 1/16, …, 1 and
        /// projects each onto the reference with IxviToTryProjectPcurvePoint; any throw or failed
        /// projection rejects the candidate. The mapped values must span more than
        /// parameterTolerance, move in one direction, and stay inside 0..1 within tolerance. For
        /// example, a reversed candidate mapping to 0.5 at its start and 0.25 at its end gets
        /// direction -1 and the segment Start 0.25, End 0.5.
        /// </summary>
        private static bool IxviToTryCreatePcurveCoverageSegment(RalveLin.GeoObject.Face face, ICurve2D reference, Edge candidate, double uvTolerance, double modelTolerance, double parameterTolerance, out IxviToPcurveCoverageSegment segment)
        {
            segment = null;
            if (face == null || reference == null || candidate == null)
            {
                return false;
            }
            // Pcurve lookup can throw for an edge that has no curve on this face, and that counts
            // as no segment.
            ICurve2D candidateCurve;
            try
            {
                candidateCurve = candidate.Curve2D(face);
            }
            catch
            {
                return false;
            }
            if (candidateCurve == null)
            {
                return false;
            }
            // 16 intervals give 17 samples, so both candidate endpoints are always among them.
            const int sampleCount = 16;
            double[] mapped = new double[sampleCount + 1];
            for (int i = 0; i <= sampleCount; ++i)
            {
                GeoPoint2D p;
                try
                {
                    p = candidateCurve.PointAt((double)i / (double)sampleCount);
                }
                catch
                {
                    return false;
                }
                // A single sample that is off the reference within both the UV and model
                // tolerances is enough to reject the whole candidate.
                if (!IxviToTryProjectPcurvePoint(face, reference, p, uvTolerance, modelTolerance, out mapped[i]))
                {
                    // Diagnostic only: it recomputes the closest reference parameter and the 3D
                    // gap between the two surface points, so the trace shows which tolerance was
                    // exceeded.
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        double closest = Double.NaN;
                        double uvDistance = Double.PositiveInfinity;
                        double surfaceDistance = Double.PositiveInfinity;
                        RalveLin.GeoObject.BRepSectionPaveBuilder.TryCurve2DClosestParameter(reference, p, out closest, out uvDistance);
                        try
                        {
                            surfaceDistance = face.Surface.PointAt(reference.PointAt(closest)) | face.Surface.PointAt(p);
                        }
                        catch
                        {
                        }
                        IxviToTraceBRepOperation(
                            "TouchingComplement pcurve-chain projection mismatch sample=" +
                            i.ToString() + "/" + sampleCount.ToString() +
                            " candidate=" + candidateCurve.GetType().Name +
                            " candidateStart=" + candidateCurve.StartPoint.ToString() +
                            " candidateEnd=" + candidateCurve.EndPoint.ToString() +
                            " point=" + p.ToString() +
                            " reference=" + reference.GetType().Name +
                            " referenceStart=" + reference.StartPoint.ToString() +
                            " referenceEnd=" + reference.EndPoint.ToString() +
                            " closest=" + closest.ToString() +
                            " uvDistance=" + uvDistance.ToString() +
                            " uvTolerance=" + uvTolerance.ToString() +
                            " surfaceDistance=" + surfaceDistance.ToString() +
                            " modelTolerance=" + modelTolerance.ToString());
                    }
                    return false;
                }
            }
            // The span between the first and last mapped values decides the direction; a near-zero
            // span means the candidate folds onto one point of the reference.
            double direction = mapped[sampleCount] - mapped[0];
            if (Math.Abs(direction) <= parameterTolerance)
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("TouchingComplement pcurve-chain collapsed mapping start=" + mapped[0].ToString() + " end=" + mapped[sampleCount].ToString() + " tolerance=" + parameterTolerance.ToString());
                }
                return false;
            }
            // The span is reduced to ±1, so the product below is a step measured along that
            // direction.
            direction = direction > 0.0 ? 1.0 : -1.0;
            for (int i = 1; i <= sampleCount; ++i)
            {
                // A backward step of up to parameterTolerance is accepted as numerical noise;
                // anything larger means the candidate doubles back along the reference.
                if ((mapped[i] - mapped[i - 1]) * direction < -parameterTolerance)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("TouchingComplement pcurve-chain nonmonotonic mapping sample=" + i.ToString() + " previous=" + mapped[i - 1].ToString() + " current=" + mapped[i].ToString() + " direction=" + direction.ToString() + " tolerance=" + parameterTolerance.ToString());
                    }
                    return false;
                }
            }
            // Orienting the interval as min..max lets forward and reversed candidates be compared
            // the same way when coverage is checked.
            double start = Math.Min(mapped[0], mapped[sampleCount]);
            double end = Math.Max(mapped[0], mapped[sampleCount]);
            // An endpoint that lies beyond the tolerance outside the reference range rejects the
            // candidate, while a slight overshoot is clamped below.
            if (start < -parameterTolerance || end > 1.0 + parameterTolerance)
            {
                return false;
            }
            start = Math.Max(0.0, start);
            end = Math.Min(1.0, end);
            // Clamping can shrink an interval to nearly nothing, and such a sliver would add no
            // real coverage.
            if (end - start <= parameterTolerance)
            {
                return false;
            }
            // The candidate curve is stored so the reverse check in the caller can project
            // reference points back onto it.
            segment = new IxviToPcurveCoverageSegment
            {
                Edge = candidate,
                Curve = candidateCurve,
                Start = start,
                End = end
            };
            return true;
        }

        /// <summary>
        /// Looks for edges in the set, other than intersection edges, whose pcurves on this face
        /// together trace the intersection edge's pcurve exactly once. On success coveringChain
        /// holds those edges sorted by where they start along the reference. Coverage is proved
        /// twice: first forward, by sweeping the mapped intervals, then backward, by projecting 65
        /// reference points onto the segment curves.
        /// </summary>
        private static bool IxviToTryFindPcurveEquivalentOriginalChain(Set<Edge> edges, RalveLin.GeoObject.Face face, Edge intersectionEdge, double precision, out List<Edge> coveringChain)
        {
            coveringChain = null;
            if (edges == null || face == null || intersectionEdge == null)
            {
                return false;
            }
            ICurve2D reference;
            // A reference lookup that throws or yields null means there is nothing to compare
            // against, so the method fails.
            try
            {
                reference = intersectionEdge.Curve2D(face);
            }
            catch
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("TouchingComplement pcurve-chain reference lookup threw face=" + IxviToDescribeBRepFace(face) + " intersection=" + IxviToDescribeBRepEdge(intersectionEdge, face) + " edgeFaces=" + IxviToDescribeBRepEdgeFaces(intersectionEdge));
                }
                return false;
            }
            if (reference == null)
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("TouchingComplement pcurve-chain missing reference pcurve face=" + IxviToDescribeBRepFace(face) + " intersection=" + IxviToDescribeBRepEdge(intersectionEdge, face) + " edgeFaces=" + IxviToDescribeBRepEdgeFaces(intersectionEdge));
                }
                return false;
            }
            double uvTolerance;
            double modelTolerance;
            // The UV and model tolerances come from the face and the precision; they govern every
            // projection in this method and in the segment builder.
            IxviToGetPcurveCoincidenceTolerances(face, precision, out uvTolerance, out modelTolerance);
            // This tolerance is in normalized reference parameter units and is never below 1e-7.
            double parameterTolerance = Math.Max(Precision.eps * 10.0, 1.0e-7);
            List<IxviToPcurveCoverageSegment> segments = new List<IxviToPcurveCoverageSegment>();
            foreach (Edge candidate in edges)
            {
                // Other intersection edges are skipped, so a chain can only consist of original
                // boundary edges.
                if (candidate == null || ReferenceEquals(candidate, intersectionEdge) || IxviToIsIntersectionEdge(candidate))
                {
                    continue;
                }
                // An edge that does not reference this face has no pcurve here to compare.
                if (!IxviToEdgeReferencesFace(candidate, face))
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("TouchingComplement pcurve-chain skip foreign owner face=" + IxviToDescribeBRepFace(face) + " candidate=" + IxviToDescribeBRepEdge(candidate, face) + " edgeFaces=" + IxviToDescribeBRepEdgeFaces(candidate));
                    }
                    continue;
                }
                IxviToPcurveCoverageSegment segment;
                if (IxviToTryCreatePcurveCoverageSegment(face, reference, candidate, uvTolerance, modelTolerance, parameterTolerance, out segment))
                {
                    segments.Add(segment);
                }
                else if (IxviToTraceBRepOperationEnabled)
                {
                    ICurve2D candidateCurve = null;
                    try
                    {
                        candidateCurve = candidate.Curve2D(face);
                    }
                    catch
                    {
                    }
                    IxviToTraceBRepOperation("TouchingComplement pcurve-chain candidate mismatch face=" + IxviToDescribeBRepFace(face) + " candidate=" + IxviToDescribeBRepEdge(candidate, face) + " pcurve=" + (candidateCurve == null ? "<null>" : candidateCurve.GetType().Name) + " edgeFaces=" + IxviToDescribeBRepEdgeFaces(candidate));
                }
            }
            if (segments.Count == 0)
            {
                return false;
            }
            // Sorting by start, then by end, lets the sweep below visit the intervals from left to
            // right.
            segments.Sort(delegate (IxviToPcurveCoverageSegment first, IxviToPcurveCoverageSegment second)
            {
                int startComparison = first.Start.CompareTo(second.Start);
                return startComparison == 0 ? first.End.CompareTo(second.End) : startComparison;
            });
            // The sweep requires each segment to begin where the previous coverage ended, within
            // tolerance. For example, [0,0.4] and [0.4,1] advance coveredEnd 0→0.4→1 and are
            // accepted, while [0,0.6] and [0.4,1] fail because 0.4 < 0.6 - tolerance, which is an
            // overlap.
            double coveredEnd = 0.0;
            double totalLength = 0.0;
            for (int i = 0; i < segments.Count; ++i)
            {
                IxviToPcurveCoverageSegment segment = segments[i];
                // The first segment must begin at the reference start.
                if (i == 0 && segment.Start > parameterTolerance)
                {
                    return false;
                }
                // A start beyond the covered end leaves a gap.
                if (segment.Start > coveredEnd + parameterTolerance)
                {
                    return false;
                }
                // A start before the covered end is an overlap, so one stretch of the reference
                // would be covered twice.
                if (segment.Start < coveredEnd - parameterTolerance)
                {
                    return false;
                }
                coveredEnd = Math.Max(coveredEnd, segment.End);
                totalLength += segment.End - segment.Start;
            }
            // The covered stretch must reach the reference end.
            if (coveredEnd < 1.0 - parameterTolerance)
            {
                return false;
            }
            // Summed lengths must equal 1, with slack that grows with the number of segments and
            // is never less than 4×tolerance. For 3 segments the allowed error is
            // 6×parameterTolerance.
            if (Math.Abs(totalLength - 1.0) > parameterTolerance * Math.Max(4, segments.Count * 2))
            {
                return false;
            }
            // This is the reverse check: each of 65 reference points at i/64 must project onto the
            // curve of some segment whose interval contains that parameter. It confirms that the
            // reference itself lies on the chain, not only that the chain's samples lie on the
            // reference.
            for (int i = 0; i <= 64; ++i)
            {
                double parameter = (double)i / 64.0;
                GeoPoint2D p;
                try
                {
                    p = reference.PointAt(parameter);
                }
                catch
                {
                    return false;
                }
                bool covered = false;
                for (int j = 0; j < segments.Count; ++j)
                {
                    IxviToPcurveCoverageSegment segment = segments[j];
                    if (parameter < segment.Start - parameterTolerance || parameter > segment.End + parameterTolerance)
                    {
                        continue;
                    }
                    double mapped;
                    if (IxviToTryProjectPcurvePoint(face, segment.Curve, p, uvTolerance, modelTolerance, out mapped))
                    {
                        covered = true;
                        break;
                    }
                }
                if (!covered)
                {
                    return false;
                }
            }
            // The chain keeps the sorted segment order.
            coveringChain = segments.Select(delegate (IxviToPcurveCoverageSegment segment)
            {
                return segment.Edge;
            }).ToList();
            return coveringChain.Count > 0;
        }

        /// <summary>
        /// Repeatedly removes an intersection edge together with the original chain that duplicates
        /// its pcurve on the face. removedEdgeCount counts the intersection edge plus each chain
        /// edge that was actually present and removed. Each pass stops after its first cancellation
        /// and starts over with a fresh snapshot, because removing edges changes which chains can
        /// still be found. The loop ends when a pass cancels nothing or the set is empty.
        /// </summary>
        private static bool IxviToRemovePcurveEquivalentIntersectionChains(Set<Edge> edges, RalveLin.GeoObject.Face face, double precision, out int removedEdgeCount)
        {
            removedEdgeCount = 0;
            if (edges == null || edges.Count == 0 || face == null)
            {
                return false;
            }
            bool removedAny;
            do
            {
                removedAny = false;
                // The snapshot is an array because edges is modified while it is being iterated.
                Edge[] orderedEdges = edges.Where(IxviToIsIntersectionEdge).ToArray();
                foreach (Edge intersection in orderedEdges)
                {
                    if (!edges.Contains(intersection))
                    {
                        continue;
                    }
                    List<Edge> covering;
                    if (!IxviToTryFindPcurveEquivalentOriginalChain(edges, face, intersection, precision, out covering))
                    {
                        continue;
                    }
                    edges.Remove(intersection);
                    ++removedEdgeCount;
                    for (int i = 0; i < covering.Count; ++i)
                    {
                        // Set.Remove reports whether the edge was present, so an edge that is
                        // already gone is not counted.
                        if (edges.Remove(covering[i]))
                        {
                            ++removedEdgeCount;
                        }
                    }
                    removedAny = true;
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("TouchingComplement cancel pcurve-equivalent boundary face=" + IxviToDescribeBRepFace(face) + " intersection=" + IxviToDescribeBRepEdge(intersection, face) + " chainEdges=" + covering.Count.ToString());
                    }
                    // Restarting is required, since the chain search reads the set that has just
                    // changed.
                    break;
                }
            } while (removedAny && edges.Count > 0);
            return removedEdgeCount > 0;
        }

        /// <summary>
        /// Builds a tolerance for matching loop vertices on this face from the largest of a fixed
        /// floor, the UV domain size ×1e-9 and the 3D extent size ×1e-8. If either size lookup
        /// throws, the value it would have raised is simply skipped. For a face with a 3D extent of
        /// size 1000, the extent term gives 1e-5, and that wins if it is larger than the others.
        /// </summary>
        private static double IxviToBoundaryLoopRepairTolerance(RalveLin.GeoObject.Face face)
        {
            // The floor applies to a null face and to a face with empty sizes.
            double tolerance = Math.Max(Precision.eps * 1000.0, 1.0e-7);
            if (face == null)
            {
                return tolerance;
            }
            try
            {
                BoundingRect domain = face.Domain;
                if (!domain.IsEmpty())
                {
                    tolerance = Math.Max(tolerance, domain.Size * 1.0e-9);
                }
            }
            catch
            {
            }
            try
            {
                BoundingCube extent = face.GetExtent(0.0);
                if (!extent.IsEmpty)
                {
                    tolerance = Math.Max(tolerance, extent.Size * 1.0e-8);
                }
            }
            catch
            {
            }
            return tolerance;
        }

        /// <summary>
        /// Compares two edges as directed on the face: start must match start and end must match
        /// end. The face-oriented vertices are used when all four are available. It falls back to
        /// comparing Vertex1 with Vertex1 and Vertex2 with Vertex2 when any of them is null or the
        /// lookup throws.
        /// </summary>
        private static bool IxviToSameDirectedVertexPairOnFace(Edge first, Edge second, RalveLin.GeoObject.Face face, double precision)
        {
            if (first == null || second == null)
            {
                return false;
            }
            try
            {
                Vertex firstStart = first.StartVertex(face);
                Vertex firstEnd = first.EndVertex(face);
                Vertex secondStart = second.StartVertex(face);
                Vertex secondEnd = second.EndVertex(face);
                if (firstStart != null && firstEnd != null && secondStart != null && secondEnd != null)
                {
                    return IxviToSameVertexOnFace(firstStart, secondStart, face, precision) &&
                        IxviToSameVertexOnFace(firstEnd, secondEnd, face, precision);
                }
            }
            catch
            {
            }
            return first.Vertex1 != null && first.Vertex2 != null &&
                second.Vertex1 != null && second.Vertex2 != null &&
                IxviToSameVertexOnFace(first.Vertex1, second.Vertex1, face, precision) &&
                IxviToSameVertexOnFace(first.Vertex2, second.Vertex2, face, precision);
        }

        /// <summary>
        /// Computes the signed area enclosed by the loop's pcurves in the face's UV space. It fails
        /// if the face cannot supply exactly one non-null 2D curve per edge, if anything throws, or
        /// if the area is NaN or infinite, and then signedArea is 0.
        /// </summary>
        private static bool IxviToTryEvaluateLoopAreaOnFace(RalveLin.GeoObject.Face face, Edge[] loop, out double signedArea)
        {
            signedArea = 0.0;
            if (face == null || loop == null || loop.Length == 0)
            {
                return false;
            }
            try
            {
                ICurve2D[] curves2D = face.Get2DCurves(new List<Edge>(loop));
                if (curves2D == null || curves2D.Length != loop.Length)
                {
                    return false;
                }
                for (int i = 0; i < curves2D.Length; ++i)
                {
                    if (curves2D[i] == null)
                    {
                        return false;
                    }
                }
                signedArea = Border.SignedArea(curves2D);
                return !double.IsNaN(signedArea) && !double.IsInfinity(signedArea);
            }
            catch
            {
                signedArea = 0.0;
                return false;
            }
        }

        /// <summary>
        /// Measures a loop by building a separate test face on a clone of the surface. Each edge is
        /// rebuilt from clones of its 3D curve and its pcurve on the original face, so the original
        /// face and edges are only read. The loop is set as the test face's outline and normalized,
        /// and the absolute value of its computed Area is returned. Loops with fewer than 3 edges
        /// are rejected.
        /// </summary>
        private static bool IxviToTryEvaluateConstructedLoopAreaOnFace(RalveLin.GeoObject.Face face, Edge[] loop, out double area)
        {
            area = 0.0;
            if (face == null || face.Surface == null || loop == null || loop.Length < 3)
            {
                return false;
            }
            try
            {
                RalveLin.GeoObject.Face testFace = RalveLin.GeoObject.Face.Construct();
                ISurface surface = face.Surface.Clone();
                Edge[] clonedEdges = new Edge[loop.Length];
                for (int i = 0; i < loop.Length; ++i)
                {
                    Edge source = loop[i];
                    if (source == null || source.Curve3D == null)
                    {
                        return false;
                    }
                    ICurve2D curve2D = source.Curve2D(face);
                    if (curve2D == null)
                    {
                        return false;
                    }
                    // Every rebuilt edge is attached only to the test face, on both of its sides.
                    clonedEdges[i] = new Edge(testFace, source.Curve3D.Clone(), testFace, curve2D.Clone(), true);
                }
                // No holes are given, so the measured area belongs to the outline alone.
                testFace.Set(surface, clonedEdges, new Edge[0][], false, true);
                IxviToNormalizeResultFaceLoops(testFace, clonedEdges, new Edge[0][]);
                if (testFace.Area == null)
                {
                    return false;
                }
                area = Math.Abs(testFace.Area.Area);
                return !double.IsNaN(area) && !double.IsInfinity(area);
            }
            catch
            {
                area = 0.0;
                return false;
            }
        }

        /// <summary>
        /// Unlike the two area evaluators above, this one changes the face: it assigns a
        /// SimpleShape built from cloned pcurves of the loop as the face's area, then tries to fit
        /// the surface bounds to that shape's extent. The assignment happens before the final
        /// finite-and-positive check, so a false return from that check still leaves the new shape
        /// in place.
        /// </summary>
        private static bool IxviToTrySetExplicitLoopAreaOnFace(RalveLin.GeoObject.Face face, Edge[] loop, out double area)
        {
            area = 0.0;
            if (face == null || face.Surface == null || loop == null || loop.Length < 3)
            {
                return false;
            }
            try
            {
                ICurve2D[] loop2D = new ICurve2D[loop.Length];
                for (int i = 0; i < loop.Length; ++i)
                {
                    ICurve2D curve2D = loop[i]?.Curve2D(face);
                    if (curve2D == null)
                    {
                        return false;
                    }
                    loop2D[i] = curve2D.Clone();
                }
                double signedArea = Border.SignedArea(loop2D);
                // A degenerate or non-finite loop is rejected before a Border is built from it.
                if (double.IsNaN(signedArea) || double.IsInfinity(signedArea) || Math.Abs(signedArea) <= Precision.eps)
                {
                    return false;
                }
                Border border = new Border(loop2D);
                SimpleShape shape = new SimpleShape(border);
                if (shape == null || shape.Empty)
                {
                    return false;
                }
                face.area = shape;
                area = Math.Abs(shape.Area);
                // A failure to set the surface bounds does not undo the area that has already been
                // assigned.
                try
                {
                    face.Surface.SetBounds(shape.GetExtent());
                }
                catch
                {
                }
                return !double.IsNaN(area) && !double.IsInfinity(area) && area > Precision.eps;
            }
            catch
            {
                area = 0.0;
                return false;
            }
        }

        /// <summary>
        /// Walks the loop in its given order to find which edges run against the walk direction on
        /// the face. Pass 0 leaves loop[0] from Vertex1 and pass 1 from Vertex2. Each later edge
        /// must touch the current vertex, and its far vertex becomes current. The walk succeeds
        /// only if it ends on the start vertex. For example, a(A→B), b(C→B), c(C→A) in pass 0 go
        /// A→B, B→C through b's Vertex2, then C→A, and close.
        /// </summary>
        private static bool IxviToTryGetOrderedLoopReverseOnFace(RalveLin.GeoObject.Face face, Edge[] loop, double precision, out HashSet<Edge> reverseOnFace)
        {
            reverseOnFace = null;
            if (face == null || loop == null || loop.Length < 3)
            {
                return false;
            }
            for (int pass = 0; pass < 2; ++pass)
            {
                HashSet<Edge> candidateReverse = new HashSet<Edge>();
                Edge first = loop[0];
                if (first == null || first.Vertex1 == null || first.Vertex2 == null)
                {
                    continue;
                }
                // start is fixed by the pass, and current moves along the loop as edges are
                // consumed.
                Vertex start = pass == 0 ? first.Vertex1 : first.Vertex2;
                Vertex current = pass == 0 ? first.Vertex2 : first.Vertex1;
                bool reverse;
                // The helper decides, from the two positions, whether the edge's face curve runs
                // against that direction; if it cannot decide, the pass is abandoned.
                if (!IxviToTryGetFaceCurveReverseForPoints(first, face, start.Position, current.Position, precision, out reverse))
                {
                    continue;
                }
                if (reverse)
                {
                    candidateReverse.Add(first);
                }
                bool ok = true;
                for (int i = 1; i < loop.Length; ++i)
                {
                    Edge edge = loop[i];
                    if (edge == null || edge.Vertex1 == null || edge.Vertex2 == null)
                    {
                        ok = false;
                        break;
                    }
                    Vertex next = null;
                    // If both ends of an edge match the current vertex, Vertex1 wins and the walk
                    // continues to Vertex2.
                    if (IxviToSameVertexOnFace(edge.Vertex1, current, face, precision))
                    {
                        next = edge.Vertex2;
                    }
                    else if (IxviToSameVertexOnFace(edge.Vertex2, current, face, precision))
                    {
                        next = edge.Vertex1;
                    }
                    if (next == null || !IxviToTryGetFaceCurveReverseForPoints(edge, face, current.Position, next.Position, precision, out reverse))
                    {
                        ok = false;
                        break;
                    }
                    if (reverse)
                    {
                        candidateReverse.Add(edge);
                    }
                    current = next;
                }
                // An open walk or a broken link drops this pass's reverse set, and the other
                // orientation is tried.
                if (!ok || !IxviToSameVertexOnFace(current, start, face, precision))
                {
                    continue;
                }
                reverseOnFace = candidateReverse;
                return true;
            }
            return false;
        }

        /// <summary>
        /// For each two-edge hole whose edges both share their vertex pair with a single outline
        /// edge, this tries putting each of the hole's intersection edges in place of that outline
        /// edge. It reorders the loop, checks its area and keeps the best candidate. A consumed
        /// hole is dropped, and unmatched holes are kept. Replacements build on each other, so a
        /// later hole is matched against the outline already changed by earlier ones. The whole
        /// result must pass the attach check, or the method fails.
        /// </summary>
        private bool IxviToTryReplaceBoundaryChordWithIntersectionArc(
            RalveLin.GeoObject.Face faceToSplit,
            Edge[] outline,
            Edge[][] holes,
            double outlineArea,
            out Edge[] replacementOutline,
            out Edge[][] replacementHoles)
        {
            // The outputs default to the inputs, so a false return hands back the caller's loops
            // as they were.
            replacementOutline = outline;
            replacementHoles = holes;
            if (faceToSplit == null || outline == null || outline.Length < 3 || holes == null || holes.Length == 0)
            {
                return false;
            }
            double precision = IxviToBoundaryLoopRepairTolerance(faceToSplit);
            double area = Math.Abs(outlineArea);
            if (area <= Precision.eps)
            {
                return false;
            }
            List<Edge> replacedOutline = new List<Edge>(outline);
            List<Edge[]> keptHoles = new List<Edge[]>();
            bool replacedAny = false;
            for (int holeIndex = 0; holeIndex < holes.Length; ++holeIndex)
            {
                Edge[] hole = holes[holeIndex];
                // Only holes of exactly two edges qualify; any other hole is passed through
                // untouched.
                if (hole == null || hole.Length != 2)
                {
                    keptHoles.Add(hole);
                    continue;
                }
                int outlineIndex = -1;
                for (int i = 0; i < replacedOutline.Count; ++i)
                {
                    Edge boundaryEdge = replacedOutline[i];
                    if (boundaryEdge == null)
                    {
                        continue;
                    }
                    // Both hole edges must match the same outline edge's vertex pair, so the hole
                    // spans exactly that chord.
                    bool firstMatch = hole[0] != null && IxviToSameVertexPairOnFace(boundaryEdge, hole[0], faceToSplit, precision);
                    bool secondMatch = hole[1] != null && IxviToSameVertexPairOnFace(boundaryEdge, hole[1], faceToSplit, precision);
                    if (firstMatch && secondMatch)
                    {
                        outlineIndex = i;
                        break;
                    }
                }
                if (outlineIndex < 0)
                {
                    keptHoles.Add(hole);
                    continue;
                }
                Edge bestArc = null;
                Edge[] bestLoop = null;
                double bestArea = 0.0;
                bool bestDirectionMatch = false;
                int bestSurvivalRank = -1;
                for (int holeEdgeIndex = 0; holeEdgeIndex < hole.Length; ++holeEdgeIndex)
                {
                    Edge candidate = hole[holeEdgeIndex];
                    if (candidate == null || !IxviToIsIntersectionEdge(candidate))
                    {
                        continue;
                    }
                    // Each candidate works on its own copy, so a rejected candidate leaves
                    // replacedOutline as it was.
                    List<Edge> candidateOutline = new List<Edge>(replacedOutline);
                    candidateOutline[outlineIndex] = candidate;
                    Edge[] orderedLoop = IxviToOrderResultFaceLoop(candidateOutline.ToArray(), null);
                    if (orderedLoop == null || orderedLoop.Length < 3)
                    {
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("Result boundary chord candidate reject face=" + IxviToDescribeBRepFace(faceToSplit) + " candidate=" + IxviToDescribeBRepEdge(candidate, faceToSplit) + " reason=order-loop");
                        }
                        continue;
                    }
                    double signedArea;
                    if (!IxviToTryEvaluateLoopAreaOnFace(faceToSplit, orderedLoop, out signedArea))
                    {
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation("Result boundary chord candidate reject face=" + IxviToDescribeBRepFace(faceToSplit) + " candidate=" + IxviToDescribeBRepEdge(candidate, faceToSplit) + " reason=area-eval");
                        }
                        continue;
                    }
                    double loopArea = Math.Abs(signedArea);
                    double constructedArea;
                    bool hasConstructedArea = IxviToTryEvaluateConstructedLoopAreaOnFace(faceToSplit, orderedLoop, out constructedArea);
                    // directionMatch and survivalRank only break area ties below, apart from the
                    // union exception for planar area mismatches.
                    bool directionMatch = IxviToSameDirectedVertexPairOnFace(replacedOutline[outlineIndex], candidate, faceToSplit, precision);
                    string survivalDetail;
                    int survivalRank = IxviToBoundaryReplacementArcSurvivalRank(faceToSplit, candidate, out survivalDetail);
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation(
                            "Result boundary chord candidate face=" + IxviToDescribeBRepFace(faceToSplit) +
                            " candidate=" + IxviToDescribeBRepEdge(candidate, faceToSplit) +
                            " area=" + loopArea.ToString("G9") +
                            " signedArea=" + signedArea.ToString("G9") +
                            " directed=" + directionMatch.ToString() +
                            " constructedArea=" + (hasConstructedArea ? constructedArea.ToString("G9") : "<unavailable>") +
                            " survivalRank=" + survivalRank.ToString() + "(" + survivalDetail + ")" +
                            " faces=[" + IxviToDescribeBRepEdgeFaces(candidate) + "]");
                    }
                    if (loopArea <= Precision.eps)
                    {
                        continue;
                    }
                    // The candidate loop may exceed the original outline area by 0.1%. The only
                    // exception is a non-planar surface in an operation that has a swept or pipe
                    // shell, which is allowed 25%.
                    double allowedAreaFactor = faceToSplit.Surface is RalveLin.GeoObject.PlaneSurface
                        ? 1.001
                        : (IxviToOperationHasSweptOrPipeShell() ? 1.25 : 1.001);
                    double selectionArea = loopArea;
                    // On planes, a constructed area that differs from the UV area by more than 2%
                    // of the outline area rejects the candidate. The exception is a union with
                    // survivalRank > 0 and a constructed area between 5% and the allowed factor of
                    // the outline. Example: with area 10, loopArea 10.5 and constructedArea 8, the
                    // mismatch of 2.5 exceeds 0.2, but a union with rank 2 accepts, and 8 is used
                    // as the selection area.
                    if (faceToSplit.Surface is RalveLin.GeoObject.PlaneSurface && hasConstructedArea)
                    {
                        double wrappedConstructedArea = Math.Abs(constructedArea);
                        double constructedMismatch = Math.Abs(wrappedConstructedArea - loopArea);
                        double constructedTolerance = Math.Max(area * 0.02, Precision.eps * 1000.0);
                        if (constructedMismatch > constructedTolerance)
                        {
                            bool acceptedBooleanCut = operation == Operation.union &&
                                survivalRank > 0 &&
                                wrappedConstructedArea > Precision.eps &&
                                wrappedConstructedArea >= area * 0.05 &&
                                wrappedConstructedArea <= area * allowedAreaFactor;
                            if (!acceptedBooleanCut)
                            {
                                if (IxviToTraceBRepOperationEnabled)
                                {
                                    IxviToTraceBRepOperation("Result boundary chord candidate reject face=" + IxviToDescribeBRepFace(faceToSplit) + " candidate=" + IxviToDescribeBRepEdge(candidate, faceToSplit) + " reason=constructed-area-mismatch loopArea=" + loopArea.ToString("G9") + " constructedArea=" + wrappedConstructedArea.ToString("G9") + " tol=" + constructedTolerance.ToString("G9"));
                                }
                                continue;
                            }
                            selectionArea = wrappedConstructedArea;
                            if (IxviToTraceBRepOperationEnabled)
                            {
                                IxviToTraceBRepOperation("Result boundary chord candidate use constructed area face=" + IxviToDescribeBRepFace(faceToSplit) + " candidate=" + IxviToDescribeBRepEdge(candidate, faceToSplit) + " loopArea=" + loopArea.ToString("G9") + " constructedArea=" + selectionArea.ToString("G9"));
                            }
                        }
                    }
                    // Both the UV area and the substituted constructed area must fall in the
                    // window from 5% of the outline area to the allowed factor.
                    if (selectionArea > area * allowedAreaFactor || selectionArea < area * 0.05)
                    {
                        continue;
                    }
                    // The largest selection area wins. Areas within max(area×1e-8, eps×1000) count
                    // as a tie, which a higher survival rank breaks first and a matching direction
                    // second.
                    double areaTolerance = Math.Max(area * 1.0e-8, Precision.eps * 1000.0);
                    bool shouldSelect = bestArc == null ||
                        selectionArea > bestArea + areaTolerance ||
                        (Math.Abs(selectionArea - bestArea) <= areaTolerance &&
                         (survivalRank > bestSurvivalRank ||
                          (survivalRank == bestSurvivalRank && directionMatch && !bestDirectionMatch)));
                    if (shouldSelect)
                    {
                        bestArc = candidate;
                        bestLoop = orderedLoop;
                        bestArea = selectionArea;
                        bestDirectionMatch = directionMatch;
                        bestSurvivalRank = survivalRank;
                    }
                }
                if (bestArc == null || bestLoop == null)
                {
                    keptHoles.Add(hole);
                    continue;
                }
                // The chosen ordered loop becomes the base outline for the remaining holes.
                replacedOutline = new List<Edge>(bestLoop);
                replacedAny = true;
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation(
                        "Result replace boundary chord with intersection arc face=" + IxviToDescribeBRepFace(faceToSplit) +
                        " outlineEdge=" + IxviToDescribeBRepEdge(outline[outlineIndex], faceToSplit) +
                        " arc=" + IxviToDescribeBRepEdge(bestArc, faceToSplit) +
                        " oldArea=" + area.ToString("G9") +
                        " newArea=" + bestArea.ToString("G9"));
                }
            }
            if (!replacedAny)
            {
                return false;
            }
            // The final outline and the kept holes are reordered before the attach check decides
            // whether the repair stands.
            Edge[] repairedOutline = IxviToOrderResultFaceLoop(replacedOutline.ToArray(), null);
            Edge[][] repairedHoles = IxviToOrderResultFaceLoops(keptHoles.ToArray(), null);
            string rejectReason;
            if (!IxviToCanAttachResultFaceEdges(faceToSplit, repairedOutline, repairedHoles, out rejectReason))
            {
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("Result reject boundary chord replacement face=" + IxviToDescribeBRepFace(faceToSplit) + " reason=" + rejectReason);
                }
                return false;
            }
            replacementOutline = repairedOutline;
            replacementHoles = repairedHoles;
            return true;
        }

        /// <summary>
        /// Finds the face on the far side of the candidate edge. It uses GetOtherFace first, then
        /// the first face in candidate.Faces that is not faceToSplit by reference, and returns null
        /// if that enumeration throws or finds nothing.
        /// </summary>
        private RalveLin.GeoObject.Face IxviToGetOtherFaceForBoundaryReplacementArc(RalveLin.GeoObject.Face faceToSplit, Edge candidate)
        {
            RalveLin.GeoObject.Face otherFace = GetOtherFace(candidate, faceToSplit);
            if (otherFace != null)
            {
                return otherFace;
            }
            try
            {
                foreach (RalveLin.GeoObject.Face face in candidate.Faces)
                {
                    if (face != null && !ReferenceEquals(face, faceToSplit))
                    {
                        return face;
                    }
                }
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Ranks a replacement arc by what happens to the face on its other side. Outside a union
        /// every arc gets rank 1. In a union, rank 0 means the other face is discarded by the
        /// boolean state, rank 2 means its side is known and not Boundary, and rank 1 covers a
        /// missing other face or an unknown or boundary side. detail names the case for tracing.
        /// </summary>
        private int IxviToBoundaryReplacementArcSurvivalRank(RalveLin.GeoObject.Face faceToSplit, Edge candidate, out string detail)
        {
            detail = "not-ranked";
            if (operation != Operation.union)
            {
                return 1;
            }
            RalveLin.GeoObject.Face otherFace = IxviToGetOtherFaceForBoundaryReplacementArc(faceToSplit, candidate);
            if (otherFace == null)
            {
                detail = "other-face=null";
                return 1;
            }
            BRepOperation.IxviToBRepFaceSide otherSide;
            string otherReason;
            if (IxviToShouldDiscardFaceByBooleanState(otherFace, out otherSide, out otherReason))
            {
                detail = "other-face-discard " + IxviToDescribeBRepFace(otherFace) + " side=" + otherSide.ToString() + "(" + otherReason + ")";
                return 0;
            }
            if (otherSide != BRepOperation.IxviToBRepFaceSide.Unknown && otherSide != BRepOperation.IxviToBRepFaceSide.Boundary)
            {
                detail = "other-face-kept " + IxviToDescribeBRepFace(otherFace) + " side=" + otherSide.ToString() + "(" + otherReason + ")";
                return 2;
            }
            detail = "other-face-unknown " + IxviToDescribeBRepFace(otherFace) + " side=" + otherSide.ToString() + "(" + otherReason + ")";
            return 1;
        }

        /// <summary>
        /// Produces a trace text of the form "count=N | 0:edge | 1:edge …", describing each edge in
        /// loop order.
        /// </summary>
        private static string IxviToDescribeLoopEdges(Edge[] loop, RalveLin.GeoObject.Face face)
        {
            if (loop == null)
            {
                return "<null-loop>";
            }
            System.Text.StringBuilder builder = new System.Text.StringBuilder();
            builder.Append("count=");
            builder.Append(loop.Length.ToString());
            for (int i = 0; i < loop.Length; ++i)
            {
                builder.Append(" | ");
                builder.Append(i.ToString());
                builder.Append(":");
                builder.Append(IxviToDescribeBRepEdge(loop[i], face));
            }
            return builder.ToString();
        }

        /// <summary>
        /// Builds the complement loops used for a union. The face's outline is added through the
        /// face-based overload, then every input loop is added with a negative key. A non-negative
        /// key k becomes -max(|k|, eps), so 3.5 becomes -3.5 and 0 becomes -eps, while keys that
        /// are already negative are kept.
        /// </summary>
        private static LoopCollection IxviToBuildUnionComplementLoops(RalveLin.GeoObject.Face faceToSplit, LoopCollection loops)
        {
            LoopCollection complements = new LoopCollection();
            List<Edge> complementOuter = new List<Edge>(faceToSplit.OutlineEdges);
            complements.AddUnique(complementOuter, faceToSplit);
            foreach (var entry in loops)
            {
                double key = entry.Key;
                if (key >= 0.0)
                {
                    key = -Math.Max(Math.Abs(key), Precision.eps);
                }
                complements.AddUnique(key, entry.Value);
            }
            return complements;
        }

        /// <summary>
        /// Does the same as the union variant, but first tries to add the outline with explicit UV
        /// curves keyed by its positive absolute area, oriented so their signed area is positive.
        /// If the 2D curves are incomplete, the area is non-finite or at most 1e-12, or anything
        /// throws, the face-based overload is used instead. Input loops get the same negative keys
        /// as in the union variant.
        /// </summary>
        private static LoopCollection IxviToBuildDifferenceToolComplementLoops(RalveLin.GeoObject.Face faceToSplit, LoopCollection loops)
        {
            LoopCollection complements = new LoopCollection();
            List<Edge> complementOuter = new List<Edge>(faceToSplit.OutlineEdges);
            bool addedExplicitOuter = false;
            try
            {
                ICurve2D[] face2D = faceToSplit.Get2DCurves(complementOuter);
                // Array.IndexOf with null rejects the outline if any edge lacks a 2D curve.
                if (face2D != null && face2D.Length > 0 && Array.IndexOf(face2D, null) < 0)
                {
                    double signedArea = Border.SignedArea(face2D);
                    if (!double.IsNaN(signedArea) && !double.IsInfinity(signedArea) && Math.Abs(signedArea) > 1.0e-12)
                    {
                        ICurve2D[] uvComplement = face2D;
                        // A negative signed area is turned positive by reversing both the order
                        // and each curve: [c0, c1, c2] becomes [rev c2, rev c1, rev c0].
                        if (signedArea < 0.0)
                        {
                            uvComplement = new ICurve2D[face2D.Length];
                            for (int i = 0; i < face2D.Length; ++i)
                            {
                                // The reversal is applied to the clone returned by Clone, not to
                                // the entry in face2D.
                                ICurve2D reversed = face2D[face2D.Length - 1 - i].Clone();
                                reversed.Reverse();
                                uvComplement[i] = reversed;
                            }
                        }
                        complements.AddUnique(Math.Abs(signedArea), new Pair<List<Edge>, ICurve2D[]>(complementOuter, uvComplement));
                        addedExplicitOuter = true;
                    }
                }
            }
            catch
            {
            }
            if (!addedExplicitOuter)
            {
                complements.AddUnique(complementOuter, faceToSplit);
            }
            foreach (var entry in loops)
            {
                double key = entry.Key;
                if (key >= 0.0)
                {
                    key = -Math.Max(Math.Abs(key), Precision.eps);
                }
                complements.AddUnique(key, entry.Value);
            }
            return complements;
        }

        /// <summary>
        /// Treats two vertices as the same when they are the same object, when their 3D positions
        /// lie within precision, or when their positions on the face lie within precision. A throw
        /// in either distance test falls through to the next one, and a null face skips the on-face
        /// test.
        /// </summary>
        private static bool IxviToSameVertexOnFace(Vertex first, Vertex second, RalveLin.GeoObject.Face face, double precision)
        {
            if (ReferenceEquals(first, second))
            {
                return true;
            }
            if (first == null || second == null)
            {
                return false;
            }
            try
            {
                if ((first.Position | second.Position) <= precision)
                {
                    return true;
                }
            }
            catch
            {
            }
            if (face != null)
            {
                try
                {
                    if ((first.GetPositionOnFace(face) | second.GetPositionOnFace(face)) <= precision)
                    {
                        return true;
                    }
                }
                catch
                {
                }
            }
            return false;
        }

        /// <summary>
        /// Checks the 3D distance only; a throw while reading the position gives false.
        /// </summary>
        private static bool IxviToSameVertexAndPoint(Vertex vertex, GeoPoint point, double precision)
        {
            if (vertex == null)
            {
                return false;
            }
            try
            {
                return (vertex.Position | point) <= precision;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the edge vertex that lies within precision of the point, checking Vertex1 before
        /// Vertex2. An edge whose two ends both match therefore returns Vertex1, and no match gives
        /// null.
        /// </summary>
        private static Vertex IxviToFindEdgeVertexAtPoint(Edge edge, GeoPoint point, double precision)
        {
            if (edge == null)
            {
                return null;
            }
            try
            {
                if (IxviToSameVertexAndPoint(edge.Vertex1, point, precision))
                {
                    return edge.Vertex1;
                }
                if (IxviToSameVertexAndPoint(edge.Vertex2, point, precision))
                {
                    return edge.Vertex2;
                }
            }
            catch
            {
            }
            return null;
        }
    }
}
