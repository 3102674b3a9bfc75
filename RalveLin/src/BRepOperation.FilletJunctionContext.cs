/*
 * Removes helper "calculation" rail edges, and the provisional junction faces bounded by them,
 * from the B-rep topology built while joining fillets. TryResolveCalculationRailOfficialBoundary
 * picks, on a face, the real edge whose endpoints match a rail.
 * TryCommitCalculationRailHelperDeletion swaps that edge into the owner face's boundary and then
 * hands the rail to TryConsumeCalculationRailNoGeometryEffect, which unlinks it from faces,
 * vertices and the registry. TryRetireCalculationOnlyJunctionFace detaches a provisional face and
 * consumes each of its rails through the same method. The methods share the tombstone set, the
 * pending-rail list, the junction face sets and the optional trace callback, and report a refusal
 * by returning false.
 */
using RalveLin.Curve2D;
using MathNet.Numerics;
using MathNet.Numerics.LinearAlgebra;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Drawing;
using System.Linq;
using System.Numerics;
using Point = System.Drawing.Point;
using Vector = MathNet.Numerics.LinearAlgebra.Vector<double>;
using Edge = RalveLin.GeoObject.Edge;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletJunctionContext
        {
            /// <summary>
            /// Returns true only when the rail is fully unlinked, or when there is no rail. Steps
            /// run in a fixed order: tombstone the rail, transfer its identity to the replacement,
            /// delete its registry target, audit the faces, detach it, then verify. By the time the
            /// face audit can refuse, the earlier steps have already run.
            /// </summary>
            internal bool TryConsumeCalculationRailNoGeometryEffect(
                Edge constructionRail,
                Edge physicalReplacement,
                IEnumerable<GeoObject.Face> facesToAudit,
                string stage)
            {
                if (constructionRail == null)
                    return true;
                // Only edges marked as calculation-only may be consumed, so a real boundary edge
                // passed here by mistake is never unlinked.
                if (!IsCalculationOnlyRail(constructionRail))
                {
                    trace?.Invoke("refused deletion of unmarked calculation rail stage=" + stage + " rail=" + constructionRail.GetHashCode().ToString());
                    return false;
                }

                consumedCalculationRailTombstones.Add(constructionRail);
                if (physicalReplacement != null)
                    TryTransferCalculationRailIdentity(constructionRail, physicalReplacement);
                if (!TryDeleteCalculationRailTarget(constructionRail, stage))
                    return false;

                // The audit set is the caller's faces plus the rail's own primary and secondary
                // faces, with nulls and duplicates dropped. A null audit list still yields the
                // rail's own faces.
                List<GeoObject.Face> consumingFaces = facesToAudit?
                    .Where(face => face != null)
                    .Distinct()
                    .ToList() ?? new List<GeoObject.Face>();
                if (constructionRail.PrimaryFace != null && !consumingFaces.Contains(constructionRail.PrimaryFace))
                    consumingFaces.Add(constructionRail.PrimaryFace);
                if (constructionRail.SecondaryFace != null && !consumingFaces.Contains(constructionRail.SecondaryFace))
                    consumingFaces.Add(constructionRail.SecondaryFace);

                // A face whose AllEdges still lists the rail is using it as a real boundary, so
                // the rail cannot be removed without leaving that face's loop open. Callers must
                // first replace the rail in such faces.
                foreach (GeoObject.Face face in consumingFaces)
                {
                    if (face.AllEdges.Any(edge => ReferenceEquals(edge, constructionRail)))
                    {
                        trace?.Invoke(
                            "calculation rail still owns physical face boundary stage=" +
                            stage +
                            " rail=" +
                            constructionRail.GetHashCode().ToString() +
                            " face=" +
                            face.GetHashCode().ToString());
                        return false;
                    }
                }

                // Only links the rail itself holds to audited faces are cut. Faces outside the
                // audit set that name the rail as primary or secondary are left alone and will
                // show up as survivedFace below.
                foreach (GeoObject.Face face in consumingFaces)
                {
                    if (ReferenceEquals(constructionRail.PrimaryFace, face) ||
                        ReferenceEquals(constructionRail.SecondaryFace, face))
                        constructionRail.DisconnectFromFace(face);
                }
                constructionRail.DisconnectFromVertices();

                // Rechecks every link after the disconnects so that a partial unlink is reported
                // as failure rather than as success. The face, vertex and registry results are
                // each traced before the decision.
                bool survivedFace = constructionRail.PrimaryFace != null ||
                    constructionRail.SecondaryFace != null ||
                    consumingFaces.Any(face => face.AllEdges.Any(edge => ReferenceEquals(edge, constructionRail)));
                bool survivedVertex = (constructionRail.Vertex1?.Edges.Any(edge => ReferenceEquals(edge, constructionRail)) ?? false) ||
                    (constructionRail.Vertex2?.Edges.Any(edge => ReferenceEquals(edge, constructionRail)) ?? false);
                bool survivedRegistry = HasCurrentCalculationRailOwner(constructionRail);
                trace?.Invoke(
                    "consumed calculation rail deleted stage=" +
                    stage +
                    " rail=" +
                    constructionRail.GetHashCode().ToString() +
                    " survivedFace=" +
                    survivedFace.ToString() +
                    " survivedVertex=" +
                    survivedVertex.ToString() +
                    " survivedRegistry=" +
                    survivedRegistry.ToString());
                if (survivedFace || survivedVertex || survivedRegistry)
                    return false;
                // The rail leaves the pending list only after the survival checks pass, so a
                // failed consume leaves it pending.
                pendingJunctionCalculationRails.Remove(constructionRail);
                return true;
            }

            /// <summary>
            /// A face with no calculation-only boundary is only dropped from the calculation-only
            /// set and reported as retired. A face that is the second item of any rawFillets entry
            /// is a fillet stripe face and is never retired here.
            /// </summary>
            internal bool TryRetireCalculationOnlyJunctionFace(
                GeoObject.Face provisionalFace,
                string stage)
            {
                if (provisionalFace == null)
                    return true;
                Edge[] boundaries = provisionalFace.AllEdges?
                    .Where(edge => edge != null)
                    .Distinct()
                    .ToArray() ?? Array.Empty<Edge>();
                Edge[] calculationRails = boundaries.Where(IsCalculationOnlyRail).ToArray();
                if (calculationRails.Length == 0)
                {
                    calculationOnlyJunctionFaces.Remove(provisionalFace);
                    return true;
                }
                if (rawFillets.Values.Any(item => ReferenceEquals(item?.Item2, provisionalFace)))
                {
                    trace?.Invoke(
                        "refused calculation-only junction retirement for stripe face stage=" +
                        stage +
                        " face=" +
                        provisionalFace.GetHashCode().ToString());
                    return false;
                }

                // The face is removed from both junction sets and its boundaries are unlinked from
                // it before the rails are consumed. Because of this, the face is no longer a
                // rail's primary or secondary face, and the consume audit does not pick it up as a
                // live owner.
                junctionFaces.Remove(provisionalFace);
                calculationOnlyJunctionFaces.Remove(provisionalFace);
                foreach (Edge boundary in boundaries)
                {
                    if (ReferenceEquals(boundary.PrimaryFace, provisionalFace) ||
                        ReferenceEquals(boundary.SecondaryFace, provisionalFace))
                        boundary.DisconnectFromFace(provisionalFace);
                }
                // Rails are consumed with no replacement and no extra audit faces. The first
                // failure stops the loop and returns false, leaving any later rails unconsumed and
                // the face already detached.
                foreach (Edge rail in calculationRails)
                {
                    if (!TryConsumeCalculationRailNoGeometryEffect(
                            rail,
                            null,
                            null,
                            stage + "-helper-delete"))
                    {
                        trace?.Invoke(
                            "calculation-only junction helper delete failed stage=" +
                            stage +
                            " face=" +
                            provisionalFace.GetHashCode().ToString() +
                            " rail=" +
                            rail.GetHashCode().ToString());
                        return false;
                    }
                }
                trace?.Invoke(
                    "calculation-only junction face retired stage=" +
                    stage +
                    " face=" +
                    provisionalFace.GetHashCode().ToString() +
                    " boundaries=" +
                    boundaries.Length.ToString() +
                    " helpers=" +
                    calculationRails.Length.ToString());
                return true;
            }

            /// <summary>
            /// Candidates are the face's edges that are not the rail, not calculation-only, and
            /// have a 3D curve and both vertices. For each orientation, the gap is the larger of
            /// the two endpoint distances measured with the | operator; the candidate's gap is the
            /// smaller orientation. For example, direct distances 0.3 and 0.0 against reversed
            /// distances 5 and 5 give direct 0.3, reversed 5, gap 0.3 and sameDirection true.
            /// </summary>
            internal bool TryResolveCalculationRailOfficialBoundary(
                GeoObject.Face face,
                Edge constructionRail,
                out Edge boundaryEdge,
                out bool sameDirection,
                out RalveLin.Curve2D.ICurve2D boundaryPCurve)
            {
                boundaryEdge = null;
                sameDirection = true;
                boundaryPCurve = null;
                if (face == null || constructionRail?.Curve3D == null ||
                    constructionRail.Vertex1 == null || constructionRail.Vertex2 == null)
                    return false;

                double bestGap = double.MaxValue;
                foreach (Edge candidate in face.AllEdges)
                {
                    if (ReferenceEquals(candidate, constructionRail) || IsCalculationOnlyRail(candidate) ||
                        candidate?.Curve3D == null || candidate.Vertex1 == null || candidate.Vertex2 == null)
                        continue;
                    double direct =
                        Math.Max(
                            candidate.Vertex1.Position | constructionRail.Vertex1.Position,
                            candidate.Vertex2.Position | constructionRail.Vertex2.Position);
                    double reversed =
                        Math.Max(
                            candidate.Vertex1.Position | constructionRail.Vertex2.Position,
                            candidate.Vertex2.Position | constructionRail.Vertex1.Position);
                    double gap = Math.Min(direct, reversed);
                    // Ties keep the earlier candidate because only a strictly smaller gap replaces
                    // the best match.
                    if (gap >= bestGap)
                        continue;
                    // A candidate without a 2D curve on this face is skipped without lowering
                    // bestGap, so a closer edge that cannot be placed in the face's parameter
                    // space never blocks a farther one that can.
                    RalveLin.Curve2D.ICurve2D boundaryProjection =
                        candidate.Curve2D(face)?.Clone();
                    if (boundaryProjection == null)
                        continue;
                    bestGap = gap;
                    boundaryEdge = candidate;
                    sameDirection = direct <= reversed;
                    boundaryPCurve = boundaryProjection;
                }

                // The out values hold the closest usable candidate even when its gap exceeds
                // twenty endpoint tolerances. In that case the method returns false, so callers
                // must check the result before using them; with a tolerance of 1e-6, gaps up to
                // 2e-5 are accepted.
                return boundaryEdge != null &&
                    bestGap <= endpointTolerance * 20.0;
            }

            /// <summary>
            /// Returns the same edge when it is a complete edge that is not a provisional
            /// calculation rail, and returns null otherwise.
            /// </summary>
            internal Edge ResolveCalculationRailHelperDeletion(Edge provisionalBoundary)
            {
                if (provisionalBoundary?.Curve3D == null ||
                    provisionalBoundary.Vertex1 == null ||
                    provisionalBoundary.Vertex2 == null ||
                    IsProvisionalCalculationRail(provisionalBoundary))
                    return null;
                return provisionalBoundary;
            }

            /// <summary>
            /// The rail must currently be in the owner face's edges and the official boundary must
            /// be a distinct, complete, non-calculation edge. Any failed precondition returns false
            /// before the topology changes.
            /// </summary>
            internal bool TryCommitCalculationRailHelperDeletion(
                Edge calculationRail,
                GeoObject.Face physicalOwner,
                Edge officialBoundary,
                bool sameDirection,
                IEnumerable<GeoObject.Face> facesToAudit,
                string stage)
            {
                if (calculationRail?.Curve3D == null || calculationRail.Vertex1 == null ||
                    calculationRail.Vertex2 == null || physicalOwner == null ||
                    officialBoundary?.Curve3D == null || officialBoundary.Vertex1 == null ||
                    officialBoundary.Vertex2 == null || ReferenceEquals(calculationRail, officialBoundary) ||
                    !physicalOwner.AllEdges.Contains(calculationRail) ||
                    IsCalculationOnlyRail(officialBoundary))
                    return false;
                RalveLin.Curve2D.ICurve2D boundaryProjection = null;
                try
                {
                    // The official boundary's curve is projected onto the owner's surface to serve
                    // as its pcurve. A thrown exception is treated the same as a null projection,
                    // which cancels the commit with a trace.
                    boundaryProjection = physicalOwner.Surface.GetProjectedCurve(officialBoundary.Curve3D, 0.0);
                }
                catch
                {
                }
                if (boundaryProjection == null)
                {
                    trace?.Invoke("official boundary projection failed before helper deletion stage=" + stage + " helper=" + calculationRail.GetHashCode().ToString());
                    return false;
                }
                // The owner's boundary must be swapped first, because the consume step refuses
                // while any audited face still lists the rail among its edges. The orientation
                // comes from the caller, typically the sameDirection found by
                // TryResolveCalculationRailOfficialBoundary.
                bool committed = physicalOwner.ReplaceEdgeKnownDirection(
                    calculationRail,
                    officialBoundary,
                    sameDirection,
                    true,
                    double.PositiveInfinity,
                    true,
                    boundaryProjection,
                    false);
                if (!committed)
                {
                    trace?.Invoke("official boundary commit failed before helper deletion stage=" + stage + " helper=" + calculationRail.GetHashCode().ToString());
                    return false;
                }
                List<GeoObject.Face> allFaces = facesToAudit?
                    .Where(face => face != null)
                    .Distinct()
                    .ToList() ?? new List<GeoObject.Face>();
                if (!allFaces.Contains(physicalOwner))
                    allFaces.Add(physicalOwner);
                // The official boundary is passed as the replacement so that the rail's identity
                // moves to it before the rail is unlinked.
                bool deleted = TryConsumeCalculationRailNoGeometryEffect(
                    calculationRail,
                    officialBoundary,
                    allFaces,
                    stage);
                // This independent survival check also covers links the consume step returns false
                // on without reaching its own verification.
                bool survived = calculationRail.PrimaryFace != null ||
                    calculationRail.SecondaryFace != null ||
                    (calculationRail.Vertex1?.Edges.Any(edge => ReferenceEquals(edge, calculationRail)) ?? false) ||
                    (calculationRail.Vertex2?.Edges.Any(edge => ReferenceEquals(edge, calculationRail)) ?? false) ||
                    HasCurrentCalculationRailOwner(calculationRail) ||
                    allFaces.Any(face => face.AllEdges.Any(edge => ReferenceEquals(edge, calculationRail)));
                trace?.Invoke(
                    "calculation rail physically deleted after official boundary commit" +
                    " stage=" + stage +
                    " helper=" + calculationRail.GetHashCode().ToString() +
                    " official=" + officialBoundary.GetHashCode().ToString() +
                    " survived=" + survived.ToString());
                // Success needs all three conditions: the consume reported deletion, no link to
                // the rail remains, and the owner face now contains the official boundary.
                return deleted && !survived && physicalOwner.AllEdges.Contains(officialBoundary);
            }
        }
    }
}
