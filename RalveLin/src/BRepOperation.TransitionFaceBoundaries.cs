/*
 * Nested helpers for the partial BRepOperation class. The short helpers (ih, iz, jc) are a set of
 * filter predicates and a gated chamfer trace. Most of the logic is in kh, which holds
 * caller-assigned state for one edge and its two ends (faces, corners, end cylinders, tolerances,
 * transition parameter ranges). For a given end, kh finds the cylinder face meeting that end,
 * intersects a generator line with a support boundary, reuses an unchanged shared boundary from
 * replacement faces, builds straight pcurves in a transition face's (u,v) space, and prepares or
 * shares exact boundary curves. Each kh method reads only the fields it needs, so those fields
 * must be set before the call. Diagnostics go to standard error only when traceEnabled is set.
 */
using System;
using System.Collections.Generic;
using Wintellect.PowerCollections;
using System.Linq;
using System.Runtime.CompilerServices;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Summary description for BRepOperation.
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class ih
        {
            /// <summary>
            /// Maps an edge to its 3D curve; together with fqs, which keeps only non-null curves,
            /// it lets an edge query drop edges that have no 3D geometry.
            /// </summary>
            internal ICurve fqr(Edge e)
            {
                return e.Curve3D;
            }

            internal bool fqs(ICurve c)
            {
                return c != null;
            }

            /// <summary>
            /// True only for entries whose key is strictly negative; a key of exactly 0.0 is
            /// rejected.
            /// </summary>
            internal bool fqt(KeyValuePair<double, Pair<List<Edge>, Curve2D.ICurve2D[]>> item)
            {
                return item.Key < 0.0;
            }

            /// <summary>
            /// Pattern match on the edge's 3D curve: a null curve or any other curve type gives
            /// false.
            /// </summary>
            internal bool fqu(Edge edge)
            {
                return edge.Curve3D is SurfaceCurve;
            }

            /// <summary>
            /// A face whose surface is null gives false here, the same as a face with any other
            /// surface type.
            /// </summary>
            internal bool fqv(Face face)
            {
                return face.Surface is GeneralSweptCurve;
            }
        }

        /// <summary>
        /// Holds the set of contact faces shared by both predicates. The two predicates are
        /// identical and accept any face not in that set.
        /// </summary>
        private sealed class iz
        {
            /// <summary>
            /// Must be assigned before frt or fru is called; Contains on a null set throws.
            /// </summary>
            public HashSet<Face> contactFaces;

            public iz()
            {
            }

            internal bool frt(Face f)
            {
                return !contactFaces.Contains(f);
            }

            internal bool fru(Face f)
            {
                return !contactFaces.Contains(f);
            }
        }

        /// <summary>
        /// Emits chamfer trace lines to standard error, but only while traceChamfer is set.
        /// </summary>
        private sealed class jc
        {
            public bool traceChamfer;

            public jc()
            {
            }

            internal void frv(string message)
            {
                if (!traceChamfer)
                {
                    return;
                }
                // Any exception from the console write is swallowed, so a failed diagnostic write
                // does not reach the caller.
                try
                {
                    Console.Error.WriteLine("[Chamfer trace] " + message);
                }
                catch
                {
                }
            }
        }

        private sealed partial class kh
        {
            /// <summary>
            /// Gates both TraceTwoExistingEnds and fsk; when false, those methods return before
            /// touching stopwatch or doing any residual work.
            /// </summary>
            public bool traceEnabled;

            /// <summary>
            /// Read on every enabled trace for the elapsed-milliseconds prefix, so it must be
            /// non-null whenever traceEnabled is true.
            /// </summary>
            public System.Diagnostics.Stopwatch stopwatch;

            /// <summary>
            /// The edge whose two vertices frz and fsa examine; fsa skips it when scanning the
            /// edges that meet at a vertex.
            /// </summary>
            public Edge edge;

            /// <summary>
            /// Chooses between the two search strategies in fsa: reaching the cylinder through a
            /// bridge face, or finding a cylinder that borders both named faces directly.
            /// </summary>
            public bool planePlaneMode;

            public Face planeFace;

            public Face extrusionFace;

            /// <summary>
            /// Indexed by end (0 or 1); fsb uses corners[end] minus referenceCorner as its outward
            /// direction and as the point that hits are ranked against.
            /// </summary>
            public GeoPoint[] corners;

            public GeoPoint referenceCorner;

            /// <summary>
            /// fsb's generator line reaches edgeLength behind its start point and 0.5 * edgeLength
            /// + extension ahead of it.
            /// </summary>
            public double edgeLength;

            public double @extension;

            /// <summary>
            /// One face per end index; fsb measures candidate hits against this face's surface and
            /// intersects it analytically in its fallback.
            /// </summary>
            public Face[] endCylinders;

            /// <summary>
            /// Scales the acceptance tolerances in fsb: 50 * precision for pcurve hits and 10 *
            /// precision for analytic containment, each with a floor of 1e-5 and 1e-6 respectively.
            /// </summary>
            public double precision;

            /// <summary>
            /// When set, and a pcurve intersection returns more than one hit, fsb prefers the hit
            /// farthest from the corner instead of the nearest.
            /// </summary>
            public bool alternateBoundaryHitRequested;

            /// <summary>
            /// Replacement edges already consumed by fsc; they are skipped on later calls so that
            /// no replacement edge is matched twice.
            /// </summary>
            public HashSet<Edge> usedReplacementEdges;

            /// <summary>
            /// Used by fsc as the limit for the endpoint gap, the curve deviation and the pcurve
            /// residual.
            /// </summary>
            public double unchangedBoundaryTolerance;

            /// <summary>
            /// Per end, swaps which of UMin and UMax is the start in fsd and which is the first
            /// side in fse.
            /// </summary>
            public bool[] transitionFaceUReversed;

            public IxviToExistingCylinderEndTransition[] transitions;

            /// <summary>
            /// Residual limit for exact boundaries, used by fsf, fsg, fsh, fsi and fsj.
            /// </summary>
            public double exactBoundaryTolerance;

            public double radius;

            public List<Face> resultFaces;

            public kh()
            {
            }

            /// <summary>
            /// Each message carries the elapsed milliseconds from stopwatch, so trace lines from
            /// one operation can be ordered and timed.
            /// </summary>
            internal void TraceTwoExistingEnds(string message)
            {
                if (!traceEnabled)
                {
                    return;
                }
                Console.Error.WriteLine("[RoundEdges two-existing-ends +" + stopwatch.ElapsedMilliseconds + "ms] " + message);
            }

            /// <summary>
            /// True only when both endpoints of edge qualify: at each vertex there must be some
            /// other edge whose two faces are the support face and a cylinder face, in either
            /// primary or secondary order. A match at only one end gives false.
            /// </summary>
            internal bool frz(Face support)
            {
                return ((IEnumerable<Vertex>)new Vertex[2] { edge.Vertex1, edge.Vertex2 }).All((Func<Vertex, bool>)((Vertex v) => ((IEnumerable<Edge>)v.Edges).Any((Func<Edge, bool>)((Edge e) => e != edge && ((e.PrimaryFace == support && e.SecondaryFace?.Surface is ICylinder) || (e.SecondaryFace == support && e.PrimaryFace?.Surface is ICylinder))))));
            }

            /// <summary>
            /// Finds, at one end of edge, the cylinder face and the boundary edges that tie it to
            /// the plane and extrusion faces. It succeeds only when exactly one candidate is found.
            /// Any second qualifying candidate, or any ambiguous boundary, returns false and all
            /// outputs must be ignored.
            /// </summary>
            internal bool fsa(int endIndex, out Face cylinderFace, out Edge planeBoundary, out Edge extrusionBoundary, out Edge cylinderSecondBoundary, out Face secondCylinderSupport)
            {
                cylinderFace = null;
                planeBoundary = null;
                extrusionBoundary = null;
                cylinderSecondBoundary = null;
                secondCylinderSupport = null;
                // Any endIndex other than 0 selects Vertex2.
                Vertex vertex = ((endIndex == 0) ? edge.Vertex1 : edge.Vertex2);
                if (vertex == null)
                {
                    return false;
                }
                // Plane-plane mode: the cylinder borders planeFace, a third "bridge" face borders
                // the cylinder, and some edge at this vertex joins the bridge face to
                // extrusionFace.
                if (planePlaneMode)
                {
                    // The loop variable shadows the field, so this.edge is the edge being
                    // processed and edge is the current candidate boundary.
                    foreach (Edge edge in vertex.Edges)
                    {
                        if (edge == null || edge == this.edge)
                        {
                            continue;
                        }
                        Face face = null;
                        if (edge.PrimaryFace == planeFace && edge.SecondaryFace?.Surface is ICylinder)
                        {
                            face = edge.SecondaryFace;
                        }
                        else if (edge.SecondaryFace == planeFace && edge.PrimaryFace?.Surface is ICylinder)
                        {
                            face = edge.PrimaryFace;
                        }
                        if (face == null)
                        {
                            continue;
                        }
                        // The inner scans run over the same vertex's edges, skipping the edges
                        // already chosen, so each role is filled by a distinct edge.
                        foreach (Edge bridgeEdge in vertex.Edges)
                        {
                            if (bridgeEdge == null || bridgeEdge == this.edge || bridgeEdge == edge)
                            {
                                continue;
                            }
                            Face bridgeFace = null;
                            if (bridgeEdge.PrimaryFace == face)
                            {
                                bridgeFace = bridgeEdge.SecondaryFace;
                            }
                            else if (bridgeEdge.SecondaryFace == face)
                            {
                                bridgeFace = bridgeEdge.PrimaryFace;
                            }
                            // The bridge must be a real third face: not the plane or extrusion
                            // face, and carrying a surface.
                            if (bridgeFace == null || bridgeFace == planeFace || bridgeFace == extrusionFace || bridgeFace.Surface == null)
                            {
                                continue;
                            }
                            Edge bridgeExtrusionBoundary = null;
                            foreach (Edge candidate in vertex.Edges)
                            {
                                if (candidate == null || candidate == this.edge || candidate == edge || candidate == bridgeEdge)
                                {
                                    continue;
                                }
                                bool joinsExtrusion = (candidate.PrimaryFace == bridgeFace && candidate.SecondaryFace == extrusionFace) || (candidate.SecondaryFace == bridgeFace && candidate.PrimaryFace == extrusionFace);
                                if (joinsExtrusion)
                                {
                                    // Two edges joining the same bridge face to extrusionFace at
                                    // this vertex make the bridge ambiguous, so the whole search
                                    // is rejected.
                                    if (bridgeExtrusionBoundary != null)
                                    {
                                        TraceTwoExistingEnds("reject: ambiguous bridge/extrusion boundary at endpoint " + endIndex);
                                        return false;
                                    }
                                    bridgeExtrusionBoundary = candidate;
                                }
                            }
                            if (bridgeExtrusionBoundary != null)
                            {
                                // A second valid cylinder/bridge combination also rejects the
                                // search, including the case of one cylinder reached through two
                                // different bridge faces.
                                if (cylinderFace != null)
                                {
                                    TraceTwoExistingEnds("reject: ambiguous bridged cylinder at endpoint " + endIndex);
                                    return false;
                                }
                                // Roles in this mode: planeBoundary joins the cylinder and the
                                // plane; extrusionBoundary joins the bridge and the extrusion
                                // face; cylinderSecondBoundary joins the cylinder and the bridge;
                                // and the bridge face becomes secondCylinderSupport.
                                cylinderFace = face;
                                planeBoundary = edge;
                                extrusionBoundary = bridgeExtrusionBoundary;
                                cylinderSecondBoundary = bridgeEdge;
                                secondCylinderSupport = bridgeFace;
                            }
                        }
                    }
                    // All five outputs are assigned together, so this is true exactly when one
                    // combination was found.
                    return cylinderFace != null && planeBoundary != null && extrusionBoundary != null && cylinderSecondBoundary != null && secondCylinderSupport != null;
                }
                // General mode: for each cylinder face at this vertex, this collects its edge to
                // planeFace (Item1) and its edge to extrusionFace (Item2).
                Dictionary<Face, Tuple<Edge, Edge>> cylinderBoundaries = new Dictionary<Face, Tuple<Edge, Edge>>();
                foreach (Edge boundary in vertex.Edges)
                {
                    if (boundary == null || boundary == this.edge)
                    {
                        continue;
                    }
                    Face cylinder = null;
                    Face otherFace = null;
                    // The primary face is tested first, so when both faces of a boundary are
                    // cylinders, the primary one is taken as the cylinder.
                    if (boundary.PrimaryFace?.Surface is ICylinder && boundary.PrimaryFace != planeFace && boundary.PrimaryFace != extrusionFace)
                    {
                        cylinder = boundary.PrimaryFace;
                        otherFace = boundary.SecondaryFace;
                    }
                    else if (boundary.SecondaryFace?.Surface is ICylinder && boundary.SecondaryFace != planeFace && boundary.SecondaryFace != extrusionFace)
                    {
                        cylinder = boundary.SecondaryFace;
                        otherFace = boundary.PrimaryFace;
                    }
                    if (cylinder == null || (otherFace != planeFace && otherFace != extrusionFace))
                    {
                        continue;
                    }
                    // TryGetValue leaves existing null when the cylinder is new, so the earlier
                    // half of its pair is kept. A later edge to the same face overwrites the
                    // earlier one.
                    cylinderBoundaries.TryGetValue(cylinder, out var existing);
                    Edge planeEdge = existing?.Item1;
                    Edge extrusionEdge = existing?.Item2;
                    if (otherFace == planeFace)
                    {
                        planeEdge = boundary;
                    }
                    if (otherFace == extrusionFace)
                    {
                        extrusionEdge = boundary;
                    }
                    cylinderBoundaries[cylinder] = new Tuple<Edge, Edge>(planeEdge, extrusionEdge);
                }
                foreach (KeyValuePair<Face, Tuple<Edge, Edge>> entry in cylinderBoundaries)
                {
                    // Only a cylinder that touches both planeFace and extrusionFace at this vertex
                    // qualifies, and a second such cylinder makes the end ambiguous.
                    if (entry.Value.Item1 != null && entry.Value.Item2 != null)
                    {
                        if (cylinderFace != null)
                        {
                            TraceTwoExistingEnds("reject: ambiguous cylinder at endpoint " + endIndex);
                            return false;
                        }
                        cylinderFace = entry.Key;
                        planeBoundary = entry.Value.Item1;
                        extrusionBoundary = entry.Value.Item2;
                        // In this mode the cylinder's edge to the extrusion face serves as both
                        // the extrusion boundary and the second cylinder boundary, and
                        // extrusionFace is the second support.
                        cylinderSecondBoundary = entry.Value.Item2;
                        secondCylinderSupport = extrusionFace;
                    }
                }
                return cylinderFace != null && planeBoundary != null && extrusionBoundary != null && cylinderSecondBoundary != null && secondCylinderSupport != null;
            }

            /// <summary>
            /// Intersects a line through generatorStart with the support face's boundary at one
            /// end. It first tries the boundary's pcurve in the support's parameter space and falls
            /// back to intersecting the end cylinder analytically. Among accepted hits it keeps the
            /// one whose line parameter is closest to the corner's. For example, with edgeLength 10
            /// and extension 2, the line runs from 10 units behind to 7 units ahead along outward,
            /// so generatorStart sits at parameter 10/17 ≈ 0.59.
            /// </summary>
            internal bool fsb(int endIndex, GeoPoint generatorStart, Face support, Edge supportCylinderBoundary, out GeoPoint hit)
            {
                hit = GeoPoint.Origin;
                GeoVector outward = corners[endIndex] - referenceCorner;
                // If the corner coincides with referenceCorner there is no outward direction, and
                // the method fails before any intersection.
                if (outward.IsNullVector())
                {
                    return false;
                }
                outward.Norm();
                GeoPoint lineStart = generatorStart - edgeLength * outward;
                GeoPoint lineEnd = generatorStart + (0.5 * edgeLength + extension) * outward;
                Line line = Line.TwoPoints(lineStart, lineEnd);
                try
                {
                    // A null boundary, or one without a pcurve on support, skips directly to the
                    // analytic fallback.
                    Curve2D.ICurve2D curve2D = supportCylinderBoundary?.Curve2D(support);
                    if (curve2D != null)
                    {
                        // The 2D segment joins the projections of the 3D line's endpoints. The
                        // code treats each hit's par2 as a position along it, from 0 at lineStart
                        // to 1 at lineEnd, so it can be compared with cornerPar.
                        GeoPoint2D p = support.Surface.PositionOf(lineStart);
                        GeoPoint2D p2 = support.Surface.PositionOf(lineEnd);
                        GeoVector2D direction2D = p2 - p;
                        // A projected segment no longer than Precision.eps cannot be intersected
                        // meaningfully, so this also falls through to the analytic route.
                        if (direction2D.Length > Precision.eps)
                        {
                            Curve2D.Line2D line2D = new Curve2D.Line2D(p, p2);
                            Curve2D.GeoPoint2DWithParameter[] hits = curve2D.Intersect(line2D);
                            TraceTwoExistingEnds("endpoint " + endIndex + " support=" + support.Surface.GetType().Name + " boundary=" + curve2D.GetType().Name + " pcurve hits=" + ((hits != null) ? hits.Length : 0));
                            double bestPar = double.NegativeInfinity;
                            double bestDistance = double.PositiveInfinity;
                            double cornerPar = line.PositionOf(corners[endIndex]);
                            TraceTwoExistingEnds("endpoint " + endIndex + " corner par=" + cornerPar.ToString("G17") + " corner=" + corners[endIndex].ToString());
                            if (hits != null)
                            {
                                for (int i = 0; i < hits.Length; i++)
                                {
                                    double par = hits[i].par2;
                                    // Hits outside the segment, allowing 1e-8 of slack at each
                                    // end, are dropped, as are NaN and infinite parameters.
                                    if (!double.IsFinite(par) || par < -1e-08 || par > 1.00000001)
                                    {
                                        continue;
                                    }
                                    GeoPoint candidate = support.Surface.PointAt(hits[i].p);
                                    // Distance from the candidate to its own projection onto the
                                    // end cylinder's surface. The limit is max(50 * precision,
                                    // 1e-5); for example, precision 1e-6 allows 5e-5, and
                                    // precision 1e-8 allows the floor of 1e-5.
                                    double cylinderError = candidate | endCylinders[endIndex].Surface.PointAt(endCylinders[endIndex].Surface.PositionOf(candidate));
                                    TraceTwoExistingEnds("endpoint " + endIndex + " pcurve hit[" + i + "] par=" + par.ToString("G17") + " cylerr=" + cylinderError.ToString("G17") + " point=" + candidate.ToString() + " cornerDist=" + (candidate | corners[endIndex]).ToString("G17") + " outwardDot=" + ((candidate - corners[endIndex]) * outward).ToString("G17"));
                                    if (double.IsFinite(cylinderError) && cylinderError <= Math.Max(precision * 50.0, 1e-05))
                                    {
                                        double distance = Math.Abs(par - cornerPar);
                                        // Negating the distance turns "smallest" into "farthest".
                                        // For distances 0.1 and 0.4 the keys are -0.1 and -0.4, so
                                        // the 0.4 hit wins. The hits.Length test counts every raw
                                        // hit, including those rejected above.
                                        if (alternateBoundaryHitRequested && hits.Length > 1)
                                        {
                                            distance = 0.0 - distance;
                                        }
                                        if (distance < bestDistance)
                                        {
                                            bestDistance = distance;
                                            bestPar = par;
                                            hit = candidate;
                                        }
                                    }
                                }
                            }
                            // bestPar is still negative infinity only if no hit passed both
                            // filters; that case continues into the analytic fallback instead of
                            // failing.
                            if (!double.IsNegativeInfinity(bestPar))
                            {
                                TraceTwoExistingEnds("endpoint " + endIndex + " support boundary hit par=" + bestPar.ToString("G17"));
                                return true;
                            }
                        }
                    }
                    // Fallback: intersect the same 3D line with the end cylinder's surface,
                    // limited to that face's domain.
                    endCylinders[endIndex].Surface.Intersect(line, endCylinders[endIndex].Domain, out var points, out var _, out var cylinderPosition);
                    if (points == null || points.Length == 0)
                    {
                        return false;
                    }
                    TraceTwoExistingEnds("endpoint " + endIndex + " analytic fallback support=" + support.Surface.GetType().Name + " hits=" + points.Length);
                    double bestAnalyticDistance = double.PositiveInfinity;
                    double analyticCornerPar = line.PositionOf(corners[endIndex]);
                    for (int j = 0; j < points.Length; j++)
                    {
                        // A hit counts only if it lies within max(10 * precision, 1e-6) of both
                        // the end cylinder face and the support face.
                        bool onCylinder = BRepOperation.FaceContainsPoint3D(endCylinders[endIndex], points[j], Math.Max(precision * 10.0, 1e-06));
                        bool onSupport = BRepOperation.FaceContainsPoint3D(support, points[j], Math.Max(precision * 10.0, 1e-06));
                        TraceTwoExistingEnds("endpoint " + endIndex + " analytic hit[" + j + "] cyl=" + onCylinder + " support=" + onSupport);
                        if (!onCylinder || !onSupport)
                        {
                            continue;
                        }
                        // The line parameter comes from the third intersection output when that
                        // output has an entry for this hit; otherwise the point is projected onto
                        // the line.
                        double linePar = ((cylinderPosition != null && j < cylinderPosition.Length) ? cylinderPosition[j] : line.PositionOf(points[j]));
                        TraceTwoExistingEnds("endpoint " + endIndex + " analytic hit[" + j + "] par=" + linePar.ToString("G17"));
                        if (double.IsFinite(linePar) && !(linePar < -1e-08) && !(linePar > 1.00000001))
                        {
                            double distance = Math.Abs(linePar - analyticCornerPar);
                            if (distance < bestAnalyticDistance)
                            {
                                bestAnalyticDistance = distance;
                                hit = points[j];
                            }
                        }
                    }
                    // True only if some analytic hit passed every filter; in that case hit holds
                    // the one nearest the corner parameter.
                    return !double.IsPositiveInfinity(bestAnalyticDistance);
                }
                catch (Exception ex)
                {
                    // Any exception during projection or intersection is traced and reported as no
                    // hit.
                    TraceTwoExistingEnds("endpoint generator intersection exception " + ex.GetType().Name);
                    return false;
                }
            }

            /// <summary>
            /// Reuses an existing boundary edge instead of a freshly built one. Among the
            /// replacement faces' edges not yet in usedReplacementEdges, it picks the edge whose
            /// endpoints and curve match sharedBoundary within unchangedBoundaryTolerance. It then
            /// remaps sharedBoundary from clonedSourceFace onto that face, substitutes it for the
            /// matched edge, and records the matched edge as used.
            /// </summary>
            internal bool fsc(Edge sharedBoundary, Face clonedSourceFace, List<Face> replacements)
            {
                if (sharedBoundary?.Curve3D == null || clonedSourceFace == null || replacements == null || replacements.Count == 0)
                {
                    return false;
                }
                BRepOperation.BestBoundaryMatch best;
                best.bestFace = null;
                best.bestBoundary = null;
                bool reversed = false;
                double bestScore = double.MaxValue;
                for (int i = 0; i < replacements.Count; i++)
                {
                    Face candidateFace = replacements[i];
                    if (candidateFace == null)
                    {
                        continue;
                    }
                    foreach (Edge allEdge in candidateFace.AllEdges)
                    {
                        if (allEdge?.Curve3D == null || allEdge.Vertex1 == null || allEdge.Vertex2 == null || usedReplacementEdges.Contains(allEdge))
                        {
                            continue;
                        }
                        // Each pairing is scored by its worse endpoint gap. For example, forward
                        // gaps of 0.3 and 0.2 give 0.3, while reversed gaps of 1e-9 and 2e-9 give
                        // 2e-9, so the candidate is taken as reversed.
                        double forwardDistance = Math.Max(sharedBoundary.Vertex1.Position | allEdge.Vertex1.Position, sharedBoundary.Vertex2.Position | allEdge.Vertex2.Position);
                        double reversedDistance = Math.Max(sharedBoundary.Vertex1.Position | allEdge.Vertex2.Position, sharedBoundary.Vertex2.Position | allEdge.Vertex1.Position);
                        bool isReversed = reversedDistance < forwardDistance;
                        double endpointDistance = (isReversed ? reversedDistance : forwardDistance);
                        if (!double.IsFinite(endpointDistance) || endpointDistance > unchangedBoundaryTolerance)
                        {
                            continue;
                        }
                        // Matching endpoints are not enough; the whole curves must also stay
                        // within the tolerance of each other.
                        double curveResidual = BRepOperation.MaxCurveDeviation(sharedBoundary.Curve3D, allEdge.Curve3D);
                        if (double.IsFinite(curveResidual) && !(curveResidual > unchangedBoundaryTolerance))
                        {
                            double score = endpointDistance + curveResidual;
                            // Written as !(score >= bestScore), so an equal score replaces the
                            // earlier one and the last tied candidate wins.
                            if (!(score >= bestScore))
                            {
                                bestScore = score;
                                best.bestFace = candidateFace;
                                best.bestBoundary = allEdge;
                                reversed = isReversed;
                            }
                        }
                    }
                }
                if (best.bestFace == null || best.bestBoundary == null)
                {
                    return false;
                }
                // The matched edge's pcurve on its face is cloned and resolved against
                // sharedBoundary's 3D curve. The resulting orientation flag is handed to the
                // remap, and a residual above the tolerance aborts the reuse.
                Curve2D.ICurve2D curve2D = best.bestBoundary.Curve2D(best.bestFace)?.Clone();
                if (curve2D == null || !BRepOperation.IxviToTryResolvePCurveForward(best.bestFace, curve2D, sharedBoundary.Curve3D, out var forwardAgainstExact, out var residual) || !double.IsFinite(residual) || residual > unchangedBoundaryTolerance)
                {
                    return false;
                }
                // When the match is reversed, the shared vertices are swapped so that each
                // replacement endpoint is paired with the shared vertex at the same location.
                Vertex sharedStart = (reversed ? sharedBoundary.Vertex2 : sharedBoundary.Vertex1);
                Vertex sharedEnd = (reversed ? sharedBoundary.Vertex1 : sharedBoundary.Vertex2);
                Vertex replacementStart = best.bestBoundary.Vertex1;
                Vertex replacementEnd = best.bestBoundary.Vertex2;
                BRepOperation.MergeReplacementVertex(replacementStart, sharedStart, ref best);
                BRepOperation.MergeReplacementVertex(replacementEnd, sharedEnd, ref best);
                if (!sharedBoundary.RemapFacePreservingCurve3D(clonedSourceFace, best.bestFace, curve2D, forwardAgainstExact))
                {
                    return false;
                }
                // The replacement face now uses sharedBoundary in place of its own edge; the
                // displaced edge is detached and recorded, so later calls skip it.
                best.bestFace.SubstitudeEdge(best.bestBoundary, sharedBoundary);
                best.bestBoundary.DisconnectFromFace(best.bestFace);
                usedReplacementEdges.Add(best.bestBoundary);
                // The value logged as the residual is the combined score, that is, the endpoint
                // gap plus the curve deviation.
                TraceTwoExistingEnds("reused unchanged shared boundary " + (clonedSourceFace.Surface?.GetType().Name ?? "null") + " residual=" + bestScore.ToString("G17"));
                return true;
            }

            /// <summary>
            /// Builds the transition face's pcurve at height v across its full u range. For
            /// example, with UMin 0, UMax 2 and v 0.5, the line runs from (0,0.5) to (2,0.5), or
            /// from (2,0.5) to (0,0.5) when that end is u-reversed.
            /// </summary>
            internal Curve2D.ICurve2D fsd(int end, double v)
            {
                double x = (transitionFaceUReversed[end] ? transitions[end].UMax : transitions[end].UMin);
                double x2 = (transitionFaceUReversed[end] ? transitions[end].UMin : transitions[end].UMax);
                return new Curve2D.Line2D(new GeoPoint2D(x, v), new GeoPoint2D(x2, v));
            }

            /// <summary>
            /// Builds a line at constant u from v = 0 to v = 1. firstSide picks UMin (UMax when
            /// reversed), and the other side picks the opposite bound.
            /// </summary>
            internal Curve2D.ICurve2D fse(int end, bool firstSide)
            {
                double x = (transitionFaceUReversed[end] ? (firstSide ? transitions[end].UMax : transitions[end].UMin) : (firstSide ? transitions[end].UMin : transitions[end].UMax));
                return new Curve2D.Line2D(new GeoPoint2D(x, 0.0), new GeoPoint2D(x, 1.0));
            }

            /// <summary>
            /// Delegates to IxviToSetBoundaryCurve with exactBoundaryTolerance and traces the
            /// outcome under label; on failure the error text is traced and false is returned.
            /// </summary>
            internal bool fsf(IEnumerable<Face> faces, ICurve exactCurve, ISurface surface, Curve2D.ICurve2D pcurve, string label, out Edge preparedEdge, out Face preparedFace)
            {
                double boundaryResidual;
                string error;
                bool result = BRepOperation.IxviToSetBoundaryCurve(faces, exactCurve, surface, pcurve, exactBoundaryTolerance, out preparedEdge, out preparedFace, out boundaryResidual, out error);
                if (!result)
                {
                    TraceTwoExistingEnds("reject: prepare " + label + " " + error);
                }
                else
                {
                    TraceTwoExistingEnds("prepared " + label + " residual=" + boundaryResidual.ToString("G17"));
                }
                return result;
            }

            /// <summary>
            /// Decides whether two edges' pcurves run the same way relative to exactCurve. It first
            /// resolves each pcurve directly against the exact curve. If either pcurve fails or
            /// exceeds the tolerance, it falls back to fsh, which judges each edge through its own
            /// 3D curve. If both stages fail, it returns false and same stays false.
            /// </summary>
            internal bool fsg(Face firstFace, Edge firstEdge, Face secondFace, Edge secondEdge, ICurve exactCurve, string label, out bool same)
            {
                BRepOperation.ExactCurveReference reference;
                reference.exactCurve = exactCurve;
                same = false;
                bool firstForwardAgainstExact = false;
                bool secondForwardAgainstExact = false;
                double firstResidual = double.MaxValue;
                double secondResidual = double.MaxValue;
                bool firstResolved = BRepOperation.IxviToTryResolvePCurveForward(firstFace, firstEdge?.Curve2D(firstFace), reference.exactCurve, out firstForwardAgainstExact, out firstResidual);
                bool secondResolved = BRepOperation.IxviToTryResolvePCurveForward(secondFace, secondEdge?.Curve2D(secondFace), reference.exactCurve, out secondForwardAgainstExact, out secondResidual);
                if (firstResolved && secondResolved && firstResidual <= exactBoundaryTolerance && secondResidual <= exactBoundaryTolerance)
                {
                    // For example, if the first pcurve runs with the exact curve and the second
                    // runs against it, the flags differ and same is false.
                    same = firstForwardAgainstExact == secondForwardAgainstExact;
                    return true;
                }
                // Fallback route: both edges must pass fsh; the trace then reports the residuals
                // from both stages.
                bool firstPrepared = fsh(firstFace, firstEdge, out bool firstPreparedForward, out double ownResidual, out double endpointResidual, ref reference);
                bool secondPrepared = fsh(secondFace, secondEdge, out bool secondPreparedForward, out double ownResidual2, out double endpointResidual2, ref reference);
                if (firstPrepared && secondPrepared)
                {
                    same = firstPreparedForward == secondPreparedForward;
                    TraceTwoExistingEnds("prepared-curve orientation " + label + " exactResiduals=" + firstResidual.ToString("G17") + "," + secondResidual.ToString("G17") + " ownResiduals=" + ownResidual.ToString("G17") + "," + ownResidual2.ToString("G17") + " endpointResiduals=" + endpointResidual.ToString("G17") + "," + endpointResidual2.ToString("G17"));
                    return true;
                }
                TraceTwoExistingEnds("reject: orientation " + label + " residuals=" + firstResidual.ToString("G17") + "," + secondResidual.ToString("G17") + " own=" + ownResidual.ToString("G17") + "," + ownResidual2.ToString("G17") + " endpoints=" + endpointResidual.ToString("G17") + "," + endpointResidual2.ToString("G17") + " curve=" + (firstEdge?.Curve3D?.GetType().Name ?? "null") + "," + (secondEdge?.Curve3D?.GetType().Name ?? "null") + " reference=" + (reference.exactCurve?.GetType().Name ?? "null") + " inner=" + ((firstEdge?.Curve3D as IDualSurfaceCurve)?.Curve3D?.GetType().Name ?? "none") + "," + ((secondEdge?.Curve3D as IDualSurfaceCurve)?.Curve3D?.GetType().Name ?? "none") + "," + ((reference.exactCurve as IDualSurfaceCurve)?.Curve3D?.GetType().Name ?? "none"));
                return false;
            }

            /// <summary>
            /// Finds a pcurve's direction relative to context.exactCurve in two steps. First it
            /// resolves the pcurve against the edge's own 3D curve. Then it compares that curve's
            /// endpoints with the exact curve's endpoints to decide whether the two curves run the
            /// same way. The result is true when both steps agree or both disagree. For example, a
            /// pcurve forward along its own curve, with that curve opposite to the exact one, gives
            /// false.
            /// </summary>
            internal bool fsh(Face face, Edge edge, out bool forwardAgainstExact, out double ownResidual, out double endpointResidual, ref BRepOperation.ExactCurveReference context)
            {
                forwardAgainstExact = false;
                ownResidual = double.MaxValue;
                endpointResidual = double.MaxValue;
                if (face == null || edge?.Curve3D == null || context.exactCurve == null)
                {
                    return false;
                }
                if (!BRepOperation.IxviToTryResolvePCurveForward(face, edge.Curve2D(face), edge.Curve3D, out var pcurveForward, out ownResidual) || ownResidual > exactBoundaryTolerance)
                {
                    return false;
                }
                // Each direction is scored by its worse endpoint gap; ties count as the same
                // direction.
                double sameDirectionDistance = Math.Max(edge.Curve3D.StartPoint | context.exactCurve.StartPoint, edge.Curve3D.EndPoint | context.exactCurve.EndPoint);
                double oppositeDirectionDistance = Math.Max(edge.Curve3D.StartPoint | context.exactCurve.EndPoint, edge.Curve3D.EndPoint | context.exactCurve.StartPoint);
                bool sameDirection = sameDirectionDistance <= oppositeDirectionDistance;
                endpointResidual = (sameDirection ? sameDirectionDistance : oppositeDirectionDistance);
                // Even the better endpoint pairing must be within exactBoundaryTolerance,
                // otherwise the edge is rejected.
                if (!double.IsFinite(endpointResidual) || endpointResidual > exactBoundaryTolerance)
                {
                    return false;
                }
                forwardAgainstExact = pcurveForward == sameDirection;
                return true;
            }

            /// <summary>
            /// Prepares an exact boundary on the given faces, with up to three attempts in order.
            /// It first tries a direct set, then retries after refining the endpoint vertices, and
            /// finally replaces a chain of edges. Each later step runs only if the earlier ones
            /// failed. Null faces and repeated faces are removed first, keeping first-seen order.
            /// </summary>
            internal bool fsi(IEnumerable<Face> faces, ICurve exactCurve, ISurface surface, string label, int maximumEdgeCount, out Edge preparedEdge, out Face preparedFace)
            {
                List<Face> distinctFaces = new List<Face>();
                if (faces != null)
                {
                    foreach (Face face in faces)
                    {
                        if (face != null && !distinctFaces.Contains(face))
                        {
                            distinctFaces.Add(face);
                        }
                    }
                }
                // No pcurve is supplied here, so IxviToSetBoundaryCurve must derive one.
                if (fsf(distinctFaces, exactCurve, surface, null, label, out preparedEdge, out preparedFace))
                {
                    return true;
                }
                // If the endpoint refinement fails, its error is traced and the code goes straight
                // to chain replacement without a second direct attempt.
                if (BRepOperation.IxviToEnsureExactBoundaryEndpointVertices(distinctFaces, exactCurve, exactBoundaryTolerance, precision, out var error))
                {
                    if (fsf(distinctFaces, exactCurve, surface, null, label + " refined", out preparedEdge, out preparedFace))
                    {
                        return true;
                    }
                }
                else
                {
                    TraceTwoExistingEnds("exact boundary refinement skipped " + label + " " + error);
                }
                // Last resort, called with 2 and maximumEdgeCount. Its outputs overwrite those
                // from the failed attempts above.
                if (!BRepOperation.IxviToSetBoundaryCurveByReplacingChain(distinctFaces, exactCurve, exactBoundaryTolerance, 2, maximumEdgeCount, out preparedEdge, out preparedFace, out var chainResidual, out var chainError))
                {
                    TraceTwoExistingEnds("reject: prepare chain " + label + " " + chainError);
                    return false;
                }
                TraceTwoExistingEnds("prepared chain " + label + " residual=" + chainResidual.ToString("G17"));
                return true;
            }

            /// <summary>
            /// Makes the two faces share one prepared exact boundary edge. On success it traces the
            /// shared edge's pcurve residual on each face, using identity hash codes so that the
            /// same objects can be recognised across trace lines.
            /// </summary>
            internal bool fsj(Face firstFace, Edge firstEdge, Face secondFace, Edge secondEdge, ICurve exactCurve, string label)
            {
                Edge sharedEdge;
                string error;
                bool shared = BRepOperation.IxviToSharePreparedExactBoundary(firstFace, firstEdge, secondFace, secondEdge, exactCurve, exactBoundaryTolerance, out sharedEdge, out error);
                if (!shared)
                {
                    TraceTwoExistingEnds("reject: share " + label + " " + error);
                }
                else
                {
                    TraceTwoExistingEnds("shared " + label + " edge=" + RuntimeHelpers.GetHashCode(sharedEdge) + " faces=" + RuntimeHelpers.GetHashCode(firstFace) + "/" + RuntimeHelpers.GetHashCode(secondFace) + " residuals=" + BRepOperation.IxviToFacePCurveResidual(sharedEdge, firstFace).ToString("G17") + "," + BRepOperation.IxviToFacePCurveResidual(sharedEdge, secondFace).ToString("G17"));
                }
                return shared;
            }

            /// <summary>
            /// Diagnostic pass that does nothing unless tracing is enabled. It checks every edge of
            /// the given faces that has both a primary and a secondary face, and reports any edge
            /// whose pcurve or locus residual on either face exceeds 5e-7.
            /// </summary>
            internal void fsk(IEnumerable<Face> faces, string stage)
            {
                if (!traceEnabled || faces == null)
                {
                    return;
                }
                HashSet<Edge> visited = new HashSet<Edge>();
                foreach (Face face in faces)
                {
                    foreach (Edge allEdge in face.AllEdges)
                    {
                        // visited.Add returns false for an edge already seen, so an edge shared by
                        // two faces in the list is checked and reported only once.
                        if (allEdge != null && visited.Add(allEdge) && allEdge.PrimaryFace != null && allEdge.SecondaryFace != null)
                        {
                            double primaryPCurveResidual = BRepOperation.IxviToFacePCurveResidual(allEdge, allEdge.PrimaryFace);
                            double secondaryPCurveResidual = BRepOperation.IxviToFacePCurveResidual(allEdge, allEdge.SecondaryFace);
                            double primaryLocusResidual = BRepOperation.IxviToFaceCurveLocusResidual(allEdge, allEdge.PrimaryFace);
                            double secondaryLocusResidual = BRepOperation.IxviToFaceCurveLocusResidual(allEdge, allEdge.SecondaryFace);
                            if (primaryPCurveResidual > 5E-07 || secondaryPCurveResidual > 5E-07 || primaryLocusResidual > 5E-07 || secondaryLocusResidual > 5E-07)
                            {
                                TraceTwoExistingEnds(stage + " dual residual edge=" + RuntimeHelpers.GetHashCode(allEdge) + " faces=" + RuntimeHelpers.GetHashCode(allEdge.PrimaryFace) + "/" + RuntimeHelpers.GetHashCode(allEdge.SecondaryFace) + " " + (allEdge.Curve3D?.GetType().Name ?? "null") + " " + (allEdge.PrimaryFace.Surface?.GetType().Name ?? "null") + "/" + (allEdge.SecondaryFace.Surface?.GetType().Name ?? "null") + " pcurve=" + primaryPCurveResidual.ToString("G17") + "," + secondaryPCurveResidual.ToString("G17") + " locus=" + primaryLocusResidual.ToString("G17") + "," + secondaryLocusResidual.ToString("G17"));
                            }
                        }
                    }
                }
            }
        }
    }
}
