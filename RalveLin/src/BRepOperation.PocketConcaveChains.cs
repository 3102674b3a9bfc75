/*
 * Rebuilds a shell along a chain of concave edges on a planar pocket floor, using a given fillet
 * radius. The floor face and its adjoining wall faces are replaced by three kinds of faces: a
 * floor face drawn in by the tangent distance, fillet faces from AddPocketFilletFacesAlongPath,
 * and ruled wall strips. The result is then sewn and checked.
 * TryRebuildPocketConcaveClosedEdgeChain handles a chain that forms a full loop around the floor.
 * TryRebuildPocketConcaveOpenBoundaryChain handles a chain that covers only part of the floor
 * loop; when exactly one loop segment is left out, it also adds endpoint caps from
 * MakePocketFilletEndpointCapFaceForIxviTo and splits neighbouring planar faces with
 * TryClonePlanarFaceWithLineBoundarySplitsForIxviTo. Both return null on any failed step, and the
 * open variant also rejects results whose volume, area or extent stray too far from the input.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using RalveLin.GeoObject;
using Path = RalveLin.GeoObject.Path;
namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Copies a planar face with its outline rebuilt so that each straight outline edge is cut
        /// at every given point lying on it within tolerance; curved edges are copied whole. Only
        /// the outline edges are rebuilt, and the new face is made from that single path. Returns
        /// null for a non-planar face, empty input, a path that does not close, or any exception.
        /// </summary>
        private static Face TryClonePlanarFaceWithLineBoundarySplitsForIxviTo(Face face,GeoPoint[] splitPoints,double tolerance)
        {
            if(face==null||splitPoints==null||splitPoints.Length==0)return null;
            if(!(face.Surface is PlaneSurface))return null;
            try
            {
Edge[] edges=face.OutlineEdges;
if(edges==null||edges.Length==0)return null;
List<ICurve> curves=new List<ICurve>();
for(int ei=0;ei<edges.Length;++ei)
{
Edge e=edges[ei];
if(e==null||e.Curve3D==null)return null;
// The endpoints are taken in the face's own direction of travel, so the pieces below follow the
// loop orientation whatever way the stored curve runs.
GeoPoint a=e.StartVertex(face).Position;
GeoPoint b=e.EndVertex(face).Position;
List<System.Tuple<double,GeoPoint>> splits=new List<System.Tuple<double,GeoPoint>>();
if(e.Curve3D is Line)
{
for(int pi=0;pi<splitPoints.Length;++pi)
{
double p;
// Points off the line, or outside it by more than tolerance, are skipped by the helper and give no
// split.
if(!TryLineParameterForPoint(a,b,splitPoints[pi],tolerance,out p))continue;
bool duplicate=false;
for(int j=0;j<splits.Count;++j)
{
// Two points whose parameters differ by at most tolerance count as one split. For example, with
// tolerance 1e-6, parameters 0.3 and 0.3000004 keep only the first point.
if(System.Math.Abs(splits[j].Item1-p)<=tolerance)
{
duplicate=true;
break;
}
}
if(!duplicate)splits.Add(System.Tuple.Create(p,splitPoints[pi]));
}
}
// An edge with no split, curved or straight, is copied and reversed when needed, so that it starts
// at this face's start vertex and the path stays end-to-end.
if(splits.Count==0)
{
ICurve boundaryCurve=e.Curve3D.Clone();
if(!Precision.IsEqual(boundaryCurve.StartPoint,a))boundaryCurve.Reverse();
curves.Add(boundaryCurve);
continue;
}
// Sorting by parameter puts the cut points in order from a to b, so consecutive points bound the
// sub-lines.
splits.Sort(delegate(System.Tuple<double,GeoPoint> x,System.Tuple<double,GeoPoint> y)
{
return x.Item1.CompareTo(y.Item1);
});
GeoPoint p0=a;
for(int si=0;si<splits.Count;++si)
{
if(!Precision.IsEqual(p0,splits[si].Item2))curves.Add(Line.TwoPoints(p0,splits[si].Item2));
p0=splits[si].Item2;
}
if(!Precision.IsEqual(p0,b))curves.Add(Line.TwoPoints(p0,b));
}
Path path=Path.Construct();
if(!path.Set(curves.ToArray())||!path.IsClosed)return null;
// The exact planar face builder is tried first; the approximate ordered-border builder is the
// fallback.
Face result=MakePlanarFaceFromPathForIxviTo(path);
if(result==null)result=MakePlanarFaceFromPathApproxOrderedBorderForIxviTo(path);
if(result==null)return null;
// A face that fails its consistency check gets one orientation flip; if it still fails, the copy
// is dropped.
if(!result.CheckConsistency())
{
result.ReverseOrientation();
if(!result.CheckConsistency())return null;
}
return result;
            }
            catch{return null;}
        }
        /// <summary>
        /// Builds the flat end cap of a pocket fillet at a chain endpoint. The cap is a closed
        /// profile: a line from the corner to the floor tangent point, the fillet arc, and a line
        /// from the wall tangent point back to the corner. Returns null for null directions,
        /// invalid fillet dimensions, a degenerate arc, or any exception.
        /// </summary>
        private static Face MakePocketFilletEndpointCapFaceForIxviTo(GeoPoint corner,GeoVector floorVoidDirection,GeoVector wallVoidDirection,double radius)
        {
            try
            {
// GeoVector is copied by value here, so Norm below changes only these local copies and not the
// caller's directions.
GeoVector floorNormalized=floorVoidDirection;
GeoVector wallNormalized=wallVoidDirection;
if(floorNormalized.IsNullVector()||wallNormalized.IsNullVector())return null;
floorNormalized.Norm();
wallNormalized.Norm();
double floorTangentDistance,wallTangentDistance;
if(!TryGetPocketFilletDimensions(floorNormalized,wallNormalized,radius,out floorTangentDistance,out wallTangentDistance))return null;
GeoPoint floorTangent=corner+floorTangentDistance*floorNormalized;
GeoPoint wallTangent=corner+floorTangentDistance*wallNormalized;
GeoPoint arcCenter=corner+wallTangentDistance*(floorNormalized+wallNormalized);
GeoVector centerToFloor=floorTangent-arcCenter;
GeoVector centerToWall=wallTangent-arcCenter;
// The cross product of the two centre-to-tangent vectors is the arc plane normal. It is null when
// they are parallel, which would leave the arc without a plane.
GeoVector arcNormal=centerToFloor^centerToWall;
if(centerToFloor.IsNullVector()||centerToWall.IsNullVector()||arcNormal.IsNullVector())return null;
arcNormal.Norm();
GeoVector arcXAxis=arcNormal^centerToFloor;
if(arcXAxis.IsNullVector())return null;
arcXAxis.Norm();
// The dot product is clamped to [-1, 1] before Acos, so that rounding just past 1 gives 0 instead
// of NaN.
double angle=System.Math.Acos(System.Math.Max(-1d,System.Math.Min(1d,centerToFloor.Normalized*centerToWall.Normalized)));
// The sweep must lie strictly between 0 and pi; a zero or half-turn arc leaves no usable cap
// profile.
if(angle<=Precision.eps||angle>=System.Math.PI)return null;
Plane arcPlane=new Plane(arcCenter,centerToFloor,arcXAxis);
Ellipse arc=Ellipse.Construct();
// The arc starts at angle 0 in a plane spanned by centerToFloor and arcXAxis, so it begins in the
// floor tangent direction and sweeps the measured angle towards the wall tangent.
arc.SetArcPlaneCenterRadiusAngles(arcPlane,arcCenter,radius,0d,angle);
Path path=Path.Construct();
ICurve[] curves={Line.TwoPoints(corner,floorTangent),arc,Line.TwoPoints(wallTangent,corner)};
// Path.Set must accept the three curves as a closed loop, or the cap is rejected before any face
// is built.
if(!path.Set(curves)||!path.IsClosed)return null;
Face face=MakePlanarFaceFromPathForIxviTo(path);
if(face==null)face=MakePlanarFaceFromPathApproxOrderedBorderForIxviTo(path);
if(face==null)return null;
if(!face.CheckConsistency())
{
face.ReverseOrientation();
if(!face.CheckConsistency())return null;
}
return face;
            }
            catch{return null;}
        }
        /// <summary>
        /// Handles an edge chain that forms a closed loop. Each edge must border one common planar
        /// floor face, and all wall faces must rise to one common height. The floor and walls are
        /// replaced by a drawn-in floor, fillet faces and ruled wall strips, and the result is
        /// sewn; null is returned on any failed condition.
        /// </summary>
        private static Shell TryRebuildPocketConcaveClosedEdgeChain(Shell toRound,List<Edge> orderedEdges,Path path,double radius,GeoVector primaryVoidDirection,GeoVector secondaryVoidDirection)
        {
            if(toRound==null||orderedEdges==null||path==null||!path.IsClosed)return null;
            // Counts how many chain edges each face touches. Only a face touched by every edge can
            // be the floor.
            Dictionary<Face,int> faceCounts=new Dictionary<Face,int>();
            for(int ei=0;ei<orderedEdges.Count;++ei)
            {
Edge edge=orderedEdges[ei];
if(edge.PrimaryFace!=null)
{
int count;
// TryGetValue leaves count at 0 for a face not yet seen, so the first touch stores 1.
faceCounts.TryGetValue(edge.PrimaryFace,out count);
faceCounts[edge.PrimaryFace]=count+1;
}
if(edge.SecondaryFace!=null)
{
int count;
faceCounts.TryGetValue(edge.SecondaryFace,out count);
faceCounts[edge.SecondaryFace]=count+1;
}
            }
            Face floorFace=null;
            foreach(KeyValuePair<Face,int>kv in faceCounts)
            {
if(kv.Value==orderedEdges.Count&&kv.Key.Surface is PlaneSurface)
{
floorFace=kv.Key;
break;
}
            }
            Plane floorPlane;
            if(floorFace==null||!TryGetPlane(floorFace,out floorPlane))return null;
            GeoVector normal=floorPlane.Normal;
            normal.Norm();
            GeoVector floorVoidDirection;
            GeoVector wallVoidDirection;
            // The void direction less aligned with the floor normal is taken as the floor
            // direction; the other one is taken as the wall direction.
            if(System.Math.Abs(primaryVoidDirection.Normalized*normal)<System.Math.Abs(secondaryVoidDirection.Normalized*normal))
            {
floorVoidDirection=primaryVoidDirection.Normalized;
wallVoidDirection=secondaryVoidDirection.Normalized;
            }
            else
            {
floorVoidDirection=secondaryVoidDirection.Normalized;
wallVoidDirection=primaryVoidDirection.Normalized;
            }
            // The wall direction must be within about 26 degrees of the floor normal (absolute
            // cosine at least 0.9), otherwise the pocket shape is not handled.
            if(System.Math.Abs(wallVoidDirection*normal)<0.9)return null;
            double floorTangentDistance,wallTangentDistance;
            if(!TryGetPocketFilletDimensions(floorVoidDirection,wallVoidDirection,radius,out floorTangentDistance,out wallTangentDistance))return null;
            HashSet<Face> wallFaces=new HashSet<Face>();
            for(int ei=0;ei<orderedEdges.Count;++ei)
            {
Face wallFace=orderedEdges[ei].OtherFace(floorFace);
// Every chain edge must have a second face other than the floor; those faces are the walls that
// get rebuilt.
if(wallFace==null||wallFace==floorFace)return null;
wallFaces.Add(wallFace);
            }
            double maxHeight=0d;
            foreach(Face wallFace in wallFaces)
            {
double faceHeight=0d;
Vertex[] vertices=wallFace.Vertices;
for(int vi=0;vi<vertices.Length;++vi)
{
// Height is the largest distance of any wall vertex from the path start, measured along the wall
// direction.
faceHeight=System.Math.Max(faceHeight,(vertices[vi].Position-path.StartPoint)*wallVoidDirection);
}
// Each wall must rise above the fillet's tangent distance, otherwise the fillet would not fit on
// it.
if(faceHeight<=floorTangentDistance+Precision.eps)return null;
if(maxHeight==0d)maxHeight=faceHeight;
else
{
// All walls must reach the first wall's height within max(height*1e-6, eps*1000). For example, a
// height of 10 allows a difference of about 1e-5.
double heightTolerance=System.Math.Max(maxHeight*1e-06,Precision.eps*1000d);
if(System.Math.Abs(faceHeight-maxHeight)>heightTolerance)return null;
}
            }
            List<IxviToGeneralTangentSegment> segments;
            HashSet<Edge> selectedEdges;
            if(!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(floorFace,orderedEdges.ToArray(),out segments,out selectedEdges))return null;
            // For a closed chain, every segment of the floor boundary loop must be one of the
            // chain edges.
            if(selectedEdges.Count!=segments.Count)return null;
            double cross=SignedAreaOnPlaneForIxviToGeneral(floorPlane,segments);
            // A near-zero signed area means the loop has no usable winding, so it cannot say which
            // side the floor lies on.
            if(System.Math.Abs(cross)<=Precision.eps)return null;
            bool normalOnLeft=cross>0d;
            GeoPoint floorCenter=CenterOfFaceVertices(floorFace);
            List<ICurve> floorCurves=new List<ICurve>();
            for(int si=0;si<segments.Count;++si)
            {
// Each loop segment gets a curve made with floorTangentDistance, the loop winding and the floor
// centre; together these curves bound the new floor face.
IxviToGeneratedCurve generated=MakeGeneratedSegmentForIxviTo(floorPlane,segments[si],GeoVector.NullVector,floorTangentDistance,normalOnLeft,floorCenter);
if(generated==null||generated.Curve==null)return null;
floorCurves.Add(generated.Curve);
            }
            Path floorTopPath=Path.Construct();
            if(!floorTopPath.Set(floorCurves.ToArray())||!floorTopPath.IsClosed)return null;
            Face floorTopFace=MakePlanarFaceFromPathForIxviTo(floorTopPath);
            if(floorTopFace==null)return null;
            List<Face> faces=new List<Face>();
            // Every face other than the floor and the walls is copied unchanged into the new face
            // list.
            foreach(Face face in toRound.Faces)
            {
if(face!=floorFace&&!wallFaces.Contains(face))
{
Face clone=face.Clone() as Face;
if(clone!=null)faces.Add(clone);
}
            }
            faces.Add(floorTopFace);
            if(!AddPocketFilletFacesAlongPath(faces,path,floorVoidDirection,wallVoidDirection,radius))return null;
            ICurve[] sourceCurves=path.Curves;
            // The ruled wall strips run from the fillet's top edge (the path lifted by the tangent
            // distance) up to the wall height, both measured along the wall direction.
            ModOp floorTopModification=ModOp.Translate(floorTangentDistance*wallVoidDirection);
            ModOp wallBottomModification=ModOp.Translate(maxHeight*wallVoidDirection);
            for(int ci=0;ci<sourceCurves.Length;++ci)
            {
ICurve floorTopBoundary=sourceCurves[ci].CloneModified(floorTopModification);
ICurve wallBottomBoundary=sourceCurves[ci].CloneModified(wallBottomModification);
if(!AddRuledFaceBetweenCurvesForIxviTo(faces,floorTopBoundary,wallBottomBoundary))return null;
            }
            Shell candidate=SewChamferFacesForIxviTo(faces,"IxviTo PocketFilletClosed",false);
            // Only a shell with no open edges that passes its consistency check is returned.
            if(candidate==null||candidate.OpenEdges.Length!=0||!candidate.CheckConsistency())return null;
            return candidate;
        }
        /// <summary>
        /// Handles an open edge chain that covers only part of a planar floor's boundary loop.
        /// Unselected loop segments keep the original boundary line. When exactly one segment is
        /// left out, the ends are closed with caps, and neighbouring planar faces are split where
        /// the new wall strips begin. The shell is closed by edge pairing, patch faces or sewing,
        /// then checked against the input's volume, area and extent.
        /// </summary>
        private static Shell TryRebuildPocketConcaveOpenBoundaryChain(Shell toRound,Face floorFace,List<Edge> orderedEdges,Path path,double radius,GeoVector primaryVoidDirection,GeoVector secondaryVoidDirection)
        {
            // Fail always returns null, so every failure path yields null; the reason text has no
            // effect on the result.
            Shell Fail(string reason)
            {
return null;
            }
            if(toRound==null||floorFace==null||orderedEdges==null||path==null)return Fail("null input");
            // The path must be open, and the chain must have at least two edges.
            if(path.IsClosed||orderedEdges.Count<2)return Fail("not open chain");
            Plane floorPlane;
            if(!TryGetPlane(floorFace,out floorPlane))return Fail("floor plane failed");
            GeoVector normal=floorPlane.Normal;
            if(normal.IsNullVector())return Fail("null floor normal");
            normal.Norm();
            GeoVector floorVoidDirection,wallVoidDirection;
            if(System.Math.Abs(primaryVoidDirection.Normalized*normal)<System.Math.Abs(secondaryVoidDirection.Normalized*normal))
            {
floorVoidDirection=primaryVoidDirection.Normalized;
wallVoidDirection=secondaryVoidDirection.Normalized;
            }
            else
            {
floorVoidDirection=secondaryVoidDirection.Normalized;
wallVoidDirection=primaryVoidDirection.Normalized;
            }
            if(floorVoidDirection.IsNullVector()||wallVoidDirection.IsNullVector())
            return Fail("null void direction");
            if(System.Math.Abs(wallVoidDirection*normal)<0.9)
            return Fail("wall direction not normal");
            double floorTangentDistance,wallTangentDistance;
            if(!TryGetPocketFilletDimensions(floorVoidDirection,wallVoidDirection,radius,out floorTangentDistance,out wallTangentDistance))
            return Fail("invalid dimensions");
            // The local function at the end may reverse the wall direction so that it points
            // towards the side where the wall vertices lie.
            if(!EnsurePocketWallVoidDirectionSideForIxviTo(ref wallVoidDirection))
            return Fail("wall direction side failed");
            HashSet<Face> wallFaces=new HashSet<Face>();
            for(int ei=0;ei<orderedEdges.Count;++ei)
            {
Face other=orderedEdges[ei].OtherFace(floorFace);if(other==null||other==floorFace)
return Fail("wall face failed");
wallFaces.Add(other);
            }
            double height=0d;
            
            foreach(Face wallFace in wallFaces)
            {
try{
foreach(Vertex v in wallFace.Vertices)
{
double z=(v.Position-path.StartPoint)*wallVoidDirection;
if(z>height)height=z;
}
 }catch{
return Fail("wall height exception");
 }
            }
            // The height allowance is max(eps*1000, height*1e-8). For example, a height of 20
            // gives max(eps*1000, 2e-7).
            double allowedZDiff=System.Math.Max(Precision.eps*1000d,height*1e-08);
            if(height+allowedZDiff<floorTangentDistance)
            return Fail("wall height too small");
            List<IxviToGeneralTangentSegment> segments;
            HashSet<Edge> selectedEdges;
            if(!TryOrderFaceBoundaryLoopContainingEdgesForIxviTo(floorFace,orderedEdges.ToArray(),out segments,out selectedEdges))
            return Fail("boundary loop failed");
            // At least one segment of the loop must be selected and at least one left out; a fully
            // selected loop is not an open case.
            if(selectedEdges.Count==0||selectedEdges.Count>=segments.Count)
            return Fail("selection count unsupported");
            bool selectedAllButOne=(selectedEdges.Count==segments.Count-1);
            double cross=SignedAreaOnPlaneForIxviToGeneral(floorPlane,segments);
            if(System.Math.Abs(cross)<=Precision.eps)
            return Fail("zero area");
            bool normalOnLeft=cross>0d;
            GeoPoint floorCenter=CenterOfFaceVertices(floorFace);
            // With exactly one segment left out, the wall faces and height are gathered again by
            // the same rules before the floor curves are built.
            if(selectedAllButOne)
            {
wallFaces.Clear();
for(int ei=0;ei<orderedEdges.Count;++ei)
{
Face other=orderedEdges[ei].OtherFace(floorFace);
if(other==null||other==floorFace)return Fail("wall face remap failed");
wallFaces.Add(other);
            }
            height=0d;
            foreach(Face wallFace in wallFaces)
            {
try{
foreach(Vertex v in wallFace.Vertices)
{
double z=(v.Position-path.StartPoint)*wallVoidDirection;
if(z>height)height=z;
}
 }catch{
return Fail("wall height remap exception");
 }
            }
            allowedZDiff=System.Math.Max(Precision.eps*1000d,height*1e-08);
            if(height+allowedZDiff<floorTangentDistance)return Fail("wall height remap too small");
            }
            List<IxviToGeneratedCurve> floorCurves=new List<IxviToGeneratedCurve>();
            for(int si=0;si<segments.Count;++si)
            {
IxviToGeneralTangentSegment seg=segments[si];
bool selected=selectedEdges.Contains(seg.Edge);
// Unselected segments get offset 0, so they stay on the original floor boundary. Selected ones are
// drawn in by the tangent distance.
IxviToGeneratedCurve generated=MakeGeneratedSegmentForIxviTo(floorPlane,seg,GeoVector.NullVector,selected?floorTangentDistance:0d,normalOnLeft,floorCenter);
if(generated==null||generated.Curve==null)return Fail("floor curve failed");
floorCurves.Add(generated);
            }
            // With more than one segment left out, the top curves are trimmed where selected and
            // unselected segments meet.
            if(!selectedAllButOne)
            {
if(!TrimTopCurvesAtSelectionTransitionsForOpenPathIxviTo(floorPlane,segments,selectedEdges,floorCurves))return Fail("transition trim failed");
            }
            Path partialFloorPath=MakePathFromGeneratedCurvesForOpenPathIxviTo(floorCurves,selectedAllButOne);
            if(partialFloorPath==null||!partialFloorPath.IsClosed)return Fail("reduced floor path failed");
            Face floorTopFace=MakePlanarFaceFromPathForIxviTo(partialFloorPath);
            if(floorTopFace==null)
            floorTopFace=MakePlanarFaceFromPathApproxOrderedBorderForIxviTo(partialFloorPath);
            if(floorTopFace==null)
            return Fail("reduced floor face failed");
            List<Face> faces=new List<Face>();
            GeoPoint[] pocketSplitPoints=null;
            BoundingCube pocketExtent=toRound.GetExtent(0d);
            // The curve tolerance scales with the model. For example, an extent size of 100 gives
            // max(1e-6, eps*1000).
            double pocketCurveTolerance=System.Math.Max(pocketExtent.Size*1e-08,Precision.eps*1000d);
            if(selectedAllButOne)
            {
// These points are where the rebuilt wall strips' lower edges begin and end: the path ends lifted
// by the tangent distance. Neighbouring planar faces are split there so they share vertices with
// the new faces.
pocketSplitPoints=new GeoPoint[]{path.StartPoint+floorTangentDistance*wallVoidDirection,path.EndPoint+floorTangentDistance*wallVoidDirection};
            }
            foreach(Face face in toRound.Faces)
            {
if(face!=null&&face!=floorFace&&!wallFaces.Contains(face))
{
Face clone=null;
if(pocketSplitPoints!=null&&face.Surface is PlaneSurface)
{
clone=TryClonePlanarFaceWithLineBoundarySplitsForIxviTo(face,pocketSplitPoints,pocketCurveTolerance);
}
// A face that cannot be split, or that is not planar, is copied unchanged.
if(clone==null)clone=face.Clone() as Face;
if(clone!=null)faces.Add(clone);
}
            }
            faces.Add(floorTopFace);
            long filletStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
            if(!AddPocketFilletFacesAlongPath(faces,path,floorVoidDirection,wallVoidDirection,radius))
            return Fail("fillet faces failed");
            if(selectedAllButOne)
            {
long capStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
// Caps at both path ends close the fillet where the selection stops; both caps are required.
Face startCap=MakePocketFilletEndpointCapFaceForIxviTo(path.StartPoint,floorVoidDirection,wallVoidDirection,radius);
Face endCap=MakePocketFilletEndpointCapFaceForIxviTo(path.EndPoint,floorVoidDirection,wallVoidDirection,radius);
if(startCap==null||endCap==null)return Fail("endpoint cap failed");
faces.Add(startCap);
faces.Add(endCap);
            }
            ICurve[] sourceCurves=path.Curves;
            GeoVector floorBottomOffset=floorTangentDistance*wallVoidDirection;
            GeoVector wallBottomOffset=height*wallVoidDirection;
            ModOp floorTopModification=ModOp.Translate(floorBottomOffset);
            ModOp wallBottomModification=ModOp.Translate(wallBottomOffset);
            // The wall strips are added only when the walls rise above the fillet's top by more
            // than the allowance. Otherwise the fillet reaches the wall top and no strip is
            // needed.
            if(height>floorTangentDistance+allowedZDiff)
            {
long wallStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
for(int ci=0;ci<sourceCurves.Length;++ci)
{
long faceStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
ICurve floorTopBoundary=sourceCurves[ci].CloneModified(floorTopModification);
ICurve wallBottomBoundary=sourceCurves[ci].CloneModified(wallBottomModification);
if(!AddRuledFaceBetweenCurvesForIxviTo(faces,floorTopBoundary,wallBottomBoundary))return Fail("wall face rebuild failed");
            }
            }
            Shell candidate=null;
            try
            {
long shellStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
Shell buildShell=Shell.MakeShell(faces.ToArray(),true);
// The patch tolerance is the largest of curve tolerance*10, radius*1e-4 and eps*1000. For example,
// a curve tolerance of 1e-6 with radius 2 gives 2e-4.
double patchMeshTolerance=System.Math.Max(pocketCurveTolerance*10d,System.Math.Max(radius*0.0001,Precision.eps*1000d));
try
{
long patchStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
buildShell.TryConnectOpenEdges();
if(buildShell.OpenEdges.Length!=0)
{
Edge[] firstPatchOpenEdges=buildShell.OpenEdges;
long tryConnectStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
// Open edges left by plain connection are paired within the patch tolerance, and vertices at
// nearly equal positions are then merged. This is done twice, with the edge cache cleared each
// time, so that OpenEdges is recomputed.
TryConnectOpenEdgePairsWithTolerance(buildShell,patchMeshTolerance,false,firstPatchOpenEdges,false,true,false);
NormalizeFaceVerticesByPosition(buildShell.Faces,patchMeshTolerance);
buildShell.ClearEdgeCache();
if(buildShell.OpenEdges.Length!=0)
{
tryConnectStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
TryConnectOpenEdgePairsWithTolerance(buildShell,patchMeshTolerance,false,buildShell.OpenEdges,false,true,false);
NormalizeFaceVerticesByPosition(buildShell.Faces,patchMeshTolerance);
buildShell.ClearEdgeCache();
}
// CloseOpenEdges is tried only when more than one segment is left out; its exceptions are ignored.
if(buildShell.OpenEdges.Length!=0&&!selectedAllButOne)
{
try{buildShell.CloseOpenEdges(null);}catch(System.Exception){/* best effort */ }
}
bool remainingOpen=buildShell.OpenEdges.Length!=0;
if(remainingOpen)
{
List<Face> seedFaces=new List<Face>(faces);
List<Face> patchFaces=new List<Face>();
// Patch faces for the remaining open boundary loops are built against a plane at the wall top
// whose normal is the wall direction.
Plane patchPlane=new Plane(path.StartPoint+height*wallVoidDirection,wallVoidDirection);
long primaryPatchStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();List<Face> directPatchFaces;if(TryAddPocketFilletPatchFacesForBoundaryLoopsIxviTo(seedFaces,buildShell.OpenEdges,patchPlane,patchMeshTolerance,out directPatchFaces))
{
patchFaces.AddRange(directPatchFaces);
try
{
Shell patchShell=null;
// Up to three passes each rebuild a shell from seedFaces, connect edges, and stop once no open
// edges remain or no more patch faces can be made.
for(int patchPass=0;patchPass<3;++patchPass){
long rebuildStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
patchShell=Shell.MakeShell(seedFaces.ToArray(),true);
long prepareStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
patchShell.TryConnectOpenEdges();
if(patchShell.OpenEdges.Length!=0)
{
long patchTryConnectStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
TryConnectOpenEdgePairsWithTolerance(patchShell,patchMeshTolerance,false,patchShell.OpenEdges,false,true,false);
NormalizeFaceVerticesByPosition(patchShell.Faces,patchMeshTolerance);
patchShell.ClearEdgeCache();
}
// int.MaxValue marks a count that could not be read, so such a shell is treated as still open.
int patchOpenEdges=int.MaxValue;
try
{
patchOpenEdges=patchShell.OpenEdges.Length;
 }catch{
}
if(patchOpenEdges==0)break;
long loopStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
List<Face> iterationPatchFaces;
if(!TryAddPocketFilletPatchFacesForBoundaryLoopsIxviTo(seedFaces,patchShell.OpenEdges,patchPlane,patchMeshTolerance,out iterationPatchFaces))break;
patchFaces.AddRange(iterationPatchFaces);
}
long finalizeStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
try
{
patchShell.RecalcVertices();
 }catch{
}
long orientStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
try
{
patchShell.AssertOutwardOrientation();
 }catch{
}
int patchShellOpenEdges=int.MaxValue;
try{patchShellOpenEdges=patchShell.OpenEdges.Length;}catch{}
if(patchShellOpenEdges!=int.MaxValue&&patchShellOpenEdges!=0)
{
Edge[] patchShellEdges=patchShell.OpenEdges;
int logCount=System.Math.Min(patchShellEdges.Length,16);
for(int ei=0;ei<logCount;++ei){
ICurve oc=patchShellEdges[ei].Curve3D;
if(oc!=null){GeoPoint os=oc.StartPoint;GeoPoint oe=oc.EndPoint;}
}
}
// Only a closed patch shell with no open edges is used to rebuild buildShell from the seed and
// patch faces.
if(patchShellOpenEdges==0&&patchShell.IsClosed)
{
buildShell=TryRebuildPocketFilletClosedShellFromSeedAndPatchFacesIxviTo(seedFaces,patchFaces,patchMeshTolerance,patchShell);
}
 }
 catch(System.Exception)
 {
}
}
}
}
 }
 catch(System.Exception)
 {
}
// Vertex recalculation and outward orientation each run in their own try, so a failure in one does
// not skip the other.
try
{
buildShell.RecalcVertices();
 }
 catch{
}
try
{
buildShell.AssertOutwardOrientation();
 }
 catch{
}
int openEdgeCount=int.MaxValue;
try{openEdgeCount=buildShell.OpenEdges.Length;}catch{}
if(openEdgeCount!=int.MaxValue&&openEdgeCount!=0)
{
int logCount=System.Math.Min(buildShell.OpenEdges.Length,24);
for(int ei=0;ei<logCount;++ei){
ICurve oc=buildShell.OpenEdges[ei].Curve3D;
if(oc!=null){GeoPoint os=oc.StartPoint;GeoPoint oe=oc.EndPoint;}
}
}
// buildShell becomes the candidate only when it is closed with no open edges; otherwise the faces
// are sewn below.
if(openEdgeCount==0&&buildShell.IsClosed){candidate=buildShell;}
 }
 catch(System.Exception)
 {
}
if(candidate==null)
candidate=SewChamferFacesForIxviTo(faces,"IxviTo PocketFilletOpenBoundary",false);
if(candidate==null)
return Fail("sew failed");
int candidateOpenEdgeCount=int.MaxValue;
try{candidateOpenEdgeCount=candidate.OpenEdges.Length;}catch{}
if(candidateOpenEdgeCount!=0||!candidate.IsClosed)return null;
Shell cleanedCandidate;
// The duplicate-face tolerance is max(radius*1e-4, eps*1000). It is used both to remove duplicate
// coplanar faces and to check for them below.
double patchDuplicateTolerance=System.Math.Max(radius*0.0001,Precision.eps*1000d);
if(IxviToTryRemoveDuplicateCoplanarFaces(candidate,patchDuplicateTolerance,out cleanedCandidate))
{
candidate=cleanedCandidate;
}
double originalVolume=0d;
double candidateVolume=0d;
double volumeRatio=0d;
double originalArea=0d;
double candidateArea=0d;
double areaRatio=0d;
double originalMaxFace=0d;
double candidateMaxFace=0d;
double maxFaceRatio=0d;
try
{
long volumeStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
// The volume tolerance is the largest of radius*0.001, eps*10000 and extent size*1e-4. For
// example, radius 2 with extent size 100 gives 0.01.
double modelTolerance=System.Math.Max(radius*0.001,Precision.eps*10000d);
try
{
BoundingCube originalExtent=toRound.GetExtent(0d);
modelTolerance=System.Math.Max(modelTolerance,originalExtent.Size*0.0001);
}catch{}
originalVolume=System.Math.Abs(toRound.Volume(modelTolerance));
candidateVolume=System.Math.Abs(candidate.Volume(modelTolerance));
if(originalVolume>Precision.eps)volumeRatio=candidateVolume/originalVolume;
// A rebuilt volume above 1.5 times the original logs the dominant face volumes of both shells; the
// same bound rejects the result further down.
if(originalVolume>Precision.eps&&candidateVolume>Precision.eps&&volumeRatio>1.5)
{
IxviToLogDominantFaceVolumes("[RoundEdges] open-boundary pocket original",toRound.Faces,modelTolerance);
IxviToLogDominantFaceVolumes("[RoundEdges] open-boundary pocket rebuilt",candidate.Faces,modelTolerance);
}
 }catch{}
