/*
 * Computes volumes for solids made by sweeping a circle along a guide curve, and classifies points
 * against such tubes. For one face, TryGetFaceVolume turns the divergence-theorem surface integral
 * into a line integral over the face's 2D boundary, evaluated by adaptive 8-point Gauss–Legendre
 * quadrature whose priority queue refines the segment with the largest error first. Integrand
 * supplies the closed-form angular part per guide parameter v and caches it in IntegrationState.
 * For a whole four-face tube, TryGetVolume checks the shape and returns ±πr²L from ArcLength;
 * TryClassifyPoint runs that check before projecting onto the guide.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
namespace RalveLin
{ internal static class CircularSweepVolume
{
internal static bool TryGetFaceVolume(Face face,Func<ICurve2D,ICurve2D>prepare,out double volume)
{volume=0;if(face?.Surface?.GetType()!=typeof(GeneralSweptCurve))return false;var s=(GeneralSweptCurve)face.Surface;
// Only exact circles centred on the guide start are handled, because FrameVectors measures radius
// vectors from the guide point.
if(!(s.SweepCurve is Ellipse c)||!c.IsCircle||!c.IsClosed||(c.Center|s.AlongCurve.StartPoint)>Precision.eps*.1)return false;
try{var a=new SweepContext{surface=s};var k=new IntegrationState{coefficients=new(),curves=new()};
for(int h=0;h<=face.HoleCount;h++)
{Edge[]edges=h==0?face.OutlineEdges:face.HoleEdges(h-1);ICurve2D[]old=new ICurve2D[edges.Length];GeoPoint2D oe=GeoPoint2D.Origin;
// Each edge curve is cloned after prepare so that moving its start across the periodic u seam does
// not alter the prepared curve, keeping the boundary loop continuous for the line integral.
for(int i=0;i<edges.Length;i++){ICurve2D c2=edges[i].Curve2D(face,old);old[i]=c2;c2=prepare(c2).Clone();if(i>0)SurfaceHelper.AdjustPeriodicStartPoint(s,oe,c2);oe=c2.EndPoint;CollectCurves(c2,ref k);}}
// These are the standard 8-point Gauss–Legendre nodes and weights on [-1,1].
k.nodes=new[]{-0.9602898564975363,-0.7966664774136267,-0.525532409916329,-0.1834346424956498,.1834346424956498,.525532409916329,.7966664774136267,.9602898564975363};
k.weights=new[]{.1012285362903763,.2223810344533745,.3137066458778873,.362683783378362,.362683783378362,.3137066458778873,.2223810344533745,.1012285362903763};
k.queue=new();k.total=k.error=0;k.evaluations=0;
foreach(var b in k.curves)
{var q=new SortedSet<double>{0,1};for(int i=1;i<64;i++)q.Add(i/64d);if(b is BSpline2D bs){bs.GetTriangulationPoints(out _,out var ppp);foreach(var x in ppp)if(x>0&&x<1)q.Add(x);}
var ts=q.ToArray();for(int i=1;i<ts.Length;i++)EvaluateSegment(b,ts[i-1],ts[i],0,ref a,ref k);}
// The loop stops once the summed error estimate is below an absolute 1e-7 plus a tiny relative
// part; any exception falls to the catch and yields false.
while(k.error>1e-7+Math.Abs(k.total)*1e-10)
{if(k.evaluations>100000||k.queue.Count==0)throw new InvalidOperationException("Circular sweep integration evaluation limit: error="+k.error.ToString("R"));
var w=k.queue.Dequeue();if(w.Item6>=30)throw new InvalidOperationException("Circular sweep integration depth limit: error="+k.error.ToString("R"));
// A refined segment first removes its own contribution and error from the totals, then re-adds
// both halves, so total always equals the sum of the queued fine estimates.
k.total-=w.Item4;k.error-=w.Item5;double m=(w.Item2+w.Item3)/2;EvaluateSegment(w.Item1,w.Item2,m,w.Item6+1,ref a,ref k);EvaluateSegment(w.Item1,m,w.Item3,w.Item6+1,ref a,ref k);}
volume=k.total;return double.IsFinite(volume);}
catch(Exception x){if(Environment.GetEnvironmentVariable("IXVITO_TRACE_VOLUME_FACES")=="1")Console.Error.WriteLine("[VolumeFace] circular-sweep unavailable: "+x.Message);return false;}}
/// <summary>
/// Gives the derivative of a twist-free frame: each radius vector changes only along the tangent,
/// by minus its projection onto the tangent's derivative. It fails unless a and b have equal
/// length, are orthogonal and both lie perpendicular to the tangent.
/// </summary>
static bool TryNormalCircleFrameDerivative(ICurve guide,double parameter,GeoVector a,GeoVector b,out GeoVector da,out GeoVector db)
{da=db=GeoVector.NullVector;if(!TryParameterDerivatives(guide,parameter,out GeoVector d1,out GeoVector d2))return false;
double e=d1.Length,f=a.Length;if(!(e>1e-12)||!(f>1e-12))return false;GeoVector t=d1/e;
if(Math.Abs(b.Length-f)>f*1e-10||Math.Abs(a*b)>f*f*1e-10||Math.Abs(a*t)>f*1e-10||Math.Abs(b*t)>f*1e-10)return false;
GeoVector h=(d2-d2*t*t)/e;da=-(a*h)*t;db=-(b*h)*t;return da.IsValid()&&db.IsValid();}
static bool TryParameterDerivatives(ICurve curve,double parameter,out GeoVector first,out GeoVector second)
{if(curve is Path path){double scaled=parameter*path.CurveCount;int index=Math.Max(0,Math.Min(path.CurveCount-1,(int)Math.Floor(scaled)));bool ok=TryParameterDerivatives(path.Curve(index),scaled-index,out first,out second);first=path.CurveCount*first;second=path.CurveCount*path.CurveCount*second;return ok;}
first=second=GeoVector.NullVector;return(curve is Line||curve is Ellipse||curve is BSpline)&&curve.TryPointDeriv2At(parameter,out _,out first,out second);}
static GeoVector ParameterDerivative(ICurve curve,double parameter)
{if(curve is Path path){double scaled=parameter*path.CurveCount;int index=Math.Max(0,Math.Min(path.CurveCount-1,(int)Math.Floor(scaled)));return path.CurveCount*ParameterDerivative(path.Curve(index),scaled-index);}
if(curve is Line||curve is Ellipse||curve is BSpline)return curve.DirectionAt(parameter);
throw new InvalidOperationException("Unsupported sweep guide derivative");}
internal static bool TryClassifyPoint(Shell shell,GeoPoint point,double tolerance,out int side)
{side=0;if(!TryGetVolume(shell,out _))return false;
var surface=(GeneralSweptCurve)shell.Faces.First(f=>f.Surface.GetType()==typeof(GeneralSweptCurve)).Surface;
Ellipse section=(Ellipse)surface.SweepCurve;ICurve along=surface.AlongCurve;
ICurve[]segments=along is Path spine?Enumerable.Range(0,spine.CurveCount).Select(i=>spine.Curve(i)).ToArray():new[]{along};
double best=double.PositiveInfinity;
for(int i=0;i<segments.Length;i++)
{ICurve curve=segments[i];double s=Math.Max(0,Math.Min(1,curve.PositionOf(point)));if(!double.IsFinite(s))return false;
// Newton steps minimise the squared distance to the guide, with the second derivative taken by a
// central difference of DirectionAt.
for(int j=0;j<24;j++)
{GeoPoint p=curve.PointAt(s);GeoVector d=curve.DirectionAt(s);double a=Math.Max(0,s-1e-5),b=Math.Min(1,s+1e-5);if(!(b>a))break;
GeoVector d2=(curve.DirectionAt(b)-curve.DirectionAt(a))/(b-a);double speed=d*d+(p-point)*d2;if(!(speed>0))break;
// Steps are clamped to ±0.125 of the segment parameter and then halved up to 12 times while the
// distance still grows.
double z=Math.Max(-.125,Math.Min(.125,-((p-point)*d)/speed)),t=Math.Max(0,Math.Min(1,s+z));if(Math.Abs(t-s)<1e-14)break;
double before=(p-point).Length;int guard=0;while((curve.PointAt(t)-point).Length>before+1e-12&&guard++<12){z*=.5;t=Math.Max(0,Math.Min(1,s+z));}
if(guard>12)break;s=t;}
GeoPoint f=curve.PointAt(s);GeoVector n=curve.DirectionAt(s).Normalized;double n3=(point-f)*n;
bool capRoot=i==0&&s<=1e-10,cap=i==segments.Length-1&&s>=.9999999999;
// A point whose foot lies inside a segment but off its normal plane means the projection failed,
// so the whole classification is abandoned; a foot at an inner joint only skips that segment.
if(!capRoot&&!cap&&Math.Abs(n3)>Math.Max(tolerance*.01,1e-8))
{if(!(s<=1e-10)&&!(s>=.9999999999))return false;continue;}
// The radial distance minus the radius is a signed distance: positive outside the tube wall,
// negative inside.
GeoPoint c=f;GeoVector basis=(point-c-n3*n);double ring=basis.Length-section.Radius;
double candidate=ring;
// At an end cap the candidate is the larger of the wall distance and the axial distance past the
// cap, as for a capped cylinder; the closest segment wins.
if(capRoot)candidate=Math.Max(candidate,-n3);if(cap)candidate=Math.Max(candidate,n3);best=Math.Min(best,candidate);}
if(!double.IsFinite(best))return false;
side=best>tolerance?1:best<-tolerance?-1:0;return true;}
// A circular tube: two lateral swept faces and two planar circular caps at the ends of an open guide.
// Its volume is the circle area times the arc length of the guide, signed by the cap orientation.
internal static bool TryGetVolume(Shell shell,out double volume)
{volume=0;try{Face[]faces=shell?.Faces;if(faces==null||faces.Length!=4)return false;
Face[]sides=faces.Where(f=>f.Surface.GetType()==typeof(GeneralSweptCurve)).ToArray();
Face[]caps=faces.Where(f=>f.Surface is PlaneSurface).ToArray();
if(sides.Length!=2||caps.Length!=2||faces.Any(f=>f.HoleCount!=0||f.AllEdges.Any(e=>e.PrimaryFace==null||e.SecondaryFace==null)))return false;
var surface=(GeneralSweptCurve)sides[0].Surface;if(!(surface.SweepCurve is Ellipse section)||!section.IsCircle||!section.IsClosed)return false;
ICurve along=surface.AlongCurve;if(along==null||along.IsClosed)return false;double r=section.Radius,tol=Precision.eps*.1;
if(!(r>tol)||(section.Center|along.StartPoint)>tol||Math.Abs(section.Plane.Normal.Normalized*along.StartDirection.Normalized)<.9999999999)return false;
var uv=new BoundingRect[2];
for(int side=0;side<2;side++)
{var sweep=(GeneralSweptCurve)sides[side].Surface;if(!(sweep.SweepCurve is Ellipse circle)||!circle.IsCircle||!circle.IsClosed||Math.Abs(circle.Radius-r)>tol||(circle.Center|along.StartPoint)>tol||!Curves.SameGeometry(along,sweep.AlongCurve,tol,out _))return false;
uv[side]=sides[side].Area.GetExtent();
// Each lateral face must be the full rectangle u-width 0.5 by v from 0 to 1, that is half a turn
// over the whole guide, bounded by four straight 2D edges.
if(sides[side].OutlineEdges.Length!=4||sides[side].OutlineEdges.Any(e=>!(e.Curve2D(sides[side]) is Line2D))||Math.Abs(uv[side].Bottom)>1e-12||Math.Abs(uv[side].Top-1)>1e-12||Math.Abs(uv[side].Width-.5)>1e-12||Math.Abs(sides[side].Area.Area-uv[side].Width*uv[side].Height)>1e-12)return false;}
var area0=sides[0].Surface.PointAt(new GeoPoint2D(uv[0].Left,0));var area1=sides[0].Surface.PointAt(new GeoPoint2D(uv[0].Right,0));
var side1=sides[1].Surface.PointAt(new GeoPoint2D(uv[1].Left,0));var side2=sides[1].Surface.PointAt(new GeoPoint2D(uv[1].Right,0));
// The two halves must meet at both seam ends at v=0, in either pairing.
if(Math.Min((area0|side1)+(area1|side2),(area0|side2)+(area1|side1))>2*tol)return false;
var mid=sides[0].Surface.PointAt(new GeoPoint2D(uv[0].GetCenter().x,0));var opp=sides[1].Surface.PointAt(new GeoPoint2D(uv[1].GetCenter().x,0));
// Points at the middle u of each half must be diametrically opposite, 2r apart, so the halves
// cover opposite sides of the circle.
if(Math.Abs((mid|opp)-2*r)>tol)return false;
int start=0,end=0,sign=0;foreach(Face face in caps)
{Ellipse[]outline=face.OutlineEdges.Select(e=>e.Curve3D as Ellipse).ToArray();if(outline.Length==0||outline.Any(e=>e==null||!e.IsCircle||Math.Abs(e.Radius-r)>tol)||Math.Abs(outline.Sum(e=>Math.Abs(e.SweepParameter))-2*Math.PI)>1e-10)return false;
GeoPoint center=outline[0].Center;if(outline.Any(e=>(e.Center|center)>tol))return false;
GeoVector n=face.Surface.GetNormal(GeoPoint2D.Origin).Normalized;
// An outward start cap points against the guide direction, so cos near -1 adds +1; an outward end
// cap adds +1 through cos near +1. Mixed orientations give 0 and are rejected.
if((center|along.StartPoint)<=tol){double cos=n*along.StartDirection.Normalized;if(Math.Abs(cos)<.9999999999)return false;start++;sign-=Math.Sign(cos);}
else if((center|along.EndPoint)<=tol){double cos=n*along.EndDirection.Normalized;if(Math.Abs(cos)<.9999999999)return false;end++;sign+=Math.Sign(cos);}
else return false;}if(start!=1||end!=1||Math.Abs(sign)!=2)return false;
// The sign of the cap count fixes the volume's sign: +2 gives πr²L, -2 gives -πr²L.
double L=ArcLength(along);if(!double.IsFinite(L)||L<=0)return false;volume=Math.Sign(sign)*Math.PI*r*r*L;return true;}
catch{return false;}}
static double ArcLength(ICurve curve)
{if(curve is Path path){double sum=0;for(int i=0;i<path.CurveCount;i++)sum+=ArcLength(path.Curve(i));return sum;}
// Any curve other than a line, circle or B-spline has no arc length here and gives NaN, which
// TryGetVolume rejects.
if(curve is Line||(curve is Ellipse e&&e.IsCircle))return curve.Length;
if(!(curve is BSpline bsp))return double.NaN;var ps=new SortedSet<double>{0,1};foreach(double kt in bsp.Knots){double p=curve.ParameterToPosition(kt);if(p>0&&p<1)ps.Add(p);}
double[]nodes=new[]{-.9602898564975363,-.7966664774136267,-.525532409916329,-.1834346424956498,.1834346424956498,.525532409916329,.7966664774136267,.9602898564975363},
weights=new[]{.1012285362903763,.2223810344533745,.3137066458778873,.362683783378362,.362683783378362,.3137066458778873,.2223810344533745,.1012285362903763};
double Gauss(double a,double b){double q=(b-a)/2,m=(a+b)/2,s=0;for(int i=0;i<nodes.Length;i++)s+=weights[i]*curve.DirectionAt(m+q*nodes[i]).Length;return q*s;}
// An interval is accepted when two half-interval Gauss sums match the whole-interval sum within
// 1e-11 of its width plus magnitude; after depth 20 NaN is returned.
double Integrate(double a,double b,double coarse,int depth)
{double m=(a+b)/2,l=Gauss(a,m),r=Gauss(m,b),sum=l+r;if(Math.Abs(coarse-sum)<=1e-11*(b-a+Math.Abs(sum)))return sum;if(depth>=20)return double.NaN;return Integrate(a,m,l,depth+1)+Integrate(m,b,r,depth+1);}
double total=0;double[]parameters=ps.ToArray();for(int i=1;i<parameters.Length;i++)total+=Integrate(parameters[i-1],parameters[i],Gauss(parameters[i-1],parameters[i]),0);return total;}
struct SweepContext{public GeneralSweptCurve surface;}
/// <summary>
/// Returns the radius vectors at u=0 and u=0.25, a quarter turn apart, so a surface point is guide
/// point + cos(2πu)·first + sin(2πu)·second.
/// </summary>
static(GeoVector,GeoVector)FrameVectors(double v,ref SweepContext a){GeoPoint p=a.surface.AlongCurve.PointAt(v);return(a.surface.PointAt(new GeoPoint2D(0,v))-p,a.surface.PointAt(new GeoPoint2D(.25,v))-p);}
struct IntegrationState{public Dictionary<double,double[]>coefficients;public List<ICurve2D>curves;public double[]nodes,weights;public double total,error;public int evaluations;public PriorityQueue<(ICurve2D,double,double,double,double,int),double>queue;}
static double Integrand(GeoPoint2D uv,ref SweepContext a,ref IntegrationState b)
{if(!b.coefficients.TryGetValue(uv.y,out double[]c)){double v=uv.y,h=1e-5;(GeoVector f,GeoVector g)=FrameVectors(v,ref a);GeoVector f1,f2;
// When the analytic frame derivative is unavailable, a fourth-order central difference with step
// 1e-5 is used, falling back to one-sided five-point formulas within 2h of either end, stepping
// inward.
if(!TryNormalCircleFrameDerivative(a.surface.AlongCurve,v,f,g,out f1,out f2)){if(v>=2*h&&v<=1-2*h){var z2=FrameVectors(v-2*h,ref a);var z1=FrameVectors(v-h,ref a);var p1=FrameVectors(v+h,ref a);var p2=FrameVectors(v+2*h,ref a);
f1=(z2.Item1-8*z1.Item1+8*p1.Item1-p2.Item1)/(12*h);f2=(z2.Item2-8*z1.Item2+8*p1.Item2-p2.Item2)/(12*h);}
else{if(v>.5)h=-h;var p1=FrameVectors(v+h,ref a);var p2=FrameVectors(v+2*h,ref a);var p3=FrameVectors(v+3*h,ref a);var p4=FrameVectors(v+4*h,ref a);
f1=(-25*f+48*p1.Item1-36*p2.Item1+16*p3.Item1-3*p4.Item1)/(12*h);f2=(-25*g+48*p1.Item2-36*p2.Item2+16*p3.Item2-3*p4.Item2)/(12*h);}}
GeoVector a6=a.surface.AlongCurve.PointAt(v)-GeoPoint.Origin,a7=ParameterDerivative(a.surface.AlongCurve,v),nxy=f^g;
c=new[]{.5*(a6*(g^f1)-a6*(f^f2))+nxy*a7,a6*(g^a7)+nxy*f1,-a6*(f^a7)+nxy*f2,.5*(a6*(g^f1)+a6*(f^f2)),.5*(a6*(g^f2)-a6*(f^f1))};b.coefficients[uv.y]=c;}
// Evaluates, as a trigonometric polynomial in r=2πu, the angular antiderivative of position dotted
// with the surface normal, divided by three for the divergence theorem.
double r=2*Math.PI*uv.x;return(c[0]*r+c[1]*Math.Sin(r)+c[2]*(1-Math.Cos(r))+.5*c[3]*Math.Sin(2*r)+.5*c[4]*(1-Math.Cos(2*r)))/3;}
static void CollectCurves(ICurve2D curve,ref IntegrationState a){if(curve is Path2D path){foreach(ICurve2D c in path.SubCurves)CollectCurves(c,ref a);return;}if(curve is Line2D||curve is BSpline2D||curve is Arc2D){a.curves.Add(curve);return;}throw new InvalidOperationException("Unsupported circular sweep boundary: "+curve?.GetType().Name);}
/// <summary>
/// Only the v-component of the boundary direction enters, since the line integral is taken in dv;
/// segments with no v change are skipped without evaluating the integrand.
/// </summary>
static double GaussSegment(ICurve2D curve,double from,double to,ref SweepContext a,ref IntegrationState b){double r=(to-from)/2,m=(to+from)/2,s=0;for(int i=0;i<b.nodes.Length;i++){double u=m+r*b.nodes[i];GeoVector2D d=curve.DirectionAt(u);if(d.y!=0)s+=b.weights[i]*Integrand(curve.PointAt(u),ref a,ref b)*d.y;}return r*s;}
/// <summary>
/// Priority is the negated error, so the queue hands back the segment with the largest error first.
/// </summary>
static void EvaluateSegment(ICurve2D c,double a,double b,int depth,ref SweepContext d,ref IntegrationState e)
{double m=(a+b)/2,fine=GaussSegment(c,a,m,ref d,ref e)+GaussSegment(c,m,b,ref d,ref e),coarse=GaussSegment(c,a,b,ref d,ref e),err=Math.Abs(fine-coarse);if(!double.IsFinite(fine)||!double.IsFinite(err))throw new InvalidOperationException("nonfinite integral");e.total+=fine;e.error+=err;e.evaluations++;e.queue.Enqueue((c,a,b,fine,err,depth),-err);}
}
/// <summary>
/// The exception records a fixed source label identifying the ClipRect struct.
/// </summary>
internal class ClipRectException : ApplicationException { public ClipRectException() { Source = "internal struct ClipRect"; } }
}
