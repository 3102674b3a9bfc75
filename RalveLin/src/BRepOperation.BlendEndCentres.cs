/*
 * Builds the end centres of an offset blend. ggn adds one centre at the start or end of a
 * BlendCenterData and tries three strategies in turn: a Newton search along a tangent-continuous
 * seam between the two walls, a corner point on a plane through the end vertex, and a
 * three-surface offset intersection with the neighbouring face. SeamLookup carries the joint
 * vertex, walls and seam from ggn into its seam helpers. TruncatedStripeScope holds the faces and
 * rails of a stripe face being shortened, and supplies uv snapping, rail trimming, edge matching
 * and rail replacement. wa maps an extended axis onto a support surface as a pcurve.
 */
using System;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
private sealed partial class OffsetBlendScope
{
/// <summary>
/// Returns true only after inserting one centre, its uv on each offset surface and its parameter
/// (0.0 at start, 1.0 at end) into the four parallel lists of a at the same index. Every false
/// return happens before any insertion, so a is left unchanged on failure.
/// </summary>
internal bool ggn(bool atStart, ref BlendCenterData a)
{
WallSeamState z = default;
SeamLookup b = new SeamLookup();
b.owner = this;
// An empty list gives no endpoint centre to extend from, and the joint fallback further down
// indexes the first or last centre.
if (a.centers.Count == 0) return false;
b.jointVertex = atStart ? sourceEdge.Vertex1 : sourceEdge.Vertex2;
if (b.jointVertex == null) return false;
Edge c = null;
// Takes the first other stripe edge that meets the joint vertex; any further edges at that vertex
// are ignored.
for (int i = 0; i < stripes.edges.Length; ++i)
{
Edge e = stripes.edges[i];
if (e == null || e == sourceEdge) continue;
if (e.Vertex1 == b.jointVertex || e.Vertex2 == b.jointVertex) { c = e; break; }
}
if (c == null) return false;
// Picks the source face that also bounds c, checking the primary face first; stays null when the
// two edges share no face.
Face common = sourceEdge.PrimaryFace == c.PrimaryFace || sourceEdge.PrimaryFace == c.SecondaryFace ? sourceEdge.PrimaryFace : sourceEdge.SecondaryFace == c.PrimaryFace || sourceEdge.SecondaryFace == c.SecondaryFace ? sourceEdge.SecondaryFace : null;
if (common != null && stripes.fzx(sourceEdge, b.jointVertex))
{
// wall is the source face that is not shared, and nextWall is the face of c that is not shared.
b.wall = common == sourceEdge.PrimaryFace ? sourceEdge.SecondaryFace : sourceEdge.PrimaryFace;
b.nextWall = common == c.PrimaryFace ? c.SecondaryFace : c.PrimaryFace;
// The seam must be an edge of wall that also bounds nextWall and touches the joint vertex.
b.seam = b.wall.Edges.FirstOrDefault(b.IsSeamAtJoint);
stripes.WriteTrace("G1 seam candidate " + b.wall.Surface.GetType().Name + "/" + b.nextWall.Surface.GetType().Name + " found=" + (b.seam != null));
if (b.seam != null)
{
z.seamOnWall = b.seam.Curve2D(b.wall);
z.seamOnNext = b.seam.Curve2D(b.nextWall);
// Offset surfaces are unwrapped so the rolling-ball test sees the base surface; the seam parameter
// is taken from nextWall only when nextWall is a fillet and wall is not.
z.wallBase = b.wall.Surface is OffsetSurface wall ? wall.BaseSurface : b.wall.Surface;
z.nextBase = b.nextWall.Surface is OffsetSurface next ? next.BaseSurface : b.nextWall.Surface;
z.nextDefinesSeam = !(z.wallBase is RollingBallFilletSurface) && z.nextBase is RollingBallFilletSurface;
ICurve2D support = z.nextDefinesSeam ? z.seamOnNext : z.seamOnWall;
Face supportFace = z.nextDefinesSeam ? b.nextWall : b.wall;
// seamOffset belongs to the shared face, whose uv starts from the stored corner uv;
// nextOffsetOtherCoordinate is the other offset surface and is evaluated at seam points.
ISurface seamOffset = common == sourceEdge.PrimaryFace ? offsetSurface1 : offsetSurface2;
ISurface nextOffsetOtherCoordinate = common == sourceEdge.PrimaryFace ? offsetSurface2 : offsetSurface1;
z.nextOffset = b.nextWall.Surface.GetOffsetSurface(signedOffset);
ICylinder nextCylinder = BRepOperation.CylinderOf(b.nextWall);
// A cylinder whose radius equals |signedOffset| within max(1000·eps, 1e-6·radius) is accepted
// without an offset surface; NextOffsetPoint then offsets along the normal instead.
bool exactCylinderOffset = z.nextOffset == null && nextCylinder != null && Math.Abs(nextCylinder.Radius - Math.Abs(signedOffset)) <= Math.Max(Precision.eps * 1000.0, stripes.radius * 1e-6);
// t begins at the joint end of the seam: 0 when Vertex1 is the joint vertex, mirrored when the
// seam runs backwards on the supporting face.
double t = b.seam.Vertex1 == b.jointVertex ? 0.0 : 1.0;
if (!b.seam.Forward(supportFace)) t = 1.0 - t;
// The corner uv guess is the existing first or last centre's uv on the shared face's offset
// surface.
GeoPoint2D cornerUv = common == sourceEdge.PrimaryFace ? a.uvOnFirst[atStart ? 0 : a.uvOnFirst.Count - 1] : a.uvOnSecond[atStart ? 0 : a.uvOnSecond.Count - 1];
if (z.seamOnWall != null && z.seamOnNext != null && (z.nextOffset != null || exactCylinderOffset))
{
// Newton search in three unknowns, the corner uv on seamOffset and the seam parameter t, for at
// most 25 steps; any break falls through to the plane and joint strategies.
for (int iteration = 0; iteration < 25; ++iteration)
{
if (!b.TrySeamPoints(t, out GeoPoint2D wallUv, out GeoPoint2D nextUv, ref z)) break;
GeoPoint op = nextOffsetOtherCoordinate.PointAt(wallUv);
seamOffset.DerivationAt(cornerUv, out GeoPoint op2, out GeoVector du2, out GeoVector dv2);
// Converged when the seam-driven point and the corner point coincide within eps/1000.
if ((op | op2) <= Precision.eps * 1e-3)
{
// Unit normals of both walls at the seam point; the vector variable is reused for the second one.
GeoVector previousTangent = b.wall.Surface.GetNormal(wallUv);
GeoVector previousUnit = previousTangent.Normalized;
previousTangent = b.nextWall.Surface.GetNormal(nextUv);
GeoVector nextUnit = previousTangent.Normalized;
stripes.WriteTrace("G1 seam solved t=" + t.ToString("G17") + " normal=" + (previousUnit ^ nextUnit).Length.ToString("G17") + " nextGap=" + (b.NextOffsetPoint(nextUv, ref z) | op).ToString("G17"));
if (!(t >= -1e-8 && t <= 1.00000001)) break;
// Accepts only a tangent-continuous seam. |offset| times the sine of the angle between the normals
// must be within 100·eps, the normals must point the same way, and the next wall's offset point
// must lie within five residual tolerances of op.
if (!(Math.Abs(signedOffset) * (previousUnit ^ nextUnit).Length <= Precision.eps * 100.0 && previousUnit * nextUnit > 0.0 && (b.NextOffsetPoint(nextUv, ref z) | op) <= a.residualTolerance * 5.0)) break;
// Puts the uvs in first/second order: the shared face's slot gets the corner uv.
GeoPoint2D wallContraction = common == sourceEdge.PrimaryFace ? cornerUv : wallUv;
GeoPoint2D nextContraction = common == sourceEdge.PrimaryFace ? wallUv : cornerUv;
// Refinement runs only when nextWall has a real offset surface whose point misses op by more than
// eps.
if (z.nextOffset != null && (z.nextOffset.PointAt(nextUv) | op) > Precision.eps)
{
GeoPoint pointRef = op;
GeoPoint2D wallRef = wallContraction;
GeoPoint2D nextRef = nextContraction;
GeoPoint2D otherRef = nextUv;
if (BRepOperation.cxm(offsetSurface1, offsetSurface2, z.nextOffset, ref pointRef, ref wallRef, ref nextRef, ref otherRef))
{
double d1 = pointRef | op;
// The refined point is considered only if it moved less than 1% of |signedOffset|.
if (d1 < Math.Abs(signedOffset) * 0.01)
{
GeoPoint2D nextEncoding = common == sourceEdge.PrimaryFace ? nextRef : wallRef;
GeoPoint wall3 = b.wall.Surface.PointAt(nextEncoding);
GeoPoint next3 = b.nextWall.Surface.PointAt(otherRef);
// Refined uvs are evaluated on the base walls and projected onto the seam; both gaps must be
// within 100·eps, otherwise the seam-constrained point is kept.
double w1p = b.seam.Curve3D.PositionOf(wall3);
double w2p = b.seam.Curve3D.PositionOf(next3);
double r1 = wall3 | b.seam.Curve3D.PointAt(Math.Max(0.0, Math.Min(1.0, w1p)));
double r2 = next3 | b.seam.Curve3D.PointAt(Math.Max(0.0, Math.Min(1.0, w2p)));
if (double.IsFinite(r1) && double.IsFinite(r2) && Math.Max(r1, r2) <= Precision.eps * 100.0)
{
op = pointRef;
wallContraction = wallRef;
nextContraction = nextRef;
stripes.WriteTrace("G1 seam three-offset refined within seam tolerance");
}
else stripes.WriteTrace("G1 seam kept constrained contact gaps=" + r1.ToString("G17") + "/" + r2.ToString("G17"));
}
}
}
// Index 0 at the start and Count at the end keeps all four lists aligned.
int p = atStart ? 0 : a.centers.Count;
a.centers.Insert(p, op);
a.uvOnFirst.Insert(p, wallContraction);
a.uvOnSecond.Insert(p, nextContraction);
a.centerParameters.Insert(p, atStart ? 0.0 : 1.0);
stripes.WriteTrace("selected G1 support seam accepted " + (atStart ? "start" : "end"));
return true;
}
// The derivative comes from the surface that carries the seam parameter.
ISurface support2 = z.nextDefinesSeam ? z.nextOffset : nextOffsetOtherCoordinate;
GeoPoint2D supportUv = z.nextDefinesSeam ? nextUv : wallUv;
if (support2 == null) break;
support2.DerivationAt(supportUv, out GeoPoint op3, out GeoVector du, out GeoVector dv);
GeoVector2D tangent = support.DirectionAt(t);
// Chain rule: the change of the seam point per unit t is tangent.x·du + tangent.y·dv.
GeoVector derivativeVector = tangent.x * du + tangent.y * dv;
try
{
// Solves [du2 dv2 −D]·(Δu, Δv, Δt) = op − op2, a first-order step that brings the corner point on
// seamOffset onto the seam-driven point.
var k = MathNet.Numerics.LinearAlgebra.Double.DenseMatrix.OfColumnArrays((double[])du2, (double[])dv2, (double[])(-derivativeVector));
var r = k.Solve(new MathNet.Numerics.LinearAlgebra.Double.DenseVector((double[])(op - op2)));
if (!double.IsFinite(r[0]) || !double.IsFinite(r[1]) || !double.IsFinite(r[2])) break;
cornerUv += new GeoVector2D(r[0], r[1]);
t += r[2];
// Treats t outside [−0.25, 1.25] as divergence.
if (t < -.25 || t > 1.25) { stripes.WriteTrace("G1 seam escaped t=" + t.ToString("G17")); break; }
}
catch (ArgumentException) { break; }
}
}
}
}
bool exactEndpoint = stripes.gai(sourceEdge, b.jointVertex, out Plane endpointPlane);
bool sameFaces = (sourceEdge.PrimaryFace == c.PrimaryFace && sourceEdge.SecondaryFace == c.SecondaryFace) || (sourceEdge.PrimaryFace == c.SecondaryFace && sourceEdge.SecondaryFace == c.PrimaryFace);
bool sourceAndNeighborsAreFluteSheets = sourceEdge.PrimaryFace?.Surface is RuledSurface && sourceEdge.SecondaryFace?.Surface is RuledSurface && stripes.fzx(sourceEdge, b.jointVertex);
// The plane strategy runs for ruled flute sheets, for an exact endpoint plane from gai, or when
// both edges lie between the same two faces.
bool exactSupport = sourceAndNeighborsAreFluteSheets | exactEndpoint | sameFaces;
if (exactSupport)
{
double cornerParameter = atStart ? 0 : 1;
GeoPoint analyticAxisPoint = b.jointVertex.Position;
GeoVector sourceDirectionAtAxis = sourceEdge.Curve3D.DirectionAt(cornerParameter);
// With a degenerate end tangent, uses the chord to the point 1e-4 inside the edge, oriented along
// the edge.
if (sourceDirectionAtAxis.IsNullVector())
{
double endpointProbe = atStart ? 1e-4 : 1 - 1e-4;
GeoPoint otherAxisPoint = sourceEdge.Curve3D.PointAt(endpointProbe);
sourceDirectionAtAxis = atStart ? otherAxisPoint - analyticAxisPoint : analyticAxisPoint - otherAxisPoint;
}
if (!sourceDirectionAtAxis.IsNullVector())
{
sourceDirectionAtAxis.Norm();
ICurve2D sourceFirstAxis2D = sourceEdge.Curve2D(sourceEdge.PrimaryFace), sourceSecondAxis2D = sourceEdge.Curve2D(sourceEdge.SecondaryFace);
// The pcurve parameter is mirrored when the edge runs backwards on that face; a missing pcurve
// falls back to PositionOf.
double sourceFirstAxisParameter = sourceEdge.Forward(sourceEdge.PrimaryFace) ? cornerParameter : 1.0 - cornerParameter;
double sourceSecondAxisParameter = sourceEdge.Forward(sourceEdge.SecondaryFace) ? cornerParameter : 1.0 - cornerParameter;
GeoPoint2D sourceFirstAxis = sourceFirstAxis2D != null ? sourceFirstAxis2D.PointAt(sourceFirstAxisParameter) : sourceEdge.PrimaryFace.Surface.PositionOf(analyticAxisPoint);
GeoPoint2D sourceSecondAxis = sourceSecondAxis2D != null ? sourceSecondAxis2D.PointAt(sourceSecondAxisParameter) : sourceEdge.SecondaryFace.Surface.PositionOf(analyticAxisPoint);
GeoVector firstNormal = sourceEdge.PrimaryFace.Surface.GetNormal(sourceFirstAxis), secondNormal = sourceEdge.SecondaryFace.Surface.GetNormal(sourceSecondAxis);
if (!firstNormal.IsNullVector() && !secondNormal.IsNullVector())
{
firstNormal.Norm(); secondNormal.Norm();
double cornerNormalDot = firstNormal * secondNormal;
// Skips nearly opposite normals, where 1 + dot would come close to zero.
if (cornerNormalDot > -0.999999)
{
// For unit normals, (n1+n2)·n1 = 1 + dot, so the point lies signedOffset along each normal.
// Example: perpendicular faces (dot 0) with offset 2 give vertex + 2·n1 + 2·n2.
GeoPoint cornerPlanePoint = analyticAxisPoint + (signedOffset / (1 + cornerNormalDot)) * (firstNormal + secondNormal);
// Uses the endpoint plane when gai supplied one, else the plane through the vertex normal to the
// edge direction.
PlaneSurface cornerPlaneSurface = new PlaneSurface(exactEndpoint ? endpointPlane : new Plane(analyticAxisPoint, sourceDirectionAtAxis));
GeoPoint2D cornerPlaneUv = cornerPlaneSurface.PositionOf(cornerPlanePoint);
bool cornerPlaneConsistent = cxm(offsetSurface1, offsetSurface2, cornerPlaneSurface, ref cornerPlanePoint, ref sourceFirstAxis, ref sourceSecondAxis, ref cornerPlaneUv);
// The residual is the largest gap between the refined point and the three surfaces; it must not
// exceed five residual tolerances.
double cornerPlaneResidual = cornerPlaneConsistent ? Math.Max(Math.Max(offsetSurface1.PointAt(sourceFirstAxis) | cornerPlanePoint, offsetSurface2.PointAt(sourceSecondAxis) | cornerPlanePoint), cornerPlaneSurface.PointAt(cornerPlaneUv) | cornerPlanePoint) : double.MaxValue;
if (cornerPlaneConsistent && double.IsFinite(cornerPlaneResidual) && cornerPlaneResidual <= a.residualTolerance * 5.0)
{
if (atStart) { a.centers.Insert(0, cornerPlanePoint); a.uvOnFirst.Insert(0, sourceFirstAxis); a.uvOnSecond.Insert(0, sourceSecondAxis); a.centerParameters.Insert(0, 0.0); }
else { a.centers.Add(cornerPlanePoint); a.uvOnFirst.Add(sourceFirstAxis); a.uvOnSecond.Add(sourceSecondAxis); a.centerParameters.Add(1.0); }
stripes.WriteTrace("selected smooth ruled endpoint accepted " + (atStart ? "start" : "end") + " residual=" + cornerPlaneResidual.ToString("G17"));
return true;
}
}
}
}
}
// otherFace is the face of c that is not on the source edge, checking the primary face first.
Face otherFace = null;
if (c.PrimaryFace != sourceEdge.PrimaryFace && c.PrimaryFace != sourceEdge.SecondaryFace) otherFace = c.PrimaryFace;
else if (c.SecondaryFace != sourceEdge.PrimaryFace && c.SecondaryFace != sourceEdge.SecondaryFace) otherFace = c.SecondaryFace;
if (otherFace?.Surface == null) return false;
ISurface jointSurface = otherFace.Surface.GetOffsetSurface(signedOffset);
if (jointSurface == null) return false;
BoundingRect jointBounds = otherFace.GetUVBounds();
jointSurface.SetBounds(jointBounds);
int endpointIndex = atStart ? 0 : a.centers.Count - 1;
double endpointParameter = a.centerParameters[endpointIndex];
GeoPoint axisEndpoint = sourceEdge.Curve3D.PointAt(endpointParameter);
// Starting guess: the existing end centre shifted by the vector from the axis point at its
// parameter to the joint vertex.
GeoPoint center = a.centers[endpointIndex] + (b.jointVertex.Position - axisEndpoint);
GeoPoint2D source1 = a.uvOnFirst[endpointIndex], source2 = a.uvOnSecond[endpointIndex];
// The joint start uv comes from c's pcurve at the joint end, mirrored when c runs backwards, or
// from PositionOf when there is no pcurve.
ICurve2D joint = c.Curve2D(otherFace); double jointParam = c.Vertex1 == b.jointVertex ? 0.0 : 1.0;
if (!c.Forward(otherFace)) jointParam = 1.0 - jointParam;
GeoPoint2D jointStart = joint != null ? joint.PointAt(jointParam) : otherFace.Surface.PositionOf(b.jointVertex.Position);
bool jointSolved = cxm(offsetSurface1, offsetSurface2, jointSurface, ref center, ref source1, ref source2, ref jointStart);
if (!jointSolved)
{
BoundingRect jointSearch = jointBounds;
// A finite search box grows by the larger of 20% of its Size and 2·|signedOffset|; an infinite one
// is used as is.
if (!jointSearch.IsInfinite) jointSearch.Inflate(Math.Max(jointSearch.Size * 0.2, Math.Abs(signedOffset) * 2.0));
jointSolved = Surfaces.NewtonIntersect(offsetSurface1, a.searchBounds1, offsetSurface2, a.searchBounds2, jointSurface, jointSearch, ref center, out source1, out source2, out jointStart);
}
if (!jointSolved)
{
stripes.WriteTrace("selected joint three-offset solve failed " + (atStart ? "start" : "end"));
return false;
}
// The residual is the largest distance from the centre to the points of the three surfaces.
double residual = Math.Max(offsetSurface1.PointAt(source1) | center, offsetSurface2.PointAt(source2) | center);
residual = Math.Max(residual, jointSurface.PointAt(jointStart) | center);
if (!double.IsFinite(residual) || residual > a.residualTolerance * 5.0)
{
stripes.WriteTrace("selected joint three-offset residual=" + residual.ToString("G17"));
return false;
}
if (atStart) { a.centers.Insert(0, center); a.uvOnFirst.Insert(0, source1); a.uvOnSecond.Insert(0, source2); a.centerParameters.Insert(0, 0.0); }
else { a.centers.Add(center); a.uvOnFirst.Add(source1); a.uvOnSecond.Add(source2); a.centerParameters.Add(1.0); }
stripes.WriteTrace("selected joint three-offset accepted " + (atStart ? "start" : "end") + " residual=" + residual.ToString("G17"));
return true;
}
}
/// <summary>
/// Passes the joint vertex, both walls and the seam between ggn and its helpers; owner supplies the
/// source edge and signedOffset.
/// </summary>
private sealed class SeamLookup
{
public Vertex jointVertex;
public Face wall, nextWall;
public Edge seam;
public OffsetBlendScope owner;
internal bool IsSeamAtJoint(Edge e)
{
// The source edge is excluded; a match must bound nextWall and touch the joint vertex.
if (e == owner.sourceEdge) return false;
return (e.PrimaryFace == nextWall || e.SecondaryFace == nextWall) && (e.Vertex1 == jointVertex || e.Vertex2 == jointVertex);
}
internal bool TrySeamPoints(double parameter, out GeoPoint2D wallUv, out GeoPoint2D nextUv, ref WallSeamState a)
{
// The parameter is mirrored on the second pcurve when the seam's orientation differs on the two
// faces.
double corresponding = seam.Forward(wall) == seam.Forward(nextWall) ? parameter : 1 - parameter;
wallUv = a.seamOnWall.PointAt(a.nextDefinesSeam ? corresponding : parameter);
nextUv = a.seamOnNext.PointAt(a.nextDefinesSeam ? parameter : corresponding);
// A fillet side projects its seam point onto the other base surface and overrides that side's uv.
if (a.wallBase is RollingBallFilletSurface wallFillet && wallFillet.TryGetContactParameter(wallUv.x, wallUv.y, a.nextBase, out GeoPoint2D projected)) nextUv = projected;
else if (a.nextBase is RollingBallFilletSurface nextFillet && nextFillet.TryGetContactParameter(nextUv.x, nextUv.y, a.wallBase, out GeoPoint2D projectedWall)) wallUv = projectedWall;
else if (!(a.wallBase is RollingBallFilletSurface) && !(a.nextBase is RollingBallFilletSurface)) return true;
// Reached only when a fillet is involved: the two 3D points must match within eps/100.
return (wall.Surface.PointAt(wallUv) | nextWall.Surface.PointAt(nextUv)) <= Precision.eps * .01;
}
/// <summary>
/// Without an offset surface, moves the wall point by signedOffset along the unit normal.
/// </summary>
internal GeoPoint NextOffsetPoint(GeoPoint2D uv, ref WallSeamState a) => a.nextOffset != null ? a.nextOffset.PointAt(uv) : nextWall.Surface.PointAt(uv) + owner.signedOffset * nextWall.Surface.GetNormal(uv).Normalized;
}