try
{
long areaStopwatch=System.Diagnostics.Stopwatch.GetTimestamp();
originalArea=IxviToFacesArea(toRound.Faces);
candidateArea=IxviToFacesArea(candidate.Faces);
if(originalArea>Precision.eps)areaRatio=candidateArea/originalArea;
originalMaxFace=IxviToMaxFaceArea(toRound.Faces);
candidateMaxFace=IxviToMaxFaceArea(candidate.Faces);
if(originalMaxFace>Precision.eps)maxFaceRatio=candidateMaxFace/originalMaxFace;
 }catch{}
double expectedCenterShift=0d;
double maxCenterShiftLimit=0d;
try
{
BoundingCube originalExtent=toRound.GetExtent(0d);
BoundingCube candidateExtent=candidate.GetExtent(0d);
// The largest absolute difference between matching bounding box bounds of the input and the
// candidate is measured here.
expectedCenterShift=System.Math.Max(expectedCenterShift,System.Math.Abs(originalExtent.Xmin-candidateExtent.Xmin));
expectedCenterShift=System.Math.Max(expectedCenterShift,System.Math.Abs(originalExtent.Xmax-candidateExtent.Xmax));
expectedCenterShift=System.Math.Max(expectedCenterShift,System.Math.Abs(originalExtent.Ymin-candidateExtent.Ymin));
expectedCenterShift=System.Math.Max(expectedCenterShift,System.Math.Abs(originalExtent.Ymax-candidateExtent.Ymax));
expectedCenterShift=System.Math.Max(expectedCenterShift,System.Math.Abs(originalExtent.Zmin-candidateExtent.Zmin));
expectedCenterShift=System.Math.Max(expectedCenterShift,System.Math.Abs(originalExtent.Zmax-candidateExtent.Zmax));
// The allowed bound shift is max(max(size, radius)*1e-5, eps*10000). For example, an extent size
// of 100 allows about 0.001.
maxCenterShiftLimit=System.Math.Max(System.Math.Max(originalExtent.Size,radius)*0.00001,Precision.eps*10000d);
 }catch{}
