/*
 * Scope classes nested in BRepOperation hold the state and helper predicates that the
 * edge-rounding code uses as filters, lambdas and geometric helpers. Callers fill in the public
 * fields first, then call the methods, which read those fields and never set them. Several scopes
 * reference others (strip to rim, arc to endpoint, termination to arc, sweep to extended), so the
 * linked scope must be assigned before any method that reads through it. The Reject helpers write
 * a tagged diagnostic to standard error only when tracing is on, then return null or false, so a
 * caller can write `return Reject(...)` directly. The larger helpers do the geometry: projecting
 * arc points onto a termination surface, cutting oblique sections, finding end planes and support
 * boundaries, and choosing a sweep surface.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Shapes;
using RalveLin.GeoObject;
using Face = RalveLin.GeoObject.Face;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class RectangularRimScope
        {
            /// <summary>
            /// True when either face of the rim is a planar face with no holes and exactly four
            /// outline edges, and one of those outline edges (other than the rim itself) has a
            /// neighbour face whose surface is an ICylinder whose absolute radius is within 10 *
            /// Precision.eps of this scope's radius. A null face fails at `face?.Surface is
            /// PlaneSurface`, so a rim with one missing face is still tested on the other.
            /// </summary>
            internal bool HasRoundedStripNeighbour(Edge rim)
            {
                return new[] { rim.PrimaryFace, rim.SecondaryFace }.Any((Face face) => face?.Surface is PlaneSurface && face.HoleCount == 0
                    && face.OutlineEdges.Length == 4 && face.OutlineEdges.Any((Edge edge) => !ReferenceEquals(edge, rim)
                        && FindRectangularNeighbourFace(edge, face)?.Surface is ICylinder side && System.Math.Abs(System.Math.Abs(side.Radius) - radius) <= Precision.eps * 10.0));
            }
            /// <summary>
            /// Membership is decided by the result shell's edge collection through Contains.
            /// </summary>
            internal bool ResultContains(Edge e)
            {
                return result.Edges.Contains(e);
            }
        }
        /// <summary>
        /// Holds the state for one strip face lying between a rim and a seam; its methods are used
        /// as edge and face filters and as a point mapping.
        /// </summary>
        private sealed class RectangularStripScope
        {
            public Edge rim;
            public Edge seam;
            public Face strip;
            public GeoVector axis;
            /// <summary>
            /// Only the values are read, by ShiftIfOriginal; the vertex keys are not used here.
            /// </summary>
            public Dictionary<Vertex, GeoPoint> originalPositions;
            public GeoVector shift;
            public HashSet<Edge> changed;
            public RectangularRimScope rimScope;
            /// <summary>
            /// Filter delegates stored for the caller; nothing in this class invokes them.
            /// </summary>
            public Func<Edge, bool> firstEdgeFilter;
            public Func<Edge, bool> secondEdgeFilter;
            public RectangularStripScope() { }
            /// <summary>
            /// Compares by reference, so an equal but distinct Edge object is not treated as the
            /// rim or the seam.
            /// </summary>
            internal bool IsNotRimOrSeam(Edge e) { return !ReferenceEquals(e, rim) && !ReferenceEquals(e, seam); }
            internal Face StripNeighbour(Edge e) { return FindRectangularNeighbourFace(e, strip); }
            /// <summary>
            /// An edge counts as off when its length differs from rimScope.radius by more than
            /// rimScope.tolerance, or when its start direction is not perpendicular to axis (|cos|
            /// &gt; 1e-8 for a unit axis). For example, with radius 2 and tolerance 1e-6, a
            /// perpendicular edge of length 2.0000005 passes this test and is not off.
            /// </summary>
            internal bool IsOffLengthOrAxis(Edge e) { return Math.Abs(e.Curve3D.Length - rimScope.radius) > rimScope.tolerance || Math.Abs(e.Curve3D.StartDirection.Normalized * axis) > 1e-08; }
            /// <summary>
            /// The normal is sampled at parameter (0,0), which gives the whole face's normal only
            /// for surfaces with a constant normal, such as planes. A threshold of 0.99999999 means
            /// any tilt of more than about 1.4e-4 radians from the axis, in either direction,
            /// counts as not along it.
            /// </summary>
            internal bool IsNotAlongAxis(Face f) { return Math.Abs(f.Surface.GetNormal(GeoPoint2D.Origin).Normalized * axis) < 0.99999999; }
            internal bool IsNotStripOutline(Edge e) { return !strip.OutlineEdges.Contains(e); }
            /// <summary>
            /// Scans every recorded original position and shifts p by shift if any lies within
            /// rimScope.tolerance, inclusive. Otherwise p is returned unchanged.
            /// </summary>
            internal GeoPoint ShiftIfOriginal(GeoPoint p) { return originalPositions.Values.Any((GeoPoint v) => (v | p) <= rimScope.tolerance) ? p + shift : p; }
            internal bool IsUnchanged(Edge e) { return !changed.Contains(e); }
        }
        private sealed partial class FullRectangularEndScope
        {
            /// <summary>
            /// When non-null, receives Reject's message prefixed with "full rectangular end: ".
            /// </summary>
            public Action<string> trace;
            public double radius;
            /// <summary>
            /// IsSecondSelectedFace indexes element 1, so it needs at least two selected edges.
            /// </summary>
            public Edge[] selected;
            public double tolerance;
            public GeoVector axis;
            public Dictionary<Edge, Edge> edgeMap;
            public Face front;
            public Shell result;
            public Dictionary<Vertex, GeoPoint> oldPositions;
            public GeoVector shift;
            public HashSet<Edge> collapsed;
            public Func<Edge, bool> firstEdgeFilter;
            public Func<Edge, bool> secondEdgeFilter;
            public Func<Edge, bool> thirdEdgeFilter;
            /// <summary>
            /// Returns null so that a Shell-returning caller can return the rejection directly.
            /// </summary>
            internal Shell Reject(string reason) { if (trace != null) { trace("full rectangular end: " + reason); } return null; }
            /// <summary>
            /// A null face is rejected before selected[1] is indexed. Faces are matched by
            /// reference against both faces of the second selected edge.
            /// </summary>
            internal bool IsSecondSelectedFace(Face f) { return f != null && (ReferenceEquals(selected[1].PrimaryFace, f) || ReferenceEquals(selected[1].SecondaryFace, f)); }
            internal bool IsNotSelected(Edge e) { return !selected.Contains(e); }
            /// <summary>
            /// Unlike the strip scope, the expected length here is the full width 2 * radius; with
            /// radius 3, edges whose length is not within tolerance of 6 count as off.
            /// </summary>
            internal bool IsOffLengthOrAxis(Edge e) { return Math.Abs(e.Curve3D.Length - 2.0 * radius) > tolerance || Math.Abs(e.Curve3D.StartDirection.Normalized * axis) > 1e-08; }
            /// <summary>
            /// Indexing the dictionary throws KeyNotFoundException when the edge has no entry in
            /// edgeMap.
            /// </summary>
            internal Edge MapEdge(Edge e) { return edgeMap[e]; }
            /// <summary>
            /// Performs the same edgeMap lookup as MapEdge and fails the same way on a missing key.
            /// </summary>
            internal Edge MapOtherEdge(Edge e) { return edgeMap[e]; }
            /// <summary>
            /// Passes the scope's front face as the face to search next to.
            /// </summary>
            internal Face FrontNeighbour(Edge e) { return FindFrontNeighbourFace(e, front); }
            internal Face OtherFrontNeighbour(Edge e) { return FindFrontNeighbourFace(e, front); }
            /// <summary>
            /// Same test as the strip scope: a normal sampled at parameter (0,0) must match the
            /// axis to within 0.99999999 in absolute cosine.
            /// </summary>
            internal bool IsNotAlongAxis(Face f) { return Math.Abs(f.Surface.GetNormal(GeoPoint2D.Origin).Normalized * axis) < 0.99999999; }
            internal bool ResultContains(Edge e) { return result.Edges.Contains(e); }
            internal bool IsNotFrontOutline(Edge e) { return !front.OutlineEdges.Contains(e); }
            /// <summary>
            /// Uses a strict comparison (&lt; tolerance), whereas the strip scope's ShiftIfOriginal
            /// uses &lt;=.
            /// </summary>
            internal GeoPoint ShiftIfOld(GeoPoint point) { return oldPositions.Values.Any((GeoPoint p) => (p | point) < tolerance) ? point + shift : point; }
            internal bool IsNotCollapsed(Edge edge) { return !collapsed.Contains(edge); }
        }
        /// <summary>
        /// Binds a seed rim so a single-argument predicate can test other rims against it with
        /// AreFullRectangularEndRims, using the radius of the linked end scope.
        /// </summary>
        private sealed class EndRimPairScope
        {
            public Edge seed;
            public FullRectangularEndScope endScope;
            internal bool IsMatchingEndRim(Edge other) { return AreFullRectangularEndRims(seed, other, endScope.radius); }
        }
        /// <summary>
        /// Holds the settings for checking analytic stripe sections; sectionFilter is stored for
        /// callers and is not invoked here.
        /// </summary>
        private sealed class AnalyticStripeScope
        {
            public bool trace;
            public double radius;
            public double exactTolerance;
            public Func<IxviToAdaptiveFilletSection, bool> sectionFilter;
            /// <summary>
            /// Console failures are swallowed, so tracing cannot turn a rejection into an
            /// exception. The method always returns null.
            /// </summary>
            internal List<Face> Reject(string reason)
            {
                if (trace)
                {
                    try { Console.Error.WriteLine("[RoundEdges existing-chain] analytic stripes rejected: " + reason); } catch { }
                }
                return null;
            }
            /// <summary>
            /// A section passes only if it is non-null, its arc is an Ellipse with IsCircle true,
            /// and both tangent points lie at |radius| from the centre within 10 * exactTolerance.
            /// For example, radius -2 with exactTolerance 1e-7 accepts distances from 1.999999 to
            /// 2.000001.
            /// </summary>
            internal bool IsExactCircularSection(IxviToAdaptiveFilletSection section) { return section?.ArcCurve is Ellipse a && a.IsCircle && Math.Abs((section.CommonTangent | section.Center) - Math.Abs(radius)) <= exactTolerance * 10.0 && Math.Abs((section.OtherTangent | section.Center) - Math.Abs(radius)) <= exactTolerance * 10.0; }
        }
        private sealed class ObliqueEndpointScope
        {
            public bool trace;
            public string label;
            public Face commonFace;
            public IxviToAdaptiveFilletSection endpointSection;
            /// <summary>
            /// Always returns false, so a bool-returning check can return the rejection directly;
            /// label identifies the endpoint in the message.
            /// </summary>
            internal bool Reject(string reason)
            {
                if (trace)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges existing-chain] oblique endpoint " + label + " rejected: " + reason);
                    }
                    catch { }
                }
                return false;
            }
        }
        private sealed class ObliqueArcScope
        {
            public double tolerance;
            public RalveLin.GeoObject.ICurve currentArc;
            public RalveLin.GeoObject.ICurve best;
            public ObliqueEndpointScope endpoint;
            /// <summary>
            /// Evaluates best at parameter sample / 8, so samples 0 through 8 step from 0 to 1 in
            /// increments of 0.125.
            /// </summary>
            internal GeoPoint SampleBest(int sample) { return best.PointAt((double)sample / 8.0); }
        }
        private sealed class CandidateFaceScope
        {
            public Face candidate;
            public ObliqueArcScope arcScope;
            /// <summary>
            /// Accepts an edge whose face on the other side of candidate is, by reference, the
            /// endpoint's common face, and one of whose two vertices lies strictly within
            /// arcScope.tolerance of the endpoint section's corner.
            /// </summary>
            internal bool IsCommonFaceCornerEdge(Edge e)
            {
                return ReferenceEquals(e.OtherFace(candidate), arcScope.endpoint.commonFace) && ((e.Vertex1.Position | arcScope.endpoint.endpointSection.Corner) < arcScope.tolerance || (e.Vertex2.Position | arcScope.endpoint.endpointSection.Corner) < arcScope.tolerance);
            }
            /// <summary>
            /// Same test as IsCommonFaceCornerEdge, except the face across the edge must be the
            /// endpoint section's OtherFace.
            /// </summary>
            internal bool IsOtherFaceCornerEdge(Edge e)
            {
                return ReferenceEquals(e.OtherFace(candidate), arcScope.endpoint.endpointSection.OtherFace) && ((e.Vertex1.Position | arcScope.endpoint.endpointSection.Corner) < arcScope.tolerance || (e.Vertex2.Position | arcScope.endpoint.endpointSection.Corner) < arcScope.tolerance);
            }
        }
        private sealed class TerminationScope
        {
            public GeoPoint origin;
            public GeoVector axis;
            public RalveLin.GeoObject.ISurface terminationSurface;
            public BoundingRect terminationDomain;
            public double h;
            public GeoVector endNormal;
            public GeoVector transverse;
            public ICurve boundary;
            public ObliqueArcScope arcScope;
            /// <summary>
            /// Maps the point at parameter t on the current arc onto the termination. The point is
            /// split into a foot point on the axis line through origin and a radial distance from
            /// it (assuming axis is a unit vector); the result is a point at that same radial
            /// distance, lying either on the cap cylinder or on the section at height h, whichever
            /// branch applies. The products of the form (a - b)(a + b) compute a² - b². Negative
            /// values smaller than tolerance² are clamped to zero, and larger negative values
            /// throw.
            /// </summary>
            internal GeoPoint ProjectOntoTermination(double t)
            {
                GeoPoint point = arcScope.currentArc.PointAt(t);
                double side = (point - origin) * axis;
                GeoPoint axisPoint = origin + side * axis;
                double axisDistance = point | axisPoint;
                if (terminationSurface is CylindricalSurface cap)
                {
                    GeoVector capAxis = cap.Axis.Normalized;
                    // The cap cylinder's axis must be perpendicular to the stripe axis to within a
                    // cosine of 1e-8; otherwise the method throws instead of projecting.
                    if (Math.Abs(capAxis * axis) > 1e-8) throw new InvalidOperationException("circular termination cylinder is not transverse");
                    GeoVector sweepDirection = (axis ^ capAxis).Normalized;
                    double signedOffset = (cap.Location - axisPoint) * axis;
                    // This is R² - offset², the half-chord squared where the cap cylinder meets
                    // the plane perpendicular to the axis. For example, with radius 5 and offset 3
                    // this gives (5-3)(5+3) = 16, so cz = 4.
                    double lengthSquared = (cap.RadiusX - Math.Abs(signedOffset)) * (cap.RadiusX + Math.Abs(signedOffset));
                    if (lengthSquared < -arcScope.tolerance * arcScope.tolerance) throw new InvalidOperationException("circular termination misses cap height");
                    double cz = Math.Sqrt(Math.Max(0.0, lengthSquared));
                    List<GeoPoint> hits = new List<GeoPoint>();
                    foreach (double sign in new[] { -cz, cz })
                    {
                        // For each of the two chord ends (-cz and +cz), the circle of radius
                        // axisDistance around the foot point is intersected with a line parallel
                        // to the cap axis. A miss is skipped, and a hit gives two points at
                        // ±halfWidth.
                        double center = (cap.Location - axisPoint) * sweepDirection + sign;
                        double lengthX2 = (axisDistance - Math.Abs(center)) * (axisDistance + Math.Abs(center));
                        if (lengthX2 < -arcScope.tolerance * arcScope.tolerance) continue;
                        double halfWidth = Math.Sqrt(Math.Max(0.0, lengthX2));
                        hits.Add(axisPoint + center * sweepDirection - halfWidth * capAxis);
                        hits.Add(axisPoint + center * sweepDirection + halfWidth * capAxis);
                    }
                    // Keeps only hits whose cap u parameter, after periodic adjustment into
                    // terminationDomain, lies within the domain's left and right bounds plus a
                    // margin of 1e-8.
                    hits = hits.Where((GeoPoint hit) =>
                    {
                        GeoPoint2D uv = cap.PositionOf(hit);
                        RalveLin.GeoObject.SurfaceHelper.AdjustPeriodic(cap, terminationDomain, ref uv);
                        return uv.x >= terminationDomain.Left - 1e-8 && uv.x <= terminationDomain.Right + 1e-8;
                    }).ToList();
                    if (hits.Count == 0) throw new InvalidOperationException("circular termination misses bounded cap cylinder");
                    // When several hits remain, the one nearest the original arc point wins.
                    return hits.OrderBy((GeoPoint hit) => hit | point).First();
                }
                // Non-cylinder branch: h is the offset along endNormal, so with axisDistance 5 and
                // h 3 the transverse half-width is 4. The candidates are foot + 3 * endNormal ± 4
                // * transverse, and the nearer one is returned.
                double length = (axisDistance - Math.Abs(h)) * (axisDistance + Math.Abs(h));
                if (length < -arcScope.tolerance * arcScope.tolerance) throw new InvalidOperationException("termination misses circular section");
                double lengthZ = Math.Sqrt(Math.Max(0.0, length));
                GeoPoint first = axisPoint + h * endNormal + lengthZ * transverse;
                GeoPoint second = axisPoint + h * endNormal - lengthZ * transverse;
                return ((first | point) < (second | point)) ? first : second;
            }
            /// <summary>
            /// Uses 33 samples, 0 to 32, at parameters i / 32, so both arc ends are included.
            /// </summary>
            internal GeoPoint SampleProjection(int i) { return ProjectOntoTermination((double)i / 32.0); }
            /// <summary>
            /// Uses parameters i / 8 on the boundary curve, matching SampleBest's spacing.
            /// </summary>
            internal GeoPoint SampleBoundary(int i) { return boundary.PointAt((double)i / 8.0); }
        }
        private sealed class ExistingOverrunScope
        {
            public bool trace;
            public PlaneSurface commonPlane;
            public double tolerance;
            public List<Edge> orderedEdges;
            public Shell toRound;
            public Face commonFace;
            public HashSet<Face> facesToReplace;
            public List<Face> endpointCapFaces;
            public Dictionary<Face, List<SimpleShape>> endpointCuts;
            public Shell rebuilt;
            internal Shell Reject(string reason)
            {
                if (trace)
                {
                    try { Console.Error.WriteLine("[RoundEdges existing-overrun] reject: " + reason); } catch { }
                }
                return null;
            }
            /// <summary>
            /// Cuts the stripe surface with a plane built from commonPoint, the common plane's
            /// normal and the in-plane direction toward wallPoint. It returns the circular piece of
            /// the intersection running from commonPoint to wallPoint, or null on any failure or
            /// exception.
            /// </summary>
            internal ICurve BuildObliqueSection(ISurface stripeSurface, GeoPoint commonPoint, GeoPoint wallPoint, string label)
            {
                try
                {
                    GeoVector normal = commonPlane.Plane.Normal;
                    if (normal.IsNullVector())
                    {
                        return null;
                    }
                    normal.Norm();
                    GeoVector guide = wallPoint - commonPoint;
                    // Removes the normal component so the guide lies in the common plane. For
                    // example, with normal (0,0,1) and wall offset (3,0,4), the guide becomes
                    // (3,0,0); a wall point straight above the common point leaves a null guide
                    // and the method gives up.
                    guide -= ((guide * normal) * normal);
                    if (guide.IsNullVector())
                    {
                        return null;
                    }
                    Plane cutPlane = new Plane(commonPoint, normal, guide);
                    GeoPoint2D first = stripeSurface.PositionOf(commonPoint);
                    GeoPoint2D second = stripeSurface.PositionOf(wallPoint);
                    // Shifts the second uv by a period when needed so the box built below spans
                    // the short way between the two points, not across a periodic seam.
                    second = IxviToAdjustPeriodicNear(stripeSurface, first, second);
                    double margin = 1e-06;
                    // Intersection is limited to the uv box enclosing both points, widened by 1e-6
                    // on each side.
                    IDualSurfaceCurve[] intersections = stripeSurface.GetPlaneIntersection(new PlaneSurface(cutPlane),
                        Math.Min(first.x, second.x) - margin, Math.Max(first.x, second.x) + margin,
                        Math.Min(first.y, second.y) - margin, Math.Max(first.y, second.y) + margin, tolerance);
                    ICurve selected = null;
                    double selectedError = double.MaxValue;
                    if (intersections != null)
                    {
                        foreach (IDualSurfaceCurve candidate in intersections)
                        {
                            ICurve curve = candidate?.Curve3D?.Clone();
                            if (curve == null)
                            {
                                continue;
                            }
                            // Trims each candidate between the two points with a looser tolerance
                            // (100 * tolerance); candidates with no trimmed part are skipped.
                            ICurve subset = IxviToTrimCurveBetween(curve, commonPoint, wallPoint, tolerance * 100.0);
                            if (subset == null)
                            {
                                continue;
                            }
                            // The fit error is the worse endpoint distance in each orientation.
                            // The subset is reversed when reversed fits better, so the kept curve
                            // runs from commonPoint to wallPoint. The candidate with the smallest
                            // such error wins.
                            double forward = Math.Max(subset.StartPoint | commonPoint, subset.EndPoint | wallPoint);
                            double reverse = Math.Max(subset.StartPoint | wallPoint, subset.EndPoint | commonPoint);
                            if (reverse < forward)
                            {
                                subset.Reverse();
                            }
                            double error = Math.Min(forward, reverse);
                            if (error < selectedError)
                            {
                                selectedError = error;
                                selected = subset;
                            }
                        }
                    }
                    // Only an Ellipse within 100 * tolerance is accepted; a line or any other
                    // curve type is rejected even if it fits.
                    if (!(selected is Ellipse) || selectedError > tolerance * 100.0)
                    {
                        if (trace)
                        {
                            Console.Error.WriteLine("[RoundEdges existing-overrun] oblique section " + label + " missing residual=" + selectedError.ToString("G17"));
                        }
                        return null;
                    }
                    // Snaps the curve ends exactly onto the two points so later boundary sharing
                    // sees identical endpoints.
                    IxviToForceCurveEndPoints(selected, commonPoint, wallPoint);
                    return selected;
                }
                catch (Exception exception)
                {
                    // The exception is reported only when tracing and is otherwise swallowed; the
                    // null return signals failure.
                    if (trace)
                    {
                        Console.Error.WriteLine("[RoundEdges existing-overrun] oblique section " + label + " failed " + exception.GetType().Name + ": " + exception.Message);
                    }
                    return null;
                }
            }

            /// <summary>
            /// Throws ArgumentOutOfRangeException when index is outside orderedEdges.
            /// </summary>
            internal Edge OrderedEdgeAt(int index)
            {
                return this.orderedEdges[index];
            }

            /// <summary>
            /// Prepares an exact boundary on each face with 10 * tolerance, then joins the two
            /// prepared edges into one shared edge. The || short-circuits, so if the first face
            /// fails, the second is never tried and its reason stays null in the message. The
            /// shared edge itself is discarded; only success and reason reach the caller.
            /// </summary>
            internal bool ShareExactBoundary(Face firstFace, Face secondFace, RalveLin.GeoObject.ICurve exactCurve, out string reason)
            {
                reason = null;
                string firstReason = null;
                string secondReason = null;
                Edge firstEdge;
                Edge secondEdge;
                if (!PrepareExactBoundaryOnFaceForIxviTo(firstFace, exactCurve, tolerance * 10.0, out firstEdge, out firstReason) || !PrepareExactBoundaryOnFaceForIxviTo(secondFace, exactCurve, tolerance * 10.0, out secondEdge, out secondReason))
                {
                    reason = "boundary preparation failed first=" + firstReason + " second=" + secondReason;
                    return false;
                }
                Edge sharedEdge;
                return IxviToSharePreparedExactBoundary(firstFace, firstEdge, secondFace, secondEdge, exactCurve, tolerance * 10.0, out sharedEdge, out reason);
            }

            /// <summary>
            /// Tries to find an existing face next to the endpoint, first with the boundary curve
            /// and then, if that found nothing, without it. If one is found, its cut shape is
            /// recorded in endpointCuts. Otherwise a new adaptive cap face is built, given the
            /// common face's attributes (copy failures are ignored) and added to endpointCapFaces.
            /// False is returned only when the adaptive face cannot be built.
            /// </summary>
            internal bool AddEndpointCap(IxviToAdaptiveFilletSection section, RalveLin.GeoObject.ICurve boundaryCurve, string label)
            {
                Face f;
                SimpleShape c;
                f = BRepOperation.FindExistingFilletEndpointFaceForIxviTo(this.toRound, this.commonFace, this.facesToReplace, section, boundaryCurve, this.tolerance, out c);
                if (f == null || c == null)
                {
                    if (boundaryCurve != null)
                    {
                        f = BRepOperation.FindExistingFilletEndpointFaceForIxviTo(this.toRound, this.commonFace, this.facesToReplace, section, null, this.tolerance, out c);
                    }
                }
                if (f == null || c == null)
                {
                    Face adaptive = MakeExistingFilletAdaptiveEndpointCapFaceForIxviTo(section, boundaryCurve);
                    if (adaptive == null)
                    {
                        return false;
                    }
                    try
                    {
                        adaptive.CopyAttributes(this.commonFace);
                    }
                    catch
                    {
                    }
                    this.endpointCapFaces.Add(adaptive);
                    return true;
                }
                AddCutShape(this.endpointCuts, f, c);
                return true;
            }

            /// <summary>
            /// Counts the rebuilt shell's faces that fail loop validation at the scope tolerance
            /// and prints that count with the number of open edges. It does nothing unless tracing
            /// is on, so callers can leave the calls in place.
            /// </summary>
            internal void TraceValidation(string stage)
            {
                if (!this.trace)
                {
                    return;
                }
                int invalidFaces = 0;
                foreach (Face f in this.rebuilt.Faces)
                {
                    RalveLin.GeoObject.BRepFaceLoopValidationReport report;
                    if (!RalveLin.GeoObject.BRepFaceLoopValidator.ValidateFace(f, this.tolerance, out report))
                    {
                        invalidFaces++;
                    }
                }
                Console.Error.WriteLine("[RoundEdges existing-overrun] " + stage + " open=" + this.rebuilt.OpenEdges.Length + " invalidFaces=" + invalidFaces);
            }
        }
        private sealed partial class PlaneLinearExtendedScope
        {
            public bool traceLocal;
            public bool planePlaneSupportPair;
            public Shell toRound;
            public double radius;
            public Edge edge;
            public Face commonFace;
            public Face otherFace;

            /// <summary>
            /// Unlike the other Reject helpers, the console write is not wrapped in a try.
            /// </summary>
            internal Shell Reject(string reason)
            {
                if (this.traceLocal)
                {
                    Console.Error.WriteLine("[RoundEdges plane-linear extended] reject: " + reason);
                }
                return null;
            }

            /// <summary>
            /// Picks a planar face through corner to serve as the end plane, excluding the common
            /// and other faces. Containment uses max(radius * 1e-4, Precision.eps * 1000), so
            /// radius 5 gives 5e-4. Returns null for a zero-length edge or when no plane qualifies.
            /// </summary>
            internal Face FindEndPlaneFace(GeoPoint corner)
            {
                Face[] faces = this.toRound.Faces;
                double faceTolerance = Math.Max(this.radius * 1e-4, Precision.eps * 1000.0);
                GeoVector edgeDirection = this.edge.Vertex2.Position - this.edge.Vertex1.Position;
                if (edgeDirection.IsNullVector())
                {
                    return null;
                }
                edgeDirection.Norm();
                Face best = null;
                double bestAlignment = 0.0;
                for (int i = 0; i < faces.Length; ++i)
                {
                    Face f = faces[i];
                    if (f == null || ReferenceEquals(f, this.commonFace) || ReferenceEquals(f, this.otherFace) || !(f.Surface is PlaneSurface))
                    {
                        continue;
                    }
                    if (!BRepOperation.FaceContainsPoint3D(f, corner, faceTolerance))
                    {
                        continue;
                    }
                    // The normal is taken at corner's own uv position on the candidate surface.
                    GeoVector normal = f.Surface.GetNormal(f.Surface.PositionOf(corner));
                    if (normal.IsNullVector())
                    {
                        continue;
                    }
                    normal.Norm();
                    double alignment = Math.Abs(normal * edgeDirection);
                    // Faces almost parallel to the edge (alignment ≤ 1e-6) are skipped. Among the
                    // remaining planes through the corner, the one whose normal is most aligned
                    // with the edge direction is kept.
                    if (alignment <= 1e-06 || alignment <= bestAlignment)
                    {
                        continue;
                    }
                    best = f;
                    bestAlignment = alignment;
                }
                return best;
            }

            /// <summary>
            /// bridge is max(radius * 0.001, Precision.eps * 1000), and an edge qualifies only if
            /// both points lie within 100 * bridge of its curve. For example, radius 10 gives
            /// bridge 0.01, a 1.0 limit. Among edges shared with endFace, the one with the smallest
            /// summed distance wins. Exceptions yield null.
            /// </summary>
            internal Edge FindSupportBoundaryEdge(Face supportFace, Face endFace, GeoPoint corner, GeoPoint tangentPoint)
            {
                double bridge = Math.Max(this.radius * 0.001, Precision.eps * 1000.0);
                try
                {
                    Edge[] edges = supportFace != null ? supportFace.AllEdges : null;
                    Edge bestEdge = null;
                    double bestScore = double.MaxValue;
                    if (edges != null)
                    {
                        for (int i = 0; i < edges.Length; ++i)
                        {
                            Edge candidateEdge = edges[i];
                            if (candidateEdge == null || candidateEdge.Curve3D == null)
                            {
                                continue;
                            }
                            Face other = candidateEdge.OtherFace(supportFace);
                            if (!ReferenceEquals(other, endFace))
                            {
                                continue;
                            }
                            double d0 = candidateEdge.Curve3D.DistanceTo(corner);
                            double d1 = candidateEdge.Curve3D.DistanceTo(tangentPoint);
                            if (d0 > bridge * 100.0 || d1 > bridge * 100.0)
                            {
                                continue;
                            }
                            double score = d0 + d1;
                            if (score < bestScore)
                            {
                                bestEdge = candidateEdge;
                                bestScore = score;
                            }
                        }
                    }
                    return bestEdge;
                }
                catch
                {
                    return null;
                }
            }

            /// <summary>
            /// Trims the best shared boundary edge between corner and tangentPoint and orients it
            /// to start at corner, comparing summed endpoint distances. If no edge is found,
            /// trimming fails or anything throws, a straight line from corner to tangentPoint is
            /// returned, so the result is never null.
            /// </summary>
            internal ICurve BuildSupportBoundaryCurve(Face supportFace, Face endFace, GeoPoint corner, GeoPoint tangentPoint, string label)
            {
                double bridge = Math.Max(this.radius * 0.001, Precision.eps * 1000.0);
                try
                {
                    Edge boundary = this.FindSupportBoundaryEdge(supportFace, endFace, corner, tangentPoint);
                    if (boundary != null && boundary.Curve3D != null)
                    {
                        ICurve trimmed = BRepOperation.IxviToTrimCurveBetween(boundary.Curve3D, corner, tangentPoint, bridge * 100.0);
                        if (trimmed != null)
                        {
                            double forward = (trimmed.StartPoint | corner) + (trimmed.EndPoint | tangentPoint);
                            double reverse = (trimmed.StartPoint | tangentPoint) + (trimmed.EndPoint | corner);
                            if (reverse < forward)
                            {
                                trimmed.Reverse();
                            }
                            if (this.traceLocal)
                            {
                                // The "R" format with the invariant culture prints round-trip
                                // values, so the traced coordinates can be compared exactly.
                                Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint support boundary " + label + " curve=" + trimmed.GetType().Name + " from=(" + trimmed.StartPoint.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + "," + trimmed.StartPoint.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + "," + trimmed.StartPoint.z.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + ") to=(" + trimmed.EndPoint.x.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + "," + trimmed.EndPoint.y.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + "," + trimmed.EndPoint.z.ToString("R", System.Globalization.CultureInfo.InvariantCulture) + ")");
                            }
                            return trimmed;
                        }
                    }
                }
                catch
                {
                }
                if (this.traceLocal)
                {
                    Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint support boundary fallback " + label);
                }
                return Line.TwoPoints(corner, tangentPoint);
            }

            /// <summary>
            /// Prints each 2D curve's type and end uv values, labelled from holder. The index
            /// advances for null entries too, so the printed indices match positions in the
            /// sequence. Errors while printing are swallowed.
            /// </summary>
            internal void TraceEndpointWire(string stage, IEnumerable<Curve2D.ICurve2D> traceCurves, ref EndpointWireState holder)
            {
                if (!traceLocal || traceCurves == null)
                {
                    return;
                }
                try
                {
                    int i = 0;
                    foreach (Curve2D.ICurve2D c in traceCurves)
                    {
                        if (c == null)
                        {
                            Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + holder.label + " " + stage + "[" + i.ToString() + "] null");
                        }
                        else
                        {
                            Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + holder.label + " " + stage + "[" + i.ToString() + "] " + c.GetType().Name + " uv0=" + BRepOperation.FormatPoint2DForIxviTo(c.StartPoint) + " uv1=" + BRepOperation.FormatPoint2DForIxviTo(c.EndPoint));
                        }
                        ++i;
                    }
                }
                catch { }
            }

            /// <summary>
            /// Always returns null, so a Face-returning builder can return the rejection directly;
            /// holder supplies only the label.
            /// </summary>
            internal Face RejectEndpointWire(string reason, ref EndpointWireState holder)
            {
                if (this.traceLocal)
                {
                    try
                    {
                        Console.Error.WriteLine("[RoundEdges plane-linear extended] endpoint wire " + holder.label + " rejected: " + reason);
                    }
                    catch
                    {
                    }
                }
                return null;
            }

            /// <summary>
            /// True when the source face is planar, its normal is parallel to the candidate's in
            /// either orientation (|cos| ≥ 0.99999999), and its plane's location lies within
            /// max(radius * 1e-6, Precision.eps * 1000) of the candidate plane. Null or degenerate
            /// normals give false.
            /// </summary>
            internal bool IsSameEndPlane(Face sourceEndFace, ref EndPlaneCandidate holder)
            {
                PlaneSurface sourceEndPlane = sourceEndFace != null ? sourceEndFace.Surface as PlaneSurface : null;
                if (sourceEndPlane == null)
                {
                    return false;
                }
                GeoVector candidateNormal = holder.candidatePlane.Plane.Normal;
                GeoVector sourceNormal = sourceEndPlane.Plane.Normal;
                if (candidateNormal.IsNullVector() || sourceNormal.IsNullVector())
                {
                    return false;
                }
                candidateNormal.Norm();
                sourceNormal.Norm();
                double planeTolerance = Math.Max(this.radius * 1e-06, Precision.eps * 1000.0);
                if (Math.Abs(candidateNormal * sourceNormal) < 0.99999999)
                {
                    return false;
                }

                return Math.Abs(holder.candidatePlane.Plane.Distance(sourceEndPlane.Plane.Location)) <= planeTolerance;
            }
        }
        private sealed partial class SweepSurfaceScope
        {
            public ICurve selectedCurve;
            public bool exactSweptFillet;
            public Face fullFillet;
            public double localPrecision;
            public List<IxviToAdaptiveFilletSection> edgeSections;
            public Face endFace0;
            public Face endFace1;
            public PlaneLinearExtendedScope extendedScope;

            /// <summary>
            /// For a plane-plane support pair whose selected curve is a Line, the profile is
            /// extruded straight along the chord of the sweep guide, with parameter range 0 to 1.
            /// In every other case a general swept surface follows the guide with the fixed normal.
            /// extendedScope must be set, since its flag is read first.
            /// </summary>
            internal ISurface CreateSweepSurface(ICurve profile, ref SweepNormalState normalState, ref SweepGuideState guideState)
            {
                if (this.extendedScope.planePlaneSupportPair
                    && this.selectedCurve is Line)
                {
                    return new SurfaceOfLinearExtrusion(profile, guideState.sweepGuide.EndPoint - guideState.sweepGuide.StartPoint,
                        0.0, 1.0);
                }
                return new GeneralSweptCurve(profile, guideState.sweepGuide, normalState.fixedNormal);
            }
        }
    }
}
