/*
 * Helper classes here carry captured state for the predicates, probes and builders used while
 * filleting and rebuilding B-rep faces, and many of their checks sample a curve at 33 even
 * parameters i/32. The fillet helpers test contact-circle tangency and pick edges at a joint that
 * lie tangentially on a terminal face. They also build connectors from a top node to a shifted
 * base point, caching each one per vertex and direction unless the source edge has recorded mixed
 * collapsed history. The replacement scope matches curves as exact point sets, and the
 * open-terminal scope finds where a rail meets a terminal by a 2D boundary intersection, a damped
 * projection or a line intersection. The final-orientation helper refits or rebuilds a face's
 * pcurves after edge replacement, attaching them only once the surface-mapped samples match the 3D
 * edge, and then clears the face's cached data.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using static RalveLin.BRepOperation;
using GeoLib = RalveLin;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class wc
        {
            /// <summary>
            /// Samples the contact circle at parameter i/32, so i from 0 to 32 spans it end to end,
            /// and reports tangency there. The sample must lie within 1e-8 of both the wall surface
            /// of outer.part and the support face, and the two unit normals must be parallel or
            /// opposite with |dot| above 0.9999999999, which allows about 1.4e-5 radians between
            /// them.
            /// </summary>
            internal bool ghk(int i)
            {
                GeoPoint q = contactCircle.PointAt(i / 32.0);
                GeoPoint2D uvWall = outer.part.Surface.PositionOf(q);
                GeoPoint2D uvSupport = supportFace.Surface.PositionOf(q);
                // Re-evaluating each surface at its own projected parameters catches points that
                // PositionOf only approximated; a gap of 1e-8 or more returns false before any
                // normal is computed.
                if ((q | outer.part.Surface.PointAt(uvWall)) >= 1e-8 ||
                    (q | supportFace.Surface.PointAt(uvSupport)) >= 1e-8) return false;
                return Math.Abs(outer.part.Surface.GetNormal(uvWall).Normalized *
                    supportFace.Surface.GetNormal(uvSupport).Normalized) > 0.9999999999;
            }
        }

        /// <summary>
        /// Holds a single edge to exclude; ghl keeps every edge except that exact instance.
        /// </summary>
        private sealed class wl
        {
            /// <summary>
            /// Compared by reference, so a distinct Edge object with identical geometry still
            /// passes ghl, and while this is null every non-null edge passes.
            /// </summary>
            public Edge missing;

            public wl()
            {
            }

            internal bool ghl(Edge e)
            {
                return !ReferenceEquals(e, missing);
            }
        }

        /// <summary>
        /// Captures a joint vertex, a terminal face and a fillet stripe for edge filters: ghn
        /// selects edges at the joint other than the one excluded by ghm, and gho accepts edges
        /// lying on the terminal surface where the stripe face meets it tangentially.
        /// </summary>
        private sealed class wm
        {
            public Vertex joint;
            public GeoLib.GeoObject.Face terminal;
            public IxviToFilletStripeData stripe;
            public wl ghm;

            public wm()
            {
            }

            internal bool ghn(Edge e)
            {
                // Both vertex slots are checked because the edge may run toward or away from the
                // joint; ghm must be set before the call, since ghm.missing is read first.
                return !ReferenceEquals(e, ghm.missing) && (ReferenceEquals(e.Vertex1, joint) || ReferenceEquals(e.Vertex2, joint));
            }

            internal bool gho(Edge e)
            {
                // An edge without 3D geometry cannot be sampled, so it is rejected rather than
                // counted as lying on the terminal.
                if (e?.Curve3D == null)
                {
                    return false;
                }
                // Every one of the 33 samples at i/32 must pass, and Enumerable.All stops at the
                // first failure, so a point off the terminal skips the costlier normal evaluations
                // for the remaining samples.
                return Enumerable.All(Enumerable.Range(0, 33), i =>
                {
                    GeoPoint p = e.Curve3D.PointAt(i / 32.0);
                    // The distance tolerance 1e-7 is looser than the 1e-8 used for the contact
                    // circle in ghk.
                    if (terminal.Surface.GetDistance(p) >= 1e-7)
                    {
                        return false;
                    }
                    GeoVector rn = stripe.StripeFace.Surface.GetNormal(stripe.StripeFace.Surface.PositionOf(p)).Normalized;
                    GeoVector tn = terminal.Surface.GetNormal(terminal.Surface.PositionOf(p)).Normalized;
                    // A |dot| above 0.999999999 allows about 4.5e-5 radians between the unit
                    // normals, and the absolute value accepts normals facing opposite ways.
                    return Math.Abs(rn * tn) > 0.999999999;
                });
            }
        }

        /// <summary>
        /// Returns raw per-sample measures of the test edge at i/32 against the captured terminal
        /// and stripe, the same quantities gho thresholds, so callers can apply their own limits.
        /// </summary>
        private sealed class wn
        {
            public Edge test;
            public wm outer;

            public wn()
            {
            }

            internal double ghq(int i)
            {
                // Zero when the sample lies on the terminal surface; grows with the gap.
                return outer.terminal.Surface.GetDistance(test.Curve3D.PointAt(i / 32.0));
            }

            internal double ghr(int i)
            {
                GeoPoint p = test.Curve3D.PointAt(i / 32.0);
                GeoVector rn = outer.stripe.StripeFace.Surface.GetNormal(outer.stripe.StripeFace.Surface.PositionOf(p)).Normalized;
                GeoVector tn = outer.terminal.Surface.GetNormal(outer.terminal.Surface.PositionOf(p)).Normalized;
                // Signed dot of the unit normals: a value near +1 or -1 means tangent contact, and
                // the sign shows whether the two normals point the same way.
                return rn * tn;
            }
        }

        /// <summary>
        /// Shared state for building connectors at fillet top nodes: topNodeByVertex keeps the
        /// first top point seen per vertex, connectorByVertex caches connectors, and commonNormal
        /// is the direction removed from a cubic connector's start tangent.
        /// </summary>
        private sealed class wr
        {
            public Dictionary<Vertex, GeoPoint> topNodeByVertex;
            public Dictionary<Edge, ICurve2D> mappedTopCurves;
            /// <summary>
            /// Keyed by vertex and direction, so the two directions at one vertex hold separate
            /// connectors.
            /// </summary>
            public Dictionary<Tuple<Vertex, int>, GeoLib.GeoObject.ICurve> connectorByVertex;
            public GeoVector commonNormal;
            public FilletStripesState stripes;

            public wr()
            {
            }

            /// <summary>
            /// Records the first top point per vertex and checks later ones against it: a repeat
            /// must lie within 20 collapsed tolerances, e.g. 2e-5 for a tolerance of 1e-6. A null
            /// vertex always fails and an unseen vertex always succeeds.
            /// </summary>
            internal bool ghv(Vertex vertex, GeoPoint point, ref CollapsedToleranceScope scope)
            {
                if (vertex == null) return false;
                GeoPoint recorded;
                if (topNodeByVertex.TryGetValue(vertex, out recorded))
                    return (recorded | point) <= scope.collapsedTolerance * 20.0;
                // Reached only for an unseen vertex, so the first caller's point becomes the
                // reference for every later call.
                topNodeByVertex[vertex] = point;
                return true;
            }

            internal bool ghw(Edge edge)
            {
                // True while the edge has no mapped top curve.
                return !mappedTopCurves.ContainsKey(edge);
            }

            /// <summary>
            /// Returns the connector from top to the vertex's shifted base: a recorded original
            /// section if it still fits, else a cached connector, else an exact arc when both ends
            /// sit at the fillet radius and are perpendicular, else a single cubic B-spline;
            /// returns null when the spline data is refused.
            /// </summary>
            internal GeoLib.GeoObject.ICurve ghx(Edge source, Vertex vertex, GeoPoint top, GeoVector selectedWallShift, int direction, ref CollapsedToleranceScope scope)
            {
                Tuple<Edge, Vertex> key = Tuple.Create(source, vertex);
                bool mixedHistory = false;
                if (stripes.collapsedMixedDirectionOriginalSections.TryGetValue(key, out GeoLib.GeoObject.ICurve recordedOriginal))
                {
                    GeoLib.GeoObject.ICurve original = (GeoLib.GeoObject.ICurve)recordedOriginal.CloneModified(ModOp.Identity);
                    // Reversing when the start is farther from top than the end makes the start
                    // the top end, so the test below compares start with top and end with the
                    // base.
                    if ((original.StartPoint | top) > (original.EndPoint | top)) original.Reverse();
                    GeoPoint recordedBase = vertex.Position + selectedWallShift;
                    // Both ends must match within 40 collapsed tolerances, twice the slack used
                    // for top nodes; if either misses, a fresh connector is built and is not
                    // cached.
                    if ((original.StartPoint | top) <= scope.collapsedTolerance * 40.0 &&
                        (original.EndPoint | recordedBase) <= scope.collapsedTolerance * 40.0) return original;
                    mixedHistory = true;
                }
                else
                {
                    // Without an exact key, any recorded section for the same source edge still
                    // sets mixed history, which turns off both the cache lookup and the cache
                    // store below.
                    foreach (Tuple<Edge, Vertex> recordedKey in stripes.collapsedMixedDirectionOriginalSections.Keys)
                        if (ReferenceEquals(recordedKey.Item1, source)) { mixedHistory = true; break; }
                }
                // Only current implicit junctions are cached per design vertex/direction.
                // Each explicit collapsed edge already owns precise historical original geometry; keep those paths independent.
                Tuple<Vertex, int> key2 = Tuple.Create(vertex, direction);
                GeoLib.GeoObject.ICurve existing;
                if (!mixedHistory && connectorByVertex.TryGetValue(key2, out existing)) return existing;
                GeoLib.GeoObject.Face supportFace;
                GeoPoint basePoint;
                // The base comes from stripes.gcz only with mixed history and only when that call
                // succeeds; otherwise it is the vertex position moved by selectedWallShift.
                if (!mixedHistory || !stripes.gcz(source, top, selectedWallShift, out supportFace, out basePoint, ref scope)) basePoint = vertex.Position + selectedWallShift;
                // shiftedTop serves as the arc center: both end vectors are measured from it, so a
                // true radial section gives two vectors of length radius.
                GeoPoint shiftedTop = top + selectedWallShift;
                GeoVector topDir = top - shiftedTop, baseDir = basePoint - shiftedTop;
                GeoLib.GeoObject.ICurve connector = null;
                // The tolerance is the larger of 20 collapsed tolerances and 1e-4 of the radius;
                // e.g. radius 5 with a collapsed tolerance of 1e-6 gives max(2e-5, 5e-4) = 5e-4.
                double diagnosticCircleTolerance = Math.Max(scope.collapsedTolerance * 20.0, Math.Abs(stripes.radius) * 1e-4);
                // The third test bounds the dot product by tolerance times radius, so with both
                // lengths near radius the directions must be within about tolerance/radius radians
                // of perpendicular.
                if (Math.Abs(topDir.Length - Math.Abs(stripes.radius)) <= diagnosticCircleTolerance &&
                    Math.Abs(baseDir.Length - Math.Abs(stripes.radius)) <= diagnosticCircleTolerance &&
                    Math.Abs(topDir * baseDir) <= diagnosticCircleTolerance * Math.Abs(stripes.radius))
                {
                    // For perpendicular endpoints at the fillet radius keep
                    // the exact radial minor arc instead of a cubic connector.
                    GeoVector axis = topDir ^ baseDir;
                    // Parallel or zero end vectors give a zero cross product and no plane, leaving
                    // connector null so the spline is built instead.
                    if (!axis.IsNullVector())
                    {
                        axis.Norm();
                        // axis ^ topDir expands to baseDir·|topDir|² minus
                        // topDir·(topDir*baseDir), the part of baseDir perpendicular to topDir, so
                        // the plane is spanned by topDir and a direction toward the base.
                        GeoVector xAxis = axis ^ topDir;
                        if (!xAxis.IsNullVector())
                        {
                            xAxis.Norm();
                            Plane arcPlane = new Plane(shiftedTop, topDir, xAxis);
                            GeoLib.GeoObject.Ellipse ellipseConnector = GeoLib.GeoObject.Ellipse.Construct();
                            // Clamping the cosine to [-1, 1] keeps Acos from returning NaN when
                            // roundoff pushes the dot of unit vectors just past 1; for
                            // perpendicular ends the sweep is about pi/2.
                            double sweep = Math.Acos(Math.Max(-1.0, Math.Min(
                                1.0, topDir.Normalized * baseDir.Normalized)));
                            ellipseConnector.SetArcPlaneCenterRadiusAngles(
                                arcPlane, shiftedTop, Math.Abs(stripes.radius), 0.0, sweep);
                            connector = ellipseConnector;
                        }
                    }
                }
                if (connector == null)
                {
                    // The start tangent aims from top toward the base with its commonNormal
                    // component removed, e.g. basePoint - top = (1, 0, 2) with commonNormal (0, 0,
                    // 1) leaves (1, 0, 0); the whole component is removed only when commonNormal
                    // has unit length.
                    GeoVector curveTangent = basePoint - top;
                    curveTangent -= (curveTangent * commonNormal) * commonNormal;
                    GeoLib.GeoObject.BSpline bSpline = GeoLib.GeoObject.BSpline.Construct();
                    // The inner poles place the start tangent along the flattened direction and
                    // the end tangent along selectedWallShift, both scaled by 0.55, so the curve
                    // reaches the base moving in the wall-shift direction.
                    GeoPoint[] pole = new GeoPoint[]
                    {
                        top,
                        top + 0.55 * curveTangent,
                        basePoint - 0.55 * selectedWallShift,
                        basePoint
                    };
                    // Degree 3 with knots 0 and 1 of multiplicity 4 and unit weights is one cubic
                    // Bézier segment; if SetData returns false nothing is cached and null is
                    // returned.
                    if (!bSpline.SetData(3, pole, new double[] { 1, 1, 1, 1 }, new double[] { 0, 1 }, new int[] { 4, 4 }, false))
                    {
                        return null;
                    }
                    connector = bSpline;
                }
                if (!mixedHistory) connectorByVertex[key2] = connector;
                return connector;
            }
        }

        /// <summary>
        /// Matches old and new curve sets by exact point-set coincidence within exactTolerance; the
        /// two single-match tests require exactly one partner, so both zero and duplicate matches
        /// fail.
        /// </summary>
        private sealed class CurveReplacementScope
        {
            public double exactTolerance;
            public GeoLib.GeoObject.ICurve[] newCurves;
            public GeoLib.GeoObject.ICurve[] oldCurves;

            public CurveReplacementScope()
            {
            }

            /// <summary>
            /// Keeps edges with 3D geometry longer than exactTolerance, which drops collapsed
            /// edges; ghz applies the same test.
            /// </summary>
            internal bool ghy(Edge e)
            {
                return e.Curve3D != null && e.Curve3D.Length > exactTolerance;
            }

            internal bool ghz(Edge e)
            {
                return e.Curve3D != null && e.Curve3D.Length > exactTolerance;
            }

            // Compare only exact point sets, never displayed polygon vertices.
            internal bool CurvesCoincide(GeoLib.GeoObject.ICurve first, GeoLib.GeoObject.ICurve second)
            {
                // Endpoints may pair in either order, so both pairings are measured and the better
                // one is kept; two curves that run opposite ways give a small startToEnd while
                // startToStart stays near their full span.
                double startToStart = Math.Max(first.StartPoint | second.StartPoint,
                    first.EndPoint | second.EndPoint);
                double startToEnd = Math.Max(first.StartPoint | second.EndPoint,
                    first.EndPoint | second.StartPoint);
                if (Math.Min(startToStart, startToEnd) > exactTolerance) return false;
                // Each of the 33 samples from each curve must project back into the other's [0, 1]
                // range with 1e-8 slack and land within exactTolerance, so curves that share
                // endpoints but part between them fail.
                for (int i = 0; i <= 32; ++i)
                {
                    double s = i / 32.0;
                    GeoPoint p = first.PointAt(s);
                    GeoPoint q = second.PointAt(s);
                    double pOnSecond = second.PositionOf(p);
                    double qOnFirst = first.PositionOf(q);
                    // For a NaN parameter every range comparison is false, so only the IsFinite
                    // tests reject it.
                    if (pOnSecond < -1e-8 || pOnSecond > 1.00000001 ||
                        qOnFirst < -1e-8 || qOnFirst > 1.00000001 ||
                        !double.IsFinite(pOnSecond) || !double.IsFinite(qOnFirst) ||
                        (p | second.PointAt(pOnSecond)) > exactTolerance ||
                        (q | first.PointAt(qOnFirst)) > exactTolerance) return false;
                }
                return true;
            }

            internal bool HasSingleCoincidentCurve(GeoLib.GeoObject.ICurve c)
            {
                // Count evaluates CurvesCoincide against every entry of newCurves, without
                // stopping after a second match.
                return newCurves.Count(n => CurvesCoincide(c, n)) == 1;
            }

            internal bool gic(GeoLib.GeoObject.ICurve c)
            {
                // Same single-partner rule, checked against oldCurves.
                return oldCurves.Count(o => CurvesCoincide(c, o)) == 1;
            }
        }

        /// <summary>
        /// Binds one curve c to the scope so it can be matched against each candidate n through a
        /// one-argument predicate.
        /// </summary>
        private sealed class wu
        {
            public GeoLib.GeoObject.ICurve c;
            public CurveReplacementScope gid;

            public wu()
            {
            }

            internal bool gie(GeoLib.GeoObject.ICurve n)
            {
                return gid.CurvesCoincide(c, n);
            }
        }

        /// <summary>
        /// Counterpart of wu that binds c for matching against old curves o.
        /// </summary>
        private sealed class wv
        {
            public GeoLib.GeoObject.ICurve c;
            public CurveReplacementScope gif;

            public wv()
            {
            }

            internal bool gig(GeoLib.GeoObject.ICurve o)
            {
                return gif.CurvesCoincide(c, o);
            }
        }

        /// <summary>
        /// Shared state for trimming a fillet stripe at an open end: gii picks a terminal face
        /// beside the endpoint, gij finds where a rail meets that terminal, and gim builds a cap
        /// edge on a support face and records it in stripes.
        /// </summary>
        private sealed class OpenTerminalTrimScope
        {
            public Edge source;
            public Vertex endpoint;
            public bool linearStripe;
            public bool rollingStripe;
            public GeoLib.GeoObject.Face terminal;
            public IxviToFilletStripeData stripe;
            public FilletStripesState stripes;

            public OpenTerminalTrimScope()
            {
            }

            /// <summary>
            /// A candidate face must differ from both faces of the source edge and contain the
            /// endpoint vertex; a non-linear stripe then accepts any of five surface kinds, while a
            /// linear stripe accepts only cylindrical, ruled or rolling-ball surfaces.
            /// </summary>
            internal bool gii(GeoLib.GeoObject.Face f)
            {
                if (ReferenceEquals(f, source.PrimaryFace) || ReferenceEquals(f, source.SecondaryFace) || !f.Vertices.Contains(endpoint)) return false;
                if (!linearStripe)
                {
                    return f.Surface is NurbsSurface || f.Surface is ICylinder || f.Surface is PlaneSurface ||
                        f.Surface is RuledSurface || f.Surface is RollingBallFilletSurface;
                }
                if (!(f.Surface is CylindricalSurface || f.Surface is RuledSurface || f.Surface is RollingBallFilletSurface))
                    return false;
                // The surface normal at the endpoint needs a component above 1e-6 along the edge's
                // start direction; a face whose tangent plane contains that direction gives a dot
                // near zero and is rejected.
                return Math.Abs(f.Surface.GetNormal(f.Surface.PositionOf(endpoint.Position)).Normalized * source.Curve3D.StartDirection.Normalized) > 1e-6;
            }

            internal GeoPoint gij(Edge rail, ref SectionTrimState scope)
            {
                // Rolling stripes and curved terminals use a UV intersection or a projection
                // search; any other terminal on a non-rolling stripe falls through to the line
                // intersection at the end.
                if (rollingStripe || terminal.Surface is RuledSurface || terminal.Surface is RollingBallFilletSurface)
                {
                    GeoPoint curvedResult = GeoPoint.Origin;
                    double curvedBest = double.MaxValue;
                    double supportBest = double.MaxValue;
                    int orthogonalOutsideHits = 0;

                    // The rail tangent to Support1 is taken to lie on Support1; every other rail
                    // is taken to lie on Support2.
                    GeoLib.GeoObject.Face adjacentSupport = ReferenceEquals(rail, stripe.TangentRailOnSupport1) ? stripe.Support1 : stripe.Support2;

                    ICurve2D liveRail2D = rail.Curve2D(adjacentSupport);
                    if (liveRail2D != null)
                    {
                        foreach (Edge terminalBoundary in adjacentSupport.AllEdges)
                        {
                            // Only boundaries shared with the terminal face are intersected, so
                            // every hit lies on the seam between the support and the terminal.
                            if (ReferenceEquals(terminalBoundary.OtherFace(adjacentSupport), terminal) == false) continue;
                            foreach (GeoPoint2DWithParameter intersection in liveRail2D.Intersect(terminalBoundary.Curve2D(adjacentSupport)))
                            {
                                // Hits outside either curve's [0, 1] range, beyond 1e-8 slack, lie
                                // on extensions of the curves and are skipped.
                                if (intersection.par1 < -1e-8 || intersection.par1 > 1.00000001 ||
                                    intersection.par2 < -1e-8 || intersection.par2 > 1.00000001) continue;
                                GeoPoint intersectionPoint = adjacentSupport.Surface.PointAt(intersection.p);
                                double distanceToTerminal = terminal.Surface.GetDistance(intersectionPoint);
                                stripes.WriteTrace("curved terminal UV rail=" + adjacentSupport.Surface.GetType().Name +
                                    " parameters=" + intersection.par1.ToString("R") + "/" + intersection.par2.ToString("R") +
                                    " gap=" + distanceToTerminal.ToString("R") + " point=" + intersectionPoint.ToString());
                                // A hit counts only if its 3D point lies within a tenth of
                                // Precision.eps of the terminal surface; among those, the one
                                // closest to the endpoint wins.
                                if (distanceToTerminal <= Precision.eps * 0.1 && (intersectionPoint | endpoint.Position) < curvedBest)
                                {
                                    curvedResult = intersectionPoint;
                                    curvedBest = intersectionPoint | endpoint.Position;
                                }
                            }
                        }
                        // A UV hit ends the search; the projection loop runs only when no hit
                        // qualified or the rail has no pcurve on the support.
                        if (curvedBest != double.MaxValue) return curvedResult;
                    }

                    // 33 starting parameters along the rail are each refined on their own, so a
                    // search that stalls from one start can still succeed from another, and
                    // curvedBest keeps the valid point closest to the endpoint over all starts.
                    for (int coarse = 0; coarse <= 32; ++coarse)
                    {
                        double startParameter = coarse / 32.0;
                        GeoPoint2D uvStart = terminal.Surface.PositionOf(rail.Curve3D.PointAt(startParameter));
                        // Damped orthogonal projection of the rail onto the terminal surface.
                        for (int iteration = 0; iteration < 32; ++iteration)
                        {
                            GeoPoint sample = rail.Curve3D.PointAt(startParameter);
                            terminal.Surface.DerivationAt(uvStart, out GeoPoint surfacePoint, out GeoVector du, out GeoVector dv);
                            GeoVector distance = sample - surfacePoint;
                            // supportBest only feeds the trace written when every start fails.
                            supportBest = Math.Min(supportBest, distance.Length);
                            if (distance.Length < Precision.eps * 0.1)
                            {
                                // A converged point is kept only inside the terminal's trimmed
                                // domain and only if it is closer to the endpoint than the best so
                                // far.
                                if (terminal.Contains(ref uvStart, true) && (sample | endpoint.Position) < curvedBest)
                                {
                                    curvedResult = sample;
                                    curvedBest = sample | endpoint.Position;
                                    break;
                                }
                                // A zero residual outside the terminal's trim is
                                // not a solution; try a different start instead.
                                ++orthogonalOutsideHits;
                                break;
                            }
                            GeoVector tangent = rail.Curve3D.DirectionAt(startParameter);
                            GeoVector minusDu = -du, minusDv = -dv, minusDistance = -distance;
                            // Solves tangent·dt − du·Δu − dv·Δv = −distance, the linearized form
                            // of rail(t) = surface(u, v), by Cramer's rule: the determinant and
                            // each unknown are triple products of the column vectors.
                            double determinant = tangent * (minusDu ^ minusDv);
                            // A determinant near zero relative to the product of the three lengths
                            // means the rail runs tangent to the surface or the surface is
                            // degenerate there, so this start is abandoned.
                            if (Math.Abs(determinant) <= 1e-12 * tangent.Length * minusDu.Length * minusDv.Length) break;
                            double deltaU = minusDistance * (minusDu ^ minusDv) / determinant;
                            GeoVector2D deltaUv = new GeoVector2D(
                                tangent * (minusDistance ^ minusDv) / determinant,
                                tangent * (minusDu ^ minusDistance) / determinant);
                            bool accepted = false;
                            // The step is halved up to 11 times, down to 1/2048 of the full step;
                            // a step is taken only if the rail parameter stays in [0, 1] and the
                            // gap strictly shrinks, otherwise this start ends.
                            for (int damping = 0; damping < 12; ++damping)
                            {
                                double scale = System.Math.Pow(0.5, damping);
                                double nextParameter = startParameter + scale * deltaU;
                                if (nextParameter < 0.0 || nextParameter > 1.0) continue;
                                GeoPoint2D nextUv = uvStart + scale * deltaUv;
                                if ((rail.Curve3D.PointAt(nextParameter) | terminal.Surface.PointAt(nextUv)) < distance.Length)
                                {
                                    startParameter = nextParameter;
                                    uvStart = nextUv;
                                    accepted = true;
                                    break;
                                }
                            }
                            if (!accepted) break;
                        }
                    }
                    // No start converged inside the terminal, so the trace reports the best
                    // residual and the number of zero-residual hits outside the trim before the
                    // exception is thrown.
                    if (curvedBest == double.MaxValue)
                    {
                        stripes.WriteTrace("curved terminal rail miss residual=" + supportBest.ToString("R") + " outsideHits=" + orthogonalOutsideHits.ToString() + " support=" + adjacentSupport.Surface.GetType().Name + " terminal=" + terminal.GetExtent(0.0).ToString());
                        throw new InvalidOperationException("terminal has no bounded rail intersection");
                    }
                    return curvedResult;
                }
                // A line through the rail's midpoint along scope.direction is cut with the
                // terminal surface and the hit nearest the endpoint is returned; with no hits an
                // exception is thrown instead of returning a default point.
                GeoPoint start = rail.Curve3D.PointAt(0.5);
                GeoPoint2D[] hits = terminal.Surface.GetLineIntersection(start, scope.direction);
                if (hits == null || hits.Length == 0) throw new InvalidOperationException("terminal has no rail intersection");
                return hits.Select(uv => terminal.Surface.PointAt(uv)).OrderBy(p => p | endpoint.Position).First();
            }

            /// <summary>
            /// Projects the boundary onto the support, asks stripes.fyq for a generated cap edge,
            /// puts it into scope.cap in place of the boundary and records it; each failed step
            /// returns false, and fyq's reason lands in scope.capReason.
            /// </summary>
            internal bool gim(Edge boundary, GeoLib.GeoObject.Face support, ref CapState scope)
            {
                ICurve2D boundary2D = support.Surface.GetProjectedCurve(boundary.Curve3D, 0.0);
                Edge generatedCap;
                if (!stripes.fyq(boundary, scope.cap, support, boundary2D, 1e-7, out generatedCap, out scope.capReason, false, null)) return false;
                // True when the generated edge's Vertex1 is nearer the boundary's Vertex1 than its
                // Vertex2 is, i.e. the two edges run the same way.
                bool keepPositiveMajor = (boundary.Vertex1.Position | generatedCap.Vertex1.Position) <
                    (boundary.Vertex1.Position | generatedCap.Vertex2.Position);
                if (!scope.cap.ReplaceEdgeKnownDirection(boundary, generatedCap, keepPositiveMajor, true, 1e-6, true, null, true)) return false;
                IxviToMarkPhysicalCurvedJunctionRail(generatedCap.Curve3D, "open-end-sphere-support-intersection");
                // The flag is written only when the curve is also an IGeoObject, since only that
                // interface exposes UserData here.
                if (generatedCap.Curve3D is IGeoObject) ((IGeoObject)generatedCap.Curve3D).UserData[IxviToPhysicalCurvedJunctionRailKey] = true;
                // Only caps on the terminal face itself are stored as capped open ends, keyed by
                // endpoint, so a later cap at the same endpoint overwrites the entry.
                if (ReferenceEquals(support, terminal))
                    stripes.rollingCappedOpenEnds[endpoint] = new ValueTuple<GeoLib.GeoObject.Face, Edge>(terminal, generatedCap);
                // Every generated cap is recorded with the support face and cap face it was
                // created between.
                stripes.tangentialIntersectionEdges[generatedCap] = Tuple.Create(support, scope.cap);
                return true;
            }
        }

        /// <summary>
        /// State for refitting pcurves after final edge replacement: tolerances, an optional trace
        /// sink, the replacement map, the edges that take the lightweight path, and the largest
        /// accepted residual, which grows across calls.
        /// </summary>
        private sealed class xq
        {
            public double parameterRoundoffTolerance;
            public double geometricTolerance;
            public double collapsedJunctionTolerance;
            public Action<string> trace;
            public System.Collections.Generic.Dictionary<Edge, GeoLib.GeoObject.ICurve> replacements;
            public System.Collections.Generic.HashSet<Edge> lightweightNormalizedEdges;
            public double accumulatedMaximumResidual;

            public xq()
            {
            }

            /// <summary>
            /// Trims a source pcurve to the edge's intrinsic interval on this face and accepts it
            /// only if, at 33 samples, the surface-mapped trim stays within geometricTolerance of
            /// finalCurve; any exception yields false with an infinite residual.
            /// </summary>
            internal bool gja(Edge edge, GeoLib.GeoObject.Face face, ICurve2D source, bool faceForward, double intrinsicStart, double intrinsicEnd, GeoLib.GeoObject.ICurve finalCurve, out ICurve2D result, out double residual)
            {
                result = null; residual = double.PositiveInfinity;
                if (edge == null || face?.Surface == null || source == null || finalCurve == null) return false;
                try
                {
                    // For a reversed face use the interval is mirrored, e.g. intrinsic 0.2 to 0.7
                    // becomes 0.3 to 0.8.
                    double start = faceForward ? intrinsicStart : 1.0 - intrinsicEnd;
                    double end = faceForward ? intrinsicEnd : 1.0 - intrinsicStart;
                    // Ends within parameterRoundoffTolerance of 0 or 1 are snapped to exactly 0 or
                    // 1 before trimming.
                    if (Math.Abs(start) <= parameterRoundoffTolerance) start = 0.0;
                    if (Math.Abs(start - 1.0) <= parameterRoundoffTolerance) start = 1.0;
                    if (Math.Abs(end) <= parameterRoundoffTolerance) end = 0.0;
                    if (Math.Abs(end - 1.0) <= parameterRoundoffTolerance) end = 1.0;
                    ICurve2D trimmed = source.Clone();
                    // A descending interval is trimmed in ascending order and then reversed, so
                    // the result still runs from start to end.
                    if (start <= end) trimmed.Trim(start, end);
                    else { trimmed.Trim(end, start); trimmed.Reverse(); }
                    residual = 0.0;
                    for (int i = 0; i <= 32; ++i)
                    {
                        double fraction = i / 32.0;
                        // finalCurve is read backward for a reversed face use, matching the
                        // direction of the trimmed pcurve.
                        GeoPoint b = finalCurve.PointAt(faceForward ? fraction : 1.0 - fraction);
                        GeoPoint s = face.Surface.PointAt(trimmed.PointAt(fraction));
                        residual = Math.Max(residual, b | s);
                    }
                    // On this rejection residual keeps its measured value, so callers can see how
                    // far off the fit was.
                    if (!double.IsFinite(residual) || residual > geometricTolerance) return false;
                    result = trimmed; return true;
                }
                catch { result = null; residual = double.PositiveInfinity; return false; }
            }

            /// <summary>
            /// Diagnostic only: for each of the four boundary clones it projects the edge's two
            /// vertices and traces their parameters and distances; nothing is modified.
            /// </summary>
            internal void gjb(string label, CoonsBoundarySurface surface, ref xr scope)
            {
                GeoLib.GeoObject.ICurve r, s, u, v; surface.GetBoundaryClones(out r, out s, out u, out v);
                GeoLib.GeoObject.ICurve[] ordered = new[] { r, s, u, v };
                for (int i = 0; i < ordered.Length; ++i)
                {
                    GeoLib.GeoObject.ICurve b = ordered[i]; double p1 = b.PositionOf(scope.edge.Vertex1.Position), p2 = b.PositionOf(scope.edge.Vertex2.Position);
                    double d1 = b.PointAt(p1) | scope.edge.Vertex1.Position, d2 = b.PointAt(p2) | scope.edge.Vertex2.Position;
                    trace?.Invoke("final Coons boundary probe " + label + " index=" + i + " curve=" + b.GetType().Name + " parameters=" + p1.ToString("G17") + "->" + p2.ToString("G17") + " residual=" + d1.ToString("G17") + "/" + d2.ToString("G17"));
                }
            }

            /// <summary>
            /// True if any non-null edge of the loop has a replacement; a null loop counts as
            /// unchanged.
            /// </summary>
            internal bool gjc(Edge[] loop)
            {
                if (loop == null) return false;
                for (int i = 0; i < loop.Length; ++i)
                    if (loop[i] != null && replacements.ContainsKey(loop[i])) return true;
                return false;
            }

            /// <summary>
            /// Repairs a face loop after replacements: an untouched loop passes, all-lightweight
            /// changes re-anchor those pcurves to their neighbours' ends, loops of two or more
            /// edges are rebuilt as a whole, and a single edge is reprojected and checked at eleven
            /// parameters.
            /// </summary>
            internal bool gjd(GeoLib.GeoObject.Face face, Edge[] loop)
            {
                if (!gjc(loop)) return true;
                Edge[] changed = loop.Where(edge => edge != null && replacements.ContainsKey(edge)).ToArray();
                // The lightweight path runs only when every replaced edge in the loop is
                // lightweight; one ordinary replacement sends the whole loop to the full rebuild.
                if (changed.Length != 0 && changed.All(edge => lightweightNormalizedEdges.Contains(edge)))
                {
                    for (int changedEdgeIndex = 0; changedEdgeIndex < loop.Length; ++changedEdgeIndex)
                    {
                        Edge edge = loop[changedEdgeIndex];
                        if (!lightweightNormalizedEdges.Contains(edge)) continue;
                        // Indices wrap around: in a loop of 4, index 0 has previous 3 and next 1.
                        int previousIndex = (changedEdgeIndex + loop.Length - 1) % loop.Length;
                        int nextIndex = (changedEdgeIndex + 1) % loop.Length;
                        ICurve2D replacementPCurve = edge.Curve2D(face)?.Clone();
                        ICurve2D previousPCurve = loop[previousIndex].Curve2D(face);
                        ICurve2D nextPCurve = loop[nextIndex].Curve2D(face);
                        // The neighbours must meet the edge at the same Vertex objects in face
                        // orientation, otherwise re-anchoring would join pcurve ends that belong
                        // to different vertices.
                        if (replacementPCurve == null || previousPCurve == null || nextPCurve == null ||
                            loop[previousIndex].EndVertex(face) == null || edge.StartVertex(face) == null ||
                            edge.EndVertex(face) == null || loop[nextIndex].StartVertex(face) == null ||
                            !ReferenceEquals(loop[previousIndex].EndVertex(face), edge.StartVertex(face)) ||
                            !ReferenceEquals(edge.EndVertex(face), loop[nextIndex].StartVertex(face)))
                        {
                            trace?.Invoke("final lightweight ruled/planar topology rejected face=" + face.Surface.GetType().Name +
                                " edge=" + edge.GetHashCode() + " loopIndex=" + changedEdgeIndex);
                            return false;
                        }

                        GeoPoint2D startUV = previousPCurve.EndPoint;
                        GeoPoint2D endUV = IxviToAdjustPeriodicNear(face.Surface, startUV, nextPCurve.StartPoint);
                        // The unmoved pcurve is kept for the collapsed-junction test below.
                        ICurve2D previousOriginalPCurve = replacementPCurve.Clone();
                        // Setting both ends makes the pcurve begin where the previous pcurve ends
                        // and finish where the next one starts, closing the loop in UV.
                        replacementPCurve.StartPoint = startUV;
                        replacementPCurve.EndPoint = endUV;
                        bool forward = edge.Forward(face);
                        double maximumResidual = 0.0;
                        try
                        {
                            // 33 uniform samples compare the moved pcurve, mapped to 3D, with the
                            // edge curve read in face orientation.
                            for (int sample = 0; sample <= 32; ++sample)
                            {
                                double uniform = sample / 32.0;
                                GeoPoint expected = edge.Curve3D.PointAt(forward ? uniform : 1.0 - uniform);
                                GeoPoint actual = face.Surface.PointAt(replacementPCurve.PointAt(uniform));
                                maximumResidual = Math.Max(maximumResidual, expected | actual);
                            }
                        }
                        catch
                        {
                            trace?.Invoke("final lightweight ruled/planar sampling exception face=" + face.Surface.GetType().Name +
                                " edge=" + edge.GetHashCode());
                            return false;
                        }
                        if (!double.IsFinite(maximumResidual) || maximumResidual > geometricTolerance)
                        {
                            // Accept a collapsed junction only when the original
                            // pcurve still matches the edge and the gaps are tiny.
                            double exactMaximumResidual = 0.0;
                            double physicalJunctionGap = 0.0;
                            try
                            {
                                physicalJunctionGap = Math.Max(face.Surface.PointAt(previousPCurve.EndPoint) |
                                    face.Surface.PointAt(previousOriginalPCurve.StartPoint),
                                    face.Surface.PointAt(previousOriginalPCurve.EndPoint) |
                                    face.Surface.PointAt(nextPCurve.StartPoint));
                                for (int sample = 0; sample <= 32; ++sample)
                                {
                                    double uniform = sample / 32.0;
                                    GeoPoint expected = edge.Curve3D.PointAt(forward ? uniform : 1.0 - uniform);
                                    GeoPoint actual = face.Surface.PointAt(previousOriginalPCurve.PointAt(uniform));
                                    exactMaximumResidual = Math.Max(exactMaximumResidual, expected | actual);
                                }
                            }
                            catch
                            {
                                exactMaximumResidual = double.PositiveInfinity;
                                physicalJunctionGap = double.PositiveInfinity;
                            }
                            // All three limits must hold: the old pcurve fits within
                            // geometricTolerance, both seams to the neighbours are within
                            // collapsedJunctionTolerance, and the moved pcurve is within that same
                            // junction tolerance.
                            if (double.IsFinite(exactMaximumResidual) && exactMaximumResidual <= geometricTolerance &&
                                double.IsFinite(physicalJunctionGap) && physicalJunctionGap <= collapsedJunctionTolerance &&
                                maximumResidual <= collapsedJunctionTolerance)
                            {
                                trace?.Invoke("final lightweight collapsed-junction pcurve accepted face=" +
                                    face.Surface.GetType().Name + " residual=" + maximumResidual.ToString("G17") +
                                    " physicalJoinGap=" + physicalJunctionGap.ToString("G17"));
                            }
                            else
                            {
                                trace?.Invoke("final lightweight ruled/planar pcurve rejected face=" + face.Surface.GetType().Name +
                                    " residual=" + maximumResidual.ToString("G17") +
                                    " surfaceExactResidual=" + exactMaximumResidual.ToString("G17") +
                                    " physicalJoinGap=" + physicalJunctionGap.ToString("G17"));
                                return false;
                            }
                        }

                        // The moved pcurve is attached on whichever side the face occupies; a face
                        // bound to neither side rejects the loop, while earlier edges of this loop
                        // keep the pcurves already set.
                        if (ReferenceEquals(edge.PrimaryFace, face))
                            edge.SetPrimary(face, replacementPCurve, forward);
                        else if (ReferenceEquals(edge.SecondaryFace, face))
                            edge.SetSecondary(face, replacementPCurve, forward);
                        else
                        {
                            trace?.Invoke("final lightweight ruled/planar face binding rejected face=" + face.Surface.GetType().Name +
                                " edge=" + edge.GetHashCode());
                            return false;
                        }
                        // Accepted residuals, including collapsed-junction ones above
                        // geometricTolerance, raise the running maximum.
                        accumulatedMaximumResidual = Math.Max(accumulatedMaximumResidual, maximumResidual);
                        trace?.Invoke("final lightweight ruled/planar pcurve accepted face=" + face.Surface.GetType().Name + " residual=" + maximumResidual.ToString("G17"));
                    }
                    // Cached vertices and area depend on the pcurves, so they are cleared after
                    // the loop is rewritten.
                    face.ClearVertices(); face.FreeCachedMemory(); face.ForceAreaRecalc();
                    return true;
                }
                if (loop.Length >= 2)
                {
                    double loopMaximum, loopSurfaceResidual;
                    if (!IxviToTryRebuildFacePCurvesForFinalOrientations(face, loop,
                        out loopMaximum, out loopSurfaceResidual, trace)) return false;
                    // Both the loop maximum and the surface residual from the rebuild feed the
                    // running maximum.
                    accumulatedMaximumResidual = Math.Max(accumulatedMaximumResidual,
                        Math.Max(loopMaximum, loopSurfaceResidual));
                    return true;
                }
                // Single-edge loop: the edge is reprojected onto the surface, reversed for a
                // reversed use and shifted into the face domain before it is checked.
                Edge edgeToRebuild = loop[0];
                try
                {
                    ICurve2D rebuilt = face.Surface.GetProjectedCurve(edgeToRebuild.Curve3D, 0.0);
                    if (rebuilt == null) return false;
                    bool forward = edgeToRebuild.Forward(face);
                    if (!forward) rebuilt.Reverse();
                    BoundingRect domain = face.Domain;
                    if (!domain.IsEmpty()) SurfaceHelper.AdjustPeriodic(face.Surface, domain, rebuilt);
                    // The samples crowd both ends (1e-9, 1e-7, 0.9999999, 0.999999999) as well as
                    // the interior eighths and quarters, so deviations just inside an endpoint are
                    // tested too.
                    double[] samples = new[] { 0.0, 1e-9, 1e-7, 0.125, 0.25, 0.5, 0.75, 0.875, 0.9999999, 0.999999999, 1.0 };
                    foreach (double parameter in samples)
                    {
                        GeoPoint p2 = face.Surface.PointAt(rebuilt.PointAt(parameter));
                        GeoPoint p3 = edgeToRebuild.Curve3D.PointAt(forward ? parameter : 1.0 - parameter);
                        double residual = p2 | p3;
                        // One sample beyond geometricTolerance rejects the rebuild, though
                        // residuals of earlier samples are already in the running maximum.
                        if (!double.IsFinite(residual) || residual > geometricTolerance) return false;
                        accumulatedMaximumResidual = Math.Max(accumulatedMaximumResidual, residual);
                    }
                    // Attach only after validation.
                    if (ReferenceEquals(edgeToRebuild.PrimaryFace, face)) edgeToRebuild.SetPrimary(face, rebuilt, forward);
                    else if (ReferenceEquals(edgeToRebuild.SecondaryFace, face)) edgeToRebuild.SetSecondary(face, rebuilt, forward);
                    else return false;
                    face.ClearVertices(); face.FreeCachedMemory(); face.ForceAreaRecalc();
                }
                catch { return false; }
                return true;
            }
        }

        /// <summary>
        /// Traces a named result stage with the elapsed milliseconds and the planar intersection
        /// vertices of owner, doing nothing when no stopwatch was supplied.
        /// </summary>
        private sealed class xu
        {
            public System.Diagnostics.Stopwatch ixvitoResultStageWatch;
            public BRepOperation owner;

            public xu()
            {
            }

            internal void gji(string stage)
            {
                if (ixvitoResultStageWatch != null)
                {
                    BRepOperation.IxviToTraceBRepStage(owner.operation + " result " + stage +
                        " ms=" + ixvitoResultStageWatch.ElapsedMilliseconds);
                    owner.IxviToTracePlanarIntersectionVertices("result " + stage);
                }
            }
        }

        private sealed class xv
        {
            public GeoLib.GeoObject.Face faceToSplit;
            public xu gjj;

            public xv()
            {
            }

            /// <summary>
            /// Yields the edge's start and end vertices as seen from faceToSplit, so the order
            /// follows that face's orientation of the edge.
            /// </summary>
            internal IEnumerable<Vertex> gjk(Edge edge)
            {
                return new[] { edge.StartVertex(faceToSplit), edge.EndVertex(faceToSplit) };
            }
        }

        private sealed class xz
        {
            public System.Collections.Generic.HashSet<Edge> outlineEdges;
            public Predicate<Edge> gjn;

            public xz()
            {
            }

            /// <summary>
            /// Null edges count as outside the outline set.
            /// </summary>
            internal bool gjo(Edge edge)
            {
                return edge != null && outlineEdges.Contains(edge);
            }
        }

        private sealed class ya
        {
            public GeoLib.GeoObject.Face face;
            public Func<Edge, bool> gjp;

            public ya()
            {
            }

            /// <summary>
            /// Keeps every edge except a line whose primary face is the captured face and which has
            /// no secondary face.
            /// </summary>
            internal bool gjq(Edge e)
            {
                return !(e.Curve3D is Line) || !ReferenceEquals(e.PrimaryFace, face) || e.SecondaryFace != null;
            }
        }

        private sealed class yb
        {
            public GeoLib.GeoObject.ICurve[] accountedBorders;
            public xv gjr;

            public yb()
            {
            }

            /// <summary>
            /// Accepts an edge only if all 17 samples at i/16 lie within the smaller of
            /// owner.precision and Precision.eps of some accounted border; each sample may use a
            /// different border, so an edge covered piecewise by several borders passes. gjr and
            /// gjr.gjj must be set, since the tolerance is read through them.
            /// </summary>
            internal bool gjs(Edge e)
            {
                return e.Curve3D != null && Enumerable.All(Enumerable.Range(0, 17), i => accountedBorders.Any(c =>
                    c.DistanceTo(e.Curve3D.PointAt(i / 16.0)) <= Math.Min(gjr.gjj.owner.precision, Precision.eps)));
            }
        }

        private sealed partial class ye
        {
            public Edge section;
            public yb gjx;

            public ye()
            {
            }
        }
    }
}
