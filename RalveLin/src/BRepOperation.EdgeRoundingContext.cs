/*
 * Builds geometry for rounding edges at special joints. One routine makes a spherical corner patch
 * where a circular edge meets a cylinder of the rounding radius. Three predicates sort how a
 * rounded edge meets the next edge of the set at a shared vertex. The last samples the curve where
 * two offset surfaces meet, for use as a centre curve along an edge. The corner routine finds a
 * circular form of the edge, checks radius, corner vertices and offset side, then places the
 * sphere centre. The context state used includes radius and edges, and results are written into
 * the tangentialIntersectionEdges and solvedStationEndpoints maps.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class EdgeRoundingContext
        {
            /// <summary>
            /// Tries to replace the rounding at an edge that ends against a cylinder with one
            /// spherical patch; returns false, with center at the origin and sphericalFillet null,
            /// whenever a precondition or construction step fails. Both outputs are set only on
            /// success, apart from the collapsed-pair path, which sets center before later checks
            /// can still reject.
            /// </summary>
            internal bool TryCreateCylinderCornerFillet(Edge edge, RalveLin.GeoObject.ISurface contactSurface, RalveLin.GeoObject.Face cylinderFace, RalveLin.GeoObject.ICylinder cylinder, double signedOffset, out GeoPoint center, out RalveLin.GeoObject.Face sphericalFillet)
            {
                // The scope object carries the inputs into the helper predicates (DeviatesAt,
                // MatchesAt, IsCornerVertex and others), which read them through their outer or
                // owner reference.
                CylinderCornerScope scope = new CylinderCornerScope();
                scope.owner = this;
                scope.edge = edge;
                scope.contactSurface = contactSurface;
                scope.cylinderFace = cylinderFace;
                scope.cylinder = cylinder;
                center = GeoPoint.Origin;
                sphericalFillet = null;
                if (scope.edge == null || scope.contactSurface == null || scope.cylinderFace == null || scope.cylinder == null)
                {
                    return false;
                }
                // For a planar contact face the edge must be a true circle, either directly as its
                // 3D curve or recovered below; other contact surfaces skip that search.
                RalveLin.GeoObject.PlaneSurface contactPlane = scope.contactSurface as RalveLin.GeoObject.PlaneSurface;
                RalveLin.GeoObject.Ellipse circle = scope.edge.Curve3D as RalveLin.GeoObject.Ellipse;
                // When the 3D curve is not an ellipse, each adjacent face's 2D curve is lifted
                // back to 3D, since the lifted curve may be an exact circle. The 2D curve is
                // cloned so that Reverse below cannot change the edge's own parameter curve.
                if (contactPlane != null && circle == null)
                {
                    foreach (RalveLin.GeoObject.Face face in scope.edge.Faces)
                    {
                        EdgeCircleScope edgeCircle = new EdgeCircleScope();
                        edgeCircle.outer = scope;
                        RalveLin.GeoObject.ICurve curve = face.Surface.Make3dCurve(edgeCircle.outer.edge.Curve2D(face).Clone());
                        edgeCircle.candidate = curve as RalveLin.GeoObject.Ellipse;
                        if (edgeCircle.candidate != null && edgeCircle.candidate.IsCircle)
                        {
                            // The lifted circle is reversed when its start lies nearer the edge's
                            // end than its start, so both curves run the same way before their
                            // ends are compared.
                            if ((edgeCircle.candidate.StartPoint | edgeCircle.outer.edge.Curve3D.EndPoint) < (edgeCircle.candidate.StartPoint | edgeCircle.outer.edge.Curve3D.StartPoint))
                            {
                                edgeCircle.candidate.Reverse();
                            }
                            // The candidate is accepted only if both ends lie within 1E-07 of the
                            // edge's ends and DeviatesAt is false for each of the 33 sample
                            // indices 0 to 32.
                            if (!((edgeCircle.candidate.StartPoint | edgeCircle.outer.edge.Curve3D.StartPoint) > 1E-07) && !((edgeCircle.candidate.EndPoint | edgeCircle.outer.edge.Curve3D.EndPoint) > 1E-07) && !Enumerable.Any(Enumerable.Range(0, 33), new Func<int, bool>(edgeCircle.DeviatesAt)))
                            {
                                circle = edgeCircle.candidate;
                                break;
                            }
                        }
                    }
                    // Last resort: when the contact plane is normal to the cylinder axis (either
                    // sense), an arc of the cylinder radius is built around the point where the
                    // axis pierces the plane.
                    if (circle == null && Precision.SameDirection(contactPlane.GetNormal(GeoPoint2D.Origin), scope.cylinder.Axis.Direction, false))
                    {
                        AxisCircleScope axisCircle = new AxisCircleScope();
                        axisCircle.outer = scope;
                        axisCircle.circleCenter = contactPlane.Plane.Intersect(axisCircle.outer.cylinder.Axis.Location, axisCircle.outer.cylinder.Axis.Direction);
                        // The local frame's x axis points from the circle centre to the edge
                        // start, so the arc begins at angle 0 on the start point; y completes a
                        // right-handed frame about the axis.
                        axisCircle.cx = (axisCircle.outer.edge.Curve3D.StartPoint - axisCircle.circleCenter).Normalized;
                        axisCircle.cy = axisCircle.outer.cylinder.Axis.Direction.Normalized ^ axisCircle.cx;
                        double sweep = axisCircle.AngleOf(axisCircle.outer.edge.Curve3D.EndPoint);
                        // If the midpoint lies at a larger angle than the end, the arc must run
                        // the other way round, so 2π is subtracted. For example, end at 1.5 rad
                        // and middle at 4.0 rad give a sweep of 1.5 − 2π ≈ −4.78.
                        if (axisCircle.AngleOf(axisCircle.outer.edge.Curve3D.PointAt(0.5)) > sweep)
                        {
                            sweep -= 6.2831853071795862;
                        }
                        axisCircle.candidate = RalveLin.GeoObject.Ellipse.Construct();
                        axisCircle.candidate.SetArcPlaneCenterRadiusAngles(new Plane(axisCircle.circleCenter, axisCircle.cx, axisCircle.cy), axisCircle.circleCenter, axisCircle.outer.cylinder.Radius, 0.0, sweep);
                        // The built arc is kept only if MatchesAt holds for all 33 sample indices.
                        if (Enumerable.All(Enumerable.Range(0, 33), new Func<int, bool>(axisCircle.MatchesAt)))
                        {
                            circle = axisCircle.candidate;
                        }
                    }
                }
                // A planar contact needs a confirmed circle. A non-planar contact is only handled
                // for cylindrical or toroidal contact surfaces.
                if (contactPlane != null)
                {
                    if (circle == null || !circle.IsCircle)
                    {
                        return false;
                    }
                }
                else if (!(scope.contactSurface is RalveLin.GeoObject.ICylinder) && !(scope.contactSurface is RalveLin.GeoObject.ToroidalSurface))
                {
                    return false;
                }
                // The cylinder must have the rounding radius, within max(eps·1000, radius·1E-06).
                // For radius 5 the relative term is 5E-06, so 5.00001 would be rejected unless
                // eps·1000 is larger.
                if (Math.Abs(scope.cylinder.Radius - radius) > Math.Max(Precision.eps * 1000.0, radius * 1E-06))
                {
                    return false;
                }
                // Both edge vertices must pass the scope's corner-vertex test before any geometry
                // is built.
                if (!scope.IsCornerVertex(scope.edge.Vertex1) || !scope.IsCornerVertex(scope.edge.Vertex2))
                {
                    return false;
                }
                try
                {
                    // The radial direction from the axis to the edge midpoint is compared with the
                    // cylinder face normal there. The product with signedOffset must be negative:
                    // an outward normal (dot +1) needs a negative offset, and an inward one (dot
                    // −1) needs a positive offset.
                    GeoPoint middle = scope.edge.Curve3D.PointAt(0.5);
                    GeoPoint axisFoot = Geometry.DropPL(middle, scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction);
                    GeoVector radial = middle - axisFoot;
                    GeoVector cylinderNormal = scope.cylinderFace.Surface.GetNormal(scope.cylinderFace.Surface.PositionOf(middle));
                    if (radial.IsNullVector() || cylinderNormal.IsNullVector())
                    {
                        return false;
                    }
                    radial.Norm();
                    cylinderNormal.Norm();
                    if (signedOffset * (radial * cylinderNormal) >= 0.0)
                    {
                        return false;
                    }
                    // A null offset surface sends control to the collapsed-pair path, which finds
                    // the centre from the edge pair and returns from inside the branch.
                    RalveLin.GeoObject.ISurface offsetSurface = scope.contactSurface.GetOffsetSurface(signedOffset);
                    GeoPoint basePoint;
                    GeoVector contactNormal;
                    GeoPoint sphereCenter;
                    GeoVector toStart, toEnd;
                    GeoPoint contactPoint, startPoint, endPoint;
                    RalveLin.GeoObject.ICurve spine;
                    if (offsetSurface == null)
                    {
                        // The helper supplies the joint centre. The contact point then lies one
                        // offset back along the contact normal, taken at whichever edge vertex
                        // TouchesContact accepts first.
                        if (!TangentTorusFilletStations.CollapsedPairCenter(scope.edge, signedOffset, out center))
                        {
                            return false;
                        }
                        JointScope joint;
                        joint.jointCenter = center;
                        Vertex contactVertex = Enumerable.FirstOrDefault(new Vertex[]
                        {
                            scope.edge.Vertex1,
                            scope.edge.Vertex2
                        }, new Func<Vertex, bool>(scope.TouchesContact));
                        if (contactVertex == null)
                        {
                            return false;
                        }
                        GeoPoint jointContact = joint.jointCenter - signedOffset * scope.contactSurface.GetNormal(scope.contactSurface.PositionOf(contactVertex.Position)).Normalized;
                        // Corner points for both vertices come from the scope's CornerPoint, and
                        // the joint struct is passed by ref so those calls share the same centre.
                        // No spine curve is passed on this path.
                        if (!TryCreateSphericalFillet(scope.contactSurface, scope.cylinderFace, joint.jointCenter, jointContact, scope.CornerPoint(scope.edge.Vertex1, ref joint), scope.CornerPoint(scope.edge.Vertex2, ref joint), null, out sphericalFillet))
                        {
                            return false;
                        }
                        // After the patch is built, each of its boundaries that lies on the
                        // contact surface is rebuilt as a tangential edge against the face across
                        // the source edge from the cylinder.
                        RalveLin.GeoObject.Face otherFace = scope.edge.OtherFace(scope.cylinderFace);
                        RalveLin.GeoObject.Face fillet = sphericalFillet;
                        Edge[] boundaries = Extensions.ToArray<Edge>(fillet.AllEdges);
                        for (int index = 0; index < boundaries.Length; index++)
                        {
                            BoundaryScope boundaryScope = new BoundaryScope();
                            boundaryScope.outer = scope;
                            boundaryScope.boundary = boundaries[index];
                            // A boundary qualifies when all 17 samples pass OnContactSurfaceAt;
                            // its replacement curve is the projection of the boundary onto the
                            // contact surface.
                            if (boundaryScope.boundary.Curve3D != null && Enumerable.All(Enumerable.Range(0, 17), new Func<int, bool>(boundaryScope.OnContactSurfaceAt)))
                            {
                                Edge newEdge;
                                bool sameDirection;
                                RalveLin.GeoObject.IGeoObject curveObject;
                                string message;
                                if (!TryCreateTangentialEdge(boundaryScope.boundary, fillet, otherFace, boundaryScope.outer.contactSurface.GetProjectedCurve(boundaryScope.boundary.Curve3D, 0.0), 1E-07, out newEdge, out message, false, null))
                                {
                                    return false;
                                }
                                // The new edge counts as running the same way when the old start
                                // is nearer its Vertex1 than its Vertex2; that flag tells
                                // ReplaceEdgeKnownDirection how to orient the swap.
                                sameDirection = (boundaryScope.boundary.Vertex1.Position | newEdge.Vertex1.Position) < (boundaryScope.boundary.Vertex1.Position | newEdge.Vertex2.Position);
                                if (!fillet.ReplaceEdgeKnownDirection(boundaryScope.boundary, newEdge, sameDirection, true, 1E-07, true, null, true))
                                {
                                    return false;
                                }
                                // The replacement edge is recorded with the face pair it joins,
                                // and its curve object is tagged in UserData under both keys so
                                // later steps can recognise it.
                                tangentialIntersectionEdges[newEdge] = Tuple.Create<RalveLin.GeoObject.Face, RalveLin.GeoObject.Face>(otherFace, fillet);
                                curveObject = newEdge.Curve3D as RalveLin.GeoObject.IGeoObject;
                                if (curveObject != null)
                                {
                                    curveObject.UserData[IxviToPhysicalCurvedJunctionRailKey] = true;
                                    curveObject.UserData["IxviTo.RoundEdges.DiscardSmallerSupportSide"] = true;
                                }
                            }
                        }
                        return true;
                    }
                    // Planar case: the sphere centre is where the offset plane meets the cylinder
                    // axis. basePoint is where the contact plane meets it, so centre minus
                    // basePoint is the shift later applied to the circle to form the spine.
                    if (contactPlane != null)
                    {
                        center = ((RalveLin.GeoObject.PlaneSurface)offsetSurface).Plane.Intersect(scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction);
                        basePoint = contactPlane.Plane.Intersect(scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction);
                        contactNormal = contactPlane.GetNormal(contactPlane.PositionOf(scope.edge.Curve3D.PointAt(0.5)));
                    }
                    else
                    {
                        // Non-planar case: candidate centres first come from edge vertices whose
                        // cylinder and contact normals agree to within 1E-10. A vertex counts when
                        // moving it one offset along the cylinder normal lands on both the axis
                        // and the offset surface, each within eps.
                        GeoPoint2D[] axisHits = offsetSurface.GetLineIntersection(scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction);
                        List<GeoPoint> candidates = new List<GeoPoint>();
                        foreach (Vertex vertex in new Vertex[]
                        {
                            scope.edge.Vertex1,
                            scope.edge.Vertex2
                        })
                        {
                            GeoPoint position = vertex.Position;
                            GeoVector cylinderNormalAtVertex = scope.cylinderFace.Surface.GetNormal(scope.cylinderFace.Surface.PositionOf(position)).Normalized;
                            GeoVector contactNormalAtVertex = scope.contactSurface.GetNormal(scope.contactSurface.PositionOf(position)).Normalized;
                            GeoPoint offsetPoint = position + signedOffset * cylinderNormalAtVertex;
                            if (cylinderNormalAtVertex * contactNormalAtVertex > 0.9999999999 && Geometry.DistPL(offsetPoint, scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction) < Precision.eps && offsetSurface.GetDistance(offsetPoint) < Precision.eps)
                            {
                                candidates.Add(offsetPoint);
                            }
                        }
                        // Without such a vertex, every point where the axis meets the offset
                        // surface becomes a candidate. The one nearest the edge midpoint is chosen
                        // as centre.
                        if (candidates.Count == 0 && axisHits != null)
                        {
                            candidates.AddRange(Enumerable.Select<GeoPoint2D, GeoPoint>(axisHits, new Func<GeoPoint2D, GeoPoint>(offsetSurface.PointAt)));
                        }
                        if (candidates.Count == 0)
                        {
                            return false;
                        }
                        GeoPoint sourceMiddle = scope.edge.Curve3D.PointAt(0.5);
                        center = Enumerable.First(Enumerable.OrderBy(candidates, delegate(GeoPoint point)
                        {
                            return point | sourceMiddle;
                        }));
                        // Here basePoint is the midpoint's foot on the axis, and the contact
                        // normal is sampled at the chosen centre instead of at the edge.
                        basePoint = Geometry.DropPL(sourceMiddle, scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction);
                        contactNormal = scope.contactSurface.GetNormal(scope.contactSurface.PositionOf(center));
                    }
                    sphereCenter = center;
                    if (contactNormal.IsNullVector())
                    {
                        return false;
                    }
                    contactNormal.Norm();
                    // The vectors from axis to vertices give the directions of the patch's start
                    // and end points. For a plane they share the plane's axis point; otherwise
                    // each vertex is measured from its own foot on the axis.
                    toStart = scope.edge.Vertex1.Position - basePoint;
                    toEnd = scope.edge.Vertex2.Position - basePoint;
                    if (contactPlane == null)
                    {
                        toStart = scope.edge.Vertex1.Position - Geometry.DropPL(scope.edge.Vertex1.Position, scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction);
                        toEnd = scope.edge.Vertex2.Position - Geometry.DropPL(scope.edge.Vertex2.Position, scope.cylinder.Axis.Location, scope.cylinder.Axis.Direction);
                    }
                    if (toStart.IsNullVector() || toEnd.IsNullVector())
                    {
                        return false;
                    }
                    // Both vectors are scaled to the rounding radius, so the start and end points
                    // lie on a sphere of that radius about the centre.
                    toStart.Length = radius;
                    toEnd.Length = radius;
                    // The contact point is one offset back from the centre along the contact
                    // normal. It must project onto the contact surface within the same tolerance
                    // used for the radius check.
                    contactPoint = sphereCenter - signedOffset * contactNormal;
                    if ((contactPoint | scope.contactSurface.PointAt(scope.contactSurface.PositionOf(contactPoint))) > Math.Max(Precision.eps * 1000.0, radius * 1E-06))
                    {
                        return false;
                    }
                    startPoint = sphereCenter + toStart;
                    endPoint = sphereCenter + toEnd;
                    // Only the planar case has a spine: the found circle moved from the contact
                    // plane up to the centre's height. Cylindrical and toroidal contacts pass
                    // null.
                    spine = contactPlane != null ? circle.CloneModified(ModOp.Translate(sphereCenter - basePoint)) : null;
                    return TryCreateSphericalFillet(scope.contactSurface, scope.cylinderFace, sphereCenter, contactPoint, startPoint, endPoint, spine, out sphericalFillet);
                }
                catch (Exception)
                {
                    center = GeoPoint.Origin;
                    sphericalFillet = null;
                    return false;
                }
            }

            /// <summary>
            /// Looks for the plane through a smooth joint where source meets the next edge of the
            /// set at vertex. On success the plane holds the boundaries of both source faces
            /// against the next edge's faces, and its normal is parallel to the source tangent
            /// there.
            /// </summary>
            internal bool TryGetStationPlane(Edge source, Vertex vertex, out Plane stationPlane)
            {
                stationPlane = Plane.XYPlane;
                // The next edge is the first other edge in edges that ends at vertex; with more
                // than two such edges only the first found is used.
                Edge next = Enumerable.FirstOrDefault(edges, delegate(Edge e)
                {
                    return e != source && (e.Vertex1 == vertex || e.Vertex2 == vertex);
                });
                if (next == null || !IsSmoothJoint(source, vertex))
                {
                    return false;
                }
                RalveLin.GeoObject.Face[] sourceFaces = new RalveLin.GeoObject.Face[]
                {
                    source.PrimaryFace,
                    source.SecondaryFace
                };
                RalveLin.GeoObject.Face[] nextFaces = new RalveLin.GeoObject.Face[]
                {
                    next.PrimaryFace,
                    next.SecondaryFace
                };
                // Neither source face may be null or shared with the next edge. A shared face
                // would make the joint a plain continuation, with no crossing boundary to fit
                // through.
                if (Enumerable.Any(sourceFaces, (RalveLin.GeoObject.Face f) => f == null || Enumerable.Contains(nextFaces, f)))
                {
                    return false;
                }
                // The tangent is taken at the end of source that touches vertex: parameter 0 for
                // Vertex1 and 1 otherwise.
                GeoVector direction = source.Curve3D.DirectionAt(source.Vertex1 == vertex ? 0.0 : 1.0);
                if (direction.IsNullVector())
                {
                    return false;
                }
                direction.Norm();
                List<GeoPoint> points = new List<GeoPoint>();
                double maxDistance;
                bool isLinear;
                foreach (RalveLin.GeoObject.Face face in sourceFaces)
                {
                    // For each source face the boundary is its edge at vertex whose other side is
                    // one of the next edge's faces. The two faces must meet tangentially there,
                    // with unit normals agreeing to 1E-07.
                    Edge boundary = Enumerable.FirstOrDefault(face.Edges, (Edge e) => (e.Vertex1 == vertex || e.Vertex2 == vertex) && (Enumerable.Contains(nextFaces, e.PrimaryFace) || Enumerable.Contains(nextFaces, e.SecondaryFace)));
                    if (boundary?.Curve3D == null)
                    {
                        return false;
                    }
                    RalveLin.GeoObject.Face neighbour = boundary.PrimaryFace == face ? boundary.SecondaryFace : boundary.PrimaryFace;
                    GeoVector normal = face.Surface.GetNormal(face.Surface.PositionOf(vertex.Position));
                    GeoVector neighbourNormal = neighbour.Surface.GetNormal(neighbour.Surface.PositionOf(vertex.Position));
                    if (normal.IsNullVector() || neighbourNormal.IsNullVector() || normal.Normalized * neighbourNormal.Normalized < 0.9999999)
                    {
                        return false;
                    }
                    // Nine evenly spaced points (parameters 0, 0.125, … 1) are taken from each
                    // boundary, so the plane is fitted to 18 points.
                    for (int i = 0; i <= 8; i++)
                    {
                        points.Add(boundary.Curve3D.PointAt(i / 8.0));
                    }
                }
                // The fit is accepted only if the points are not collinear, deviate at most 10·eps
                // from the plane, and the plane normal is within about 0.08° of the source tangent
                // in either sense.
                stationPlane = Plane.FromPoints(points.ToArray(), out maxDistance, out isLinear);
                return !isLinear && maxDistance <= Precision.eps * 10.0 && Math.Abs(stationPlane.Normal * direction) >= 0.999999;
            }

            /// <summary>
            /// Decides whether the joint at vertex turns a wall corner. It needs a smooth joint and
            /// a next edge in the set. One face of source must carry a fillet surface and also
            /// border the next edge. The two faces opposite it, the walls, must differ and meet
            /// each other along a further edge at the same vertex.
            /// </summary>
            internal bool IsWallCornerJoint(Edge source, Vertex vertex)
            {
                if (!IsSmoothJoint(source, vertex))
                {
                    return false;
                }
                Edge next = Enumerable.FirstOrDefault(edges, delegate(Edge e)
                {
                    return e != source && (e.Vertex1 == vertex || e.Vertex2 == vertex);
                });
                if (next == null)
                {
                    return false;
                }
                foreach (RalveLin.GeoObject.Face face in new RalveLin.GeoObject.Face[]
                {
                    source.PrimaryFace,
                    source.SecondaryFace
                })
                {
                    // Only a face for which FindFilletSurface returns a surface and that both
                    // edges share is used as the pivot. The walls are taken as the faces across
                    // each edge from it.
                    if (BRepOperation.FindFilletSurface(face) != null && (face == next.PrimaryFace || face == next.SecondaryFace))
                    {
                        RalveLin.GeoObject.Face wall = source.OtherFace(face);
                        RalveLin.GeoObject.Face nextWall = next.OtherFace(face);
                        // The wall connection is searched among the edges of the source wall only,
                        // and source itself is excluded so the rounded edge is not mistaken for
                        // the link.
                        if (wall != nextWall && wall != null && nextWall != null && Enumerable.Any(wall.Edges, (Edge e) => e != source && e.OtherFace(wall) == nextWall && (e.Vertex1 == vertex || e.Vertex2 == vertex)))
                        {
                            return true;
                        }
                    }
                }
                return false;
            }

            /// <summary>
            /// Reports whether source and the next edge meet tangentially at vertex. The
            /// torus-station joint test is tried first with the negated radius. Failing that, the
            /// faces opposite their shared face must be planes or cylinders whose normals coincide
            /// at the vertex.
            /// </summary>
            internal bool IsTangentJoint(Edge source, Vertex vertex)
            {
                GeoPoint jointCenter;
                if (TangentTorusFilletStations.Joint(source, vertex, edges, -radius, out jointCenter))
                {
                    return true;
                }
                Edge next = Enumerable.FirstOrDefault(edges, delegate(Edge e)
                {
                    return e != source && (e.Vertex1 == vertex || e.Vertex2 == vertex);
                });
                if (next == null)
                {
                    return false;
                }
                // The shared face is the first face of source that also belongs to next. Without
                // one the joint cannot be judged here and false is returned.
                RalveLin.GeoObject.Face sharedFace = Enumerable.FirstOrDefault(source.Faces, (RalveLin.GeoObject.Face f) => Enumerable.Contains(next.Faces, f));
                if (sharedFace == null)
                {
                    return false;
                }
                RalveLin.GeoObject.Face first = source.OtherFace(sharedFace);
                RalveLin.GeoObject.Face second = next.OtherFace(sharedFace);
                if (first == null || second == null || (!(first.Surface is RalveLin.GeoObject.PlaneSurface) && !(first.Surface is RalveLin.GeoObject.CylindricalSurface) || !(second.Surface is RalveLin.GeoObject.PlaneSurface) && !(second.Surface is RalveLin.GeoObject.CylindricalSurface)))
                {
                    return false;
                }
                // When IsCoplanarJoint fails, the edge that separates the two opposite faces at
                // vertex is checked at five points (parameters 0 to 1 in steps of 0.25). Each
                // point must lie within 1E-06 of both surfaces, and the surface normals there must
                // agree to 1E-10.
                if (!IsCoplanarJoint(source, vertex))
                {
                    Edge edge = Enumerable.FirstOrDefault(first.AllEdges, (Edge e) => e.OtherFace(first) == second && (e.Vertex1 == vertex || e.Vertex2 == vertex));
                    if (edge?.Curve3D == null)
                    {
                        return false;
                    }
                    for (int i = 0; i <= 4; i++)
                    {
                        GeoPoint point = edge.Curve3D.PointAt(i / 4.0);
                        if (first.Surface.GetDistance(point) > 1E-06 || second.Surface.GetDistance(point) > 1E-06 || first.Surface.GetNormal(first.Surface.PositionOf(point)).Normalized * second.Surface.GetNormal(second.Surface.PositionOf(point)).Normalized < 0.9999999999)
                        {
                            return false;
                        }
                    }
                }
                // The final test repeats the normal agreement at the vertex itself; a degenerate
                // normal on either side means false.
                GeoVector normal = first.Surface.GetNormal(first.Surface.PositionOf(vertex.Position));
                GeoVector normal2 = second.Surface.GetNormal(second.Surface.PositionOf(vertex.Position));
                return !normal.IsNullVector() && !normal2.IsNullVector() && normal.Normalized * normal2.Normalized > 0.9999999999;
            }

            /// <summary>
            /// Samples the curve where the two offset surfaces meet, using one plane normal to the
            /// source edge at each of 17 interior parameters. It trims the samples to any solved
            /// end joints and returns an interpolated curve through the accepted centres. Null
            /// means too few usable stations, a failed residual check or an exception.
            /// </summary>
            internal RalveLin.GeoObject.ICurve ComputeStationOffsetCurve(Edge sourceEdge, RalveLin.GeoObject.ISurface offsetSurface1, BoundingRect bounds1, RalveLin.GeoObject.ISurface offsetSurface2, BoundingRect bounds2, double signedOffset)
            {
                StationScope scope = new StationScope();
                scope.owner = this;
                scope.offsetSurface1 = offsetSurface1;
                scope.offsetSurface2 = offsetSurface2;
                scope.sourceEdge = sourceEdge;
                scope.signedOffset = signedOffset;
                if (scope.sourceEdge?.Curve3D == null || scope.sourceEdge.PrimaryFace?.Surface == null || scope.sourceEdge.SecondaryFace?.Surface == null || scope.offsetSurface1 == null || scope.offsetSurface2 == null)
                {
                    return null;
                }
                StationSet stations = default;
                try
                {
                    stations.searchBounds1 = bounds1;
                    stations.searchBounds2 = bounds2;
                    // Each search box is widened by 5% of its size, at least 0.001, unless it is
                    // infinite. For example, size 10 gives a margin of 0.5.
                    double margin1 = Math.Max(stations.searchBounds1.Size * 0.05, 0.001);
                    double margin2 = Math.Max(stations.searchBounds2.Size * 0.05, 0.001);
                    if (!stations.searchBounds1.IsInfinite)
                    {
                        stations.searchBounds1.Inflate(margin1);
                    }
                    if (!stations.searchBounds2.IsInfinite)
                    {
                        stations.searchBounds2.Inflate(margin2);
                    }
                    stations.centers = new List<GeoPoint>(17);
                    stations.uvOnFirst = new List<GeoPoint2D>(17);
                    stations.uvOnSecond = new List<GeoPoint2D>(17);
                    stations.centerParameters = new List<double>(17);
                    GeoPoint previousPoint = GeoPoint.Origin;
                    int failures = 0;
                    // Residual tolerance is |offset|·1E-05 or eps·1000, whichever is larger. For
                    // an offset of 2 the relative term is 2E-05.
                    stations.residualTolerance = Math.Max(Math.Abs(scope.signedOffset) * 1E-05, Precision.eps * 1000.0);
                    for (int i = 0; i < 17; i++)
                    {
                        // Stations sit at the midpoints of 17 equal parameter slices, from about
                        // 0.0294 to 0.9706, so no station falls on an edge end.
                        double parameter = (i + 0.5) / 17.0;
                        GeoPoint point = scope.sourceEdge.Curve3D.PointAt(parameter);
                        GeoVector direction = scope.sourceEdge.Curve3D.DirectionAt(parameter);
                        // A zero tangent is replaced by a central difference over ±0.0001 in
                        // parameter, clamped to [0,1]. If that is also zero the edge is degenerate
                        // and the routine gives up.
                        if (direction.IsNullVector())
                        {
                            double before = Math.Max(0.0, parameter - 0.0001);
                            double after = Math.Min(1.0, parameter + 0.0001);
                            direction = scope.sourceEdge.Curve3D.PointAt(after) - scope.sourceEdge.Curve3D.PointAt(before);
                        }
                        if (direction.IsNullVector())
                        {
                            return null;
                        }
                        direction.Norm();
                        RalveLin.Curve2D.ICurve2D curveOnPrimary = scope.sourceEdge.Curve2D(scope.sourceEdge.PrimaryFace);
                        RalveLin.Curve2D.ICurve2D curveOnSecondary = scope.sourceEdge.Curve2D(scope.sourceEdge.SecondaryFace);
                        // The surface positions come from the edge's 2D curves when present. The
                        // parameter is mirrored (1 − t) when the edge runs backwards on that face;
                        // otherwise the 3D point is projected onto the surface.
                        GeoPoint2D uvPrimary = curveOnPrimary != null ? curveOnPrimary.PointAt(scope.sourceEdge.Forward(scope.sourceEdge.PrimaryFace) ? parameter : (1.0 - parameter)) : scope.sourceEdge.PrimaryFace.Surface.PositionOf(point);
                        GeoPoint2D uvSecondary = curveOnSecondary != null ? curveOnSecondary.PointAt(scope.sourceEdge.Forward(scope.sourceEdge.SecondaryFace) ? parameter : (1.0 - parameter)) : scope.sourceEdge.SecondaryFace.Surface.PositionOf(point);
                        GeoVector primaryNormal = scope.sourceEdge.PrimaryFace.Surface.GetNormal(uvPrimary);
                        GeoVector secondaryNormal = scope.sourceEdge.SecondaryFace.Surface.GetNormal(uvSecondary);
                        if (primaryNormal.IsNullVector() || secondaryNormal.IsNullVector())
                        {
                            return null;
                        }
                        primaryNormal.Norm();
                        secondaryNormal.Norm();
                        double cosine = primaryNormal * secondaryNormal;
                        // Normals that are almost opposite (cosine ≤ −0.999999) make the seed
                        // formula below blow up, so the edge is rejected.
                        if (cosine <= -0.999999)
                        {
                            return null;
                        }
                        // The seed is the point at signed distance d from both tangent planes:
                        // moving t along n1+n2 changes the distance along n1 by t(1+cos). For
                        // perpendicular normals (cos 0), p + d(n1+n2) lies d away from each plane.
                        GeoPoint estimate = point + scope.signedOffset / (1.0 + cosine) * (primaryNormal + secondaryNormal);
                        RalveLin.GeoObject.PlaneSurface stationPlane = new RalveLin.GeoObject.PlaneSurface(new Plane(point, direction));
                        // The station plane's search box has side max(4·|offset|, 10% of edge
                        // length), but never below 1.
                        double extent = Math.Max(Math.Abs(scope.signedOffset) * 4.0, scope.sourceEdge.Curve3D.Length * 0.1);
                        BoundingRect planeBounds = new BoundingRect(GeoPoint2D.Origin, Math.Max(extent, 1.0), Math.Max(extent, 1.0));
                        // After the first station, the seed is the last accepted centre shifted by
                        // the distance the edge point moved. This follows the curve better than
                        // the seed formula on curved faces.
                        GeoPoint center = stations.centers.Count > 0 ? stations.centers[stations.centers.Count - 1] + (point - previousPoint) : estimate;
                        GeoPoint2D uvFirst = uvPrimary;
                        GeoPoint2D uvSecond = uvSecondary;
                        GeoPoint2D uvPlane = stationPlane.PositionOf(center);
                        // A local refinement is tried first and a bounded Newton solve second. A
                        // solve whose result strays beyond the residual tolerance from any of the
                        // three surfaces is retried once from the formula seed.
                        bool found = BRepOperation.RefineStationIntersection(scope.offsetSurface1, scope.offsetSurface2, stationPlane, ref center, ref uvFirst, ref uvSecond, ref uvPlane);
                        if (!found)
                        {
                            found = RalveLin.GeoObject.Surfaces.NewtonIntersect(scope.offsetSurface1, stations.searchBounds1, scope.offsetSurface2, stations.searchBounds2, stationPlane, planeBounds, ref center, out uvFirst, out uvSecond, out uvPlane);
                        }
                        double residual = found ? Math.Max(Math.Max(scope.offsetSurface1.PointAt(uvFirst) | center, scope.offsetSurface2.PointAt(uvSecond) | center), stationPlane.PointAt(uvPlane) | center) : double.MaxValue;
                        if (!found || !double.IsFinite(residual) || residual > stations.residualTolerance)
                        {
                            if (stations.centers.Count > 0)
                            {
                                center = estimate;
                                found = RalveLin.GeoObject.Surfaces.NewtonIntersect(scope.offsetSurface1, stations.searchBounds1, scope.offsetSurface2, stations.searchBounds2, stationPlane, planeBounds, ref center, out uvFirst, out uvSecond, out uvPlane);
                                residual = found ? Math.Max(Math.Max(scope.offsetSurface1.PointAt(uvFirst) | center, scope.offsetSurface2.PointAt(uvSecond) | center), stationPlane.PointAt(uvPlane) | center) : double.MaxValue;
                            }
                        }
                        if (!found)
                        {
                            LogRoundEdges("station offset intersection failed index=" + i.ToString());
                            // Up to four failed stations are skipped in total. Beyond that, a
                            // failed solve is still skipped when either face is a
                            // RollingBallFilletSurface or an offset of one; any other failure ends
                            // the routine.
                            if (++failures <= 4 || scope.sourceEdge.PrimaryFace.Surface is RollingBallFilletSurface || scope.sourceEdge.SecondaryFace.Surface is RollingBallFilletSurface)
                            {
                                continue;
                            }
                            RalveLin.GeoObject.OffsetSurface primaryOffset = scope.sourceEdge.PrimaryFace.Surface as RalveLin.GeoObject.OffsetSurface;
                            if (primaryOffset != null && primaryOffset.BaseSurface is RollingBallFilletSurface)
                            {
                                continue;
                            }
                            RalveLin.GeoObject.OffsetSurface secondaryOffset = scope.sourceEdge.SecondaryFace.Surface as RalveLin.GeoObject.OffsetSurface;
                            if (secondaryOffset != null && secondaryOffset.BaseSurface is RollingBallFilletSurface)
                            {
                                continue;
                            }
                            return null;
                        }
                        // A station that solved but stayed off the surfaces also counts toward the
                        // shared limit of four skips, with no rolling-ball exemption.
                        if (!double.IsFinite(residual) || residual > stations.residualTolerance)
                        {
                            LogRoundEdges("station offset intersection residual index=" + i.ToString() + " value=" + residual.ToString("G17") + " d1=" + (scope.offsetSurface1.PointAt(uvFirst) | center).ToString("G17") + " d2=" + (scope.offsetSurface2.PointAt(uvSecond) | center).ToString("G17") + " dp=" + (stationPlane.PointAt(uvPlane) | center).ToString("G17") + " center=" + center.ToString() + " seed=" + estimate.ToString());
                            if (++failures <= 4)
                            {
                                continue;
                            }
                            return null;
                        }
                        // The four lists stay index-aligned: each accepted station adds one entry
                        // to every list.
                        stations.centers.Add(center);
                        stations.uvOnFirst.Add(uvFirst);
                        stations.uvOnSecond.Add(uvSecond);
                        stations.centerParameters.Add(parameter);
                        previousPoint = point;
                    }
                    // With fewer than 9 of the 17 stations accepted, CompleteStations must fill
                    // them in, or the routine fails.
                    if (stations.centers.Count < 9 && !scope.CompleteStations(ref stations))
                    {
                        return null;
                    }
                    // The station arrays are copied before the endpoint solves so that the guide
                    // curve and the trimming loop work on the interior stations only. The list
                    // index is shifted by one when the lower end was solved, so it addresses the
                    // same station as the array index.
                    GeoPoint[] centers = stations.centers.ToArray();
                    GeoPoint2D[] uvOnFirst = stations.uvOnFirst.ToArray();
                    GeoPoint2D[] uvOnSecond = stations.uvOnSecond.ToArray();
                    bool extendLower = scope.SolveStationEndpoint(true, ref stations);
                    bool extendUpper = scope.SolveStationEndpoint(false, ref stations);
                    if (extendLower | extendUpper)
                    {
                        GuideScope guide;
                        // The guide curve through the interior stations gives a parameter for each
                        // solved end joint. Solved ends that cannot be located leave their bound
                        // infinite, and crossed bounds mean no usable interval.
                        guide.originalGuide = new InterpolatedDualSurfaceCurve(scope.offsetSurface1, stations.searchBounds1, scope.offsetSurface2, stations.searchBounds2, centers.ToList(), uvOnFirst.ToList(), uvOnSecond.ToList(), true);
                        double lower = double.NegativeInfinity;
                        double upper = double.PositiveInfinity;
                        guide.jointTolerance = Math.Max(Precision.eps, Math.Abs(scope.signedOffset) * 1E-08);
                        double lowerJoint;
                        if (extendLower && BRepOperation.TryGetJointParameter(stations.centers[0], out lowerJoint, ref guide))
                        {
                            lower = lowerJoint;
                        }
                        double upperJoint;
                        if (extendUpper && BRepOperation.TryGetJointParameter(stations.centers[stations.centers.Count - 1], out upperJoint, ref guide))
                        {
                            upper = upperJoint;
                        }
                        if (lower >= upper)
                        {
                            return null;
                        }
                        if (double.IsFinite(lower) || double.IsFinite(upper))
                        {
                            // Interior stations at or beyond a joint parameter (within 1E-10) are
                            // removed. The loop runs backwards so removals never shift indices
                            // still to be visited. A station that the guide cannot reproduce
                            // within jointTolerance aborts the routine.
                            for (int index = centers.Length - 1; index >= 0; index--)
                            {
                                double position = guide.originalGuide.PositionOf(centers[index]);
                                if (!double.IsFinite(position) || (guide.originalGuide.PointAt(position) | centers[index]) > guide.jointTolerance)
                                {
                                    return null;
                                }
                                if (position <= lower + 1E-10 || position >= upper - 1E-10)
                                {
                                    int removeAt = index + (extendLower ? 1 : 0);
                                    stations.centers.RemoveAt(removeAt);
                                    stations.uvOnFirst.RemoveAt(removeAt);
                                    stations.uvOnSecond.RemoveAt(removeAt);
                                    stations.centerParameters.RemoveAt(removeAt);
                                }
                            }
                            LogRoundEdges("station effective interval " + lower.ToString("G17") + "/" + upper.ToString("G17") + " retained=" + stations.centers.Count.ToString());
                        }
                    }
                    // At least three centres are needed to interpolate a curve.
                    if (stations.centers.Count < 3)
                    {
                        return null;
                    }
                    InterpolatedDualSurfaceCurve offsetCurve = new InterpolatedDualSurfaceCurve(scope.offsetSurface1, stations.searchBounds1, scope.offsetSurface2, stations.searchBounds2, stations.centers, stations.uvOnFirst, stations.uvOnSecond, true);
                    IDualSurfaceCurve dualSurfaceCurve = offsetCurve;
                    RalveLin.Curve2D.ICurve2D curveOnFirst = dualSurfaceCurve.GetCurveOnSurface(scope.offsetSurface1);
                    RalveLin.Curve2D.ICurve2D curveOnSecond = dualSurfaceCurve.GetCurveOnSurface(scope.offsetSurface2);
                    if (curveOnFirst == null || curveOnSecond == null)
                    {
                        return null;
                    }
                    // The finished curve is checked at 17 parameters against both offset surfaces
                    // through its own 2D curves. The accepted deviation is five times the
                    // per-station tolerance.
                    double maxResidual = 0.0;
                    for (int i = 0; i <= 16; i++)
                    {
                        double parameter = i / 16.0;
                        GeoPoint curvePoint = offsetCurve.PointAt(parameter);
                        maxResidual = Math.Max(maxResidual, scope.offsetSurface1.PointAt(curveOnFirst.PointAt(parameter)) | curvePoint);
                        maxResidual = Math.Max(maxResidual, scope.offsetSurface2.PointAt(curveOnSecond.PointAt(parameter)) | curvePoint);
                    }
                    if (!double.IsFinite(maxResidual) || maxResidual > stations.residualTolerance * 5.0)
                    {
                        LogRoundEdges("station offset curve residual=" + maxResidual.ToString("G17"));
                        return null;
                    }
                    LogRoundEdges("station offset curve accepted residual=" + maxResidual.ToString("G17") + " stations=" + stations.centers.Count.ToString() + "/" + 17.ToString());
                    // The endpoint-solve flags for this edge are stored only when a curve is
                    // returned.
                    solvedStationEndpoints[scope.sourceEdge] = Tuple.Create<bool, bool>(extendLower, extendUpper);
                    return offsetCurve;
                }
                catch (Exception ex)
                {
                    LogRoundEdges("station offset intersection exception " + ex.GetType().Name + ": " + ex.Message);
                    return null;
                }
            }
        }
    }
}
