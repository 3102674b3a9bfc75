/*
 * Answers read-only queries about the open CAD project and routes workspace edits such as blocks,
 * views and layouts. QueryAsync runs its work through Dispatch, checks the target document and
 * revision, picks an inspector by request kind, and serializes the result next to a Snapshot. The
 * static helpers turn request records into the geometry library's sheet-metal and primitive types.
 * SheetInfo does the reverse, rebuilding request records from stored sheet-metal data. Edit
 * helpers validate all input before the Atomic call that changes the model.
 */
using System.Text.Json;
using CyneVia.Api;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Actions;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi, ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi
{
    /// <summary>
    /// A solid with zero shells fails just as one with several does; only exactly one shell passes.
    /// </summary>
    static RalveLin.GeoObject.Shell SingleShell(RalveLin.GeoObject.Solid solid)=>solid.Shells.Length==1?solid.Shells[0]:throw Invalid("This operation requires a single-shell solid.");
    /// <summary>
    /// Missing sizes default to 10 on each axis, and a missing axis defaults to (0,0,10). The
    /// cone's second radius may be 0, which allows a pointed cone. A torus needs its second radius
    /// below the first: radii 5 and 2 build one, but 5 and 6 fall to the default arm and throw. The
    /// trailing ?? also turns a null result from the builder into an error.
    /// </summary>
    static RalveLin.GeoObject.Solid Primitive(PrimitiveParameters p){RalveLin.GeoPoint o=Point(p.Origin);RalveLin.GeoVector axis=Vector(p.Axis??new Point3(0,0,10),true);RalveLin.Plane plane=new(o,axis);return p.Kind switch
    {"box"=>RalveLin.GeoObject.Make3D.MakeBox(o,new(Number(p.Size?.X??10,1e-6,1e9),0,0),new(0,Number(p.Size?.Y??10,1e-6,1e9),0),new(0,0,Number(p.Size?.Z??10,1e-6,1e9))),"cylinder"=>RalveLin.GeoObject.Make3D.MakeCylinder(o,Number(p.Radius,1e-6,1e9)*plane.DirectionX,axis),"cone"=>RalveLin.GeoObject.Make3D.MakeCone(o,plane.DirectionX,axis,Number(p.Radius,1e-6,1e9),Number(p.SecondRadius,0,1e9)),"sphere"=>RalveLin.GeoObject.Make3D.MakeSphere(o,Number(p.Radius,1e-6,1e9)),"torus" when p.SecondRadius<p.Radius=>RalveLin.GeoObject.Make3D.MakeTorus(o,axis,Number(p.Radius,1e-6,1e9),Number(p.SecondRadius,1e-6,1e9)),_=>throw Invalid("Primitive kind or dimensions are invalid.")}??throw Invalid("Primitive construction failed.");}
    /// <summary>
    /// Validate runs before the rules are returned, so callers only get rules that passed it.
    /// </summary>
    static RalveLin.SheetMetal.SheetMetalRules Rules(SheetRules r){ArgumentNullException.ThrowIfNull(r);var rules=new RalveLin.SheetMetal.SheetMetalRules{Thickness=r.Thickness,Radius=r.Radius,KFactor=r.KFactor,ReliefType=r.ReliefType,ReliefWidth=r.ReliefWidth,ReliefDepth=r.ReliefDepth};rules.Validate();return rules;}
    /// <summary>
    /// Enum fields are stored as ints and the origin as a three-element array; SheetInfo casts them
    /// back when it reads the roll data.
    /// </summary>
    static RalveLin.SheetMetal.SheetMetalRollData LoftDimensions(SheetLoftDimensions d){ArgumentNullException.ThrowIfNull(d);RalveLin.GeoPoint o=Point(d.Origin??new Point3(0,0,0));return new RalveLin.SheetMetal.SheetMetalRollData{LoftKind=(int)d.Kind,FormingMode=(int)d.FormingMode,BottomRadius=d.BottomRadius,TopRadius=d.TopRadius,Height=d.Height,BottomWidth=d.BottomWidth,BottomDepth=d.BottomDepth,TopWidth=d.TopWidth,TopDepth=d.TopDepth,CornerRadius=d.CornerRadius,TopCornerRadius=d.TopCornerRadius,OffsetX=d.OffsetX,OffsetY=d.OffsetY,SeamGap=d.SeamGap,Segments=d.Segments,SeamMode=(int)d.SeamMode,SeamAngle=d.SeamAngle,Angle=d.Angle,Origin=[o.x,o.y,o.z]};}
    static RalveLin.SheetMetal.SheetMetalForm Form(SheetFormDimensions d){ArgumentNullException.ThrowIfNull(d);return new(){Kind=(RalveLin.SheetMetal.SheetMetalFormKind)d.Kind,Diameter=d.Diameter,Height=d.Height,RootRadius=d.RootRadius,CrownRadius=d.CrownRadius,Span=d.Span,PilotDiameter=d.PilotDiameter,Suppressed=d.Suppressed,CornerRadius=d.CornerRadius,BridgeHoleDiameter=d.BridgeHoleDiameter,WallAngleDegrees=d.WallAngleDegrees};}
    /// <summary>
    /// The second argument to Current is true only for the view, layout, style, section-plane and
    /// animation kinds. ValidateTarget runs before any inspection, so a bad document id or revision
    /// fails before any query work is done.
    /// </summary>
    public Task<QueryResult> QueryAsync(QueryRequest r,CancellationToken cancellationToken=default)=>Dispatch(()=>
    {ArgumentNullException.ThrowIfNull(r);object value;Current(false,r.Kind is "views" or "layouts" or "layoutAnnotations" or "sheetDefaults" or "sectionPlanes" or "styles" or "layoutViews" or "animations");ValidateTarget(r.DocumentId,r.ExpectedRevision);switch(r.Kind)
    {
        case "views":value=InspectViews();break;
        case "layoutViews":value=InspectLayoutViews();break;
        case "animations":value=InspectAnimations();break;
        case "sectionPlanes":value=InspectSectionPlanes();break;
        case "surfaceLabels":value=InspectSurfaceLabels(r.EntityIds);break;
        case "sheetDefaults":
            RequirePermission("sheet.inspect");
            var defaults=new RalveLin.SheetMetal.SheetMetalDocumentSettings(project).Read();
            // The effective K-factor is computed from the default thickness and radius at a fixed
            // 90-degree bend.
            value=new{Rules=new SheetRules(defaults.Thickness,defaults.Radius,defaults.KFactor,defaults.ReliefType,defaults.ReliefWidth,defaults.ReliefDepth),EffectiveKFactor=defaults.EffectiveK(defaults.Thickness,defaults.Radius,90),HasBendTable=defaults.BendTable!=null};break;
        // Each layout reports the count of its paper model, not the objects themselves.
        case "layouts":value=Enumerable.Range(0,project.LayoutCount).Select(i=>project.GetLayout(i)).Select(l=>new{l.Name,l.PaperWidth,l.PaperHeight,l.PatchCount,l.PaperModel.Count}).ToArray();break;
        case "layoutAnnotations":value=InspectLayoutAnnotations();break;
        case "styles":
            // The Current flag compares by reference, so an entry only counts as current when it
            // is the same instance as the list's Current.
            value=new{DimensionStyles=Enumerable.Range(0,project.DimensionStyleList.Count).Select(i=>project.DimensionStyleList[i].Name).ToArray(),
                LineWidths=Enumerable.Range(0,project.LineWidthList.Count).Select(i=>project.LineWidthList[i]).Select(w=>new{w.Name,w.Width,Scale=w.Scale.ToString(),Current=ReferenceEquals(w,project.LineWidthList.Current)}).ToArray(),
                LinePatterns=Enumerable.Range(0,project.LinePatternList.Count).Select(i=>project.LinePatternList[i]).Select(l=>new{l.Name,l.Pattern,Scale=l.Scale.ToString(),Current=ReferenceEquals(l,project.LinePatternList.Current)}).ToArray(),
                HatchStyles=Enumerable.Range(0,project.HatchStyleList.Count).Select(i=>project.HatchStyleList[i].Name).ToArray()};break;
        // At most 1000 blocks are listed. Each one counts its references by scanning every
        // BlockRef in the model and matching by identity.
        case "blocks":value=project.SymbolList.OfType<Block>().Take(1000).Select(b=>new{b.Name,Point=ToPoint(b.RefPoint),b.Count,References=model.OfType<BlockRef>().Count(x=>ReferenceEquals(x.ReferencedBlock,b))}).ToArray();break;
        // One budget of 4096 points is shared by all of up to 100 entities, because
        // InspectGeometry takes it by ref. Later large curves can therefore be reported as
        // too_large after earlier ones used up the points.
        case "geometry":{var objects=ResolveEntities(r.EntityIds,100,false);int budget=4096;value=objects.Select(o=>InspectGeometry(o,ref budget)).ToArray();break;}
        case "sheet":
            RequirePermission("sheet.inspect");
            // Solids without stored sheet-metal data, and any non-solid, get a null Sheet.
            value=ResolveEntities(r.EntityIds,100,false).Select(o=>new{Entity=Describe(o),Sheet=o is Solid s?SheetInfo(s):null}).ToArray();break;
        default:throw Invalid("Query kind must be geometry, blocks, sheet, sheetDefaults, views, layouts, layoutAnnotations, layoutViews, sectionPlanes, animations, surfaceLabels or styles.");
    };return new QueryResult(Snapshot(),JsonSerializer.SerializeToElement(value,LocalProtocol.Json));},cancellationToken);
    object InspectGeometry(RalveLin.GeoObject.IGeoObject o,ref int budget)
    {object?data=null;string status="available";switch(o){case RalveLin.GeoObject.Clothoid c:data=new{Clothoid=new{Origin=ToPoint(c.Origin),XAxis=ToPoint(c.XAxis),YAxis=ToPoint(c.YAxis),c.Parameter,c.StartLength,c.EndLength,c.IsSimilarity,Length=((RalveLin.GeoObject.GeneralCurve)c).Length}};break;
        case RalveLin.GeoObject.Line l:data=new{Line=new LineDefinition(ToPoint(l.StartPoint),ToPoint(l.EndPoint))};break;
        // Ellipse parameters are converted from radians to degrees, so a start of π/2 is reported
        // as 90.
        case RalveLin.GeoObject.Ellipse e:data=new{Ellipse=new EllipseDefinition(ToPoint(e.Center),ToPoint(e.MajorAxis),ToPoint(e.MinorAxis),e.StartParameter*180/Math.PI,e.SweepParameter*180/Math.PI)};break;
        // For example, with a budget of 4096, a polyline of 3000 points is included and leaves
        // 1096. A following spline with 2000 poles then fails its guard and reaches the too_large
        // arm below.
        case RalveLin.GeoObject.Polyline p when p.PointCount<=budget:budget-=p.PointCount;data=new{Polyline=new PolylineDefinition(p.Vertices.Select(ToPoint).ToArray(),p.IsClosed)};break;
        case RalveLin.GeoObject.BSpline b when b.Poles.Length<=budget:budget-=b.Poles.Length;data=new{BSpline=new{b.Degree,Poles=b.Poles.Select(ToPoint).ToArray(),b.Knots,b.Weights,b.Multiplicities,b.IsClosed}};break;
        case RalveLin.GeoObject.Point t:data=new{Location=ToPoint(t.Location)};break;
        case RalveLin.GeoObject.Text t:data=new{Text=new TextDefinition(t.TextString,ToPoint(t.Location),ToPoint(t.LineDirection),ToPoint(t.GlyphDirection),t.TextSize,t.Font)};break;
        // The fill colour is read through the Block type, and the second gradient colour stays
        // null when it is absent.
        case RalveLin.GeoObject.Hatch t:data=new{Hatch=new{Color=ColorInfo(((RalveLin.GeoObject.Block)t).ColorDef),Pattern=t.GradientPattern.ToString(),Color2=t.GradientColor2==null?null:ColorInfo(t.GradientColor2),Angle=t.GradientAngle.Degree,t.Transparency}};break;
        case RalveLin.GeoObject.BlockRef r:data=new{BlockReference=new{Block=r.ReferencedBlock.Name,Attributes=r.BlockAttributes.Select(a=>new{a.Tag,a.Value}).ToArray(),Dynamic=r.DynamicBlockValues.Select(v=>new{v.Key,v.Label,v.Value,v.Choices}).ToArray()}};break;
        // This arm must stay after the guarded Polyline and BSpline arms, because it catches only
        // the curves whose guards failed.
        case RalveLin.GeoObject.Polyline or RalveLin.GeoObject.BSpline: status="too_large"; break;
        default: status="unsupported";break;}return new{Entity=Describe(o),Status=status,Geometry=data};}
    /// <summary>
    /// Returns null when the solid holds no sheet-metal part. A bend's suppressed and unfolded
    /// flags come from whether its index appears in the part's lists.
    /// </summary>
    static object? SheetInfo(RalveLin.GeoObject.Solid s){var part=RalveLin.SheetMetal.SheetMetalPart.Read(s);if(part==null)return null;return new{part.State,Rules=new SheetRules(part.Rules.Thickness,part.Rules.Radius,part.Rules.KFactor,part.Rules.ReliefType,part.Rules.ReliefWidth,part.Rules.ReliefDepth),Bends=part.Bends.Select((b,i)=>new{Index=i,b.Angle,b.Length,b.Radius,b.LengthReference,b.ParentBend,Suppressed=part.SuppressedBends.Contains(i),Unfolded=part.UnfoldedBends.Contains(i)}).ToArray(),Forms=part.Forms.Select(f=>new{f.Id,Kind=(int)f.Kind,f.Center,f.Diameter,f.Height,f.RootRadius,f.CrownRadius,f.Span,f.PilotDiameter,f.Suppressed,f.CornerRadius,f.BridgeHoleDiameter,f.WallAngleDegrees,Cuts=f.CrownCuts?.Count??0}).ToArray(),Roll=part.Roll==null?null:new SheetLoftDimensions((SheetLoftKind)part.Roll.LoftKind,(SheetFormingMode)part.Roll.FormingMode,part.Roll.Height,part.Roll.BottomRadius,part.Roll.TopRadius,part.Roll.BottomWidth,part.Roll.BottomDepth,part.Roll.TopWidth,part.Roll.TopDepth,part.Roll.CornerRadius,part.Roll.TopCornerRadius,part.Roll.OffsetX,part.Roll.OffsetY,part.Roll.SeamGap,part.Roll.Segments,(SheetSeamMode)part.Roll.SeamMode,part.Roll.SeamAngle,part.Roll.Angle,new Point3(part.Roll.Origin[0],part.Roll.Origin[1],part.Roll.Origin[2]))};}
    /// <summary>
    /// Any operation name not listed here falls through to CoverageOperation.
    /// </summary>
    IGeoObject[] WorkspaceOperation(OperationRequest r)=>r.Operation switch
    {
        "face.label"=>ApplySurfaceLabel(Parameters<SurfaceLabelParameters>(r)),
        "view.activate"=>ActivateView(Parameters<ActivateViewParameters>(r)),
        "view.capture"=>CaptureDrawing(Parameters<DrawingCaptureParameters>(r)),
        "layout.create"=>CreateLayout(Parameters<LayoutCreateParameters>(r)),
        "layout.activate"=>ActivateLayout(Parameters<LayoutActivateParameters>(r)),
        "layout.annotations"=>UpdateLayoutAnnotations(Parameters<LayoutAnnotationsParameters>(r)),
        "block.create"=>CreateBlock(Parameters<BlockCreateParameters>(r)),
        "block.insert"=>InsertBlock(Parameters<BlockInsertParameters>(r)),
        "block.attributes"=>BlockAttributes(Parameters<BlockAttributesParameters>(r)),
        "annotation.dimension"=>CreateDimension(Parameters<DimensionParameters>(r)),
        _=>CoverageOperation(r),
    };
    /// <summary>
    /// The name must be 1 to 128 printable characters and must not match an existing block
    /// definition. The name and current-layer checks run before Atomic, so a rejected request
    /// changes nothing. The result relies on Atomic having run the lambda.
    /// </summary>
    IGeoObject[] CreateBlock(BlockCreateParameters p){var objects=ResolveEntities(p.EntityIds,1000,false);RequireEditable(objects);var point=Point(p.BasePoint);if(string.IsNullOrWhiteSpace(p.Name)||p.Name.Length>128||p.Name.Any(char.IsControl)||project.FindBlockDefinition(p.Name)!=null)throw Invalid("Provide a unique printable block name (1..128 chars).");if(project.LayerList.Current?.Locked==true)throw new CadApiException("layer_locked","Current layer is locked.");BlockRef? result=null;Atomic(()=>result=BlockCommandOperations.CreateNamedBlock(project,model,new GeoObjectList(objects),p.Name,point,(RalveLin.PartsListComponentData?)null));return[result!];}
    /// <summary>
    /// Number is called on each scale component with its result discarded, so only its range
    /// handling matters there. Rotation is turned from degrees to radians, so 90 becomes π/2. The
    /// placement plane sits at the insert position, with a default normal of (0,0,1).
    /// </summary>
    IGeoObject[] InsertBlock(BlockInsertParameters p){var block=project.FindBlockDefinition(p.Name)??throw Invalid("Block definition not found.");var scale=p.Scale??new Point3(1,1,1);Number(scale.X,1e-6,1e6);Number(scale.Y,1e-6,1e6);Number(scale.Z,1e-6,1e6);var reference=BlockCommandOperations.CreateBlockReference(block,Point(p.Position),scale.X,scale.Y,scale.Z,new RalveLin.Angle(Number(p.RotationDegrees,-1e9,1e9)*Math.PI/180),new RalveLin.Plane(Point(p.Position),Vector(p.Normal??new Point3(0,0,1),true)));return InsertPrepared(reference);}
    /// <summary>
    /// Rejects a null list, an empty list or more than 100 values, values over 32768 characters,
    /// and repeated names. Two entries for the same tag fail the distinct count. Every name must
    /// match an existing tag before any value is written. The edited reference is returned.
    /// </summary>
    IGeoObject[] BlockAttributes(BlockAttributesParameters p){var prepared=ResolveEntities(new[]{p.EntityId},1,false);RequireEditable(prepared);var reference=prepared[0] as BlockRef??throw Invalid("Choose a block reference.");if(p.Values==null||p.Values.Length is < 1 or>100||p.Values.Any(v=>v==null||v.Value==null||v.Value.Length>32768)||p.Values.Select(v=>v.Name).Distinct().Count()!=p.Values.Length)throw Invalid("Provide 1..100 distinct attribute values.");if(p.Values.Any(v=>!reference.BlockAttributes.Any(a=>a.Tag==v.Name)))throw Invalid("Unknown block attribute tag.");Atomic(()=>{foreach(var v in p.Values)reference.SetAttributeValue(v.Name,v.Value);});return prepared;}
    /// <summary>
    /// Joins seven operation lists in a fixed order and does not remove duplicates.
    /// </summary>
    static IEnumerable<OperationInfo> AllOperations=>BasicOperations.Concat(HeavyOperations).Concat(WorkspaceOperations).Concat(AnalysisOperations).Concat(CoverageOperations).Concat(AnimationOperations).Concat(AssemblyOperations);
}
