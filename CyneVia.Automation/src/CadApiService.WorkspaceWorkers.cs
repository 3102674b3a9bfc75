/*
 * Inserts prepared objects and dimensions into the project, and maps named worker operations to
 * the entity IDs they read and to static workers that build results from already resolved objects.
 * WorkspaceSources and ExecuteWorkspaceWorker switch on the same operation strings. Each worker
 * receives a dictionary of objects keyed by entity ID and returns a WorkspaceResult. That result
 * holds new geometry, a second list of source IDs, and for measurements a JSON payload. Inserting
 * methods check the current layer lock, apply project defaults, validate, and only then add inside
 * Atomic, so a failed check adds nothing.
 */
namespace CyneVia.Automation;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using CyneVia.Api;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using GeoObject = RalveLin.GeoObject;

public sealed partial class CadApiService : ICadApi, ICadModelApi, ICadWorkspaceApi, ICadFileApi, ICadInteractionApi, ICadJobApi, ICadAutomationApi, ICadInputApi, IDisposable
{
    /// <summary>
    /// The lock check comes before SetDefaults, so a locked layer rejects the object before it is
    /// changed. The current color is set after SetDefaults, so it replaces whatever color the
    /// defaults gave.
    /// </summary>
    private GeoObject.IGeoObject[] InsertPrepared(GeoObject.IGeoObject o)
    {
        if(project.LayerList.Current?.Locked==true) throw new CadApiException("layer_locked","Current layer is locked.");
        project.SetDefaults(o);
        if(o is IColorDef c)c.ColorDef=project.ColorList.Current;
        ValidateGeometry(o);
        Atomic(()=>AddObjects([o]));
        return [o];
    }

    private GeoObject.IGeoObject[] CreateDimension(DimensionParameters p)
    {
        // Only these exact lowercase strings are matched. Any other spelling or casing throws.
        var kind=p.Kind switch{"linear"=>GeoObject.Dimension.EDimType.Linear,"coordinate"=>GeoObject.Dimension.EDimType.Coordinate,"angle"=>GeoObject.Dimension.EDimType.Angle,"radius"=>GeoObject.Dimension.EDimType.Radius,"diameter"=>GeoObject.Dimension.EDimType.Diameter,"leader"=>GeoObject.Dimension.EDimType.Leader,"baseline"=>GeoObject.Dimension.EDimType.Baseline,_=>throw Invalid("Unknown dimension kind.")};
        // The second argument to Vertices depends on the kind: 1 for radius, diameter and leader,
        // 3 for angle, and 2 for linear, coordinate and baseline.
        var pts=Vertices(p.Points,kind is GeoObject.Dimension.EDimType.Radius or GeoObject.Dimension.EDimType.Diameter or GeoObject.Dimension.EDimType.Leader?1:kind==GeoObject.Dimension.EDimType.Angle?3:2,false);
        // The 100-point cap is checked after Vertices has parsed the whole list.
        if(pts.Length>100)throw Invalid("Maximum 100 dimension points.");
        // Both vectors are parsed and passed to Perpendicular before the dimension is constructed.
        var normal=Vector(p.Normal,true);var direction=Vector(p.Direction,true);Perpendicular(normal,direction);
        var d=GeoObject.Dimension.Construct();d.DimType=kind;d.Normal=normal;d.DimLineDirection=direction;d.DimLineRef=Point(p.TextPosition);
        foreach(var point in pts)d.AddPoint(point);
        // Only radius and diameter dimensions read p.Radius, passed through Number with bounds
        // 1e-6 and 1e9. Other kinds ignore it.
        if(kind is GeoObject.Dimension.EDimType.Radius or GeoObject.Dimension.EDimType.Diameter)d.Radius=Number(p.Radius,1e-6,1e9);
        // This repeats the lock check from InsertPrepared because dimensions are added directly
        // rather than through that method.
        if(project.LayerList.Current?.Locked==true)throw new CadApiException("layer_locked","Current layer is locked.");
        // The style is applied after SetDefaults so a named style replaces the default one. A name
        // that Find does not resolve throws.
        project.SetDefaults(d);if(p.Style!=null)d.DimensionStyle=project.DimensionStyleList.Find(p.Style)??throw Invalid("Unknown dimension style.");
        ValidateGeometry(d);Atomic(()=>AddObjects([d]));return [d];
    }