/// <summary>
/// Holds the old and new face, section and rails of a stripe being truncated, plus the last
/// exact-rail failure reason.
/// </summary>
private sealed class TruncatedStripeScope
{
public ICurve2D oldJointSectionPCurve;
public Face oldFace;
public Face newFace;
public Edge newJointSection;
public Edge provisionalRail1, provisionalRail2;
public Edge exactRail1, exactRail2;
public double tolerance;
public bool sectionAtConstantU;
public string exactRailFailure;
public FilletStripesState stripes;

internal GeoPoint2D ggt(GeoPoint point)
{
// Example: radius 5 gives max(2·eps, 5e-8).
double snapTolerance = Math.Max(Precision.eps * 2.0, Math.Abs(stripes.radius) * 1e-8);
GeoPoint2D nearest = oldJointSectionPCurve.StartPoint;
double nearestDistance = double.MaxValue;
// Only the two ends of the old joint section are candidates; invalid points are skipped, and the
// start point remains with distance MaxValue.
foreach (GeoPoint2D candidate in new[] { oldJointSectionPCurve.StartPoint, oldJointSectionPCurve.EndPoint })
{
GeoPoint candidatePoint = oldFace.Surface.PointAt(candidate);
double distance = candidatePoint | point;
if (candidatePoint.IsValid && distance < nearestDistance) { nearest = candidate; nearestDistance = distance; }
}
// The continuation solve runs only for a point near an end but not on it, within twice the radius.
if (oldFace.Surface is RollingBallFilletSurface fillet && nearestDistance > 1e-10 && nearestDistance < Math.Abs(stripes.radius) * 2.0)
{
RollingBallFilletSurface continued = fillet.WithOffsetContinuation();
GeoPoint2D uv = nearest;
// One-dimensional Newton in v on the continued fillet, projecting the gap onto the v direction.
for (int iteration = 0; iteration < 20; ++iteration)
{
GeoVector gap = point - continued.PointAt(uv);
if (gap.Length < 1e-10)
{
// A result outside v in [0, 1] switches the face to the continued surface so the returned uv stays
// valid on it.
if (uv.y < 0.0 || uv.y > 1.0) oldFace.ModifySurface(continued, ModOp2D.Identity);
return uv;
}
GeoVector vDirection = continued.VDirection(uv);
double squaredLength = vDirection * vDirection;
if (squaredLength < 1e-16) break;
double step = gap * vDirection / squaredLength;
// Stops on a non-finite step or one that would move more than 1 in v from the start.
if (!double.IsFinite(step) || Math.Abs(uv.y + step - nearest.y) > 1.0) break;
uv.y += step;
}
}
// The negated comparison also sends a NaN distance to PositionOf.
if (!(nearestDistance <= snapTolerance)) return oldFace.Surface.PositionOf(point);
return nearest;
}

/// <summary>
/// Smallest 3D distance on oldFace from the point to either end of the rail.
/// </summary>
internal double ggu(ICurve2D rail, GeoPoint2D point) => Math.Min(oldFace.Surface.PointAt(rail.StartPoint) | oldFace.Surface.PointAt(point), oldFace.Surface.PointAt(rail.EndPoint) | oldFace.Surface.PointAt(point));

internal bool ggv(ICurve2D rail, double station, out GeoPoint2D stationUv)
{
stationUv = GeoPoint2D.Origin;
if (!(rail is Line2D line)) return false;
// Example: rail (0,2)→(0,6) with sectionAtConstantU false and station 3 gives span 4, parameter
// 0.25 and uv (0,3); up to half a length of extrapolation is allowed.
double span = sectionAtConstantU ? line.EndPoint.x - line.StartPoint.x : line.EndPoint.y - line.StartPoint.y;
if (!double.IsFinite(span) || Math.Abs(span) <= Precision.eps) return false;
double parameter = sectionAtConstantU ? (station - line.StartPoint.x) / span : (station - line.StartPoint.y) / span;
if (!double.IsFinite(parameter) || parameter < -0.5 || parameter > 1.5) return false;
stationUv = line.PointAt(parameter);
return true;
}

internal bool TryProjectOnStoredRail(ICurve2D storedRail, GeoPoint2D requestedUv, out GeoPoint2D railUv, out double railParameter, out double residual)
{
railUv = requestedUv;
railParameter = double.NaN;
residual = double.MaxValue;
if (storedRail == null) return false;
try
{
railParameter = storedRail.PositionOf(requestedUv);
if (!double.IsFinite(railParameter)) return false;
railUv = storedRail.PointAt(railParameter);
var requestedPoint = oldFace.Surface.PointAt(requestedUv);
var railPoint = oldFace.Surface.PointAt(railUv);
residual = requestedPoint | railPoint;
// The projection is accepted when its 3D gap on oldFace is at most max(1e-8·|radius|, 10·eps).
var uvMargin = Math.Max(Math.Abs(stripes.radius) * 1e-8, Precision.eps * 10.0);
return double.IsFinite(residual) && residual <= uvMargin;
}
catch { return false; }
}

internal void ggx(string label, ICurve2D rail, GeoPoint2D requestedUv)
{
bool ok = TryProjectOnStoredRail(rail, requestedUv, out var railUv, out var railParameter, out var residual);
stripes.WriteTrace($"{label} ok={ok} p={railParameter:G17} r={residual:G17} uv={railUv}");
}

internal ICurve2D ggy(ICurve2D oldRail, GeoPoint oldEndpoint, GeoPoint2D newEndpoint)
{
var oldStart = oldFace.Surface.PointAt(oldRail.StartPoint);
var oldEnd = oldFace.Surface.PointAt(oldRail.EndPoint);
double newParameter = oldRail.PositionOf(newEndpoint);
if (!double.IsFinite(newParameter)) return null;
// Replaces the rail end closest to oldEndpoint: if the start is closer, the result runs from
// newParameter to 1.
return (oldStart | oldEndpoint) <= (oldEnd | oldEndpoint) ? oldRail.Trim(newParameter, 1.0) : oldRail.Trim(0.0, newParameter);
}

internal Edge NewFaceEdgeBetween(GeoPoint expectedStart, GeoPoint expectedEnd, params Edge[] excluded)
{
Edge best = null; double bestScore = double.MaxValue;
double endpointMargin = tolerance * 20.0;
foreach (Edge candidate in newFace.Edges)
{
if (candidate?.Curve3D == null || (excluded != null && excluded.Contains(candidate))) continue;
// Scores both orientations by the sum of endpoint distances; the best edge counts only within
// 20·tolerance.
double score = Math.Min((candidate.Curve3D.StartPoint | expectedStart) + (candidate.Curve3D.EndPoint | expectedEnd), (candidate.Curve3D.StartPoint | expectedEnd) + (candidate.Curve3D.EndPoint | expectedStart));
if (score < bestScore) { best = candidate; bestScore = score; }
}
return bestScore <= endpointMargin ? best : null;
}

internal bool gha(Edge candidate) => candidate != null && candidate != newJointSection
&& candidate != provisionalRail1 && candidate != provisionalRail2;

/// <summary>
/// Builds the exact boundary on support, replaces the provisional edge of newFace with it, and
/// returns null with exactRailFailure set on any failure.
/// </summary>
internal Edge ghb(Edge oldRail, Edge provisional, GeoObject.Face support, GeoPoint oldEndpoint, GeoPoint newEndpoint)
{
ICurve2D oldPCurve = BRepOperation.cxo(oldRail, support);
// Periodic adjustment errors are ignored, keeping the unadjusted uv.
GeoPoint2D newEndpointUv = support.Surface.PositionOf(newEndpoint); try { SurfaceHelper.AdjustPeriodic(support.Surface, support.Area.GetExtent(), ref newEndpointUv); } catch { }
ICurve2D newPCurve = null;
if (oldPCurve is Line2D line)
{
var oldStart = support.Surface.PointAt(line.StartPoint); var oldEnd = support.Surface.PointAt(line.EndPoint);
double newParameter = line.PositionOf(newEndpointUv); if (!double.IsFinite(newParameter)) { exactRailFailure = "support rail parameter is not finite"; return null; }
newPCurve = (oldStart | oldEndpoint) <= (oldEnd | oldEndpoint) ? line.Trim(newParameter, 1.0) : line.Trim(0.0, newParameter);
}
else if (newFace.Surface is RollingBallFilletSurface fillet && provisional.Curve2D(newFace) is Line2D sectionLine && Math.Abs(sectionLine.StartPoint.x - sectionLine.EndPoint.x) <= 1e-12
&& fillet.TryGetContactCurve(sectionLine.StartPoint.x, sectionLine.StartPoint.y, sectionLine.EndPoint.y, support.Surface, out newPCurve)) { }
else newPCurve = support.Surface.GetProjectedCurve(provisional.Curve3D, 0.0);
if (newPCurve == null) { exactRailFailure = "extended support pcurve construction failed"; return null; }
if (!stripes.fyq(provisional, newFace, support, newPCurve, tolerance, out var boundary, out var acceptFailure, newFace.Surface is RollingBallFilletSurface && support.Surface is GeoObject.NurbsSurface, null))
{
exactRailFailure = "shared overlap rail failed: " + acceptFailure;
return null;
}
// Marks the boundary curve as a physical boundary and clears its construction and calculation
// marks.
BRepOperation.IxviToSetRailOrigin(boundary.Curve3D, "truncated-stripe-physical-boundary");
BRepOperation.IxviToUnmarkConstructionOnlyRail(boundary.Curve3D);
BRepOperation.IxviToUnmarkCalculationRail(boundary.Curve3D);
(boundary.Curve3D as GeoObject.IGeoObject)?.UserData.RemoveUserData(IxviToPhysicalCurvedJunctionRailKey);
// Keeps the orientation whose endpoint pairing has the smaller total distance.
double direct = (provisional.Vertex1.Position | boundary.Vertex1.Position) + (provisional.Vertex2.Position | boundary.Vertex2.Position), reverse = (provisional.Vertex1.Position | boundary.Vertex2.Position) + (provisional.Vertex2.Position | boundary.Vertex1.Position);
if (!newFace.ReplaceEdgeKnownDirection(provisional, boundary, direct <= reverse, true, tolerance * 20.0, true, null, true))
{ stripes.WriteTrace($"shared overlap rail replacement mismatch provisional={provisional.Vertex1.Position} -> {provisional.Vertex2.Position} exact={boundary.Vertex1.Position} -> {boundary.Vertex2.Position} same={direct:G17} reverse={reverse:G17} tolerance={tolerance * 20.0:G17}"); exactRailFailure = "shared overlap rail replacement failed"; return null; }
stripes.fzr(provisional);
// Fails if fzu reports that the consumed provisional rail survived.
if (!stripes.fzu(provisional, boundary, new[] { newFace, support }, "shared-overlap-physical-boundary-committed")) { exactRailFailure = "consumed shared-overlap calculation rail survived"; return null; }
return boundary;
}

internal bool ghc(Edge candidate) => candidate != null && candidate != newJointSection && candidate != exactRail1 && candidate != exactRail2;
}
/// <summary>
/// Holds an exact sweep axis, a curve and a face for mapping an extended axis onto a support
/// surface.
/// </summary>
private sealed class wa {
    public GeoObject.ICurve exactAnalyticSweepAxis;
    public GeoObject.ICurve crv;
    public GeoObject.Face part;
    internal ICurve2D ghi(ISurface support, ref ExtendedAxisScope a)
    {
        if (exactAnalyticSweepAxis is Line && crv is IDualSurfaceCurve dual)
        {
            // Uses the pcurve of the dual curve that lies on this support, if either does.
            ICurve2D source = dual.Surface1 == support ? dual.Curve2D1 : dual.Surface2 == support ? dual.Curve2D2 : null;
            if (source is Line2D)
            {
                // Maps the extended axis ends to parameters on the exact axis and builds a
                // straight uv segment between the matching pcurve points.
                double start = exactAnalyticSweepAxis.PositionOf(a.extendedAnalyticAxis.StartPoint);
                double end = exactAnalyticSweepAxis.PositionOf(a.extendedAnalyticAxis.EndPoint);
                ICurve2D segment = new Line2D(source.PointAt(start), source.PointAt(end));
                double residual = 0.0;
                // Checks 17 evenly spaced samples; the segment is kept only if every one lies
                // within eps of the extended axis, otherwise the axis is projected.
                for (int sample = 0; sample <= 16; ++sample) residual = Math.Max(residual, support.PointAt(segment.PointAt(sample / 16.0)) | a.extendedAnalyticAxis.PointAt(sample / 16.0));
                if (residual <= Precision.eps) return segment;
            }
        }
        return support.GetProjectedCurve(a.extendedAnalyticAxis, 0.0);
    }
}private sealed partial class wc { public GeoObject.Ellipse contactCircle; public GeoObject.Face supportFace; public wa outer; }
}}
