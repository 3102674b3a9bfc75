/*
 * Declares the helper types of the partial BRepOperation class. Most of them are plain structs and
 * classes that bundle the values one rounding or fillet step hands between its methods, and a few
 * carry geometry logic of their own. BoundaryFilletTopCornerVerticalContext joins labelled
 * boundary curves into closed loops and then builds oriented 2D curves for them, writing both
 * results back into its per-face arrays. CylinderCornerScope is shared as `outer` by
 * AxisCircleScope, BoundaryScope and EdgeCircleScope, whose sample tests read its edge, cylinder
 * and contact surface. StationScope solves offset-surface stations into a StationSet passed by
 * ref. LoopCollection keeps a face's loops sorted by signed area.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin
{
    using Path = RalveLin.GeoObject.Path;

    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// The structs in this file are value types, so assigning one or passing it without ref
        /// copies its fields. A method changing such a copy leaves the caller's values alone, but
        /// the lists, dictionaries and objects it refers to are still shared.
        /// </summary>
        private struct AttemptState
        {
            public double maximumRepairTolerance;

            public double targetTolerance;
        }

        private struct AuthoritativeSearchScope
        {
            public double bestAuthoritativeScore;

            public ICurve liveCurve3D;

            public GeoPoint refinedContact;

            public double refinedLiveParameter;

            public GeoPoint uvCandidateContact;
        }

        private class AxisCircleScope
        {
            internal double AngleOf(GeoPoint endPoint)
            {
                // the angle of the point about the circle centre from cx towards cy, in [0, 2π)
                GeoVector d = endPoint - circleCenter;
                // The two dot products give the offset's components along cx and along cy, and any
                // part of the offset along the circle's axis is ignored. Atan2 takes the cy
                // component first, so the angle grows from cx towards cy.
                double angle = Math.Atan2(d * cy, d * cx);
                // Atan2 returns values in (−π, π], and a negative angle is shifted by a full turn,
                // so −π/2 becomes 3π/2 while π stays π.
                return angle < 0.0 ? angle + 2.0 * Math.PI : angle;
            }

            /// <summary>
            /// The rebuilt arc that MatchesAt compares the edge against; PositionOf and PointAt on
            /// it project each sample.
            /// </summary>
            public Ellipse candidate;

            /// <summary>
            /// Origin of the frame that AngleOf measures from; together with cx and cy it must be
            /// set before AngleOf is called.
            /// </summary>
            public GeoPoint circleCenter;

            public GeoVector cx;

            public GeoVector cy;

            /// <summary>
            /// Indices 0 to 32 span the parameter range 0 to 1 that PointAt is called with here, so
            /// a caller testing all 33 indices samples both ends and 31 inner points.
            /// </summary>
            internal bool MatchesAt(int index)
            {
                // the sample index/32 of the edge lies on the rebuilt arc
                GeoPoint p = outer.edge.Curve3D.PointAt(index / 32.0);
                // The sample is projected onto the arc and the distance is compared with the
                // larger of 1000·eps and a millionth of the cylinder radius. With radius 10 the
                // tolerance is 1e-5 unless 1000·eps is larger.
                return (candidate.PointAt(candidate.PositionOf(p)) | p) <= Math.Max(Precision.eps * 1000.0, outer.cylinder.Radius * 1E-06);
            }

            /// <summary>
            /// Must be set before MatchesAt, which reads its edge and its cylinder.
            /// </summary>
            public CylinderCornerScope outer;
        }

        private struct BossPathTrimFailure
        {
            public string curveIntervalFailure;

            public double pairTolerance;
        }

        /// <summary>
        /// Collects the faces, vertices and labelled boundary curves around the selected edge at
        /// its top and bottom vertices. The predicates pick the side, bottom and cylinder rails by
        /// vertex and face adjacency. orderedBoundaryLoop and buildPCurves fill faceLoops and
        /// facePCurves for the result faces.
        /// </summary>
        private class BoundaryFilletTopCornerVerticalContext
        {
            public Face bottomFace;

            public Vertex bottomVertex;

            /// <summary>
            /// 3D curves keyed by label. Every label in faceLoops and in the keys passed to
            /// orderedBoundaryLoop is looked up here, and a label that is not present throws
            /// KeyNotFoundException.
            /// </summary>
            public Dictionary<string, ICurve> boundaryCurves;

            internal bool buildPCurves(int faceIndex, int offset, int loopLength, bool p3, bool p4)
            {
                // the pcurves of the loop faceLoops[faceIndex][offset .. offset + loopLength) on the result surface, in the direction of
                // the loop and joined across the period of the surface; an outline runs counterclockwise, a hole (p3) clockwise,
                // a loop running the other way is reversed if p4 allows it
                ISurface surface = resultSurfaces[faceIndex];
                List<(string Label, bool Forward)> loop = faceLoops[faceIndex];
                ICurve2D[] curves = new ICurve2D[loopLength];
                for (int i = 0; i < loopLength; i++)
                {
                    // The projection is requested with precision 0.0. A null result ends the whole
                    // loop with false, and nothing is written to facePCurves in that case.
                    ICurve2D curve = surface.GetProjectedCurve(boundaryCurves[loop[offset + i].Label], 0.0);
                    if (curve == null) return false;
                    if (!loop[offset + i].Forward) curve.Reverse();
                    if (i > 0)
                    {
                        // The gap from the previous curve's end to this curve's start is rounded
                        // to whole periods on each periodic axis. With UPeriod 2π and gap.x ≈
                        // 6.28, Math.Round gives 1, and the curve moves by +2π so it continues
                        // where the previous one ended.
                        GeoVector2D gap = curves[i - 1].EndPoint - curve.StartPoint;
                        double du = surface.IsUPeriodic ? Math.Round(gap.x / surface.UPeriod) * surface.UPeriod : 0.0;
                        double dv = surface.IsVPeriodic ? Math.Round(gap.y / surface.VPeriod) * surface.VPeriod : 0.0;
                        if (du != 0.0 || dv != 0.0) curve.Move(du, dv);
                    }
                    curves[i] = curve;
                }
                // A zero or non-finite signed area means the loop is degenerate or broken, and it
                // is rejected.
                double area = Border.SignedArea(curves);
                if (area == 0.0 || !double.IsFinite(area)) return false;
                // Positive area means counterclockwise. For an outline (p3 false) an area of −3
                // gives (false == false), so the loop runs the wrong way. For a hole (p3 true) a
                // positive area is the wrong way.
                if ((area > 0.0) == p3)
                {
                    // The entries of faceLoops are rewritten in reverse order with every Forward
                    // flag flipped, so the stored loop itself changes and stays changed even if
                    // the retry fails. The retry passes false for p4, so a second wrong-way result
                    // returns false instead of recursing again.
                    if (!p4) return false;
                    // the loop is walked the other way round
                    List<(string Label, bool Forward)> reversed = loop.GetRange(offset, loopLength);
                    reversed.Reverse();
                    for (int i = 0; i < loopLength; i++) loop[offset + i] = (reversed[i].Label, !reversed[i].Forward);
                    return buildPCurves(faceIndex, offset, loopLength, p3, false);
                }
                // Only a loop that succeeded is copied, into the same slots it occupies in
                // faceLoops, so pcurve k belongs to loop entry k. facePCurves[faceIndex] must
                // already be long enough, or Array.Copy throws.
                Array.Copy(curves, 0, facePCurves[faceIndex], offset, loopLength);
                return true;
            }

            public Face[] cylinderFaces;

            /// <summary>
            /// One list of (label, direction) entries per result face. A face's loops can lie back
            /// to back in its list and are addressed by offset and length.
            /// </summary>
            public List<(string Label, bool Forward)>[] faceLoops;

            /// <summary>
            /// Parallel to faceLoops: one 2D curve per loop entry, filled by buildPCurves.
            /// </summary>
            public ICurve2D[][] facePCurves;

            /// <summary>
            /// A face is kept when its Vertices contain the vertex; the HashSet collapses
            /// duplicates.
            /// </summary>
            internal HashSet<Face> facesUsingVertex(Vertex vertex1)
            {
                // the faces of the source shell that have the vertex
                return new HashSet<Face>(sourceFaces.Where(face => face.Vertices.Contains(vertex1)));
            }

            /// <summary>
            /// The fillet cylinder faces at the top vertex, tested by isVerticalRailForSide and
            /// isExistingCylinderCylinderCorner.
            /// </summary>
            public Face[] incidentCylinders;

            /// <summary>
            /// Any face whose surface is not a PlaneSurface fails the pattern test; faces listed in
            /// selectedFaces are excluded even when they are planes.
            /// </summary>
            internal bool isBottomFace(Face face)
            {
                // a plane other than the two sides, across the selected edge
                return face.Surface is PlaneSurface plane && !selectedFaces.Contains(face) && Precision.SameDirection(plane.Normal, up, false);
            }

            /// <summary>
            /// The selected edge is excluded even when it meets the vertex and face conditions;
            /// index picks the side face out of sideFaces.
            /// </summary>
            internal bool isBottomRailForSide(Edge edge, int index)
            {
                // the edge between the side and the bottom face that starts at the bottom vertex
                return edge != selected && (edge.Vertex1 == bottomVertex || edge.Vertex2 == bottomVertex) && new[] { edge.PrimaryFace, edge.SecondaryFace }.Contains(sideFaces[index]) && edge.OtherFace(sideFaces[index]) == bottomFace;
            }

            /// <summary>
            /// The PrimaryFace != SecondaryFace test drops seam edges that have the same face on
            /// both sides.
            /// </summary>
            internal bool isExistingCylinderCylinderCorner(Edge edge)
            {
                // the edge between the two fillet cylinders at the top vertex
                return (edge.Vertex1 == topVertex || edge.Vertex2 == topVertex) && edge.PrimaryFace != edge.SecondaryFace && incidentCylinders.Contains(edge.PrimaryFace) && incidentCylinders.Contains(edge.SecondaryFace);
            }

            /// <summary>
            /// Each sample is projected onto the surface and must lie within 10·pointTolerance; the
            /// first sample outside stops the check with false.
            /// </summary>
            internal bool isOnSurface(ICurve topArc, ISurface surface)
            {
                // 17 samples of the curve lie on the surface
                for (int i = 0; i <= 16; i++)
                {
                    GeoPoint p = topArc.PointAt(i / 16.0);
                    if ((surface.PointAt(surface.PositionOf(p)) | p) > pointTolerance * 10.0) return false;
                }
                return true;
            }

            /// <summary>
            /// Like isBottomRailForSide, but at the top vertex, and the other face only has to be
            /// one of incidentCylinders.
            /// </summary>
            internal bool isVerticalRailForSide(Edge edge, int index)
            {
                // the edge between the side and its top fillet cylinder that starts at the top vertex
                return edge != selected && (edge.Vertex1 == topVertex || edge.Vertex2 == topVertex) && new[] { edge.PrimaryFace, edge.SecondaryFace }.Contains(sideFaces[index]) && incidentCylinders.Contains(edge.OtherFace(sideFaces[index]));
            }

            internal Ellipse makeCornerArc(GeoPoint bottomCenter, GeoPoint p1, GeoPoint p2, out GeoVector bottomAxis, out double bottomStartParam)
            {
                // the arc about the centre from p1 to p2 in the plane across up; bottomAxis is the direction of the arc at p1 with the
                // length of the radius, bottomStartParam the angle of p1 in the frame of the plane across up (equal for parallel arcs)
                GeoVector x = p1 - bottomCenter, toSecond = p2 - bottomCenter;
                double r = x.Length;
                bottomAxis = GeoVector.NullVector;
                bottomStartParam = 0.0;
                // Returns null when p1 coincides with the centre, when p2 is not at distance r
                // within 10·pointTolerance, or when p1 does not lie in the plane across up,
                // measured by x·up.
                if (r <= pointTolerance || Math.Abs(toSecond.Length - r) > pointTolerance * 10.0 || Math.Abs(x * up) > pointTolerance * 10.0) return null;
                GeoVector y = toSecond - (toSecond * x) / (r * r) * x;
                if (y.Length <= pointTolerance) return null;
                y.Length = r;
                bottomAxis = y;
                Plane across = new Plane(bottomCenter, up);
                // The start angle is measured in the frame of a plane built from up alone, not in
                // the arc's own frame, so it depends on p1 and not on p2.
                bottomStartParam = Math.Atan2(x * across.DirectionY, x * across.DirectionX);
                Ellipse arc = Ellipse.Construct();
                // Because y points towards p2, toSecond·y is positive and the sweep lies strictly
                // between 0 and π. In the example above it is Atan2(4, 0) = π/2.
                arc.SetArcPlaneCenterRadiusAngles(new Plane(bottomCenter, x, y), bottomCenter, r, 0.0, Math.Atan2(toSecond * y, toSecond * x));
                return arc;
            }

            public Edge oldCorner;

            internal List<(string Label, bool Forward)> orderedBoundaryLoop(string[] keys)
            {
                // the boundaries in the order in which they join, starting with the first one forward; null if they don't close
                List<(string Label, bool Forward)> loop = new List<(string Label, bool Forward)> { (keys[0], true) };
                List<string> remaining = keys.Skip(1).ToList();
                GeoPoint start = boundaryCurves[keys[0]].StartPoint, end = boundaryCurves[keys[0]].EndPoint;
                while (remaining.Count > 0)
                {
                    // Greedy step: the remaining curve with an end nearest the current end is
                    // taken. OrderBy is stable, so ties go to the earlier key.
                    string next = remaining.OrderBy(key => Math.Min(boundaryCurves[key].StartPoint | end, boundaryCurves[key].EndPoint | end)).First();
                    ICurve curve = boundaryCurves[next];
                    // The curve runs forward when its start is the end that joins; otherwise its
                    // end point joins and it runs reversed.
                    bool forward = (curve.StartPoint | end) <= (curve.EndPoint | end);
                    if (Math.Min(curve.StartPoint | end, curve.EndPoint | end) > pointTolerance * 10.0) return null;
                    loop.Add((next, forward));
                    end = forward ? curve.EndPoint : curve.StartPoint;
                    remaining.Remove(next);
                }
                // The chain counts as a loop only if its last end returns to the first curve's
                // start. A single key closes only when that curve is closed, and an empty keys
                // array throws at keys[0].
                return (end | start) <= pointTolerance * 10.0 ? loop : null;
            }

            /// <summary>
            /// Base of the tolerances in this context: the point checks allow 10·pointTolerance,
            /// and makeCornerArc also rejects radii and perpendicular parts at or below it.
            /// </summary>
            public double pointTolerance;

            public double radius;

            public Face[] resultFaces;

            public ISurface[] resultSurfaces;

            public Edge selected;

            public Face[] selectedFaces;

            public Face[] sideFaces;

            public Edge[] sourceEdges;

            /// <summary>
            /// Indices at or beyond sourceFaces.Length give null.
            /// </summary>
            internal Face sourceFaceForResult(int index)
            {
                // result faces before the new ones keep the index of their source face
                return index < sourceFaces.Length ? sourceFaces[index] : null;
            }

            public Face[] sourceFaces;

            public Vertex topVertex;

            public bool trace;

            public GeoVector up;

            internal void writeTrace(string p0)
            {
                // Writes to standard error only when trace is set.
                if (trace) Console.Error.WriteLine("[RoundEdges vertical-corner] " + p0);
            }
        }

        private class BoundaryScope
        {
            public Edge boundary;

            /// <summary>
            /// Indices 0 to 16 give 17 samples from parameter 0 to 1. The tolerance is the larger
            /// of 1000·eps and a millionth of owner.radius.
            /// </summary>
            internal bool OnContactSurfaceAt(int index)
            {
                // the sample index/16 of the boundary lies on the contact surface
                GeoPoint p = boundary.Curve3D.PointAt(index / 16.0);
                return (outer.contactSurface.PointAt(outer.contactSurface.PositionOf(p)) | p) <= Math.Max(Precision.eps * 1000.0, outer.owner.radius * 1E-06);
            }

            /// <summary>
            /// Supplies the contact surface and the owning context with its radius.
            /// </summary>
            public CylinderCornerScope outer;
        }

        private struct CancellationScope
        {
            public double cancellationTolerance;
        }

        private struct CapOrientationContext
        {
            public double planeTolerance;

            public List<Face> referenceFaces;
        }

        private struct ClonedEdgeScope
        {
            public Edge clonedEdge;
        }

        private struct CoarsePointScope
        {
            public Dictionary<ICurve, RalveLin.GeoPoint[]> coarsePoints;
        }

        private struct ComponentScope
        {
            public Edge[] component;

            public HashSet<Edge> componentSet;
        }

        private struct ConcaveBossSectionContext
        {
            public Face fillet;

            public Face primaryFace;

            public RollingBallFilletSurface rolling;

            public Face secondaryFace;

            public double v0;

            public double v1;
        }

        private struct ConcaveBossSharpEdgeRecord
        {
            public ICurve authoritativeCurve3D;

            public Edge provisionalEdge;
        }

        /// <summary>
        /// A circle with its zero angle fixed by startDirection, which the constructor stores as
        /// given.
        /// </summary>
        private class ConstOrientedCircle
        {
            public GeoPoint center;
            public GeoVector axis;
            public double radius;
            public GeoVector startDirection;

            public ConstOrientedCircle(GeoPoint center, GeoVector axis, double radius, GeoVector startDirection)
            {
                this.center = center;
                this.axis = axis;
                this.radius = radius;
                this.startDirection = startDirection;
            }

            internal GeoPoint[] Intersect(GeoVector commonPlaneInward, GeoPoint corner, GeoPoint origin)
            {
                // the points of the circle on the plane through corner with normal commonPlaneInward, on the half of the
                // circle towards startDirection, the one nearest to origin first
                GeoVector a = axis.Normalized, n = commonPlaneInward.Normalized;
                // The component of startDirection across the axis gives u, and v = a × u completes
                // the frame, so the circle is center + r(cos t·u + sin t·v).
                GeoVector u = startDirection - (startDirection * a) * a;
                // No frame exists when startDirection is parallel to the axis, and no plane exists
                // when the normal is null; both cases return an empty array.
                if (u.IsNullVector() || n.IsNullVector()) return new GeoPoint[0];
                u.Norm();
                GeoVector v = a ^ u;
                // Along the circle, n·(p − corner) = d + amplitude·cos(t − phase). Setting this to
                // zero gives cos(t − phase) = −d/amplitude.
                double nu = n * u, nv = n * v, d = n * (center - corner), amplitude = radius * Math.Sqrt(nu * nu + nv * nv);
                // No points when the circle's plane is parallel to the cutting plane (amplitude
                // near 0) or when the cutting plane lies farther than amplitude from the centre.
                if (amplitude < Precision.eps || Math.Abs(d) > amplitude + Precision.eps) return new GeoPoint[0];
                // Clamping keeps rounding from pushing the Acos argument outside [−1, 1] and
                // producing NaN.
                double phase = Math.Atan2(nv, nu), delta = Math.Acos(Math.Max(-1.0, Math.Min(1.0, -d / amplitude)));
                List<GeoPoint> points = new List<GeoPoint>();
                // A delta below 1e-12 means the plane touches the circle, and the single angle
                // phase is used.
                foreach (double angle in delta < 1e-12 ? new[] { phase } : new[] { phase + delta, phase - delta })
                {
                    // Keeps angles with a non-negative u component. For n = v and d = 0, phase is
                    // π/2 and delta is π/2, so the angles are π and 0. Only angle 0, the point
                    // center + r·u, is kept.
                    if (Math.Cos(angle) >= -Precision.eps) points.Add(center + radius * Math.Cos(angle) * u + radius * Math.Sin(angle) * v);
                }
                // Sorted by distance to origin, so the nearest point is element 0.
                return points.OrderBy(p => p | origin).ToArray();
            }
        }

        private struct CrossingScope
        {
            public GeoPoint2D crossingUv;

            public Vertex crossingVertex;

            public Face cylinderFace;

            public GeoPoint surfacePoint;
        }

        private struct CurveCommonState
        {
            public bool allowCornerExtension;

            public Face face;

            public double tolerance;
        }

        private struct CylinderBoundaryState
        {
            public GeoPoint approximateMiddle;
        }

        /// <summary>
        /// The edge being rounded, its cylinder face and surface, and the contact surface of the
        /// ball. The three sample-test scopes reach these through their `outer` field.
        /// </summary>
        private class CylinderCornerScope
        {
            public ISurface contactSurface;

            internal GeoPoint CornerPoint(Vertex vertex1, ref JointScope joint)
            {
                // the point of the ball at the joint centre in the radial direction of the cylinder at the vertex
                GeoVector radial = vertex1.Position - Geometry.DropPL(vertex1.Position, cylinder.Axis.Location, cylinder.Axis.Direction);
                // A vertex on the cylinder axis has no radial direction, and the joint centre
                // itself is returned.
                if (radial.IsNullVector()) return joint.jointCenter;
                // Setting Length rescales the radial vector to owner.radius without changing its
                // direction. The JointScope is only read here.
                radial.Length = owner.radius;
                return joint.jointCenter + radial;
            }

            public ICylinder cylinder;

            public Face cylinderFace;

            public Edge edge;

            /// <summary>
            /// The edge's own entry in owner.edges is skipped, so only other rounded edges count.
            /// </summary>
            internal bool IsCornerVertex(Vertex vertex1)
            {
                // another edge to be rounded ends at the vertex, so the rounded edges meet in a corner there
                return vertex1 != null && owner.edges.Any(e => e != edge && (e.Vertex1 == vertex1 || e.Vertex2 == vertex1));
            }

            public EdgeRoundingContext owner;

            /// <summary>
            /// The vertex position is projected onto the contact surface, and the distance is
            /// compared with the larger of 1000·eps and a millionth of owner.radius.
            /// </summary>
            internal bool TouchesContact(Vertex vertex)
            {
                return (contactSurface.PointAt(contactSurface.PositionOf(vertex.Position)) | vertex.Position) <= Math.Max(Precision.eps * 1000.0, owner.radius * 1E-06);
            }
        }

        private class CylinderLoopChamferSection
        {
            public CylindricalSurface Cylinder;

            public Face CylinderFace;

            public Face PlaneFace;

            public Edge SourceEdge;

            public double UMax;

            public double UMin;

            public double VBody;

            public double VCap;
        }

        /// <summary>
        /// An ordered pair of faces compared by reference, so (a, b) and (b, a) are different keys.
        /// A null face hashes to 0 and matches only a null in the same slot.
        /// </summary>
        private class DoubleFaceKey
        {
            public DoubleFaceKey(Face face1, Face face2)
            {
                this.face1 = face1;
                this.face2 = face2;
            }

            public override int GetHashCode()
            {
                // The hash is h1·31 + h2; the multiplication wraps on overflow, since C#
                // arithmetic is unchecked by default. Because it is computed from the public
                // fields, they must not change while the key is in a hashed collection.
                return (face1 == null ? 0 : face1.GetHashCode()) * 31 + (face2 == null ? 0 : face2.GetHashCode());
            }

            public override bool Equals(object obj)
            {
                DoubleFaceKey other = obj as DoubleFaceKey;
                return other != null && ReferenceEquals(face1, other.face1) && ReferenceEquals(face2, other.face2);
            }

            public Face face1;

            public Face face2;
        }

        private class EdgeCircleScope
        {
            public Ellipse candidate;

            /// <summary>
            /// Unlike the relative tolerance in MatchesAt, the bound here is a fixed absolute 1e-7.
            /// </summary>
            internal bool DeviatesAt(int index)
            {
                // the sample index/32 of the edge is farther than 1e-7 from the circle
                GeoPoint p = outer.edge.Curve3D.PointAt(index / 32.0);
                return (candidate.PointAt(candidate.PositionOf(p)) | p) > 1E-07;
            }

            public CylinderCornerScope outer;
        }

        internal class EdgeInfo
        {
            public Edge edge;

            public EdgeInfo(Edge edge)
            {
                this.edge = edge;
            }

            /// <summary>
            /// False unless set; the constructor sets only the edge.
            /// </summary>
            public bool isIntersection;
        }

        private struct EdgeItemScope
        {
            public KeyValuePair<Edge, Tuple<Face, Face>> item;
        }

        private struct EndPlaneCandidate
        {
            public PlaneSurface candidatePlane;
        }

        private struct EndpointWireState
        {
            public string label;
        }

        private struct ExactBoundaryContext
        {
            public ICurve exactBoundary;
        }

        private struct ExactContactScope
        {
            public Edge authoritativeRail;

            public ICurve authoritativeWorkingRail;

            public double bestAuthoritativeWorkingParameter;

            public Edge liveEdge;

            public Face oppositeSupport;

            public IxviToFilletStripeData stripe;

            public Face support;
        }

        private struct ExactSectionContext
        {
            public GeoVector commonDirection;

            public GeoVector commonNormal;

            public GeoPoint corner;

            public ISurface extrusion;

            public double radius;

            public GeoVector sectionNormal;

            public bool traceSection;

            public double vSection;
        }

        private class ExistingFilletChainContext
        {
            public List<IxviToFaceBoundarySplitRequest> boundarySplitRequests;

            public Face commonFace;

            public Dictionary<Edge, Edge> consumedSupportCloneEdges;

            public Dictionary<Face, Face> consumedSupportClones;

            public Dictionary<RalveLin.Vertex, RalveLin.Vertex> consumedSupportCloneVertices;

            public List<Face> endpointCapFaces;

            public Dictionary<Face, List<SimpleShape>> endpointCuts;

            public Dictionary<Face, List<SimpleShape>> endpointExtensions;

            public Dictionary<Face, Face> exactCurvedEndpointFaces;

            public HashSet<Face> facesToReplace;

            public double localPrecision;

            public Dictionary<IxviToAdaptiveFilletSection, Face> planarEndpointFaces;

            public double radius;

            public List<Face> rebuiltReplacementFaces;

            public Dictionary<Edge, List<IxviToAdaptiveFilletSection>> sectionsByEdge;

            public Shell toRound;

            public bool traceExistingChain;

            public double transitionConnectorDistance;
        }

        private struct FilletBossFailure
        {
            public GeoVector extrusion;

            public double localPrecision;

            public Face primaryFace;

            public Face secondaryFace;
        }

        private struct FilletCornerScope
        {
            public double endpointTolerance;

            public Edge firstSourceEdge;

            public Edge secondSourceEdge;

            public double tolerance;
        }

        private struct FixedTorusHypothesisState
        {
            public double precision;

            public Face supportFace;

            public ToroidalSurface torus;
        }

        private class GeometricTolerance
        {
            public double geometricTolerance;
        }

        private struct GuideScope
        {
            public double jointTolerance;

            public InterpolatedDualSurfaceCurve originalGuide;
        }

        private class IntersectionVertex
        {
            public Edge edge;

            public bool edgeIsOn1;

            public Face face;

            public bool isOnFaceBorder;

            public double uOnEdge;

            public Vertex v;
        }

        private struct JointScope
        {
            public GeoPoint jointCenter;
        }

        private struct LocalRoundContext
        {
            public GeoVector[] edgeDirections;

            public List<GeoPoint> farPoints;

            public double localPrecision;

            public double pointTolerance;

            public List<Face> primaryFaces;

            public double radius;

            public List<Face> secondaryFaces;

            public GeoPoint sphereCenter;

            public Shell toRound;

            public bool traceCorner;

            public double volumeCheckPrecision;
        }

        private struct LocalSupportTileState
        {
            public GeoPoint approximateMiddle;
        }

        /// <summary>
        /// Loops of a face keyed by their (unique) area: the outline edges and their 2D curves.
        /// </summary>
        private class LoopCollection : IEnumerable<KeyValuePair<double, Pair<List<Edge>, ICurve2D[]>>>
        {
            /// <summary>
            /// A SortedDictionary, so enumeration, Keys and Values run in ascending signed area,
            /// and loops with negative area come first.
            /// </summary>
            private readonly SortedDictionary<double, Pair<List<Edge>, ICurve2D[]>> loops = new SortedDictionary<double, Pair<List<Edge>, ICurve2D[]>>();

            public int Count
            {
                get { return loops.Count; }
            }

            public IEnumerable<double> Keys
            {
                get { return loops.Keys; }
            }

            public IEnumerable<Pair<List<Edge>, ICurve2D[]>> Values
            {
                get { return loops.Values; }
            }

            /// <summary>
            /// Adds the loop; an area that is already there is moved up by the smallest step, so no loop is lost.
            /// </summary>
            public void AddUnique(double area, Pair<List<Edge>, ICurve2D[]> loop)
            {
                while (loops.ContainsKey(area))
                {
                    // The step is 1e-15 of the area, or double.Epsilon when the area is 0. If 2.0
                    // is taken, the loop is stored at 2.0 + 2e-15, and the loop repeats while that
                    // key is also taken.
                    double next = area + Math.Max(Math.Abs(area) * 1e-15, double.Epsilon);
                    // If the step vanished in rounding, the area is scaled slightly and a tiny
                    // constant is added instead.
                    area = next == area ? area * (1.0 + 1e-12) + 1e-300 : next;
                }
                // After the loop the key is free, so Add does not throw for a duplicate area.
                loops.Add(area, loop);
            }

            public void AddUnique(List<Edge> outline, Face face)
            {
                // the outline with its curves on the face, keyed by their signed area
                ICurve2D[] curves = face.Get2DCurves(outline);
                // The face supplies the 2D curves of the outline edges, and their signed area
                // becomes the key.
                AddUnique(Border.SignedArea(curves), new Pair<List<Edge>, ICurve2D[]>(outline, curves));
            }

            public IEnumerator<KeyValuePair<double, Pair<List<Edge>, ICurve2D[]>>> GetEnumerator()
            {
                return loops.GetEnumerator();
            }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return loops.GetEnumerator();
            }
        }

        private struct MiddlePatchScope
        {
            public Face completed;

            public string exactFailure;
        }

        private struct NeighborSupportState
        {
            public ICurve firstPCurve;
        }

        private struct OpenBoundaryChainPocketContext
        {
            public Path chainPath;

            public Face commonPlaneFace;

            public double probe;
        }

        private struct OperationScope
        {
            public BRepOperation operation;
        }

        private struct OutlineEdgeScope
        {
            public Edge outlineEdge;
        }

        private struct PairedSegmentState
        {
            public ICurve globalCurve;

            public double maximumResidual1;

            public double maximumResidual2;

            public List<ICurve2D> segmentPCurves1;

            public List<ICurve2D> segmentPCurves2;

            public List<ICurve> segments;

            public double[] sharedParameters;
        }

        private struct PendingCapFilletContext
        {
            public Plane capPlane;

            public double geometryTolerance;

            public double originalCapArea;

            public Path path;

            public Face planeFace;

            public PlaneSurface planeSurface;

            public double radius;

            public Face[] sideFaces;

            public Shell toRound;

            public GeoVector wallDirection;

            public IEnumerable<Tuple<ICurve, ICurve>> wallEndCurves;

            public double wallEndTolerance;

            public double wallHeight;
        }

        private struct PendingCylindricalBossFilletContext
        {
            public Plane basePlane;

            public GeoVector bossDirection;

            public IEnumerable<Tuple<ICurve, ICurve>> bossEndCurves;

            public List<Face> bossEndFaces;

            public double bossEndTolerance;

            public double bossHeight;

            public int bossHoleIndex;

            public double geometryTolerance;

            public bool needsVariableBossSections;

            public Border[] originalHoles;

            public Path path;

            public Face planeFace;

            public PlaneSurface planeSurface;

            public double radius;

            public Face[] sideFaces;

            public Shell toRound;
        }

        private struct PlaneLinearLocalFilletContext
        {
            public Edge edgeToRound;

            public double filletRadius;

            public Face primaryFace;

            public Face secondaryFace;

            public Shell sourceShell;

            public bool traceLocal;
        }

        private struct PlaneLinearLocalFilletGeometry
        {
            public GeoPoint corner0;

            public GeoPoint corner1;

            public Face fullFillet;

            public ICurve fullPrimaryTangentCurve;

            public ICurve fullSecondaryTangentCurve;

            public double localPrecision;

            public double originalVolume;
        }

        private struct PlanePlaneEdgeContext
        {
            public Edge edge;

            public Action<string> trace;
        }

        private class PocketFilletArcContext
        {
            public GeoVector bossDirection;

            public GeoVector floorNormal;

            public double orientationSign;

            public Path path;

            public double radius;
        }

        private class PocketFilletToolContext
        {
            public Face floorFace;

            public GeoVector floorVoidDirection;

            public IEnumerable<Edge> orderedEdges;

            public Path path;

            public double radius;

            public bool selectedAllButOne;

            public double tangentDistance;

            public Shell toRound;
        }

        private class PocketFloorContext
        {
            public GeoVector bossDirection;

            public Path path;

            public Face planeFace;

            public GeoVector planeNormal;

            public PlaneSurface planeSurface;

            public double probeDistance;

            public double radius;

            public Shell toRound;
        }

        private struct RailPathScope
        {
            public double bestLength;

            public List<Tuple<Edge, bool>> bestPath;

            public Edge[] boundaryEdges;

            public double connectionTolerance;

            public List<Tuple<Edge, bool>> currentPath;

            public GeoPoint secondContact;

            public double sourceMatchTolerance;

            public Edge sourceRail;

            public HashSet<Edge> used;
        }

        private struct RailTrimContext
        {
            public Face currentReplacement;

            public Edge junctionRail;

            public Border outline;

            public ICurve2D railCurve;

            public IReadOnlyList<Edge> railsWhichMustRemain;

            public Face sourceSupport;
        }

        private struct ReconstructedIntersectionState
        {
            public bool commonCornerAtEnd;

            public bool commonCornerAtStart;

            public double commonParameter;

            public List<ICurve2D[]> loops;

            public bool otherCornerAtEnd;

            public bool otherCornerAtStart;

            public double otherParameter;
        }

        private struct RepairDirectionScope
        {
            public bool forward;
        }

        private struct RepairEdgeScope
        {
            public Edge repairEdge;
        }

        private struct RepairFaceScope
        {
            public Face repairFace;
        }

        private struct ReplacementScope
        {
            public Face currentReplacement;

            public Edge junctionRail;

            public SimpleShape outline;

            public ICurve2D railCurve;

            public List<Edge> railsWhichMustRemain;

            public Face sourceSupport;
        }

        private struct RolledVertexSourceContext
        {
            public Edge sourceShell;
        }

        private struct RollingBoundaryScope
        {
            public Face receivingFace;

            public Edge rollingBoundary;

            public double rollingBoundaryTolerance;
        }

        private struct RowShape
        {
            public int fixedIndex;

            public bool fixedU;
        }

        private struct RowState
        {
            public GeoPoint[,] repairedPoles;

            public double[,] repairedWeights;
        }

        private struct SectionScope
        {
            public Edge sectionAtStart;
        }

        private struct SelectedEdgeScope
        {
            public Edge selectedEdge;
        }

        private struct SewValues
        {
            public double tolerance;
        }

        private struct SinglePlanePlaneEdgeContext
        {
            public Edge edge;

            public GeoVector edgeDirection;
        }

        /// <summary>
        /// Solves points where the two offset surfaces meet in a plane across sourceEdge. The
        /// results go into a StationSet passed by ref, and every insert puts the centre, both uv
        /// values and the parameter at the same index of the four lists. That keeps the lists the
        /// same length and sorted by edge parameter.
        /// </summary>
        private class StationScope
        {
            internal bool CompleteStations(ref StationSet stations)
            {
                // fewer than 9 of the 17 stations were found: stations at the quarters of the cells are added
                // (seeded from the nearest found station) until there are 9
                for (int i = 0; i < 17 && stations.centers.Count > 0 && stations.centers.Count < 9; i++)
                {
                    foreach (double parameter in new[] { (i + 0.25) / 17.0, (i + 0.75) / 17.0 })
                    {
                        GeoVector direction = sourceEdge.Curve3D.DirectionAt(parameter);
                        // A null tangent gives no station plane, so that parameter is skipped.
                        if (stations.centers.Count >= 9 || direction.IsNullVector()) continue;
                        GeoPoint point = sourceEdge.Curve3D.PointAt(parameter);
                        List<double> parameters = stations.centerParameters;
                        int nearest = Enumerable.Range(0, parameters.Count).OrderBy(j => Math.Abs(parameters[j] - parameter)).First();
                        // The seed is the nearest station's centre moved by the same vector that
                        // separates the two edge points.
                        GeoPoint seed = stations.centers[nearest] + (point - sourceEdge.Curve3D.PointAt(parameters[nearest]));
                        if (!SolveStation(new Plane(point, direction), seed, ref stations, out GeoPoint center, out GeoPoint2D uvFirst, out GeoPoint2D uvSecond)) continue;
                        // The number of existing parameters below the new one is the index that
                        // keeps the lists ascending.
                        int at = parameters.Count(t => t < parameter);
                        stations.centers.Insert(at, center);
                        stations.uvOnFirst.Insert(at, uvFirst);
                        stations.uvOnSecond.Insert(at, uvSecond);
                        parameters.Insert(at, parameter);
                    }
                }
                // True only with at least 9 stations; an empty set returns false without any
                // attempt.
                return stations.centers.Count >= 9;
            }

            /// <summary>
            /// The point of both offset surfaces in the station plane, found from the seed; false if it is not within the
            /// residual tolerance.
            /// </summary>
            private bool SolveStation(Plane plane, GeoPoint seed, ref StationSet stations, out GeoPoint center, out GeoPoint2D uvFirst, out GeoPoint2D uvSecond)
            {
                PlaneSurface stationPlane = new PlaneSurface(plane);
                center = seed;
                uvFirst = offsetSurface1.PositionOf(seed);
                uvSecond = offsetSurface2.PositionOf(seed);
                GeoPoint2D uvPlane = stationPlane.PositionOf(seed);
                // Size of the search rectangle in the plane's own coordinates: 4·|signedOffset|,
                // but at least 1. An offset of 0.1 gives 1, and an offset of 2 gives 8.
                double extent = Math.Max(Math.Abs(signedOffset) * 4.0, 1.0);
                // First tries refining from the seed's uv values on all three surfaces.
                bool found = BRepOperation.RefineStationIntersection(offsetSurface1, offsetSurface2, stationPlane, ref center, ref uvFirst, ref uvSecond, ref uvPlane);
                if (!found)
                {
                    // The centre is reset because the failed refinement may have moved it. The
                    // Newton search then runs within the two search bounds of the set.
                    center = seed;
                    found = RalveLin.GeoObject.Surfaces.NewtonIntersect(offsetSurface1, stations.searchBounds1, offsetSurface2, stations.searchBounds2, stationPlane, new BoundingRect(GeoPoint2D.Origin, extent, extent), ref center, out uvFirst, out uvSecond, out uvPlane);
                }
                // The residual is the largest distance from the centre to its point on any of the
                // three surfaces; a search that found nothing gets double.MaxValue.
                double residual = found ? Math.Max(Math.Max(offsetSurface1.PointAt(uvFirst) | center, offsetSurface2.PointAt(uvSecond) | center), stationPlane.PointAt(uvPlane) | center) : double.MaxValue;
                return found && double.IsFinite(residual) && residual <= stations.residualTolerance;
            }

            public ISurface offsetSurface1;

            public ISurface offsetSurface2;

            public EdgeRoundingContext owner;

            public double signedOffset;

            internal bool SolveStationEndpoint(bool p0, ref StationSet stations)
            {
                // at the start (p0) or end vertex of the edge, where the next rounded edge joins smoothly: the station in
                // the plane of the joint is added before the first or after the last station
                Vertex vertex = (sourceEdge.Curve3D.StartPoint | sourceEdge.Vertex1.Position) <= (sourceEdge.Curve3D.StartPoint | sourceEdge.Vertex2.Position) == p0 ? sourceEdge.Vertex1 : sourceEdge.Vertex2;
                // Needs a station to seed from and a joint plane from the owner; otherwise nothing
                // is added.
                if (stations.centers.Count == 0 || !owner.TryGetStationPlane(sourceEdge, vertex, out Plane jointPlane)) return false;
                int nearest = p0 ? 0 : stations.centers.Count - 1;
                // Seeded from the first or last station, moved by the offset from that station's
                // edge point to the vertex.
                GeoPoint seed = stations.centers[nearest] + (vertex.Position - sourceEdge.Curve3D.PointAt(stations.centerParameters[nearest]));
                if (!SolveStation(jointPlane, seed, ref stations, out GeoPoint center, out GeoPoint2D uvFirst, out GeoPoint2D uvSecond)) return false;
                int at = p0 ? 0 : stations.centers.Count;
                stations.centers.Insert(at, center);
                stations.uvOnFirst.Insert(at, uvFirst);
                stations.uvOnSecond.Insert(at, uvSecond);
                // The parameter 0.0 or 1.0 keeps centerParameters ascending at both ends.
                stations.centerParameters.Insert(at, p0 ? 0.0 : 1.0);
                return true;
            }

            public Edge sourceEdge;
        }

        /// <summary>
        /// Four parallel lists indexed together and sorted by edge parameter, with the tolerance
        /// and uv bounds that SolveStation uses for every station.
        /// </summary>
        private struct StationSet
        {
            public List<double> centerParameters;

            public List<RalveLin.GeoPoint> centers;

            public double residualTolerance;

            public BoundingRect searchBounds1;

            public BoundingRect searchBounds2;

            public List<RalveLin.GeoPoint2D> uvOnFirst;

            public List<RalveLin.GeoPoint2D> uvOnSecond;
        }

        private struct SupportCandidateState
        {
            public int coreEnd;

            public double coreParameterEnd;

            public double coreParameterStart;

            public int coreStart;
        }

        private struct SupportCutContext
        {
            public Face supportFace;
        }

        private struct SupportPCurveState
        {
            public BoundingRect bounds1;

            public BoundingRect bounds2;

            public List<RalveLin.GeoPoint> points;

            public ICurve2D sameParameterOnFirst;

            public ICurve2D sameParameterOnSecond;

            public ISurface surface1;

            public ISurface surface2;

            public double tolerance;

            public bool trace;

            public List<GeoPoint2D> uvPoints1;

            public List<GeoPoint2D> uvPoints2;
        }

        private struct SweepGuideState
        {
            public ICurve sweepGuide;
        }

        private struct SweepNormalState
        {
            public GeoVector fixedNormal;
        }

        private struct SymmetricCornerScope
        {
            public ICurve firstJointCurve;

            public GeoPoint[] firstLiveContacts;

            public IxviToFilletStripeData firstStripe;

            public Face[] firstSupports;

            public ICurve[] middleConnectorCurves;

            public ICurve secondJointCurve;

            public GeoPoint[] secondLiveContacts;

            public IxviToFilletStripeData secondStripe;

            public Face[] secondSupports;
        }

        private struct TorusIsoState
        {
            public bool fixedU;

            public Face supportFace;

            public ToroidalSurface torus;

            public double varyingMaximum;

            public double varyingMinimum;
        }

        private struct TraceWatchScope
        {
            public System.Diagnostics.Stopwatch ixvitoTraceWatch;
        }

        private struct UpperTangentCurveState
        {
            public GeoVector[] endpointTangents;

            public Face existingCylinderFace;

            public GeoVector outward;

            public ICurve sourceUpper;

            public double transitionLength;

            public ICurve2D upperPCurve;
        }

        private class VertexConnectionSet
        {
            internal bool Contains(Edge edge, double precision)
            {
                // the edge connects two vertex positions that are connected in this set (in either direction)
                if (edge?.Vertex1 == null || edge.Vertex2 == null) return false;
                GeoPoint p1 = edge.Vertex1.Position, p2 = edge.Vertex2.Position;
                // Compares positions, not vertex objects, within precision and in either order, so
                // a stored pair (a, b) also matches an edge from b to a.
                return connections.Any(c => ((c.Item1 | p1) <= precision && (c.Item2 | p2) <= precision) || ((c.Item1 | p2) <= precision && (c.Item2 | p1) <= precision));
            }

            /// <summary>
            /// Position pairs, each meaning that the two places are joined.
            /// </summary>
            public List<Tuple<GeoPoint, GeoPoint>> connections = new List<Tuple<GeoPoint, GeoPoint>>();
        }
    }
}