    /// <summary>
    /// Returns the entity IDs each operation reads. For section.generate the plane ID is appended
    /// and duplicates removed, so ["a"] with plane "p" yields ["a","p"]. Any name not listed throws
    /// unsupported_operation.
    /// </summary>
    private static string[] WorkspaceSources(OperationRequest r)=>r.Operation switch
    {
        "entities.explode"=>Parameters<ExplodeParameters>(r).EntityIds,
        "curve.join"=>Parameters<CurveJoinParameters>(r).EntityIds,
        "curve.split"=>[Parameters<CurveSplitParameters>(r).EntityId],
        "curve.offset"=>[Parameters<CurveOffsetParameters>(r).EntityId],
        "solid.shell"=>[Parameters<ShellParameters>(r).EntityId],
        "face.move"=>[Parameters<FaceMoveParameters>(r).EntityId],
        "face.rotate"=>[Parameters<FaceRotateParameters>(r).EntityId],
        "face.radius"=>[Parameters<FaceRadiusParameters>(r).EntityId],
        "block.dynamic"=>[Parameters<BlockDynamicParameters>(r).EntityId],
        "measure.geometry"=>Parameters<MeasureParameters>(r).EntityIds,
        "measure.contour"=>Parameters<ContourMeasureParameters>(r).CandidateIds,
        "section.generate"=>Parameters<SectionGenerateParameters>(r).EntityIds.Append(Parameters<SectionGenerateParameters>(r).PlaneId).Distinct().ToArray(),
        "solid.interference"=>Parameters<InterferenceParameters>(r).EntityIds,
        "annotation.hatch"=>[Parameters<HatchParameters>(r).ProfileId],
        "analysis.assembly.contacts"=>Parameters<AssemblyContactsParameters>(r).EntityIds,
        "analysis.assembly.mesh"=>Parameters<AssemblyMeshParameters>(r).EntityIds,
        "analysis.assembly.solve"=>[],
        "analysis.mesh"=>Parameters<AnalysisMeshParameters>(r).EntityIds,
        "analysis.solve"=>AnalysisSources(Parameters<AnalysisSolveParameters>(r)),
        _=>throw new CadApiException("unsupported_operation","Unknown worker operation.")
    };

    /// <summary>
    /// Returns an empty array for any parameters, so analysis.solve names no source entities.
    /// </summary>
    private static string[] AnalysisSources(AnalysisSolveParameters p)
        => [];

    /// <summary>
    /// The analysis operations have no case here and fall to AnalysisWorker with the raw request.
    /// </summary>
    private static WorkspaceResult ExecuteWorkspaceWorker(OperationRequest r,Dictionary<string,GeoObject.IGeoObject> objects,Project project)=>r.Operation switch
    {
        "measure.contour"=>MeasureContourWorker(Parameters<ContourMeasureParameters>(r),objects),
        "section.generate"=>GenerateSectionWorker(Parameters<SectionGenerateParameters>(r),objects),
        "entities.explode"=>ExplodeWorker(Parameters<ExplodeParameters>(r),objects),
        "curve.join"=>JoinCurveWorker(Parameters<CurveJoinParameters>(r),objects),
        "curve.split"=>SplitCurveWorker(Parameters<CurveSplitParameters>(r),objects),
        "curve.offset"=>OffsetCurveWorker(Parameters<CurveOffsetParameters>(r),objects),
        "solid.shell"=>ShellWorker(Parameters<ShellParameters>(r),objects),
        "face.move"=>MoveFaceWorker(Parameters<FaceMoveParameters>(r),objects),
        "face.rotate"=>RotateFaceWorker(Parameters<FaceRotateParameters>(r),objects),
        "face.radius"=>RadiusFaceWorker(Parameters<FaceRadiusParameters>(r),objects),
        "block.dynamic"=>DynamicBlockWorker(Parameters<BlockDynamicParameters>(r),objects),
        "measure.geometry"=>MeasureGeometryWorker(Parameters<MeasureParameters>(r),objects),
        "solid.interference"=>CheckInterferenceWorker(Parameters<InterferenceParameters>(r),objects),
        "annotation.hatch"=>HatchWorker(Parameters<HatchParameters>(r),objects,project),
        _=>AnalysisWorker(r,objects)
    };
    /// <summary>
    /// This returns no geometry, only JSON. The values array from SectionProperties is read by
    /// position: 0 is area, 1 to 3 the centroid, and 4 and 5 the X and Y moments.
    /// </summary>
    private static WorkspaceResult MeasureContourWorker(ContourMeasureParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var (curve,ids,plane)=ResolveContour(p,objects);
        var values=RalveLin.Actions.AutomationDirectEditing.SectionProperties(curve,plane);
        return new WorkspaceResult([],[],JsonSerializer.SerializeToElement(new{contour=new{length=curve.Length,area=values[0],centroid=new Point3(values[1],values[2],values[3]),momentX=values[4],momentY=values[5],sourceIds=ids,units="length:mm, area:mm², inertia:mm⁴",origin=ToPoint(plane.Location),xAxis=ToPoint(plane.DirectionX),yAxis=ToPoint(plane.DirectionY)}},LocalProtocol.Json));
    }
    private static WorkspaceResult GenerateSectionWorker(SectionGenerateParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        // Requires 1 to 1000 IDs, none equal to the plane ID and none repeated. For example,
        // ["a","a"] has one distinct ID against a length of 2 and throws.
        if(p.EntityIds.Length<1||p.EntityIds.Length>1000||p.EntityIds.Contains(p.PlaneId)||p.EntityIds.Distinct().Count()!=p.EntityIds.Length)throw Invalid("Choose distinct source entities excluding the plane marker.");
        // The insertion point's z must be within 1e-8 of zero.
        if(Math.Abs(Point(p.InsertionPoint).z)>1e-8)throw Invalid("Section insertion must lie in XY.");
        // The plane marker must resolve to a Block. A missing ID and a non-block both throw here.
        var plane=objects.GetValueOrDefault(p.PlaneId) as GeoObject.Block??throw Invalid("Choose a section plane.");
        // The dictionary indexer throws KeyNotFoundException for an ID that is absent from
        // objects.
        var source=new Model();foreach(var id in p.EntityIds)source.Add(objects[id]);
        // The second list is empty, unlike the face and shell workers.
        return new WorkspaceResult([RalveLin.Actions.AutomationDirectEditing.GenerateSection(source,plane,Point(p.InsertionPoint))],[]);
    }

