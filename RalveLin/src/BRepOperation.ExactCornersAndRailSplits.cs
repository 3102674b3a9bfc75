/*
 * Replaces or splits face boundary edges so that exact curves and physical rails become real edges
 * during stripe assembly. gol installs an exact curve near a face corner, either by rebuilding a
 * planar outline that runs through the projected curve or by making both curve ends into vertices
 * with gon and then swapping in the curve. gos splits a rolling stripe support edge where a
 * physical junction rail ends, puts one piece into the junction plane face and records the other
 * piece, plus assembled-face edges lying on it, as protected from paving. TryLocateContactOnRail
 * finds a point's parameter on a rail, and gov and gox build on it. gow chains boundary edges into
 * one curve, and goy tests for a four-sided face made of two degenerate and two coincident edges.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin;

public partial class BRepOperation : OctTree<BRepItem>
{
    private sealed partial class StripeAssemblyScope
    {
        /// <summary>
        /// Returns false at once if the face is null, the curve is null or the surface is not
        /// accepted. Planes are always accepted. Cylindrical, ruled and rolling-ball fillet
        /// surfaces are accepted only with allowMixedOpenSmoothChain, and NURBS surfaces only when
        /// exactNurbsCap is also set. replacedFace starts as the input face and changes only when
        /// the outline is extended, so the caller must use replacedFace rather than assume the
        /// input face was edited.
        /// </summary>
        internal bool gol(Face face, GeoPoint corner, ICurve exactCurve, out Face replacedFace, bool exactNurbsCap = false)
        {
            // The scope value carries the face and corner, and is later passed by ref to gon for
            // each curve endpoint.
            CornerFaceScope a;
            a.face = face;
            a.corner = corner;
            replacedFace = a.face;
            if (a.face == null || !(a.face.Surface is PlaneSurface || (allowMixedOpenSmoothChain && (a.face.Surface is CylindricalSurface || a.face.Surface is RuledSurface || a.face.Surface is RollingBallFilletSurface || a.face.Surface is NurbsSurface & exactNurbsCap))) || exactCurve == null)
                return false;
            // Planar branch: if the exact section lies outside this outline, extend the existing outline to that exact section before replacing duplicate edges.
            if (a.face.Surface is PlaneSurface && !BRepOperation.FaceContainsPoint3D(a.face, exactCurve.PointAt(0.5d), endpointTolerance))
            {
                // The exact curve is projected into the plane's parameter space, so all outline
                // work below is done in 2D.
                var projected = a.face.Surface.GetProjectedCurve(exactCurve, 0.0);
                var outline = a.face.Area.Outline.Segments.Select(c =>
                {
                    var line = new Line2D(c.StartPoint, c.EndPoint);
                    // A segment becomes a Line2D through its end points when all 33 samples (k/32,
                    // k = 0..32) lie within localPrecision of that chord. This matters below,
                    // because only Line2D segments may be extrapolated past their own ends.
                    return Enumerable.Range(0, 33).All(k => line.MinDistance(c.PointAt(k / 32.0)) <= localPrecision) ? line : c;
                }).ToArray();
                // The corner in plane coordinates; the outline pair to be bridged must meet here.
                var terminal = a.face.Surface.PositionOf(a.corner);
                for (int o = 0; o < outline.Length; o++)
                {
                    var next = (o + 1) % outline.Length;
                    // Only the pair where segment o ends at the corner and the following segment
                    // starts there is used; the modulo makes the last and first segments a pair as
                    // well.
                    if ((outline[o].EndPoint | terminal) > endpointTolerance || (outline[next].StartPoint | terminal) > endpointTolerance)
                        continue;
                    // Both directions of the projected section are tried, because its orientation
                    // relative to the outline is not known.
                    for (int reversed = 0; reversed < 2; reversed++)
                    {
                        var exactSection = projected.Clone();
                        if (reversed != 0) exactSection.Reverse();
                        // PositionOf may return parameters outside [0, 1]; the check below decides
                        // whether such values are acceptable.
                        var certifiedOutward = outline[o].PositionOf(exactSection.StartPoint);
                        var certifiedReturn = outline[next].PositionOf(exactSection.EndPoint);
                        trace?.Invoke("reentrant outline candidate " + outline[o].GetType().Name + "/" + outline[next].GetType().Name + " parameters=" + certifiedOutward + "/" + certifiedReturn + " residual=" + (outline[o].PointAt(certifiedOutward) | exactSection.StartPoint) + "/" + (outline[next].PointAt(certifiedReturn) | exactSection.EndPoint));
                        // Parameter extrapolation beyond a segment's end is allowed only for lines.
                        if (!double.IsFinite(certifiedOutward) || !double.IsFinite(certifiedReturn) || certifiedOutward <= 0.0 || certifiedReturn >= 1.0 || (certifiedOutward > 1.0 && !(outline[o] is Line2D)) || (certifiedReturn < 0.0 && !(outline[next] is Line2D)) || (outline[o].PointAt(certifiedOutward) | exactSection.StartPoint) > endpointTolerance || (outline[next].PointAt(certifiedReturn) | exactSection.EndPoint) > endpointTolerance || (exactSection.StartPoint | terminal) > radius * 4.0 || (exactSection.EndPoint | terminal) > radius * 4.0)
                            continue;
                        var curves = new List<ICurve2D> { outline[o].Trim(0.0, certifiedOutward), exactSection, outline[next].Trim(certifiedReturn, 1.0) };
                        int y = (next + 1) % outline.Length;
                        // The remaining segments are appended in order, wrapping round. For
                        // example, with 5 segments, o = 3 and next = 4, y visits 0, 1 and 2 and
                        // stops at 3.
                        while (y != o) { curves.Add(outline[y].Clone()); y = (y + 1) % outline.Length; }
                        var extendedOutline = Border.FromUnorientedList(curves.ToArray(), true);
                        if (extendedOutline != null && extendedOutline.IsClosed)
                        {
                            // A separate face is built on a cloned surface with cloned holes, and
                            // the original face is not modified on this path.
                            var extendedFace = Face.MakeFace(a.face.Surface.Clone(), new SimpleShape(extendedOutline, a.face.Area.Holes.Select(h => h.Clone()).ToArray()));
                            // If strict loop validation fails, the search goes on with the other
                            // direction and with any later segment pair.
                            if (extendedFace != null && BRepDiagnostics.ValidateFaceLoopsStrict(extendedFace, localPrecision, out _))
                            {
                                // The new face takes over the original face's attributes, so it
                                // can stand in for it.
                                extendedFace.CopyAttributes(a.face);
                                replacedFace = extendedFace;
                                trace?.Invoke("reentrant planar terminal outline extended to exact section");
                                return true;
                            }
                        }
                    }
                }
            }
            // Make sure both curve endpoints are vertices of the face, then install the exact curve.
            var startPrepared = gon(exactCurve.StartPoint, ref a);
            // Both endpoint preparations run before either result is checked. If only the second
            // fails, the first may already have split an edge of the face.
            var endPrepared = gon(exactCurve.EndPoint, ref a);
            if (!startPrepared || !endPrepared)
            {
                trace?.Invoke("planar endpoint tangent vertex preparation failed start=" + startPrepared + " end=" + endPrepared + " corner=" + a.corner + " curve=" + exactCurve.StartPoint + "->" + exactCurve.EndPoint);
                return false;
            }

            // The curve replaces a chain of existing edges on this one face, with both of its ends
            // now at vertices. The output values are checked below rather than trusting the return
            // value alone.
            if (!BRepOperation.IxviToSetBoundaryCurveByReplacingChain(new [] { a.face }, exactCurve, endpointTolerance, 2, 3, out var replacedEdge, out var ownerFace, out var residual, out var replacementError))
            {
                trace?.Invoke("planar endpoint curve replacement failed: " + (replacementError ?? "unknown"));
                return false;
            }
            // Installation counts only if an edge came back, it belongs to this exact face
            // instance and the residual is finite and within endpointTolerance; a NaN residual
            // fails here.
            var installed = replacedEdge != null && ReferenceEquals(ownerFace, a.face) && double.IsFinite(residual) && residual <= endpointTolerance;
            if (!installed)
            {
                trace?.Invoke("planar endpoint installed-edge audit failed edge=" + (replacedEdge == null ? "null" : "ok") + " face=" + ReferenceEquals(ownerFace, a.face) + " residual=" + residual.ToString("G17"));
            }

            return installed;
        }
        /// <summary>
        /// Makes the target a vertex of the face. It returns true without changes if any edge
        /// vertex is already within endpointTolerance of it; otherwise it splits the best edge that
        /// touches the corner.
        /// </summary>
        internal bool gon(GeoPoint target, ref CornerFaceScope a)
        {
            Edge[] edges = a.face.AllEdges;
            // A boundary vertex already at the target needs no split.
            for (int i = 0; i < edges.Length; i++)
            {
                Edge e = edges[i];
                if (e != null && e.Vertex1 != null && e.Vertex2 != null && ((e.Vertex1.Position | target) <= endpointTolerance || (e.Vertex2.Position | target) <= endpointTolerance))
                    return true;
            }
            // Otherwise split an edge at the corner at the target's parameter.
            Edge best = null;
            double bestParameter = double.NaN;
            double bestResidual = double.MaxValue;
            for (int i = 0; i < edges.Length; i++)
            {
                Edge e = edges[i];
                if (e == null || e.Curve3D == null || e.Vertex1 == null || e.Vertex2 == null) continue;
                // Only edges with at least one vertex at the corner are candidates for splitting.
                if (((e.Vertex1.Position | a.corner) > endpointTolerance) && ((e.Vertex2.Position | a.corner) > endpointTolerance)) continue;
                double parameter;
                GeoPoint actual;
                // A projection that throws just removes that edge from the candidates.
                try { parameter = e.Curve3D.PositionOf(target); actual = e.Curve3D.PointAt(parameter); }
                catch { continue; }
                double residual = actual | target;
                // This is an end margin in parameter units, capped at 0.1. For example, length 10
                // and tolerance 1e-4 give 1e-5. An edge shorter than the tolerance has its length
                // raised to the tolerance, which makes the ratio 1, so the margin is 0.1.
                double boundary = Math.Min(0.1, endpointTolerance / Math.Max(e.Curve3D.Length, endpointTolerance));
                // Only an improvement that is strictly better counts, so with equal residuals the
                // first edge found is kept.
                if (!double.IsFinite(parameter) || parameter <= boundary || parameter >= 1d - boundary || residual > endpointTolerance || residual >= bestResidual)
                    continue;
                best = e;
                bestParameter = parameter;
                bestResidual = residual;
            }
            if (best == null) return false;
            Vertex added = new Vertex(target);
            // The new vertex gets its position on the face's surface before the split, so both
            // pieces can share it.
            added.AddPositionOnFace(a.face, a.face.Surface.PositionOf(target));
            SortedList<double, Vertex> splits = new SortedList<double, Vertex>();
            splits[bestParameter] = added;
            // The split counts as a success only when exactly two edges come back.
            Edge[] split = best.Split(splits, localPrecision);
            return split != null && split.Length == 2;
        }
        /// <summary>
        /// True for any rail that has not been recorded in
        /// curvedJunctionRailsConsumedByStripeOnSupport.
        /// </summary>
        internal bool goo(Edge rail)
        {
            return !curvedJunctionRailsConsumedByStripeOnSupport.Contains(rail);
        }

        internal bool gop(Edge rail)
        {
            // Null-tolerant: false for a null rail or for one without a 3D curve.
            return rail?.Curve3D != null && IsCalculationOnlyRail(rail);
        }
        internal bool goq(SimpleShape shape)
        {
            // Uses the absolute area, so clockwise and counter-clockwise outlines are treated
            // alike; with localPrecision 1e-6 the area must exceed 1e-12.
            return shape != null && Math.Abs(shape.Area) > localPrecision * localPrecision;
        }
        internal bool gor(SimpleShape shape)
        {
            // Same area threshold as goq.
            return shape != null && Math.Abs(shape.Area) > localPrecision * localPrecision;
        }
        /// <summary>
        /// Searches rolling stripe faces, leaving out junction faces, for a support edge with one
        /// physical rail endpoint at an end and the other strictly inside. It splits that edge
        /// there, puts the outer piece into the junction plane face in place of the rail, and
        /// returns the stripe face.
        /// </summary>
        internal bool gos(Edge physicalRail, out Face splitStripe, ref RollingStripeSplitScope a)
        {
            splitStripe = null;
            if (physicalRail?.Vertex1 == null || physicalRail.Vertex2 == null)
                return false;
            Face bestFace = null;
            Edge bestEdge = null;
            ICurve2D bestLocalCurve = null;
            double bestParameter = double.NaN;
            bool bestFirstEndpoint = false;
            double bestResidual = double.MaxValue;
            var physicalPoints = new GeoPoint[] { physicalRail.Vertex1.Position, physicalRail.Vertex2.Position };
            foreach (var face in a.rollingStripeFaces)
            {
                if (face?.Surface == null || junctionFaces.Contains(face))
                    continue;
                foreach (var supportEdge in face.AllEdges)
                {
                    if (supportEdge?.Curve3D == null || supportEdge.Vertex1 == null || supportEdge.Vertex2 == null)
                        continue;
                    var local = supportEdge.Curve2D(face);
                    if (local == null)
                        continue;
                    // tolerance collects the larger 3D gap between each rail endpoint and its
                    // projection onto the support curve.
                    var endpointParameters = new double[2];
                    double tolerance = 0.0;
                    bool certified = true;
                    for (int i = 0; i < 2; i++)
                    {
                        try
                        {
                            var uv = face.Surface.PositionOf(physicalPoints[i]);
                            endpointParameters[i] = local.PositionOf(uv);
                            if (!double.IsFinite(endpointParameters[i]))
                            {
                                certified = false;
                                break;
                            }
                            var actual = face.Surface.PointAt(local.PointAt(endpointParameters[i]));
                            tolerance = Math.Max(tolerance, actual | physicalPoints[i]);
                        }
                        catch
                        {
                            certified = false;
                            break;
                        }
                    }
                    if (!certified || tolerance > a.containingRailTolerance)
                        continue;
                    // Exactly one physical endpoint must lie at an end of the support curve and the other strictly inside it.
                    var unresolvedDistance = Math.Min(Math.Abs(endpointParameters[0]), Math.Abs(endpointParameters[0] - 1d));
                    // Each value is the parameter distance to the nearer end of the support curve.
                    // For example, parameters [1.0, 0.4] give 0 and 0.4, so endpoint 0 is the
                    // outer one and the split is at 0.4.
                    var resolvedDistance = Math.Min(Math.Abs(endpointParameters[1]), Math.Abs(endpointParameters[1] - 1d));
                    const double supportEndpointTolerance = 1e-6;
                    const double internalTolerance = 1e-8;
                    int outerPlaneEndpoint;
                    if (unresolvedDistance <= supportEndpointTolerance && resolvedDistance > internalTolerance && resolvedDistance < 0.99999999)
                        outerPlaneEndpoint = 0;
                    else if (resolvedDistance <= supportEndpointTolerance && unresolvedDistance > internalTolerance && unresolvedDistance < 0.99999999)
                        outerPlaneEndpoint = 1;
                    else
                        continue;
                    // This check is needed because the distance test used absolute values. A
                    // parameter of -0.4 gives a distance of 0.4 and passes above, but is rejected
                    // here.
                    double parameter = endpointParameters[1 - outerPlaneEndpoint];
                    if (parameter <= internalTolerance || parameter >= 0.99999999)
                        continue;
                    // The endpoint at the support end must coincide with a vertex of the support edge.
                    double supportDistance = Math.Min(physicalPoints[outerPlaneEndpoint] | supportEdge.Vertex1.Position, physicalPoints[outerPlaneEndpoint] | supportEdge.Vertex2.Position);
                    // The candidate with the smallest combined projection and vertex gap wins
                    // across all faces and edges; ties keep the earlier one.
                    double residual = tolerance + supportDistance;
                    if (!(supportDistance <= a.containingRailTolerance) || !(residual < bestResidual))
                        continue;
                    bestResidual = residual;
                    bestFace = face;
                    bestEdge = supportEdge;
                    bestLocalCurve = local;
                    bestParameter = parameter;
                    // True when the outer endpoint is nearer parameter 0, meaning the first
                    // trimmed piece [0, parameter] is the one that reaches it.
                    bestFirstEndpoint = Math.Abs(endpointParameters[outerPlaneEndpoint]) <= Math.Abs(endpointParameters[outerPlaneEndpoint] - 1.0);
                }
            }
            if (bestFace == null || bestEdge == null || bestLocalCurve == null || !double.IsFinite(bestParameter))
                return false;
            ICurve2D first;
            ICurve2D second;
            try
            {
                // Trimming happens on the face's 2D curve, so both pieces lie on the support
                // surface.
                first = bestLocalCurve.Trim(0.0, bestParameter);
                second = bestLocalCurve.Trim(bestParameter, 1.0);
            }
            catch
            {
                return false;
            }
            if (first == null || second == null)
                return false;
            Edge firstPiece = Edge.MakeEdge(bestFace, bestFace.Surface, first);
            Edge secondPiece = Edge.MakeEdge(bestFace, bestFace.Surface, second);
            if (firstPiece == null || firstPiece.Curve3D == null || secondPiece == null || secondPiece.Curve3D == null)
                return false;
            var section = bestFace.Surface.PointAt(bestLocalCurve.PointAt(bestParameter));
            var splitVertex = new Vertex(section);
            // The pieces reuse the original edge's start and end vertices as seen from this face
            // and share the new split vertex, so the loop stays connected.
            firstPiece.UseVerticesForce(new Vertex[] { bestEdge.StartVertex(bestFace), splitVertex });
            secondPiece.UseVerticesForce(new Vertex[] { splitVertex, bestEdge.EndVertex(bestFace) });
            // The rail must border a junction face. This is checked before any face is changed, so
            // returning false here leaves the model untouched.
            if (!junctionFaces.Contains(physicalRail.PrimaryFace) && !junctionFaces.Contains(physicalRail.SecondaryFace))
                return false;
            bestFace.ReplaceEdge(bestEdge, new Edge[] { firstPiece, secondPiece }, true);
            // Confirms that the replacement took effect: the old edge is gone and both pieces are
            // in the face.
            if (bestFace.AllEdges.Any(edge => ReferenceEquals(edge, bestEdge)) || !bestFace.AllEdges.Any(edge => ReferenceEquals(edge, firstPiece)) || !bestFace.AllEdges.Any(edge => ReferenceEquals(edge, secondPiece)))
                return false;
            // Choose orientation from the original support span: one sub-edge ends at the outer plane endpoint, the other is the interior section boundary.
            var outerPlanePortion = bestFirstEndpoint ? firstPiece : secondPiece;
            var splitSectionPortion = bestFirstEndpoint ? secondPiece : firstPiece;
            // The rail's primary face is preferred when both of its faces are junction faces.
            var planeFace = junctionFaces.Contains(physicalRail.PrimaryFace) ? physicalRail.PrimaryFace : junctionFaces.Contains(physicalRail.SecondaryFace) ? physicalRail.SecondaryFace : null;
            var planeLocalCurve = physicalRail.Curve2D(planeFace)?.Clone();
            if (planeFace == null || planeLocalCurve == null)
                return false;
            // The outer piece's vertices are compared with the rail's vertices both directly and
            // swapped, and the smaller maximum gap sets the direction; a tie counts as forward.
            var directError = Math.Max(outerPlanePortion.Vertex1.Position | physicalRail.Vertex1.Position, outerPlanePortion.Vertex2.Position | physicalRail.Vertex2.Position);
            var reverseError = Math.Max(outerPlanePortion.Vertex1.Position | physicalRail.Vertex2.Position, outerPlanePortion.Vertex2.Position | physicalRail.Vertex1.Position);
            bool forward = directError <= reverseError;
            // The plane face keeps a clone of its own 2D curve for the rail. If this step fails,
            // the stripe face has already been split.
            if (Math.Min(directError, reverseError) > a.containingRailTolerance || !planeFace.ReplaceEdgeKnownDirection(physicalRail, outerPlanePortion, forward, true, a.containingRailTolerance, true, planeLocalCurve, true))
                return false;
            // The inner piece is protected, and so is every assembled-face edge that runs along
            // it.
            exactStripeSupportBoundariesProtectedFromPaving.Add(splitSectionPortion);
            foreach (var assembled in assembledFaces)
            {
                if (assembled == null)
                    continue;
                // Protect edges of assembled faces that coincide with the split section, in either direction.
                foreach (var edge in assembled.AllEdges)
                {
                    if (edge?.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null)
                        continue;
                    // Ends are matched directly or swapped, and the swapped order is used only
                    // when it is strictly closer.
                    double direct = Math.Max(splitSectionPortion.Vertex1.Position | edge.Vertex1.Position, splitSectionPortion.Vertex2.Position | edge.Vertex2.Position);
                    double swapped = Math.Max(splitSectionPortion.Vertex1.Position | edge.Vertex2.Position, splitSectionPortion.Vertex2.Position | edge.Vertex1.Position);
                    var reversed = swapped < direct;
                    if (Math.Min(direct, swapped) > a.containingRailTolerance)
                        continue;
                    double maxSampleError = 0.0;
                    try
                    {
                        for (int i = 0; i <= 8; i++)
                        {
                            var p = i / 8.0;
                            // Nine samples at p = 0, 1/8, …, 1 are compared, reading the other
                            // curve backwards when the ends were swapped. An exception sets the
                            // error to MaxValue, so that edge is not protected.
                            maxSampleError = Math.Max(maxSampleError, splitSectionPortion.Curve3D.PointAt(p) | edge.Curve3D.PointAt(reversed ? 1.0 - p : p));
                        }
                    }
                    catch
                    {
                        maxSampleError = double.MaxValue;
                    }
                    if (maxSampleError <= a.containingRailTolerance)
                        exactStripeSupportBoundariesProtectedFromPaving.Add(edge);
                }
            }
            splitStripe = bestFace;
            trace?.Invoke("rolling stripe tangent edge split at physical junction rail parameter=" + bestParameter.ToString("G17") + " residual=" + bestResidual.ToString("G17"));
            return true;
        }
        internal bool got(Edge rail)
        {
            // Because && binds tighter than ||, a known intersection is consulted only when
            // neither of the rail's own faces is a junction face. Calculation-only rails are
            // always rejected.
            return rail != null && !IsCalculationOnlyRail(rail) && (junctionFaces.Contains(rail.PrimaryFace) || junctionFaces.Contains(rail.SecondaryFace) || knownIntersections.TryGetValue(rail, out var known) && (junctionFaces.Contains(known.Item1) || junctionFaces.Contains(known.Item2)));
        }
        internal bool TryLocateContactOnRail(Edge candidateRail, GeoPoint contact, out double parameter, out double residual)
        {
            // On failure the out values still hold the best parameter and residual found, not
            // reset values.
            parameter = 0;
            residual = double.MaxValue;
            if (candidateRail?.Curve3D == null)
                return false;

            if (candidateRail.Vertex1 != null)
            {
                double vertexResidual = candidateRail.Vertex1.Position | contact;
                if (vertexResidual < residual)
                {
                    parameter = 0;
                    residual = vertexResidual;
                }
            }

            if (candidateRail.Vertex2 != null)
            {
                double vertexResidual = candidateRail.Vertex2.Position | contact;
                if (vertexResidual < residual)
                {
                    parameter = 1;
                    residual = vertexResidual;
                }
            }

            // A vertex within 20·endpointTolerance settles the result as parameter 0 or 1, and
            // Vertex1 wins a tie.
            if (residual <= endpointTolerance * 20.0)
                return true;

            try
            {
                const int sampleCount = 32;
                // The fallback sample index starts at the end whose vertex was nearer. With no
                // vertices the residual is still MaxValue, so any sample replaces it.
                int bestSample = parameter >= 1 ? sampleCount : 0;
                for (int i = 0; i <= sampleCount; i++)
                {
                    double sampleParameter = i / (double)sampleCount;
                    double sampleResidual = candidateRail.Curve3D.PointAt(sampleParameter) | contact;
                    if (sampleResidual < residual)
                    {
                        parameter = sampleParameter;
                        residual = sampleResidual;
                        bestSample = i;
                    }
                }

                // Brackets the best sample by one step on each side, clamped to [0, 1]; for
                // example, best sample 0 gives [0, 1/32].
                double lower = Math.Max(0.0, (bestSample - 1) / (double)sampleCount);
                double upper = Math.Min(1.0, (bestSample + 1) / (double)sampleCount);
                // Each step drops the third of the bracket on the side of the larger residual.
                // Forty-eight steps shrink a 1/16 bracket by (2/3)^48, to roughly 2e-10.
                for (int iteration = 0; iteration < 48; iteration++)
                {
                    double first = lower + (upper - lower) / 3.0;
                    double second = upper - (upper - lower) / 3.0;
                    double firstResidual = candidateRail.Curve3D.PointAt(first) | contact;
                    double secondResidual = candidateRail.Curve3D.PointAt(second) | contact;
                    if (firstResidual <= secondResidual)
                    {
                        upper = second;
                        // The parameter moves only on a strict improvement, so the result is the
                        // closest point seen anywhere in the search.
                        if (firstResidual < residual)
                        {
                            parameter = first;
                            residual = firstResidual;
                        }
                    }
                    else
                    {
                        lower = first;
                        if (secondResidual < residual)
                        {
                            parameter = second;
                            residual = secondResidual;
                        }
                    }
                }

                return residual <= endpointTolerance * 20.0;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Returns the part of the rail between the two contacts, running from firstContact to
        /// secondContact. It returns null if either contact is too far from the rail or if both map
        /// to parameters within Precision.eps of each other.
        /// </summary>
        internal ICurve gov(Edge rail, GeoPoint firstContact, GeoPoint secondContact)
        {
            if (rail?.Curve3D == null ||
                !TryLocateContactOnRail(rail, firstContact, out double firstParameter, out double firstResidual) ||
                !TryLocateContactOnRail(rail, secondContact, out double secondParameter, out double secondResidual) ||
                Math.Max(firstResidual, secondResidual) > endpointTolerance * 20.0)
                return null;

            double minimum = Math.Min(firstParameter, secondParameter);
            double maximum = Math.Max(firstParameter, secondParameter);
            if (maximum - minimum <= Precision.eps)
                return null;

            try
            {
                var interval = rail.Curve3D.Clone();
                interval.Trim(minimum, maximum);
                // Orientation is picked by summed endpoint distances. For example, with contacts
                // at parameters 0.7 and 0.2, the trimmed span runs from 0.2 to 0.7 and is reversed
                // so that it starts at firstContact.
                double forwardResidual = (interval.StartPoint | firstContact) + (interval.EndPoint | secondContact);
                double reverseResidual = (interval.StartPoint | secondContact) + (interval.EndPoint | firstContact);
                if (reverseResidual < forwardResidual)
                    interval.Reverse();
                return interval;
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Chains face boundary edges into one 3D curve starting at firstContact, using the search
        /// state filled in by SearchBoundaryPath; gow reads only a.bestPath from that state
        /// afterwards.
        /// </summary>
        internal ICurve gow(Face preparedFace, Edge sourceRail, GeoPoint firstContact, GeoPoint secondContact)
        {
            BoundaryPathSearch a = default;
            a.sourceRail = sourceRail;
            a.secondContact = secondContact;
            if (preparedFace?.AllEdges == null || a.sourceRail?.Curve3D == null || a.sourceRail.Vertex1 == null || a.sourceRail.Vertex2 == null)
                return null;
            // Only edges with a 3D curve and both vertices are offered to the search, each once.
            a.boundaryEdges = preparedFace.AllEdges.Where(edge => edge?.Curve3D != null && edge.Vertex1 != null && edge.Vertex2 != null).Distinct().ToArray();
            if (a.boundaryEdges.Length == 0)
                return null;

            // The connection tolerance scales with the radius but never drops below 5e-6; radius
            // 10 gives 5e-5. The match tolerance for the source rail is at least the connection
            // tolerance.
            a.connectionTolerance = Math.Max(Math.Abs(radius) * 5e-6, 5e-6);
            a.sourceMatchTolerance = Math.Max(endpointTolerance * 20.0, a.connectionTolerance);
            a.bestPath = null;
            a.bestLength = double.MaxValue;
            a.used = new HashSet<Edge>();
            a.currentPath = new List<Tuple<Edge, bool>>();
            BRepOperation.SearchBoundaryPath(firstContact, 0.0, false, ref a);
            if (a.bestPath == null || a.bestPath.Count == 0)
                return null;

            var curves = new List<ICurve>();
            foreach (var oriented in a.bestPath)
            {
                var curve = oriented.Item1.Curve3D.Clone();
                // The flag tells which vertex the walk enters through. Each cloned curve is
                // reversed when its end is nearer that vertex, so the curves chain head to tail.
                var begin = oriented.Item2 ? oriented.Item1.Vertex1.Position : oriented.Item1.Vertex2.Position;
                if ((curve.StartPoint | begin) > (curve.EndPoint | begin))
                    curve.Reverse();
                curves.Add(curve);
            }

            // A single edge is returned as its own curve; otherwise a Path is built, and null is
            // returned if the path cannot be set from the curves.
            if (curves.Count == 1)
                return curves[0];
            var path = RalveLin.GeoObject.Path.Construct();
            var ready = path.Set(curves.ToArray());
            trace?.Invoke("prepared boundary path edges=" + curves.Count + " ready=" + ready + " endpoints=" + (ready ? path.StartPoint + "->" + path.EndPoint : "null"));
            return ready ? path : null;
        }
        /// <summary>
        /// Locates both junction vertices on the rail stored in a.item.Key and keeps the closer
        /// one. If neither locates, the parameter stays 0 and the residual stays MaxValue.
        /// </summary>
        internal bool gox(Edge junction, out double parameter, out double residual, ref StripeRailScope a)
        {
            parameter = 0;
            residual = double.MaxValue;
            GeoPoint[] endpoints = new GeoPoint[] { junction.Vertex1.Position, junction.Vertex2.Position };
            for (int i = 0; i < endpoints.Length; i++)
            {
                if (TryLocateContactOnRail(a.item.Key, endpoints[i], out double currentParameter, out double currentResidual) && currentResidual < residual)
                {
                    residual = currentResidual;
                    parameter = currentParameter;
                }
            }
            return residual <= endpointTolerance * 20.0;
        }
        /// <summary>
        /// Tests for a four-edge face with two degenerate edges and two edges whose curves coincide
        /// along their whole length.
        /// </summary>
        internal bool goy(Face face)
        {
            if (face == null || face.AllEdges == null || face.AllEdges.Length != 4)
                return false;
            var nullRails = new List<Edge>();
            var fillets = new List<Edge>();
            foreach (var edge in face.AllEdges)
            {
                if (edge == null)
                    return false;
                bool nullEdge = edge.Curve3D == null;
                // An edge counts as degenerate if it has no 3D curve, or if its ends meet and its
                // length is within endpointTolerance. A closed edge with real length stays a
                // non-degenerate edge, and an error while reading the length counts as
                // non-degenerate.
                if (!nullEdge && edge.Vertex1 != null && edge.Vertex2 != null && (edge.Vertex1.Position | edge.Vertex2.Position) <= endpointTolerance)
                {
                    try { nullEdge = edge.Curve3D.Length <= endpointTolerance; }
                    catch { nullEdge = false; }
                }
                if (nullEdge)
                    nullRails.Add(edge);
                else
                    fillets.Add(edge);
            }
            if (nullRails.Count != 2 || fillets.Count != 2 || fillets[0].Curve3D == null || fillets[1].Curve3D == null)
                return false;
            var firstCurve = fillets[0].Curve3D;
            var secondCurve = fillets[1].Curve3D;
            double parallel = Math.Max(firstCurve.StartPoint | secondCurve.StartPoint, firstCurve.EndPoint | secondCurve.EndPoint);
            double freeReversal = Math.Max(firstCurve.StartPoint | secondCurve.EndPoint, firstCurve.EndPoint | secondCurve.StartPoint);
            // forward is true when the curves match end to start, and in that case the second
            // curve is sampled backwards below.
            bool forward = freeReversal < parallel;
            if (Math.Min(parallel, freeReversal) > endpointTolerance * 20.0)
                return false;
            double maximumMismatch = 0.0;
            try
            {
                for (int i = 0; i <= 16; i++)
                {
                    double p = i / 16.0;
                    var firstPoint = firstCurve.PointAt(p);
                    var secondPoint = secondCurve.PointAt(forward ? 1.0 - p : p);
                    maximumMismatch = Math.Max(maximumMismatch, firstPoint | secondPoint);
                }
            }
            catch { return false; }
            // Seventeen samples at p = i/16 must agree within the larger of 10·Precision.eps and
            // max(|radius|, 1)·1e-9; radius 20 gives 2e-8 for the second term.
            double tolerance = Math.Max(Precision.eps * 10.0, Math.Max(Math.Abs(radius), 1.0) * 1e-9);
            return maximumMismatch <= tolerance;
        }
        internal bool goz(Face face)
        {
            // True for a junction face with at least one calculation-only edge. The predicate
            // delegate to gpa is created once and cached in gmk.
            return face != null && junctionFaces.Contains(face) && face.AllEdges.Any(gmk ?? (gmk = gpa));
        }
        internal bool gpa(Edge edge)
        {
            // Forwards to IsCalculationOnlyRail; goz uses it as its edge test.
            return IsCalculationOnlyRail(edge);
        }
        internal bool gpb(Edge edge)
        {
            // Also forwards to IsCalculationOnlyRail.
            return IsCalculationOnlyRail(edge);
        }
    }
}