if(maxCenterShiftLimit>0d&&expectedCenterShift>maxCenterShiftLimit)
return null;
const double minimumAcceptableVolumeRatio=0.5;
// Each ratio test runs only when both values exceed eps, so a measure that failed and stayed 0
// does not reject the result.
if(originalVolume>Precision.eps&&candidateVolume>Precision.eps&&volumeRatio<minimumAcceptableVolumeRatio)
{
return null;
}
const double maximumAcceptableVolumeRatio=1.5;
if(originalVolume>Precision.eps&&candidateVolume>Precision.eps&&volumeRatio>maximumAcceptableVolumeRatio)
{
return null;
}
const double maximumAcceptedFaceAreaRatio=3.0;
const double maximumAcceptedSelectedMaxFaceRatio=1.25;
// Total face area may grow at most threefold. With one segment left out, the largest single face
// may grow by at most 25 percent.
if(originalArea>Precision.eps&&candidateArea>Precision.eps&&areaRatio>maximumAcceptedFaceAreaRatio)
{
return null;
}
if(selectedAllButOne&&originalMaxFace>Precision.eps&&candidateMaxFace>Precision.eps&&maxFaceRatio>maximumAcceptedSelectedMaxFaceRatio)
{
return null;
}
if(IxviToHasDuplicateCoplanarFaces(candidate.Faces,patchDuplicateTolerance))
{
return null;
}
// The rebuilt shell must have at least as many faces as the input.
if(candidate.Faces.Length<toRound.Faces.Length)
{
return null;
}
int finalOpenEdgeCount=int.MaxValue;
try{finalOpenEdgeCount=candidate.OpenEdges.Length;}catch{}
// Open edges and closure are checked once more after duplicate removal, because that step may have
// replaced the candidate.
if(finalOpenEdgeCount!=0||!candidate.IsClosed)return null;
return candidate;
// The walls rise from the floor along the wall direction: it is turned round when the wall vertices
// lie on the other side of the floor, and fails when they lie on neither side.
bool EnsurePocketWallVoidDirectionSideForIxviTo(ref GeoVector direction)
{
// above and below hold the furthest wall vertex distance on each side of the path start along the
// given direction.
double above=0d,below=0d;
foreach(Edge edge in orderedEdges)
{
Face wall=edge.OtherFace(floorFace);
if(wall==null)continue;
foreach(Vertex v in wall.Vertices)
{
double z=(v.Position-path.StartPoint)*direction;
above=System.Math.Max(above,z);
below=System.Math.Max(below,-z);
}
}
// The side tolerance is max(eps*1000, radius*1e-6). For example, above 0.1 and below 10 reverses
// the direction, while both below the tolerance gives failure.
double sideTolerance=System.Math.Max(Precision.eps*1000d,radius*1e-06);
if(above<=sideTolerance&&below<=sideTolerance)return false;
if(below>above)direction=-direction;
return true;
}
        }
    }
}