    private static WorkspaceResult HatchWorker(HatchParameters p,Dictionary<string,GeoObject.IGeoObject> objects,Project project)
    {
        // The profile must be closed and planar before any hatch object is built.
        var curve=CurveResult(p.ProfileId,objects);
        if(!curve.IsClosed||curve.GetPlanarState()!=PlanarState.Planar)throw Invalid("Closed planar profile required.");
        // A clone goes into the boundary path so the source curve is not placed inside the new
        // path.
        var boundary=Path.Construct();boundary.Set([curve.Clone()]);
        // MakeFace is called with a null project, and a null result throws.
        var face=Make3D.MakeFace(boundary,(Project)null)??throw Invalid("Unable to build hatch boundary.");
        var hatch=GeoObject.Hatch.Construct();hatch.Plane=curve.GetPlane();
        // The hatch area is the single face's area, on the curve's own plane.
        hatch.CompoundShape=new RalveLin.Shapes.CompoundShape([face.Area]);
        hatch.HatchStyle=project.HatchStyleList.Current;
        return new WorkspaceResult([hatch],[]);
    }

    private static WorkspaceResult ShellWorker(ShellParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var (solid,faces)=Resolve(p.EntityId,p.OpenFaces,objects);
        // Thickness passes through Number with bounds 1e-6 and 1e9. A null shell result throws.
        var shell=RalveLin.Actions.AutomationDirectEditing.Shell(solid,faces,Number(p.Thickness,1e-6,1e9))??throw Invalid("Shell operation failed.");
        return new WorkspaceResult([shell],[p.EntityId]);
    }

    private static WorkspaceResult MoveFaceWorker(FaceMoveParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var (solid,faces)=Resolve(p.EntityId,p.Faces,objects);
        var displacement=Vector(p.Displacement,true);
        var parameter=new Parametric(SingleShell(solid));
        // Every selected face is keyed to the same displacement. A face listed twice would make
        // ToDictionary throw ArgumentException.
        parameter.MoveFaces(faces.ToDictionary(f=>f,f=>displacement),displacement,p.MoveConnected);
        return new WorkspaceResult([Finish(parameter)],[p.EntityId]);
    }

    private static WorkspaceResult RotateFaceWorker(FaceRotateParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var (solid,faces)=Resolve(p.EntityId,p.Faces,objects);
        var axis=new RalveLin.Axis(Point(p.Origin),Vector(p.Axis,true));
        // One rotation about the given axis, with the angle in degrees, is shared by every
        // selected face.
        var transform=RalveLin.ModOp.Rotate(axis.Location,axis.Direction,RalveLin.SweepAngle.Deg(Number(p.AngleDegrees,-1e9,1e9)));
        var parameter=new Parametric(SingleShell(solid));
        parameter.RotateFaces(faces.ToDictionary(f=>f,_=>transform),axis,p.MoveConnected);
        return new WorkspaceResult([Finish(parameter)],[p.EntityId]);
    }

