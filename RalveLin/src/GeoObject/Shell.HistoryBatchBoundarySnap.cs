/*
 * Repairs and checks section edges for a history-batch face rebuild, working mostly in a face's UV
 * space. Section pieces are tested against the old face area, snapped to the source boundary loop,
 * and rebuilt in 3D from their stored pcurves. Boundary pieces are cut between pave parameters,
 * and pave records are added at section endpoints. Removed boundary pieces that merely duplicate a
 * section are dropped. None of this keeps static state: the helpers change the Edge, Vertex,
 * pcurve and pave-list objects passed in, and optional tracing is switched on by an environment
 * variable.
 */
using RalveLin.Curve2D;
using Math = System.Math;
using MathNet.Numerics.LinearAlgebra.Factorization;
using static RalveLin.Shapes.Border;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters;
using RalveLin.Attribute;


namespace RalveLin.GeoObject
{
    public partial class Shell: IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Rebuilds a section edge's 3D curve, vertices and pcurves from the pcurves it already
        /// stores, and returns true on success. With a secondary face, both pcurves are turned to
        /// the edge's own direction and TryRebuildHistoryBatchSectionFromPCurves does the work. The
        /// results are matched to the old vertices and then turned back to each face's orientation.
        /// With only a primary face, the 3D curve is a SurfaceCurve over that face's pcurve.
        /// Failures and exceptions return false and leave a trace line tagged with context.
        /// </summary>
        private static bool TryRebuildExistingSectionPieceFromStoredPCurves(Edge piece, double tolerance, string context)
        {
            // The 3D curve and the primary surface are required; a missing secondary face only
            // selects the single-face path below.
            if (piece?.Curve3D == null || piece.PrimaryFace?.Surface == null)
            {
                return false;
            }

            Face primaryFace = piece.PrimaryFace;
            Face secondaryFace = piece.SecondaryFace;
            try
            {
                if (secondaryFace?.Surface != null)
                {
                    // Clones are taken so that the Reverse calls below act on copies and not on
                    // the curves returned by the edge.
                    ICurve2D primary2D = piece.Curve2D(primaryFace)?.Clone();
                    ICurve2D secondary2D = piece.Curve2D(secondaryFace)?.Clone();
                    if (primary2D == null || secondary2D == null)
                    {
                        return false;
                    }

                    bool primaryForward = piece.Forward(primaryFace);
                    bool secondaryForward = piece.Forward(secondaryFace);
                    // After these reversals both pcurves run in the edge's 3D direction, which is
                    // the common orientation the rebuild helper works with.
                    if (!primaryForward)
                    {
                        primary2D.Reverse();
                    }
                    if (!secondaryForward)
                    {
                        secondary2D.Reverse();
                    }

                    ICurve rebuilt;
                    ICurve2D rebuiltPrimary;
                    ICurve2D rebuiltSecondary;
                    string reason;
                    if (!TryRebuildHistoryBatchSectionFromPCurves(primaryFace, secondaryFace, primary2D, secondary2D, tolerance, out rebuilt, out rebuiltPrimary, out rebuiltSecondary, out reason))
                    {
                        TraceThick(context + " shared pcurve rebuild skipped: " + reason);
                        return false;
                    }

                    if (piece.Vertex1 != null && piece.Vertex2 != null)
                    {
                        // Compares the two ways of pairing the rebuilt ends with the old vertices.
                        // Example: if the rebuilt start lies on Vertex2 and its end on Vertex1,
                        // direct is about twice the edge length and reverse is near 0, so the
                        // curve and both pcurves are flipped. The Precision.eps margin keeps ties,
                        // such as both ends on one point, from flipping.
                        double direct = (rebuilt.StartPoint | piece.Vertex1.Position) + (rebuilt.EndPoint | piece.Vertex2.Position);
                        double reverse = (rebuilt.StartPoint | piece.Vertex2.Position) + (rebuilt.EndPoint | piece.Vertex1.Position);
                        if (reverse + Precision.eps < direct)
                        {
                            rebuilt.Reverse();
                            rebuiltPrimary.Reverse();
                            rebuiltSecondary.Reverse();
                        }
                    }

                    piece.Curve3D = rebuilt;
                    // Undoes the earlier orientation change so each stored pcurve again matches
                    // the forward flag passed to SetPrimary or SetSecondary.
                    if (!primaryForward)
                    {
                        rebuiltPrimary.Reverse();
                    }
                    if (!secondaryForward)
                    {
                        rebuiltSecondary.Reverse();
                    }
                    // Fresh Vertex objects are set at the rebuilt ends; any other edge still
                    // holding the old vertex objects is not updated here.
                    piece.SetVertices(new Vertex(rebuilt.StartPoint), new Vertex(rebuilt.EndPoint));
                    piece.SetPrimary(primaryFace, rebuiltPrimary, primaryForward);
                    piece.SetSecondary(secondaryFace, rebuiltSecondary, secondaryForward);
                    TraceThick(context + " rebuilt existing section piece from stored pcurves");
                    return true;
                }

                // Single-face path: the piece has no secondary surface, so only the primary pcurve
                // exists to rebuild from.
                ICurve2D primary = piece.Curve2D(primaryFace)?.Clone();
                if (primary == null)
                {
                    return false;
                }

                bool forward = piece.Forward(primaryFace);
                if (!forward)
                {
                    primary.Reverse();
                }

                // A further clone goes into the SurfaceCurve because the primary pcurve is
                // reversed back below and stored on the edge itself.
                ICurve rebuilt3D = new SurfaceCurve(primaryFace.Surface, (ICurve2D)primary.Clone());
                // Rejects near-zero-length results; with tolerance 0.01 the limit is max(0.0001,
                // Precision.eps).
                if (rebuilt3D == null || rebuilt3D.Length <= Math.Max(tolerance * 0.01, Precision.eps))
                {
                    return false;
                }

                piece.Curve3D = rebuilt3D;
                if (!forward)
                {
                    primary.Reverse();
                }
                piece.SetVertices(new Vertex(rebuilt3D.StartPoint), new Vertex(rebuilt3D.EndPoint));
                piece.SetPrimary(primaryFace, primary, forward);
                TraceThick(context + " rebuilt single-face section piece from stored pcurve");
                return true;
            }
            catch (Exception ex)
            {
                // Any exception during the rebuild is reported through the trace and turned into a
                // false result, leaving whatever changes were already made.
                TraceThick(context + " pcurve rebuild exception=" + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Reports whether a piece lies inside the face's area by sampling its pcurve at 25%, 50%
        /// and 75%. A sample classified Outside, a sampling exception or a missing pcurve gives
        /// false. The endpoints are not sampled, so a piece that starts and ends on the border can
        /// still pass, and points on the border count as inside.
        /// </summary>
        private static bool HistoryBatchSectionPieceInsideFace(Face face, Edge piece, double tolerance)
        {
            if (face?.Area == null || piece == null)
            {
                return false;
            }

            ICurve2D curve = null;
            try
            {
                curve = piece.Curve2D(face);
            }
            catch
            {
            }

            if (curve == null)
            {
                return false;
            }

            // The area test tolerance is ten times the virtual boundary node tolerance, with 1e-7
            // as a lower bound.
            double areaTolerance = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-7);
            double[] parameters = { 0.25, 0.5, 0.75 };
            for (int i = 0; i < parameters.Length; i++)
            {
                try
                {
                    GeoPoint2D uv = curve.PointAt(parameters[i]);
                    RalveLin.Shapes.Border.Position position = face.Area.GetPosition(uv, areaTolerance);
                    if (position == RalveLin.Shapes.Border.Position.Outside)
                    {
                        return false;
                    }
                }
                catch
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Decides whether a section piece may be used to trim the face. Pieces that pass the
        /// inside test are accepted at once. A piece outside the old area is accepted only if both
        /// pcurve ends touch the source loop, and it is then traced. Otherwise reason explains the
        /// rejection and false is returned.
        /// </summary>
        private static bool HistoryBatchSectionPieceUsableForTrim(Face face, Edge piece, IReadOnlyList<Edge> sourceLoop, double tolerance, out string reason)
        {
            reason = null;
            if (face == null || piece == null)
            {
                reason = "missing face or section piece";
                return false;
            }

            if (HistoryBatchSectionPieceInsideFace(face, piece, tolerance))
            {
                return true;
            }

            ICurve2D curve = null;
            try
            {
                curve = piece.Curve2D(face);
            }
            catch
            {
            }
            if (curve == null)
            {
                reason = "piece has no pcurve";
                return false;
            }

            // The touch tolerance is ten times the face's wire tolerance, but at least 1e-6 in UV.
            double uvTolerance = Math.Max(HistoryBatchWireTolerance(face, tolerance) * 10.0, 1e-6);
            bool startOnBoundary = HistoryBatchUvTouchesSourceLoop(face, sourceLoop, curve.StartPoint, uvTolerance);
            bool endOnBoundary = HistoryBatchUvTouchesSourceLoop(face, sourceLoop, curve.EndPoint, uvTolerance);
            // Both ends lying on the trim boundary is taken as enough to keep a section that
            // leaves the old area, as the trace text states.
            if (startOnBoundary && endOnBoundary)
            {
                TraceThick("GetRawOffset history batch keeping section outside old area because both endpoints are on trim boundary" +
                    " start=" + curve.StartPoint.x.ToString("R") + "," + curve.StartPoint.y.ToString("R") +
                    " end=" + curve.EndPoint.x.ToString("R") + "," + curve.EndPoint.y.ToString("R") +
                    " face=" + (face.Surface?.GetType().Name ?? "null"));
                return true;
            }

            reason = "outside old face area and endpoint boundary touch start=" + startOnBoundary + " end=" + endOnBoundary;
            return false;
        }

        /// <summary>
        /// Moves the ends of a piece's pcurve on this face onto nearby points of the source loop
        /// and counts the moved ends in snapped (0, 1 or 2). A moved end also updates its vertex's
        /// 3D position and UV on the face. The changed pcurve is stored on whichever side of the
        /// edge the face occupies, then the 3D curve is rebuilt from the stored pcurves and its
        /// ends are synchronized with the vertices.
        /// </summary>
        private static bool TrySnapHistoryBatchSectionPieceToSourceBoundary(Face face, Edge piece, IReadOnlyList<Edge> sourceLoop, double tolerance, out int snapped)
        {
            snapped = 0;
            if (face?.Surface == null || piece == null || sourceLoop == null)
            {
                return false;
            }

            ICurve2D curve = null;
            try
            {
                // The pcurve is cloned so the endpoint edits work on a copy until it is stored
                // with SetPrimary or SetSecondary.
                curve = piece.Curve2D(face)?.Clone();
            }
            catch
            {
            }
            if (curve == null)
            {
                return false;
            }

            bool changed = false;
            GeoPoint2D startUv;
            GeoPoint startPoint;
            double startDistance;
            // A snap is applied only when the target is more than Precision.eps away on the face,
            // so ends already on the boundary are not counted.
            if (TryFindHistoryBatchBoundarySnap(face, sourceLoop, curve.StartPoint, tolerance, out startUv, out startPoint, out startDistance) &&
                UvDistanceOnFace(face, curve.StartPoint, startUv) > Precision.eps)
            {
                curve.StartPoint = startUv;
                // StartVertex(face) is asked for the vertex belonging to the pcurve start on this
                // face, so the vertex follows the moved UV end.
                Vertex startVertex = piece.StartVertex(face);
                if (startVertex != null)
                {
                    startVertex.Position = startPoint;
                    try
                    {
                        // Recording the UV is best effort; a failure still leaves the new 3D
                        // position and the snapped pcurve in place.
                        startVertex.AddPositionOnFace(face, startUv);
                    }
                    catch
                    {
                    }
                }
                snapped++;
                changed = true;
                TraceThick("GetRawOffset history batch section start snapped uvDistance=" + startDistance.ToString("R"));
            }

            GeoPoint2D endUv;
            GeoPoint endPoint;
            double endDistance;
            if (TryFindHistoryBatchBoundarySnap(face, sourceLoop, curve.EndPoint, tolerance, out endUv, out endPoint, out endDistance) &&
                UvDistanceOnFace(face, curve.EndPoint, endUv) > Precision.eps)
            {
                curve.EndPoint = endUv;
                Vertex endVertex = piece.EndVertex(face);
                if (endVertex != null)
                {
                    endVertex.Position = endPoint;
                    try
                    {
                        endVertex.AddPositionOnFace(face, endUv);
                    }
                    catch
                    {
                    }
                }
                snapped++;
                changed = true;
                TraceThick("GetRawOffset history batch section end snapped uvDistance=" + endDistance.ToString("R"));
            }

            // Nothing moved, so the edge is left as it was.
            if (!changed)
            {
                return false;
            }

            // The existing forward flag is reused; only the pcurve geometry changes.
            bool forward = piece.Forward(face);
            if (ReferenceEquals(piece.PrimaryFace, face))
            {
                piece.SetPrimary(face, curve, forward);
            }
            else if (ReferenceEquals(piece.SecondaryFace, face))
            {
                piece.SetSecondary(face, curve, forward);
            }
            else
            {
                // The face is neither side of the edge, so no pcurve is stored and false is
                // returned, although vertex positions may already have been moved above.
                return false;
            }

            // Order matters: the snapped pcurve must be stored first because the rebuild reads the
            // stored pcurves. The rebuild result is ignored, and the endpoint synchronization runs
            // either way.
            TryRebuildExistingSectionPieceFromStoredPCurves(piece, tolerance, "GetRawOffset history batch snapped section");
            TrySynchronizeEdge3DEndpointsToVertices(piece, tolerance, "GetRawOffset history batch snapped section", face);
            return true;
        }

        /// <summary>
        /// Finds the best boundary point for a UV position. For every source edge with a pcurve on
        /// the face, three candidates are offered: its start, its end and the closest point on it.
        /// Candidates are ranked by UV distance on the face and screened by the distance between
        /// their 3D points. Returns true when one was accepted; otherwise the outputs keep the
        /// input UV, the origin and infinity.
        /// </summary>
        private static bool TryFindHistoryBatchBoundarySnap(Face face, IReadOnlyList<Edge> sourceLoop, GeoPoint2D uv, double tolerance, out GeoPoint2D snappedUv, out GeoPoint snappedPoint, out double bestDistance)
        {
            snappedUv = uv;
            snappedPoint = GeoPoint.Origin;
            bestDistance = double.PositiveInfinity;
            if (face?.Surface == null || sourceLoop == null)
            {
                return false;
            }

            double uvTolerance = Math.Max(HistoryBatchWireTolerance(face, tolerance), 1e-6);
            double modelTolerance = BoundaryPaveFusionTolerance(tolerance);
            // The 3D screening limit is the larger of twenty times the pave fusion tolerance and a
            // hundred times the pcurve consistency tolerance, so it is far looser than the model
            // tolerance used for tracing.
            double projectedModelLimit = Math.Max(modelTolerance * 20.0, PcurveSurfaceConsistencyTolerance(tolerance) * 100.0);
            for (int i = 0; i < sourceLoop.Count; i++)
            {
                Edge source = sourceLoop[i];
                if (source == null)
                {
                    continue;
                }

                ICurve2D curve = null;
                try
                {
                    curve = source.Curve2D(face);
                }
                catch
                {
                }
                if (curve == null)
                {
                    continue;
                }

                // Edge ends are offered before the projected point. A candidate must be strictly
                // closer to win, so on equal distances an end point beats the projection on the
                // same edge, and earlier loop edges beat later ones.
                TryConsiderHistoryBatchBoundarySnapCandidate(face, uv, curve.StartPoint, uvTolerance, modelTolerance, projectedModelLimit, ref snappedUv, ref snappedPoint, ref bestDistance);
                TryConsiderHistoryBatchBoundarySnapCandidate(face, uv, curve.EndPoint, uvTolerance, modelTolerance, projectedModelLimit, ref snappedUv, ref snappedPoint, ref bestDistance);

                try
                {
                    double position = curve.PositionOf(uv);
                    // NaN, infinite and extreme values from PositionOf are treated as a failed
                    // projection, and only this edge's projection is skipped.
                    if (double.IsNaN(position) || double.IsInfinity(position) || position == double.MinValue || position == double.MaxValue)
                    {
                        continue;
                    }
                    // Clamping keeps the projection on the pcurve; a UV beyond the pcurve's end
                    // falls onto that end, which was already offered above.
                    position = Clamp01(position);
                    GeoPoint2D projected = curve.PointAt(position);
                    TryConsiderHistoryBatchBoundarySnapCandidate(face, uv, projected, uvTolerance, modelTolerance, projectedModelLimit, ref snappedUv, ref snappedPoint, ref bestDistance);
                }
                catch
                {
                }
            }

            return bestDistance < double.PositiveInfinity;
        }

        /// <summary>
        /// Offers one candidate to the running best snap. It is taken only if its UV distance is
        /// within uvTolerance and strictly less than the best so far, and if its 3D point lies
        /// within modelLimit of the reference point. Exceptions silently drop the candidate.
        /// </summary>
        private static void TryConsiderHistoryBatchBoundarySnapCandidate(Face face, GeoPoint2D uv, GeoPoint2D candidateUv, double uvTolerance, double modelTolerance, double modelLimit, ref GeoPoint2D snappedUv, ref GeoPoint snappedPoint, ref double bestDistance)
        {
            if (face?.Surface == null)
            {
                return;
            }

            try
            {
                double uvDistance = UvDistanceOnFace(face, uv, candidateUv);
                // Checking bestDistance before the 3D evaluation skips two surface evaluations for
                // candidates that could not win.
                if (uvDistance > uvTolerance || uvDistance >= bestDistance)
                {
                    return;
                }

                GeoPoint candidatePoint = face.Surface.PointAt(candidateUv);
                GeoPoint referencePoint = face.Surface.PointAt(uv);
                double modelDistance = referencePoint | candidatePoint;
                if (modelDistance > modelLimit)
                {
                    return;
                }
                // Print surfaces commonly use a coarse 3D model tolerance while the
                // history-batch repair can still resolve the intersection/boundary in
                // UV.  The paves are used for native trimming and are not the final
                // output geometry; for those sections the UV pave coordinate is the
                // authoritative representation.  Reject this only in truly broken
                // cases where the supposedly same UV maps very far away on the face.
                if (modelDistance > modelTolerance && TraceHistoryBatchCandidatesEnabled())
                {
                    TraceThick("GetRawOffset history batch boundary snap accepted by UV with modelDistance=" + modelDistance.ToString("R") +
                        " tolerance=" + modelTolerance.ToString("R") + " limit=" + modelLimit.ToString("R") +
                        " face=" + (face.Surface?.GetType().Name ?? "null"));
                }

                // The three ref values are updated together, so snappedPoint always matches
                // snappedUv.
                bestDistance = uvDistance;
                snappedUv = candidateUv;
                snappedPoint = candidatePoint;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Returns true as soon as the closest point on any source edge's pcurve lies within
        /// tolerance of uv on the face. Only the projection is tested, but clamping makes the edge
        /// ends count when uv lies beyond them. Edges whose pcurve or projection fails are skipped.
        /// </summary>
        private static bool HistoryBatchUvTouchesSourceLoop(Face face, IReadOnlyList<Edge> sourceLoop, GeoPoint2D uv, double tolerance)
        {
            if (face == null || sourceLoop == null)
            {
                return false;
            }

            for (int i = 0; i < sourceLoop.Count; i++)
            {
                Edge source = sourceLoop[i];
                if (source == null)
                {
                    continue;
                }

                ICurve2D curve = null;
                try
                {
                    curve = source.Curve2D(face);
                }
                catch
                {
                }
                if (curve == null)
                {
                    continue;
                }

                try
                {
                    double position = curve.PositionOf(uv);
                    if (double.IsNaN(position) || double.IsInfinity(position) || position == double.MinValue || position == double.MaxValue)
                    {
                        continue;
                    }
                    position = Clamp01(position);
                    GeoPoint2D projected = curve.PointAt(position);
                    if (UvDistanceOnFace(face, projected, uv) <= tolerance)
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
        /// Reports whether any pave on this boundary edge maps to a parameter within tolerance of
        /// the given one. The same tolerance value serves as the parameter tolerance and is also
        /// passed to the pave-to-parameter conversion.
        /// </summary>
        private static bool HistoryBatchHasPaveAtParameter(Face face, Edge edge, ICurve2D source2D, IReadOnlyList<BRepSectionBoundaryPave> paves, double parameter, double tolerance)
        {
            if (edge == null || paves == null)
            {
                return false;
            }

            for (int i = 0; i < paves.Count; i++)
            {
                BRepSectionBoundaryPave pave = paves[i];
                // Paves are matched to the edge by reference, not by geometry.
                if (!ReferenceEquals(pave?.BoundaryEdge, edge))
                {
                    continue;
                }

                double paveParameter = HistoryBatchBoundaryParameterFromPave(face, edge, source2D, pave, tolerance);
                if (Math.Abs(paveParameter - parameter) <= tolerance)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Drops candidate edges that are removed pieces of the source boundary and whose ends
        /// coincide with a section edge, and returns how many were dropped. Pieces classified kept
        /// or unknown, and section edges themselves, stay in the list. The list is changed in
        /// place.
        /// </summary>
        private static int RemoveHistoryBatchReplacedRemovedBoundaryPieces(Face face, List<Edge> candidateEdges, IReadOnlyList<Edge> sectionEdges, IReadOnlyList<Edge> sourceLoop, HashSet<Edge> removeSet, double tolerance)
        {
            if (face == null || candidateEdges == null || sectionEdges == null || sectionEdges.Count == 0)
            {
                return 0;
            }

            // The match tolerance is four times the wire tolerance, at least 1e-6; the comparison
            // below allows twice this as the sum of both end distances.
            double sectionTolerance = Math.Max(HistoryBatchWireTolerance(face, tolerance) * 4.0, 1e-6);
            int removed = 0;
            // Walking backwards lets RemoveAt work without skipping the element that moves into
            // the freed index.
            for (int i = candidateEdges.Count - 1; i >= 0; i--)
            {
                Edge edge = candidateEdges[i];
                if (edge == null)
                {
                    continue;
                }

                int boundaryKind = HistoryBatchSourceBoundaryKind(face, edge, sourceLoop, removeSet, tolerance);
                // By the naming in HistoryBatchBoundaryKindName, negative means removed, positive
                // means kept and zero means unknown; only removed pieces go on.
                if (boundaryKind >= 0)
                {
                    continue;
                }

                if (IsHistoryBatchSectionEdge(face, edge, sectionEdges, tolerance))
                {
                    continue;
                }

                if (!HistoryBatchRemovedBoundaryPieceReplacedBySection(face, edge, sectionEdges, sectionTolerance))
                {
                    continue;
                }

                // If this non-section piece is merely a removed boundary duplicate of
                // an accepted face section, keep only the section.
                candidateEdges.RemoveAt(i);
                removed++;
            }

            return removed;
        }

        /// <summary>
        /// Reports whether a boundary piece has the same end points on the face as some section
        /// edge, in either direction. Only the ends are compared, so pieces with different shapes
        /// between matching ends also count as replaced.
        /// </summary>
        private static bool HistoryBatchRemovedBoundaryPieceReplacedBySection(Face face, Edge boundaryPiece, IReadOnlyList<Edge> sectionEdges, double tolerance)
        {
            if (face == null || boundaryPiece == null || sectionEdges == null)
            {
                return false;
            }

            ICurve2D bpc = null;
            try
            {
                bpc = boundaryPiece.Curve2D(face);
            }
            catch
            {
            }
            if (bpc == null)
            {
                return false;
            }

            GeoPoint2D bStart;
            GeoPoint2D bEnd;
            try
            {
                bStart = bpc.StartPoint;
                bEnd = bpc.EndPoint;
            }
            catch
            {
                return false;
            }

            for (int i = 0; i < sectionEdges.Count; i++)
            {
                Edge section = sectionEdges[i];
                if (section == null)
                {
                    continue;
                }

                ICurve2D spc = null;
                try
                {
                    spc = section.Curve2D(face);
                }
                catch
                {
                }
                if (spc == null)
                {
                    continue;
                }

                try
                {
                    GeoPoint2D sStart = spc.StartPoint;
                    GeoPoint2D sEnd = spc.EndPoint;
                    // Example: boundary piece from (0,0) to (1,0) and section from (1,0) to (0,0)
                    // give direct = 2 and reverse = 0, so they match when 0 ≤ 2 × tolerance.
                    double direct = UvDistanceOnFace(face, bStart, sStart) + UvDistanceOnFace(face, bEnd, sEnd);
                    double reverse = UvDistanceOnFace(face, bStart, sEnd) + UvDistanceOnFace(face, bEnd, sStart);
                    if (Math.Min(direct, reverse) <= tolerance * 2.0)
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
        /// Returns the first candidate, other than the section edge itself, whose pcurve on the
        /// face coincides with the section's pcurve, or null when none does. The UV tolerance is
        /// the larger of the wire tolerance and twenty times the virtual boundary node tolerance.
        /// </summary>
        private static Edge FindCoincidentHistoryBatchCandidateEdge(Face face, IReadOnlyList<Edge> candidateEdges, Edge sectionEdge, double tolerance)
        {
            if (face == null || candidateEdges == null || sectionEdge == null)
            {
                return null;
            }

            ICurve2D sectionCurve = null;
            try
            {
                sectionCurve = sectionEdge.Curve2D(face);
            }
            catch
            {
            }
            if (sectionCurve == null)
            {
                return null;
            }

            double uvTolerance = Math.Max(HistoryBatchWireTolerance(face, tolerance), VirtualBoundaryNodeTolerance(tolerance) * 20.0);
            for (int i = 0; i < candidateEdges.Count; i++)
            {
                Edge candidate = candidateEdges[i];
                if (candidate == null || ReferenceEquals(candidate, sectionEdge))
                {
                    continue;
                }

                ICurve2D candidateCurve = null;
                try
                {
                    candidateCurve = candidate.Curve2D(face);
                }
                catch
                {
                }
                if (candidateCurve == null)
                {
                    continue;
                }

                if (Curves2DCoincident(sectionCurve, candidateCurve, uvTolerance))
                {
                    return candidate;
                }
            }

            return null;
        }

        /// <summary>
        /// Tests two pcurves for coincidence. First the end points must match in either direction,
        /// with the two end distances together at most twice the tolerance. Then the midpoint of
        /// the first curve, projected onto the second, must land within tolerance. Distances here
        /// are plain 2D distances, not UvDistanceOnFace, and any exception gives false.
        /// </summary>
        private static bool Curves2DCoincident(ICurve2D first, ICurve2D second, double tolerance)
        {
            if (first == null || second == null)
            {
                return false;
            }

            try
            {
                GeoPoint2D firstStart = first.PointAt(0.0);
                GeoPoint2D firstEnd = first.PointAt(1.0);
                GeoPoint2D firstMid = first.PointAt(0.5);

                double direct = (firstStart | second.PointAt(0.0)) + (firstEnd | second.PointAt(1.0));
                double reverse = (firstStart | second.PointAt(1.0)) + (firstEnd | second.PointAt(0.0));
                if (Math.Min(direct, reverse) > tolerance * 2.0)
                {
                    return false;
                }

                // The midpoint check rejects curves that share ends but bend apart between them,
                // such as two arcs over the same chord.
                double position = second.PositionOf(firstMid);
                if (double.IsNaN(position) || double.IsInfinity(position))
                {
                    return false;
                }
                position = Clamp01(position);
                GeoPoint2D projected = second.PointAt(position);
                return (projected | firstMid) <= tolerance;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Adds a pave where one end of a section meets the source loop, given as sectionParameter
        /// on the section's pcurve. Each loop edge's pcurve is projected onto that point; the
        /// closest by UV distance wins, with 3D distance breaking near-ties. The section's pcurve
        /// end is moved onto the chosen boundary point, and a pave is appended unless an equal one
        /// is already listed.
        /// </summary>
        private static void AddHistoryBatchSectionEndpointPave(Face face, Edge[] sourceLoop, Edge section, double sectionParameter, double tolerance, List<BRepSectionBoundaryPave> paves)
        {
            if (face?.Surface == null || sourceLoop == null || section?.Curve3D == null || paves == null)
            {
                return;
            }

            ICurve2D sectionPc = null;
            try
            {
                sectionPc = section.Curve2D(face);
            }
            catch
            {
            }
            if (sectionPc == null)
            {
                return;
            }

            GeoPoint2D sectionUv;
            try
            {
                sectionUv = sectionPc.PointAt(sectionParameter);
            }
            catch
            {
                return;
            }

            Edge bestEdge = null;
            double bestParameter = 0.0;
            GeoPoint2D bestUv = sectionUv;
            double bestUvDistance = double.PositiveInfinity;
            double bestModelDistance = double.PositiveInfinity;
            GeoPoint sectionPoint;
            try
            {
                sectionPoint = face.Surface.PointAt(sectionUv);
            }
            catch
            {
                return;
            }

            for (int i = 0; i < sourceLoop.Length; i++)
            {
                Edge edge = sourceLoop[i];
                if (edge == null)
                {
                    continue;
                }

                ICurve2D edgePc = null;
                try
                {
                    edgePc = edge.Curve2D(face);
                }
                catch
                {
                }
                if (edgePc == null)
                {
                    continue;
                }

                try
                {
                    double position;
                    double projectionDistance;
                    // The closest-parameter helper is preferred, and PositionOf is the fallback;
                    // either result is clamped onto the pcurve.
                    if (BRepSectionPaveBuilder.TryCurve2DClosestParameter(edgePc, sectionUv, out position, out projectionDistance))
                    {
                        position = Clamp01(position);
                    }
                    else
                    {
                        position = Clamp01(edgePc.PositionOf(sectionUv));
                    }
                    GeoPoint2D edgeUv = edgePc.PointAt(position);
                    double uvDistance = UvDistanceOnFace(face, edgeUv, sectionUv);
                    GeoPoint edgePoint = face.Surface.PointAt(edgeUv);
                    double modelDistance = edgePoint | sectionPoint;
                    // UV distances within Precision.eps count as equal, and the smaller 3D
                    // distance then decides.
                    if (uvDistance < bestUvDistance ||
                        (Math.Abs(uvDistance - bestUvDistance) <= Precision.eps && modelDistance < bestModelDistance))
                    {
                        bestUvDistance = uvDistance;
                        bestModelDistance = modelDistance;
                        bestEdge = edge;
                        bestParameter = position;
                        bestUv = edgeUv;
                    }
                }
                catch
                {
                }
            }

            double paveUvTolerance = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-6);
            double paveModelTolerance = PcurveSurfaceConsistencyTolerance(tolerance);
            // The end is accepted if either the UV distance or the 3D distance is within its
            // tolerance; it is dropped only when both are too large, so a stretched UV map with
            // close 3D points still gets a pave.
            if (bestEdge == null ||
                (bestUvDistance > paveUvTolerance && bestModelDistance > paveModelTolerance))
            {
                return;
            }

            // Keep the section pcurve endpoint identical to the boundary pave.
            // Otherwise the callback can later snap only one endpoint and leave
            // a zero-length off-chain pave.
            try
            {
                // Parameters up to 0.5 are treated as the section's start and larger ones as its
                // end.
                if (sectionParameter <= 0.5)
                {
                    sectionPc.StartPoint = bestUv;
                }
                else
                {
                    sectionPc.EndPoint = bestUv;
                }
            }
            catch
            {
            }

            // A pave counts as a duplicate when it has the same boundary edge, a boundary
            // parameter within 1e-7 and a face point within the UV pave tolerance.
            for (int i = 0; i < paves.Count; i++)
            {
                BRepSectionBoundaryPave existing = paves[i];
                if (ReferenceEquals(existing.BoundaryEdge, bestEdge) &&
                    Math.Abs(existing.BoundaryParameter - bestParameter) <= 1e-7 &&
                    (existing.FacePoint | bestUv) <= paveUvTolerance)
                {
                    return;
                }
            }

            // The pave records the section parameter as passed in, together with the chosen
            // boundary parameter and UV.
            paves.Add(new BRepSectionBoundaryPave(face, bestEdge, sectionParameter, bestParameter, bestUv));
        }

        /// <summary>
        /// Builds a single-face edge covering the source edge's pcurve between the parameters from
        /// and to. The end UVs are taken from matching paves when possible, otherwise from the
        /// pcurve. If the two ends meet in 3D, it returns true with piece left null, so callers
        /// must allow a successful call that yields no piece. Failures return false with reason
        /// set.
        /// </summary>
        private static bool TryCreateHistoryBatchBoundaryPiece(Face face, Edge source, ICurve2D source2D, double from, double to, List<BRepSectionBoundaryPave> paves, double tolerance, out Edge piece, out string reason)
        {
            piece = null;
            reason = null;
            if (face?.Surface == null || source?.Curve3D == null || source2D == null)
            {
                reason = "missing boundary piece inputs";
                return false;
            }

            try
            {
                GeoPoint2D startUv = HistoryBatchSplitUvFromPaves(face, source, from, source2D.PointAt(from), paves, tolerance);
                GeoPoint2D endUv = HistoryBatchSplitUvFromPaves(face, source, to, source2D.PointAt(to), paves, tolerance);
                GeoPoint startPoint = face.Surface.PointAt(startUv);
                GeoPoint endPoint = face.Surface.PointAt(endUv);
                // With tolerance 0.01 the collapse limit is 0.001; the piece is then skipped
                // rather than reported as an error.
                if ((startPoint | endPoint) <= Math.Max(tolerance * 0.1, Precision.eps))
                {
                    return true;
                }

                // The trimmed pcurve is the object later stored on the edge, and
                // TryCreateFacePcurveCurve3D may reverse and change its ends.
                ICurve2D pieceCurve2D = source2D.Trim(from, to);
                if (pieceCurve2D == null)
                {
                    reason = "could not trim boundary pcurve";
                    return false;
                }

                ICurve pieceCurve3D;
                if (!TryCreateFacePcurveCurve3D(face, pieceCurve2D, startUv, endUv, tolerance, out pieceCurve3D, out reason))
                {
                    TraceThick("GetRawOffset history batch boundary piece rejected face=" + (face.Surface?.GetType().Name ?? "null") +
                        " source=" + TraceCurveName(source) +
                        " from=" + from.ToString("R") +
                        " to=" + to.ToString("R") +
                        " startUv=" + startUv.x.ToString("R") + "," + startUv.y.ToString("R") +
                        " endUv=" + endUv.x.ToString("R") + "," + endUv.y.ToString("R") +
                        " start3d=" + startPoint.x.ToString("R") + "," + startPoint.y.ToString("R") + "," + startPoint.z.ToString("R") +
                        " end3d=" + endPoint.x.ToString("R") + "," + endPoint.y.ToString("R") + "," + endPoint.z.ToString("R") +
                        " reason=" + reason);
                    reason = "boundary pcurve " + reason;
                    return false;
                }

                Vertex startVertex = new Vertex(startPoint);
                Vertex endVertex = new Vertex(endPoint);
                // Recording vertex UVs is best effort; a failure here does not reject the piece.
                try
                {
                    startVertex.AddPositionOnFace(face, startUv);
                }
                catch
                {
                }
                try
                {
                    endVertex.AddPositionOnFace(face, endUv);
                }
                catch
                {
                }

                // The piece is forward on its face, matching the orientation the pcurve was given
                // by TryCreateFacePcurveCurve3D.
                piece = new Edge(null, pieceCurve3D, face, pieceCurve2D, true);
                piece.SetVertices(startVertex, endVertex);
                return true;
            }
            catch (Exception ex)
            {
                reason = "boundary piece exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Turns a pcurve into a 3D SurfaceCurve that starts at startUv and ends at endUv on the
        /// face. The pcurve is changed in place: periodic adjustment, reversal if it runs the wrong
        /// way, exact endpoints and then normalization. Results shorter than max(0.1 × tolerance,
        /// Precision.eps) are rejected as degenerate.
        /// </summary>
        private static bool TryCreateFacePcurveCurve3D(Face face, ICurve2D curve2D, GeoPoint2D startUv, GeoPoint2D endUv, double tolerance, out ICurve curve3D, out string reason)
        {
            curve3D = null;
            reason = null;
            if (face?.Surface == null || curve2D == null)
            {
                reason = "missing face pcurve inputs";
                return false;
            }

            try
            {
                try
                {
                    // Periodic adjustment is best effort; if it throws, the pcurve is used as it
                    // stands.
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), curve2D);
                }
                catch
                {
                }
                // Example: if the pcurve starts at endUv and ends at startUv, direct is about
                // twice their distance and reverse is near 0, so the curve is reversed.
                double direct = (curve2D.StartPoint | startUv) + (curve2D.EndPoint | endUv);
                double reverse = (curve2D.StartPoint | endUv) + (curve2D.EndPoint | startUv);
                if (reverse < direct)
                {
                    curve2D.Reverse();
                }

                try
                {
                    // The periodic adjustment is repeated after the possible reversal.
                    SurfaceHelper.AdjustPeriodic(face.Surface, face.Area.GetExtent(), curve2D);
                }
                catch
                {
                }
                // The ends are set exactly so the pcurve agrees with the vertex UVs the caller
                // assigns.
                curve2D.StartPoint = startUv;
                curve2D.EndPoint = endUv;
                curve3D = new SurfaceCurve(face.Surface, curve2D);
                // A failed normalization discards the curve and passes its reason on to the
                // caller.
                if (!TryNormalizeVirtualPiecePcurveCore(face, curve3D, curve2D, startUv, endUv, tolerance, out reason))
                {
                    curve3D = null;
                    return false;
                }
                if (curve3D.Length <= Math.Max(tolerance * 0.1, Precision.eps))
                {
                    curve3D = null;
                    reason = "face pcurve curve is degenerate";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                curve3D = null;
                reason = "face pcurve curve exception=" + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Picks the UV for a split at a source-edge parameter. A pave on the same edge is used
        /// when its face point is within the UV tolerance of the fallback point. It is also used
        /// when it has the same boundary parameter, within 1e-7, and its 3D point is within the
        /// model tolerance. Paves are checked in list order and the first match wins; otherwise the
        /// fallback is returned.
        /// </summary>
        private static GeoPoint2D HistoryBatchSplitUvFromPaves(Face face, Edge source, double parameter, GeoPoint2D fallback, List<BRepSectionBoundaryPave> paves, double tolerance)
        {
            if (source == null || paves == null)
            {
                return fallback;
            }

            // Clamping matches the clamped boundary parameters of the paves compared below.
            parameter = Clamp01(parameter);
            double uvTolerance = Math.Max(VirtualBoundaryNodeTolerance(tolerance) * 10.0, 1e-6);
            double modelTolerance = PcurveSurfaceConsistencyTolerance(tolerance);
            GeoPoint fallbackPoint = GeoPoint.Origin;
            bool hasFallbackPoint = false;
            try
            {
                if (face?.Surface != null)
                {
                    fallbackPoint = face.Surface.PointAt(fallback);
                    hasFallbackPoint = true;
                }
            }
            catch
            {
                hasFallbackPoint = false;
            }

            for (int i = 0; i < paves.Count; i++)
            {
                BRepSectionBoundaryPave pave = paves[i];
                if (!ReferenceEquals(pave?.BoundaryEdge, source))
                {
                    continue;
                }

                // This first check uses plain 2D distance and ignores the boundary parameter, so a
                // nearby pave is taken even if it was recorded at a different parameter.
                double facePointDistance = pave.FacePoint | fallback;
                if (facePointDistance <= uvTolerance)
                {
                    return pave.FacePoint;
                }

                double paveBoundaryParameter = Clamp01(pave.BoundaryParameter);
                if (Math.Abs(paveBoundaryParameter - parameter) > 1e-7)
                {
                    continue;
                }

                // The same boundary parameter can appear with separated pave points.
                // The pair (BoundaryEdge, parameter) identifies a unique point on the
                // source border pcurve, so use the one whose 3-D face point agrees with
                // the strict piece tolerance.
                if (hasFallbackPoint)
                {
                    try
                    {
                        GeoPoint paveModelPoint = face.Surface.PointAt(pave.FacePoint);
                        double modelDistance = paveModelPoint | fallbackPoint;
                        if (modelDistance <= modelTolerance)
                        {
                            return pave.FacePoint;
                        }

                        // Same parameter but too far apart in 3D: the pave is traced and skipped,
                        // and the search goes on.
                        TraceThick("GetRawOffset history batch split pave rejected same-parameter uv/model gap uv=" + facePointDistance.ToString("R") +
                            " model=" + modelDistance.ToString("R") + " tolerance=" + modelTolerance.ToString("R") +
                            " face=" + (face.Surface?.GetType().Name ?? "null"));
                    }
                    catch
                    {
                    }
                }
            }

            return fallback;
        }

        /// <summary>
        /// Writes a trace line for the candidate set, then one line per candidate edge. Each line
        /// shows its pcurve ends, whether it is a section, its boundary kind, its curve types and
        /// its orientation. It does nothing unless candidate tracing is on, and an edge that throws
        /// is reported with its exception instead.
        /// </summary>
        private static void TraceHistoryBatchCandidateEdges(Face face, List<Edge> candidateEdges, IReadOnlyList<Edge> sectionEdges, IReadOnlyList<Edge> sourceLoop, HashSet<Edge> removeSet, double tolerance, string context)
        {
            if (!TraceHistoryBatchCandidatesEnabled())
            {
                return;
            }

            // The set is used only for the logged section count, which therefore counts distinct
            // edges.
            HashSet<Edge> sections = sectionEdges == null ? new HashSet<Edge>() : new HashSet<Edge>(sectionEdges);
            TraceThick(context + " candidateEdges=" + (candidateEdges?.Count ?? 0) + " face=" + (face?.Surface?.GetType().Name ?? "null") + " sections=" + sections.Count);
            if (candidateEdges == null || face == null)
            {
                return;
            }

            for (int i = 0; i < candidateEdges.Count; i++)
            {
                Edge edge = candidateEdges[i];
                try
                {
                    ICurve2D pc = edge?.Curve2D(face);
                    string start = pc == null ? "null" : pc.StartPoint.x.ToString("R") + "," + pc.StartPoint.y.ToString("R");
                    string end = pc == null ? "null" : pc.EndPoint.x.ToString("R") + "," + pc.EndPoint.y.ToString("R");
                    int boundaryKind = HistoryBatchSourceBoundaryKind(face, edge, sourceLoop, removeSet, tolerance);
                    TraceThick(context + " candidateEdge[" + i + "] section=" + IsHistoryBatchSectionEdge(face, edge, sectionEdges, tolerance) +
                        " boundary=" + HistoryBatchBoundaryKindName(boundaryKind) +
                        " curve=" + (edge?.Curve3D?.GetType().Name ?? "null") +
                        " pcurve=" + (pc?.GetType().Name ?? "null") +
                        " start=" + start + " end=" + end +
                        " forward=" + (edge == null ? "?" : edge.Forward(face).ToString()));
                }
                catch (Exception ex)
                {
                    TraceThick(context + " candidateEdge[" + i + "] section=" + IsHistoryBatchSectionEdge(face, edge, sectionEdges, tolerance) +
                        " boundary=? exception=" + ex.GetType().Name + ": " + ex.Message);
                }
            }
        }

        /// <summary>
        /// Candidate tracing is on when the environment variable is "1" or "true", ignoring case.
        /// The variable is read on every call rather than cached, and an exception while reading it
        /// counts as off.
        /// </summary>
        private static bool TraceHistoryBatchCandidatesEnabled()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_HISTORY_BATCH_CANDIDATES");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Maps the sign of a boundary-kind value to its trace name.
        /// </summary>
        private static string HistoryBatchBoundaryKindName(int kind)
        {
            if (kind > 0)
            {
                return "kept";
            }
            if (kind < 0)
            {
                return "removed";
            }
            return "unknown";
        }

        /// <summary>
        /// Traces a chosen loop's edge count and absolute area, then each edge's section flag,
        /// curve types, reversed flag, orientation and pcurve ends. A missing reversed flag is
        /// shown as "?". It does nothing unless candidate tracing is on.
        /// </summary>
        private static void TraceHistoryBatchSelectedLoop(Face face, BRepWire2DLoop loop, IReadOnlyList<Edge> sectionEdges, double tolerance, string context)
        {
            if (!TraceHistoryBatchCandidatesEnabled())
            {
                return;
            }

            if (loop == null || loop.Edges == null)
            {
                TraceThick(context + " null");
                return;
            }

            TraceThick(context + " edges=" + loop.Edges.Length + " area=" + loop.AbsoluteArea.ToString("R") + " face=" + (face?.Surface?.GetType().Name ?? "null"));
            for (int i = 0; i < loop.Edges.Length; i++)
            {
                Edge edge = loop.Edges[i];
                try
                {
                    ICurve2D pc = edge?.Curve2D(face);
                    string start = pc == null ? "null" : pc.StartPoint.x.ToString("R") + "," + pc.StartPoint.y.ToString("R");
                    string end = pc == null ? "null" : pc.EndPoint.x.ToString("R") + "," + pc.EndPoint.y.ToString("R");
                    TraceThick(context + " edge[" + i + "] section=" + IsHistoryBatchSectionEdge(face, edge, sectionEdges, tolerance) +
                        " curve=" + (edge?.Curve3D?.GetType().Name ?? "null") +
                        " pcurve=" + (pc?.GetType().Name ?? "null") +
                        " reversed=" + (loop.Reversed != null && i < loop.Reversed.Length ? loop.Reversed[i].ToString() : "?") +
                        " forward=" + (edge == null ? "?" : edge.Forward(face).ToString()) +
                        " start=" + start + " end=" + end);
                }
                catch (Exception ex)
                {
                    TraceThick(context + " edge[" + i + "] exception=" + ex.GetType().Name + ": " + ex.Message);
                }
            }
        }
    }
}
