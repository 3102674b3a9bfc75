/*
 * Static helpers on Shell that pick which wire loop of a trimmed face to keep, commit face trims
 * as a unit, and rebuild a thick solid by connecting faces at growing tolerances.
 * SelectWireLoopContainingAnySection scores each candidate loop through ScoreHistoryBatchWireLoop.
 * That scoring classifies every loop edge twice: as a piece of a section edge, and as a piece of a
 * kept or removed source boundary edge. Both tests try the face's pcurves first and fall back to
 * 3D curves. TryCommitHistoryBatchFaceTrims applies all trims and validations in a fixed order and
 * rolls every face back on any failure. TryBuildThickSolidWithFuzzyConnect runs a tolerance ladder
 * on fresh face clones under a time budget.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.Json;
using System.Runtime.Serialization;
using RalveLin.Shapes;
using RalveLin.Attribute;
using static System.Net.Mime.MediaTypeNames;
using System.Collections.Concurrent;
using RalveLin.Actions;
using RalveLin.Curve2D;
using Line2D = RalveLin.Curve2D.Line2D;
using Svg.DataTypes;
using static RalveLin.Plane;


namespace RalveLin.GeoObject
{
    /// <summary>
    /// Wird eine geschlossene Fläche mit gerichteten Flächen
    /// geschlossen (Schal = Haut), so spricht man von einer geschlossenen Schale 
    /// engl.: shell / dt.: Schale
    /// 
    /// A shell is a connected set of oriented faces.
    /// 
    /// </summary>
    public partial class Shell : IGeoObjectImpl, ISerializable, RalveLin.Attribute.IColorDef,
        RalveLin.Attribute.ITransparency, IGetSubShapes, IGeoObjectOwner,IDeserializationCallback, IExportStep,IJsonSerialize,IJsonSerializeDone
    {
        /// <summary>
        /// Writes CSV trace rows for one chosen loop: one selLoop row, then for each edge a selEdge
        /// row and three selPt rows. The kind code joins the section flag with the source boundary
        /// kind. For example, a section edge lying on a source edge in removeSet gives "SR", and a
        /// plain edge with no source match gives "U".
        /// </summary>
        private static void TraceHistoryBatchSelectedLoopCsv(
            Face face,
            BRepWire2DLoop loop,
            IReadOnlyList<Edge> sectionEdges,
            IReadOnlyList<Edge> sourceLoop,
            HashSet<Edge> removeSet,
            double tolerance)
        {
            // Returning here first means the section and source classifications, which sample
            // curves, cost nothing when candidate tracing is off.
            if (!TraceHistoryBatchCandidatesEnabled())
                return;
            if (loop == null || loop.Edges == null) return;

            // CSV: selLoop,<surface>,<edgeCount>,<absArea>
            // CSV: selEdge,<surface>,<edgeIdx>,<kind>,<geomType>,<len>
            // CSV: selPt,<surface>,<edgeIdx>,<point>,<x>,<y>,<z>  (polyline 端点들)
            string surfCode = TraceSurfaceCode(face);
            // The "R" format round-trips doubles, so traced areas and lengths can be parsed back
            // to the exact values.
            TraceThick("selLoop," + surfCode + "," + loop.Edges.Length.ToString()
                + "," + loop.AbsoluteArea.ToString("R"));
            for (int e = 0; e < loop.Edges.Length; e++)
            {
                Edge edge = loop.Edges[e];
                if (edge == null) continue;
                // An edge can be both a section piece and a source boundary piece, so both tests
                // run independently.
                bool isSec = IsHistoryBatchSectionEdge(face, edge, sectionEdges, tolerance);
                int kind = HistoryBatchSourceBoundaryKind(face, edge, sourceLoop, removeSet, tolerance);
                // kind: K=keep boundary, R=removed boundary, S=section, U=unknown
                string kindStr = isSec ? (kind > 0 ? "SK" : kind < 0 ? "SR" : "S")
                                       : (kind > 0 ? "K" : kind < 0 ? "R" : "U");
                // Taken from the 3D curve when possible; otherwise from the pcurve, see
                // HistoryBatchEdgeLength.
                double len = HistoryBatchEdgeLength(face, edge);
                TraceThick("selEdge," + surfCode + "," + e.ToString() + "," + kindStr + ","
                    + (edge.Curve3D?.GetType().Name ?? "null") + "," + len.ToString("R"));
                // 와이어 곡선 위의 짧은 polyline 샘플(시작/중간/끝) - 형상 재구성용.
                if (edge.Curve3D != null)
                {
                    // Points at parameters 0, 0.5 and 1. The middle one is the parameter midpoint,
                    // which need not be the arc-length midpoint.
                    TraceHistoryBatchSelectedLoopPointCsv(surfCode, e, "s", edge.Curve3D.StartPoint);
                    TraceHistoryBatchSelectedLoopPointCsv(surfCode, e, "m", edge.Curve3D.PointAt(0.5));
                    TraceHistoryBatchSelectedLoopPointCsv(surfCode, e, "e", edge.Curve3D.EndPoint);
                }
            }
        }
        private static void TraceHistoryBatchSelectedLoopPointCsv(
            string surface,
            int edgeIndex,
            string pointKind,
            GeoPoint point)
        {
            // One row per sample: surface code, edge index, the s/m/e marker and the
            // full-precision coordinates.
            TraceThick("selPt," + surface + "," + edgeIndex.ToString() + "," + pointKind + "," + point.x.ToString("R") + "," + point.y.ToString("R") + "," + point.z.ToString("R"));
        }

        /// <summary>
        /// Writes one header line and one summary line per loop with edge count, section-edge count
        /// and absolute area. A null list or a null loop gets its own line instead of being skipped
        /// silently.
        /// </summary>
        private static void TraceHistoryBatchLoops(
            Face face,
            List<BRepWire2DLoop> loops,
            IReadOnlyList<Edge> sectionEdges,
            double tolerance,
            string context)
        {
            if (!TraceHistoryBatchCandidatesEnabled())
                return;
            if (loops == null)
            {
                TraceThick(context + " loops=null");
                return;
            }
            // This set is only used for the count in the header, so duplicate section edges are
            // counted once. The per-edge test below uses the list and matches geometrically.
            HashSet<Edge> sections = sectionEdges == null ? new HashSet<Edge>() : new HashSet<Edge>(sectionEdges);
            TraceThick(context + " loops=" + loops.Count.ToString()
                + " face=" + (face?.Surface?.GetType().Name ?? "null")
                + " sections=" + sections.Count.ToString());
            for (int i = 0; i < loops.Count; i++)
            {
                BRepWire2DLoop loop = loops[i];
                if (loop == null)
                {
                    TraceThick(context + " loop[" + i.ToString() + "]=null");
                    continue;
                }
                int sectionCount = 0;
                // A loop with null Edges is still reported, with zero edges, zero sections and its
                // area.
                int edgeCount = loop.Edges?.Length ?? 0;
                if (loop.Edges != null)
                {
                    for (int e = 0; e < loop.Edges.Length; e++)
                    {
                        if (IsHistoryBatchSectionEdge(face, loop.Edges[e], sectionEdges, tolerance))
                            sectionCount++;
                    }
                }
                TraceThick(context + " loop[" + i.ToString() + "]"
                    + " edges=" + edgeCount.ToString()
                    + " sectionCount=" + sectionCount.ToString()
                    + " area=" + loop.AbsoluteArea.ToString("R"));
            }
        }

        /// <summary>
        /// Compares two edge arrays by reference, ignoring order. Lengths must match and any null
        /// entry gives false. Membership is checked only from second into first, so with
        /// duplicates, {a,a,b} and {a,b,b} compare equal.
        /// </summary>
        private static bool SameFaceLoopEdges(Edge[] first, Edge[] second)
        {
            if (first == null || second == null || first.Length != second.Length)
                return false;
            HashSet<Edge> set = new HashSet<Edge>();
            for (int i = 0; i < first.Length; i++)
            {
                if (first[i] == null)
                    return false;
                set.Add(first[i]);
            }
            for (int i = 0; i < second.Length; i++)
            {
                if (second[i] == null || !set.Contains(second[i]))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// True when the edge is one of the section edges or matches one geometrically. A null edge
        /// or a null or empty section list gives false, and null sections are skipped.
        /// </summary>
        private static bool IsHistoryBatchSectionEdge(
            Face face,
            Edge edge,
            IReadOnlyList<Edge> sectionEdges,
            double tolerance)
        {
            if (edge == null || sectionEdges == null || sectionEdges.Count == 0)
                return false;
            for (int i = 0; i < sectionEdges.Count; i++)
            {
                Edge section = sectionEdges[i];
                if (section == null)
                    continue;
                if (object.ReferenceEquals(edge, section))
                    return true;
                if (IsHistoryBatchSectionEdgePiece(face, edge, section, tolerance))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Containment is tested both ways, so the edge may be a split piece of the section or the
        /// section a piece of the edge. When both pcurves exist, the 2D result is final. The 3D
        /// test is reached only if a pcurve is missing or the 2D path threw.
        /// </summary>
        private static bool IsHistoryBatchSectionEdgePiece(
            Face face,
            Edge edge,
            Edge section,
            double tolerance)
        {
            if (face == null || edge?.Curve3D == null || section?.Curve3D == null)
                return false;
            try
            {
                ICurve2D edge2d = edge.Curve2D(face);
                ICurve2D section2d = section.Curve2D(face);
                if (edge2d != null && section2d != null)
                {
                    // The parameter-space tolerance is twenty times the virtual boundary node
                    // tolerance, but never below 1e-6.
                    double uvTol = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 20d,
                        1e-6);
                    if (Curve2DContainsCurvePiece(face, section2d, edge2d, uvTol)
                        || Curve2DContainsCurvePiece(face, edge2d, section2d, uvTol))
                        return true;
                    return false;
                }
            }
            catch
            {
            }

            // The 3D tolerance is at least ten times the caller's tolerance.
            double tol = Math.Max(PcurveSurfaceConsistencyTolerance(tolerance), tolerance * 10d);
            if (CurveContainsCurvePiece(section.Curve3D, edge.Curve3D, tol))
                return true;
            return CurveContainsCurvePiece(edge.Curve3D, section.Curve3D, tol);
        }

        /// <summary>
        /// Samples the piece at parameters 0, 0.5 and 1 and projects each sample onto the container
        /// with PositionOf. Each projected position must lie in [0,1] with 1e-6 slack, and the
        /// container point there must be within tolerance. A NaN or infinite position, or any
        /// exception, gives false. Only these three points are checked.
        /// </summary>
        private static bool CurveContainsCurvePiece(ICurve container, ICurve piece, double tolerance)
        {
            if (container == null || piece == null)
                return false;
            double[] samples = new double[] { 0d, 0.5d, 1d };
            for (int i = 0; i < samples.Length; i++)
            {
                try
                {
                    GeoPoint p = piece.PointAt(samples[i]);
                    double position = container.PositionOf(p);
                    if (double.IsNaN(position) || double.IsInfinity(position))
                        return false;
                    // Example: a position of 1.0000005 passes and goes through Clamp01 below;
                    // 1.00001 is rejected as lying beyond the container's end.
                    if (position < -1e-6 || position > 1d + 1e-6)
                        return false;
                    GeoPoint cp = container.PointAt(Clamp01(position));
                    // cp | p is the gap between the container point and the sample, compared
                    // against tolerance.
                    if ((cp | p) > tolerance)
                        return false;
                }
                catch
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Same three-sample test as CurveContainsCurvePiece, in a face's parameter space. When a
        /// face is given, distances use UvDistanceOnFace so samples across a periodic seam can
        /// still match.
        /// </summary>
        private static bool Curve2DContainsCurvePiece(
            Face face,
            ICurve2D container,
            ICurve2D piece,
            double tolerance)
        {
            if (container == null || piece == null)
                return false;
            double[] samples = new double[] { 0d, 0.5d, 1d };
            for (int i = 0; i < samples.Length; i++)
            {
                try
                {
                    GeoPoint2D p = piece.PointAt(samples[i]);
                    double position = container.PositionOf(p);
                    if (double.IsNaN(position) || double.IsInfinity(position))
                        return false;
                    if (position < -1e-6 || position > 1d + 1e-6)
                        return false;
                    GeoPoint2D cp = container.PointAt(Clamp01(position));
                    double d = face == null ? (cp | p) : UvDistanceOnFace(face, cp, p);
                    if (d > tolerance)
                        return false;
                }
                catch
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Starts from the plain uv distance. On each periodic direction, it wraps the difference
        /// by one period and keeps the smaller result. Example: U period 6.283, u values 0.1 and
        /// 6.2 give du 6.1, wrapped to |6.1 - 6.283| = 0.183, with the same v. Each direction is
        /// wrapped in its own candidate, not both at once. Exceptions from the surface leave the
        /// plain distance.
        /// </summary>
        private static double UvDistanceOnFace(Face face, GeoPoint2D first, GeoPoint2D second)
        {
            double d = first | second;
            if (face?.Surface == null)
                return d;
            try
            {
                if (face.Surface.IsUPeriodic)
                {
                    double period = face.Surface.UPeriod;
                    // A period at or below Precision.eps is skipped rather than used for wrapping.
                    if (period > Precision.eps)
                    {
                        double du = Math.Abs(first.x - second.x);
                        du = Math.Min(du, Math.Abs(du - period));
                        double dv = first.y - second.y;
                        d = Math.Min(d, Math.Sqrt(du * du + dv * dv));
                    }
                }
                if (face.Surface.IsVPeriodic)
                {
                    double period = face.Surface.VPeriod;
                    if (period > Precision.eps)
                    {
                        double dv = Math.Abs(first.y - second.y);
                        dv = Math.Min(dv, Math.Abs(dv - period));
                        double du = first.x - second.x;
                        d = Math.Min(d, Math.Sqrt(du * du + dv * dv));
                    }
                }
            }
            catch
            {
            }
            return d;
        }

        /// <summary>
        /// Scores every non-null loop and traces each score twice, once readable and once as a CSV
        /// row. Loops with no section edge or negligible area are skipped, and the best remaining
        /// loop by IsBetterHistoryBatchWireLoopScore is returned. Without section edges the result
        /// is null. If no loop qualifies, a single loop is still returned when it is the only one
        /// and has area.
        /// </summary>
        private static BRepWire2DLoop SelectWireLoopContainingAnySection(
            Face face,
            List<BRepWire2DLoop> loops,
            IReadOnlyList<Edge> sectionEdges,
            IReadOnlyList<Edge> sourceLoop,
            HashSet<Edge> removeSet,
            double tolerance)
        {
            if (loops == null || sectionEdges == null || sectionEdges.Count == 0)
                return null;
            BRepWire2DLoop best = null;
            IxviToHistoryBatchLoopScore bestScore = null;
            for (int i = 0; i < loops.Count; i++)
            {
                BRepWire2DLoop candidate = loops[i];
                if (candidate == null || candidate.Edges == null)
                    continue;
                IxviToHistoryBatchLoopScore score = ScoreHistoryBatchWireLoop(
                    face,
                    candidate,
                    sectionEdges,
                    sourceLoop,
                    removeSet,
                    tolerance);
                TraceThick("GetRawOffset history batch loop score["
                    + i.ToString() + "]"
                    + " edges=" + (candidate.Edges?.Length ?? 0).ToString()
                    + " section=" + score.SectionCount.ToString()
                    + " kept=" + score.KeptBoundaryCount.ToString()
                    + " removed=" + score.RemovedBoundaryCount.ToString()
                    + " unknown=" + score.UnknownBoundaryCount.ToString()
                    + " keptLen=" + score.KeptBoundaryLength.ToString("R")
                    + " removedLen=" + score.RemovedBoundaryLength.ToString("R")
                    + " area=" + score.Area.ToString("R")
                    + " value=" + score.Value.ToString("R")
                    + " face=" + (face?.Surface?.GetType().Name ?? "null"));
                // CSV trace: loopScore,<surface>,<loopIdx>,<edgeCount>,<section>,<kept>,<removed>,<unknown>,<keptLen>,<removedLen>,<area>,<value>
                TraceThick("loopScore," + TraceSurfaceCode(face) + "," + i.ToString()
                    + "," + (candidate.Edges?.Length ?? 0).ToString()
                    + "," + score.SectionCount.ToString()
                    + "," + score.KeptBoundaryCount.ToString()
                    + "," + score.RemovedBoundaryCount.ToString()
                    + "," + score.UnknownBoundaryCount.ToString()
                    + "," + score.KeptBoundaryLength.ToString("R")
                    + "," + score.RemovedBoundaryLength.ToString("R")
                    + "," + score.Area.ToString("R")
                    + "," + score.Value.ToString("R"));
                // Area is compared with tolerance squared because it is in squared units. Example:
                // tolerance 1e-3 means a loop must exceed 1e-6 in area.
                if (score.Area <= tolerance * tolerance || score.SectionCount <= 0)
                    continue;
                // Only a strictly better score replaces the current best, so on a full tie the
                // earlier loop in the list is kept.
                if (bestScore == null || IsBetterHistoryBatchWireLoopScore(score, bestScore, tolerance))
                {
                    bestScore = score;
                    best = candidate;
                }
            }
            if (bestScore != null)
                return best;
            if (loops.Count == 1 && loops[0] != null && loops[0].AbsoluteArea > tolerance * tolerance)
                return loops[0];
            return null;
        }

        /// <summary>
        /// Adds up counts and lengths per edge class. A section edge also counts as kept or removed
        /// if it lies on a source edge. Only edges that are neither section edges nor source pieces
        /// count as unknown. A null loop gives an all-zero score.
        /// </summary>
        private static IxviToHistoryBatchLoopScore ScoreHistoryBatchWireLoop(
            Face face,
            BRepWire2DLoop loop,
            IReadOnlyList<Edge> sectionEdges,
            IReadOnlyList<Edge> sourceLoop,
            HashSet<Edge> removeSet,
            double tolerance)
        {
            IxviToHistoryBatchLoopScore score = new IxviToHistoryBatchLoopScore();
            if (loop == null || loop.Edges == null)
                return score;
            score.Area = loop.AbsoluteArea;
            for (int i = 0; i < loop.Edges.Length; i++)
            {
                Edge edge = loop.Edges[i];
                double len = HistoryBatchEdgeLength(face, edge);
                bool isSection = IsHistoryBatchSectionEdge(face, edge, sectionEdges, tolerance);
                if (isSection)
                {
                    score.SectionCount++;
                    score.SectionLength += len;
                }
                int kind = HistoryBatchSourceBoundaryKind(face, edge, sourceLoop, removeSet, tolerance);
                if (kind > 0)
                {
                    score.KeptBoundaryCount++;
                    score.KeptBoundaryLength += len;
                }
                else if (kind < 0)
                {
                    score.RemovedBoundaryCount++;
                    score.RemovedBoundaryLength += len;
                }
                else if (!isSection)
                {
                    score.UnknownBoundaryCount++;
                    score.UnknownBoundaryLength += len;
                }
            }
            // Section length is left out of the total, so the ratios describe only the non-section
            // boundary. The floor keeps the division finite when the loop has only section edges.
            double total = Math.Max(score.KeptBoundaryLength + score.RemovedBoundaryLength + score.UnknownBoundaryLength,
                Math.Max(tolerance, RalveLin.Precision.eps));
            double keptRatio = score.KeptBoundaryLength / total;
            double removedRatio = score.RemovedBoundaryLength / total;
            double unknownRatio = score.UnknownBoundaryLength / total;
            // Example: one section edge, two kept edges of total length 3, one unknown edge of
            // length 1, nothing removed. That gives 1000 + 0.75*300 + 2*20 - 0.25*20 = 1260, plus
            // a small log-area term. IsBetterHistoryBatchWireLoopScore consults Value only as the
            // last tie-breaker.
            score.Value = score.SectionCount * 1000d
                + keptRatio * 300d
                + score.KeptBoundaryCount * 20d
                - removedRatio * 900d
                - score.RemovedBoundaryCount * 120d
                - unknownRatio * 20d
                + Math.Log(Math.Max(score.Area, tolerance * tolerance) + 1d) * 0.01;
            return score;
        }

        /// <summary>
        /// Ranks loops in this order: less removed length, fewer removed edges, more kept length,
        /// more kept edges, more section edges, then higher Value. Lengths within lenTol count as
        /// equal. Example: tolerance 1e-3 gives lenTol 0.01, so removed lengths of 0.5 and 0.505
        /// tie and the removed counts decide.
        /// </summary>
        private static bool IsBetterHistoryBatchWireLoopScore(
            IxviToHistoryBatchLoopScore candidate,
            IxviToHistoryBatchLoopScore best,
            double tolerance)
        {
            if (candidate == null)
                return false;
            if (best == null)
                return true;
            double lenTol = Math.Max(tolerance * 10d, RalveLin.Precision.eps * 1000d);
            if (candidate.RemovedBoundaryLength + lenTol < best.RemovedBoundaryLength)
                return true;
            if (best.RemovedBoundaryLength + lenTol < candidate.RemovedBoundaryLength)
                return false;
            if (candidate.RemovedBoundaryCount != best.RemovedBoundaryCount)
                return candidate.RemovedBoundaryCount < best.RemovedBoundaryCount;
            if (candidate.KeptBoundaryLength > best.KeptBoundaryLength + lenTol)
                return true;
            if (best.KeptBoundaryLength > candidate.KeptBoundaryLength + lenTol)
                return false;
            if (candidate.KeptBoundaryCount != best.KeptBoundaryCount)
                return candidate.KeptBoundaryCount > best.KeptBoundaryCount;
            if (candidate.SectionCount != best.SectionCount)
                return candidate.SectionCount > best.SectionCount;
            return candidate.Value > best.Value;
        }

        /// <summary>
        /// Returns 1 if the edge is, or lies on, a source edge not in removeSet. It returns -1 if
        /// that source edge is in removeSet, and 0 if no source edge matches. The first match in
        /// sourceLoop order decides.
        /// </summary>
        private static int HistoryBatchSourceBoundaryKind(
            Face face,
            Edge edge,
            IReadOnlyList<Edge> sourceLoop,
            HashSet<Edge> removeSet,
            double tolerance)
        {
            if (edge == null || sourceLoop == null)
                return 0;
            for (int i = 0; i < sourceLoop.Count; i++)
            {
                Edge source = sourceLoop[i];
                if (source == null)
                    continue;
                if (!(object.ReferenceEquals(edge, source) ||
                    IsHistoryBatchBoundaryPieceOfSource(face, edge, source, tolerance)))
                    continue;
                if (removeSet != null && removeSet.Contains(source))
                    return -1;
                return 1;
            }
            return 0;
        }

        /// <summary>
        /// Tests one direction only: the edge must lie on the source, not the other way round.
        /// Unlike the section test, a failed 2D check still falls through to the 3D check. With a
        /// null face or a null argument, only reference identity counts.
        /// </summary>
        private static bool IsHistoryBatchBoundaryPieceOfSource(
            Face face,
            Edge edge,
            Edge source,
            double tolerance)
        {
            if (face == null || edge == null || source == null || object.ReferenceEquals(edge, source))
                return object.ReferenceEquals(edge, source);
            try
            {
                ICurve2D edge2d = edge.Curve2D(face);
                ICurve2D source2d = source.Curve2D(face);
                if (edge2d == null || source2d == null)
                    return false;
                // Four times the face's wire tolerance, with a floor of 1e-7.
                double uvTol = Math.Max(HistoryBatchWireTolerance(face, tolerance) * 4d,
                    1e-7);
                if (Curve2DContainsCurvePiece(face, source2d, edge2d, uvTol))
                    return true;
            }
            catch
            {
            }
            try
            {
                double tol = Math.Max(PcurveSurfaceConsistencyTolerance(tolerance), tolerance * 10d);
                if (CurveContainsCurvePiece(source.Curve3D, edge.Curve3D, tol))
                    return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Never negative. Uses the 3D curve length when available and falls back to the pcurve
        /// length, which is then measured in the face's parameter space. A null edge, or failure of
        /// both sources, gives 0.
        /// </summary>
        private static double HistoryBatchEdgeLength(Face face, Edge edge)
        {
            if (edge == null)
                return 0d;
            try
            {
                if (edge.Curve3D != null)
                    return Math.Max(0d, edge.Curve3D.Length);
            }
            catch
            {
            }
            try
            {
                ICurve2D c2d = edge.Curve2D(face);
                if (c2d != null)
                    return Math.Max(0d, c2d.Length);
            }
            catch
            {
            }
            return 0d;
        }

        /// <summary>
        /// Absolute signed area of the loop's pcurves on the face. Any edge without a pcurve on
        /// this face, or any exception, gives 0.
        /// </summary>
        private static double LoopAreaOnFace(Face face, Edge[] loop)
        {
            if (face == null || loop == null || loop.Length == 0)
                return 0d;
            try
            {
                ICurve2D[] c2ds = new ICurve2D[loop.Length];
                for (int i = 0; i < loop.Length; i++)
                {
                    c2ds[i] = loop[i]?.Curve2D(face);
                    if (c2ds[i] == null)
                        return 0d;
                }
                return Math.Abs(Shapes.Border.SignedArea(c2ds));
            }
            catch
            {
                return 0d;
            }
        }


        /// <summary>
        /// Runs in stages: orient each wire loop and set each face's new outline and holes,
        /// finalize every face, validate every shared section, then detach open edges and clear
        /// vertex data. Any failed stage throws into the catch, which undoes orientation and
        /// restores the old outline and holes. The reason then says which stage failed.
        /// </summary>
        private static bool TryCommitHistoryBatchFaceTrims(
            List<IxviToRawOffsetFaceTrim> trims,
            List<IxviToRawOffsetSectionCandidate> sections,
            double tolerance,
            string context,
            out string reason)
        {
            reason = null;
            if (trims == null || trims.Count == 0)
            {
                reason = "no face trims";
                return false;
            }
            List<IxviToRawOffsetFaceTrim> oriented = new List<IxviToRawOffsetFaceTrim>();
            bool committed = false;
            try
            {
                for (int i = 0; i < trims.Count; i++)
                {
                    IxviToRawOffsetFaceTrim item = trims[i];
                    if (item?.Face == null || item.NewOutline == null)
                    {
                        reason = "invalid face trim";
                        throw new InvalidOperationException(reason);
                    }
                    // A face is added to oriented right after its orientation is applied, so
                    // rollback reverses exactly the loops that were changed.
                    ApplyWireLoopOrientation(item.Face, item.WireLoop);
                    oriented.Add(item);
                    item.Face.Set(item.Face.Surface, item.NewOutline, item.NewHoles, false, true);
                }
                for (int i = 0; i < trims.Count; i++)
                {
                    IxviToRawOffsetFaceTrim item = trims[i];
                    // Finalizing starts only after every face has its new outline, and a failure
                    // for any face rolls back all of them.
                    if (!FinalizeCommittedBoundaryTrimFace(item.Face, tolerance, context + " face[" + i.ToString() + "]", out reason))
                        throw new InvalidOperationException(reason);
                }
                // The sections list is indexed without a null test here, so callers pass a list,
                // possibly empty.
                for (int i = 0; i < sections.Count; i++)
                {
                    IxviToRawOffsetSectionCandidate section = sections[i];
                    if (!TryValidateSharedEdgeReplacement(
                        section.FirstFace,
                        section.SecondFace,
                        tolerance,
                        context + " section[" + i.ToString() + "]"))
                    {
                        reason = "shared section validation failed";
                        throw new InvalidOperationException(reason);
                    }
                }
                // Open edges are detached only after every check has passed, so a failed commit
                // leaves them connected. Each detach is best effort.
                for (int i = 0; i < sections.Count; i++)
                {
                    try { sections[i].FirstOpenEdge?.DisconnectFromVertices(); } catch { }
                    try { sections[i].SecondOpenEdge?.DisconnectFromVertices(); } catch { }
                }
                for (int i = 0; i < trims.Count; i++)
                {
                    try { trims[i].Face.ClearVertices(); } catch { }
                }
                committed = true;
                return true;
            }
            catch (Exception ex)
            {
                // A reason set before the throw is kept; only unexpected exceptions get the
                // type-and-message text.
                if (string.IsNullOrEmpty(reason))
                    reason = "commit exception=" + ex.GetType().Name + ": " + ex.Message;
                for (int i = oriented.Count - 1; i >= 0; i--)
                {
                    try { ReverseWireLoopOrientation(oriented[i].Face, oriented[i].WireLoop); }
                    catch { }
                }
                // Every trim is restored from OldOutline and OldHoles, including those whose Set
                // never ran.
                for (int i = 0; i < trims.Count; i++)
                {
                    try { trims[i].Face.Set(trims[i].Face.Surface, trims[i].OldOutline, trims[i].OldHoles, false, true); }
                    catch { }
                    try { trims[i].Face.ClearVertices(); }
                    catch { }
                }
                return false;
            }
            finally
            {
                // Clears vertex data on every face whenever the commit did not complete, including
                // after a failed rollback.
                if (!committed)
                {
                    for (int i = 0; i < trims.Count; i++)
                    {
                        try { trims[i].Face.ClearVertices(); }
                        catch { }
                    }
                }
            }
        }

        /// <summary>
        /// Samples both curves at five parameters and returns the largest distance from either
        /// curve's sample to the other curve, a two-sided gap estimate. Example: two parallel
        /// segments 0.01 apart give 0.01. A missing curve or any exception gives positive infinity.
        /// </summary>
        private static double OpenEdgePairCurveDistance(Edge first, Edge second)
        {
            if (first?.Curve3D == null || second?.Curve3D == null)
                return double.PositiveInfinity;
            double distance = 0d;
            double[] samples = new double[] { 0d, 0.25d, 0.5d, 0.75d, 1d };
            for (int i = 0; i < samples.Length; i++)
            {
                try
                {
                    double position = samples[i];
                    double d1 = first.Curve3D.DistanceTo(second.Curve3D.PointAt(position));
                    double d2 = second.Curve3D.DistanceTo(first.Curve3D.PointAt(position));
                    if (d1 > distance)
                        distance = d1;
                    if (d2 > distance)
                        distance = d2;
                }
                catch
                {
                    return double.PositiveInfinity;
                }
            }
            return distance;
        }

        /// <summary>
        /// The smaller of 2% of the absolute thickness and 0.05% of the vertex size of both shells,
        /// floored at 1000 * Precision.eps. Example: thickness 2 and size 500 give min(0.04, 0.25)
        /// = 0.04.
        /// </summary>
        private static double IxviToGetThickConnectTolerance(double thickness, Shell inner, Shell outer)
        {
            double outerSize = IxviToFastShellsVertexSize(inner, outer);
            double thicknessTolerance = Math.Abs(thickness) * 0.02d;
            double sizeTolerance = outerSize * 0.0005d;
            return Math.Max(Precision.eps * 1000d, Math.Min(thicknessTolerance, sizeTolerance));
        }

        /// <summary>
        /// A null stopwatch never runs out. Otherwise the limit is 3000 ms when skipExpensive is
        /// set and 12000 ms when it is not.
        /// </summary>
        private static bool ThickBudgetExceeded(System.Diagnostics.Stopwatch watch, bool skipExpensive)
        {
            if (watch == null)
                return false;
            // skipExpensive(복잡 형상)일 때는 예산을 짧게 잡아 끝없는 톨 시도를 막는다.
            long limit = skipExpensive ? 3000L : 12000L;
            return watch.ElapsedMilliseconds > limit;
        }
        /// <summary>
        /// boundaryID 기반 thk 코어 검증용: on=1이면 tole-복사 유한 톨을 진정한 폴백으로 허용(기본 off→strict empty).
        /// </summary>
        private static bool AllowComplexThickLimitedToleranceFallback()
        {
            try
            {
                // Only "1" or a case-insensitive "true" enables it; an unset variable, any other
                // value or a read failure gives false.
                string v = System.Environment.GetEnvironmentVariable("IXVITO_THICK_ALLOW_LIMITED_TOLERANCE_FALLBACK");
                return v == "1" || string.Equals(v, "true", System.StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Tries a ladder of seven connection tolerances scaled to the faces' combined extent and
        /// returns the first closed, consistent solid. Each attempt starts from new clones, so a
        /// failed attempt changes neither the input faces nor the next attempt. A null or empty
        /// list, or any null face, gives null.
        /// </summary>
        private static Solid TryBuildThickSolidWithFuzzyConnect(List<Face> faces, System.Diagnostics.Stopwatch budgetWatch, bool skipExpensive)
        {
            if (faces == null || faces.Count == 0)
                return null;
            BoundingCube ext = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < faces.Count; i++)
            {
                if (faces[i] == null)
                    return null;
                ext.MinMax(faces[i].GetExtent(0d));
            }
            // The size is at least 1. Example: size 200 gives baseTol = max(100 * Precision.eps,
            // 2e-6), then 2e-5, 2e-4, 2e-3, 0.01, 0.02 and 0.1.
            double size = ext.IsEmpty ? 1d : Math.Max(ext.Size, 1d);
            // Thick solid reconnection repairs small pcurve seams. For very small
            // parts, a ratio tolerance below double precision can reduce PointAt(...)
            // parameters back to identical values; keep it far below part size but
            // above representation noise.
            double baseTol = Math.Max(Precision.eps * 100d, size * 1e-8);
            double[] tolerances = new double[]
            {
                baseTol,
                size * 1e-7,
                size * 1e-6,
                size * 1e-5,
                size * 5e-5,
                size * 1e-4,
                size * 5e-4
            };
            // The budget is checked before every attempt, including the first, so an already spent
            // budget yields null without trying.
            for (int i = 0; i < tolerances.Length; i++)
            {
                // Escape hatch: 톨 루프가 예산을 초과하면 즉시 중단해 really run 을 막는다.
                if (ThickBudgetExceeded(budgetWatch, skipExpensive))
                    return null;
                Face[] clonedFaces = CloneConsistentFaces(faces);
                // A clone failure ends the whole ladder, not just this tolerance.
                if (clonedFaces == null)
                    return null;
                try
                {
                    double tolerance = tolerances[i];
                    TraceThick("TryBuildThickSolid fuzzy tolerance=" + tolerance.ToString("R"));
                    // T-junction splitting runs before ConnectFaces so that edges ending mid-edge
                    // of a neighbour can match piece for piece.
                    SplitLinearTJunctionEdges(clonedFaces, tolerance);
                    ConnectFaces(clonedFaces, tolerance);
                    // Cylindrical/blend variants can touch only at endpoints while their
                    // boundary pcurves are still sampled edges. Keep this last-chance
                    // repair out of the normal path, but allow it for still-open parts.
                    ConnectOpenEdgesSharingVertices(clonedFaces, tolerance);
                    Shell shell = Shell.MakeShell(clonedFaces, false);
                    TraceThick("TryBuildThickSolid fuzzy open=" + (shell?.OpenEdges?.Length ?? -1).ToString());
                    // A shell that is still open or inconsistent yields no solid, and the loop
                    // moves on to the next, larger tolerance.
                    Solid solid = MakeSolidIfClosedAndConsistent(shell);
                    if (solid != null)
                        return solid;
                }
                catch (Exception ex)
                {
                    // Exceptions are traced and the next tolerance is tried.
                    TraceThick("TryBuildThickSolid fuzzy exception=" + ex.GetType().Name + ": " + ex.Message);
                }
            }
            return null;
        }


    }
}