    private static WorkspaceResult RadiusFaceWorker(FaceRadiusParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var (solid,faces)=Resolve(p.EntityId,p.Faces,objects);
        var parameter=new Parametric(SingleShell(solid));
        // ModifyRadius returning false throws before Finish is reached.
        if(!parameter.ModifyRadius(faces,Number(p.Radius,1e-6,1e9)))throw Invalid("These faces do not support radius modification.");
        return new WorkspaceResult([Finish(parameter)],[p.EntityId]);
    }

    private static WorkspaceResult DynamicBlockWorker(BlockDynamicParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var block=objects.GetValueOrDefault(p.EntityId) as GeoObject.BlockRef??throw Invalid("Choose a block reference.");
        // The value must be non-null and at most 32768 characters. The block must also expose a
        // matching Key whose IsCorrectValue accepts it.
        if(p.Value==null||p.Value.Length>32768||!block.DynamicBlockValues.Any(v=>v.Key==p.Key&&v.IsCorrectValue(p.Value)))throw Invalid("Unknown dynamic parameter or invalid value.");
        // The block reference is changed in place and returned as the new object.
        block.SetDynamicBlockValue(p.Key,p.Value);
        return new WorkspaceResult([block],[p.EntityId]);
    }

    private static WorkspaceResult MeasureGeometryWorker(MeasureParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var tolerance=Number(p.Tolerance,1e-9,1);
        // Each ID is measured independently with the same tolerance, bounded from 1e-9 to 1. Any
        // ID missing from objects throws from the indexer.
        return new WorkspaceResult([],[],JsonSerializer.SerializeToElement(new{summary=new{units="length:mm, area:mm², volume:mm³, inertia:mm⁴",count=p.EntityIds.Length},values=p.EntityIds.Select(id=>Measure(id,objects[id],tolerance)).ToArray()},LocalProtocol.Json));
    }

    private static WorkspaceResult CheckInterferenceWorker(InterferenceParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var tolerance=Number(p.Tolerance,1e-9,0.01);
        // The count is checked after tolerance parsing but before any solid is resolved.
        if(p.EntityIds.Length<2||p.EntityIds.Length>100)throw Invalid("Choose 2..100 solids.");
        var solids=p.EntityIds.Select(id=>ResolveSolid(id,objects)).ToArray();
        var requested=new List<(int,int)>();
        if(p.Pairs!=null){
            if(p.Pairs.Length<1||p.Pairs.Length>1000)throw Invalid("Provide 1..1000 distinct pairs.");
            foreach(var pair in p.Pairs)
            {
                var i=Array.IndexOf(p.EntityIds,pair.FirstEntityId);
                var j=Array.IndexOf(p.EntityIds,pair.SecondEntityId);
                if(i<0||j<0||i==j)throw Invalid("Pair IDs must be distinct members of EntityIds.");
                // Pairs are stored with the smaller index first, so (B,A) and (A,B) become the
                // same entry and the duplicate check below rejects them.
                requested.Add(i<j?(i,j):(j,i));
            }
            if(requested.Distinct().Count()!=requested.Count)throw Invalid("Duplicate interference pair.");
        }
        else for(int i=0;i<solids.Length-1;i++)for(int j=i+1;j<solids.Length;j++)requested.Add((i,j));
        var results=new List<object>();int failed=0,interfering=0,contacts=0;
        foreach(var (i,j) in requested)
        {
            var result=SolidInterferenceChecker.Check(new[]{solids[i],solids[j]},tolerance);
            // Status follows a fixed order: a failed pair beats interference, interference beats
            // contact, and contact beats clear.
            var status=result.FailedPairCount>0?"failed":result.InterferenceSolids.Length>0?"interference":result.ContactFaces.Length>0?"contact":"clear";
            if(status=="failed")failed++;
            // The interfering and contact counters are kept apart from status. A pair can be
            // counted in both, or counted as interfering while its status is failed.
            if(result.InterferenceSolids.Length>0)interfering++;
            if(result.ContactFaces.Length>0)contacts++;
            // Volume sums absolute values, so a solid with negative reported volume still adds a
            // positive amount.
            results.Add(new{firstEntityId=p.EntityIds[i],secondEntityId=p.EntityIds[j],status,interferenceVolume=result.InterferenceSolids.Sum(s=>Math.Abs(s.Volume(Precision.eps))),contactFaceCount=result.ContactFaces.Length,diagnostics=result.Diagnostics});
        }
        return new WorkspaceResult([],[],JsonSerializer.SerializeToElement(new{summary=new{pairCount=results.Count,interferingPairs=interfering,contactPairs=contacts,failedPairs=failed,units="mm³",complete=true},results},LocalProtocol.Json));
    }

    private static GeoObject.Solid Finish(Parametric p)
    {
        // Apply must succeed before Result is read. A Result that MakeSolid rejects also throws.
        if(!p.Apply())throw Invalid("Face modification failed.");
        return GeoObject.Solid.MakeSolid(p.Result())??throw Invalid("Result is not a solid.");
    }

    private static WorkspaceResult JoinCurveWorker(CurveJoinParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var path=Path.Construct();
        // An unknown ID throws invalid_json before Set runs. Set must return true with tolerance
        // bounded from 1e-9 to 1.
        if(!path.Set(new GeoObject.GeoObjectList(p.EntityIds.Select(x=>objects.GetValueOrDefault(x)??throw new CadApiException("invalid_json","Unknown entity.")).ToArray()),false,Number(p.Tolerance,1e-9,1)))throw Invalid("Curves must form one connected path.");
        return new WorkspaceResult([path],p.EntityIds);
    }

    private static WorkspaceResult SplitCurveWorker(CurveSplitParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        // The result of Number is discarded, and Split receives p.Parameter itself.
        var _=Number(p.Parameter,1e-9,0.999999999);
        var curve=CurveResult(p.EntityId,objects);
        return new WorkspaceResult(curve.Split(p.Parameter).Cast<GeoObject.IGeoObject>().ToArray(),[p.EntityId]);
    }

    private static WorkspaceResult OffsetCurveWorker(CurveOffsetParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var curve=CurveResult(p.EntityId,objects);
        // The plane passes through the curve's start point, so IsInPlane tests the whole curve
        // against that plane.
        var plane=new Plane(curve.StartPoint,Vector(p.PlaneNormal,true));
        if(!curve.IsInPlane(plane))throw Invalid("Curve must lie in the requested plane.");
        // The distance may be negative, from -1e9 to 1e9. A null result from Parallel throws. The
        // second list is empty, so the source curve is not listed.
        GeoObject.IGeoObject[] result=[curve.GetProjectedCurve(plane).Parallel(Number(p.Distance,-1e9,1e9),false,Number(p.Tolerance,1e-9,1),0)?.MakeGeoObject(plane)??throw Invalid("Offset failed.")];
        return new WorkspaceResult(result,[]);
    }

    private static WorkspaceResult ExplodeWorker(ExplodeParameters p,Dictionary<string,GeoObject.IGeoObject> objects)
    {
        var result=new List<GeoObject.IGeoObject>();
        foreach(var id in p.EntityIds)
        {
            var o=objects.GetValueOrDefault(id)??throw new CadApiException("invalid_json","Unknown entity.");
            IEnumerable<GeoObject.IGeoObject> parts;
            // A block reference is flattened before decomposing. Solids and shells yield their
            // faces instead.
            if(o is GeoObject.BlockRef br)parts=((IGeoObjectImpl)br.Flattened).Decompose().Cast<GeoObject.IGeoObject>();
            else if(o is GeoObject.Block b)parts=((IGeoObjectImpl)b).Decompose().Cast<GeoObject.IGeoObject>();
            else if(o is GeoObject.Path path)parts=((IGeoObjectImpl)path).Decompose().Cast<GeoObject.IGeoObject>();
            else if(o is GeoObject.Polyline polyline)parts=((IGeoObjectImpl)polyline).Decompose().Cast<GeoObject.IGeoObject>();
            else if(o is GeoObject.Solid solid)parts=solid.Shells.SelectMany(shell=>shell.Faces);
            else if(o is GeoObject.Shell shell)parts=shell.Faces;
            else throw Invalid("This type cannot be exploded.");
            foreach(var part in parts)
            {
                // Each piece is a clone carrying the source's appearance. The cap counts pieces
                // across all inputs and is checked after adding, so the 1001st piece throws.
                var piece=part.Clone();CopyAppearance(piece,o);result.Add(piece);if(result.Count>1000)throw Invalid("Maximum 1000 pieces.");
            }
        }
        return new WorkspaceResult([.. result],p.EntityIds);
    }

}
