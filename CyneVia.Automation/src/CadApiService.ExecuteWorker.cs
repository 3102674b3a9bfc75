/*
 * Runs one CAD operation on geometry that arrives as serialized text and returns serialized
 * results. The request's source ids are checked against the supplied geometry, deserialized and
 * placed into a new project. The operation string then selects a construction, and most branches
 * also name the source ids the caller should delete. Every result is validated, and sheet-metal
 * metadata may be copied forward before serialization. Any exception is turned into an error
 * output, so the caller gets a result object whether or not the operation succeeds.
 */
using System;
using System.Linq;
using CyneVia.Api;
using RalveLin;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using static RalveLin.Model;
using RalveLin.SheetMetal;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi
{
    /// <summary>
    /// Returns either serialized result geometry plus ids of consumed sources, or an error code and
    /// message; workspace operations may instead return only a data payload.
    /// </summary>
    public static WorkerOutput ExecuteWorker(WorkerInput input)
    {
        // Everything below, including every Invalid(...) throw, is caught at the end and reported
        // as a code and message: a CadApiException's own code, otherwise "geometry_failed".
        try
        {
            // The context carries the request and, once filled below, the id-to-object map that
            // the context lookups (Get, Curve, Solid, Edges, Faces, Require) read from.
            var context=new ExecutionContext { request=input.Request };
            // The ids the request itself needs are recomputed here so that the supplied geometry
            // cannot name a different set of sources than the request does.
            var sourceIds=WorkerSources(context.request);
            // SequenceEqual is order-sensitive: a request needing A,B with input ids B,A is
            // rejected even though the sets match. The length check catches geometry strings left
            // unpaired by Zip.
            if (!input.SourceIds.SequenceEqual(sourceIds) || input.Geometry.Length!=sourceIds.Length)
                throw Invalid("Worker source mapping mismatch.");
            // Each id is paired with its JSON by position; a duplicate id makes ToDictionary
            // throw, which the catch reports as geometry_failed. Text that does not deserialize to
            // an IGeoObject is rejected.
            context.objects=input.SourceIds.Zip(input.Geometry).ToDictionary(p=>p.Item1,
                p=>JsonSerialize.FromString(p.Item2) as IGeoObject??throw Invalid("Invalid source geometry."));
            // Sources live in the active model of a new, throwaway project; this project is also
            // passed to the workspace branch in the default case.
            var project=Project.CreateSimpleProject();
            foreach (var source in context.objects.Values) project.GetActiveModel().Add(source);
            // An optional hatch style replaces the project's current one; text that is not a
            // HatchStyle is rejected rather than ignored.
            if (input.HatchStyle!=null) project.HatchStyleList.Current=JsonSerialize.FromString(input.HatchStyle)
                as HatchStyle??throw Invalid("Invalid hatch style.");
            // remove starts empty so that branches which keep their sources report nothing
            // consumed.
            string[] remove=Array.Empty<string>(); IGeoObject[] results;
            switch (context.request.Operation)
            {
                case "solid.primitive": results=new[] { Primitive(Parameters<PrimitiveParameters>(context.request)) }; break;
                case "geometry.helix":
                    // z is the helix axis as given and n its unit vector; the default plane is
                    // built from the center and axis alone.
                    var h=Parameters<HelixParameters>(context.request);var o=Point(h.Center);
                    var z=Vector(h.Axis,true);var n=z.Normalized;var plane=new Plane(o,n);
                    if (h.StartDirection is {} startDirection)
                    {
                        var x=Vector(startDirection,true);
                        // Removes the component of the start direction along the axis (x*n is the
                        // dot product). Example: axis (0,0,1), start (1,0,1) gives x*n = 1, so x
                        // becomes (1,0,0).
                        x-=x*n*n;
                        // A start direction parallel to the axis reduces to the null vector here
                        // and cannot define the helix's angular origin.
                        if(x.IsNullVector()) throw Invalid("StartDirection must not be parallel to Axis.");
                        // The y direction n^x is perpendicular to both, so the plane's normal
                        // stays along the axis while its x direction fixes where the helix starts.
                        plane=new Plane(o,x.Normalized,n^x.Normalized);
                    }
                    // These calls only check ranges; their return values are not used. Height may
                    // be negative, but the next check rejects values at or near zero.
                    Number(h.BaseRadius,1e-6,1e9);Number(h.TopRadius,1e-6,1e9);Number(h.Height,-1e9,1e9);Number(h.Turns,1e-6,1000);
                    if(Math.Abs(h.Height)<=Precision.eps || h.SegmentsPerTurn<8 || h.SegmentsPerTurn>360)
                        throw Invalid("Height must be nonzero; SegmentsPerTurn must be 8..360.");
                    // The final false argument is passed as given. A null result is rejected
                    // outright rather than replaced with an approximation.
                    results=new[]{HelixCurve.Create(o,plane,h.BaseRadius,h.TopRadius,h.Height,h.Turns,
                        h.SegmentsPerTurn,h.Clockwise,false)??throw Invalid("Smooth helix construction failed; no polyline approximation was substituted.")};
                    break;
                case "geometry.extrude":
                    // An empty profile list is rejected before the direction is read.
                    var e=Parameters<ExtrudeParameters>(context.request);if(e.EntityIds.Length==0)throw Invalid("Choose a profile.");var v=Vector(e.Direction,true);
                    // One ExtrudeStep instance holds the shared direction, parameters and sources,
                    // and its Extrude is applied to each id in turn, so there is one result per
                    // selected profile.
                    results=e.EntityIds.Select(new ExtrudeStep{direction=v,p=e,sources=new OperationSources{objects=context.objects,request=context.request}}.Extrude).ToArray();
                    if(e.DeleteSources) remove=e.EntityIds;
                    break;
                case "geometry.revolve":
                    // Angle must be within ±360 degrees and not near zero; it is converted to
                    // radians, e.g. 90 becomes π/2.
                    var r=Parameters<RevolveParameters>(context.request);Number(r.AngleDegrees,-360,360);if(Math.Abs(r.AngleDegrees)<1e-6) throw Invalid("Angle must be nonzero.");
                    results=new[]{Make3D.MakeRevolution(context.Get(r.EntityId),Point(r.Origin),Vector(r.Axis,true),r.AngleDegrees*Math.PI/180,(Project)null)??throw Invalid("Revolution failed.")};
                    if(r.DeleteSource) remove=new[]{r.EntityId};
                    break;
                case "geometry.sweep":
                    var s=Parameters<SweepParameters>(context.request);
                    // A profile that is a curve is fetched through the Curve lookup; any other
                    // object, such as a face, is passed to MakePipe as is.
                    results=new[]{Make3D.MakePipe(context.Get(s.ProfileId) is ICurve?context.Curve(s.ProfileId):context.Get(s.ProfileId),context.Curve(s.PathId),(Project)null)??throw Invalid("Sweep failed.")};
                    if(s.DeleteSources) remove=new[]{s.ProfileId,s.PathId}; break;
                case "geometry.screw":
                    { var p=Parameters<ScrewParameters>(context.request);var profile=context.Curve(p.ProfileId); profile.Flatten();
                    Number(p.Pitch,1e-6,1e9);Number(p.Turns,1e-6,100);if(!profile.IsClosed||profile.GetPlanarState()!=PlanarState.Planar)
                    throw Invalid("Screw requires a closed planar profile.");
                    var profileOrigin=Point(p.Origin);var profileAxis=Vector(p.Axis,true);var axis=profileAxis.Normalized;var profilePlane=profile.GetPlane();
                    // The origin must lie on the profile plane within eps, and the axis must be
                    // perpendicular to the plane normal, i.e. lie within the plane.
                    if(Math.Abs(profilePlane.Distance(profileOrigin))>Precision.eps || Math.Abs(axis*profilePlane.Normal)>1e-8)
                        throw Invalid("Screw axis and origin must lie in the profile plane.");
                    // In this plane the 2D y direction runs along the screw axis and x runs
                    // perpendicular to it, with the origin on the axis. After projection, x
                    // measures the side of the axis and Height measures the span along it.
                    profilePlane=new Plane(profileOrigin,axis^profilePlane.Normal,axis);
                    var path=profile.GetProjectedCurve(profilePlane) as Path2D??throw Invalid("Screw profile projection failed.");
                    var profileExtent=path.GetExtent();
                    // Rejects extents that touch or straddle x = 0. Example: Left -2 and Right 3
                    // crosses the axis and fails; Left 1 and Right 4, or Left -4 and Right -1,
                    // pass.
                    if(profileExtent.Left<=Precision.eps && profileExtent.Right>=-Precision.eps)
                        throw Invalid("Screw profile must stay strictly on one side of its axis.");
                    // With Pitch 5, a profile 5 tall is rejected and one 4.9 tall is accepted, so
                    // consecutive turns cannot touch.
                    if(profileExtent.Height>=p.Pitch-Precision.eps)
                        throw Invalid("Screw profile axial span must be less than Pitch to avoid overlapping turns.");
                    var origin=profilePlane.Project(profileOrigin);
                    // The pitch vector lies along the axis, which is the plane's y direction, so
                    // it projects to roughly (0, +Pitch) for right-handed threads and (0, -Pitch)
                    // otherwise.
                    var pitchDirection=profilePlane.Project((p.RightHanded?1:-1)*p.Pitch*axis);
                    results=new[]{Make3D.MakeHelicalSolid(origin,pitchDirection,profilePlane,path,p.Turns,p.RightHanded)??throw Invalid("Screw solid construction failed.")};
                    if(p.DeleteSource) remove=new[]{p.ProfileId};break; }
                case "geometry.loft":
                    var l=Parameters<LoftParameters>(context.request);
                    // Profile count must be 2..64; every profile must resolve as a curve.
                    if(l.ProfileIds.Length is < 2 or > 64) throw Invalid("Loft needs 2..64 profiles.");
                    var profiles=l.ProfileIds.Select(context.Curve).ToList();
                    // Four constructions: with no guide, a plain loft; with a guide curve, a path
                    // loft. Solid chooses a solid over a shell in both cases. A null from any of
                    // them is rejected.
                    results=new[]{(l.GuideId is null?(l.Solid?(IGeoObject)Make3D.MakeLoftSolid(profiles,(Project)null):Make3D.MakeLoftShell(profiles,(Project)null))
                        :(l.Solid?(IGeoObject)Make3D.MakePathLoftSolid(profiles,context.Curve(l.GuideId),(Project)null):Make3D.MakePathLoftShell(profiles,context.Curve(l.GuideId),(Project)null)))
                        ??throw Invalid("Loft failed.")};
                    // All worker sources are marked for removal, which is the whole set of ids
                    // this request needed, not only ProfileIds.
                    if(l.DeleteSources) remove=sourceIds;
                    break;
                case "solid.boolean":
                    // Each operand must resolve as a solid through context.Solid.
                    var b=Parameters<BooleanParameters>(context.request);if(b.EntityIds.Length<2)throw Invalid("Boolean requires at least 2 solids.");
                    Solid[] materials;
                    // Union merges every operand into one solid; a null result is rejected.
                    if(b.Kind=="union") materials=new[]{Solid.Unite(b.EntityIds.Select(context.Solid))
                        ??throw Invalid("Union failed: the selected solids could not be joined into one valid solid. Original geometry is retained.")};
                    else
                    {
                        // Subtract and intersect fold left from the first solid. Each further
                        // operand is applied to every current piece, and the pieces are flattened.
                        // Example: A−B may give two pieces, each of which is then reduced by C.
                        // Any other kind throws on the first step, since at least two ids are
                        // guaranteed.
                        materials=new[]{context.Solid(b.EntityIds[0])};
                        foreach(var id in b.EntityIds.Skip(1))materials=b.Kind switch
                        {
                            "subtract"=>materials.SelectMany(v=>v.Subtract(context.Solid(id))).ToArray(),
                            "intersect"=>materials.SelectMany(v=>v.Intersect(context.Solid(id))).ToArray(),
                            _=>throw Invalid("Kind must be union/subtract/intersect.")
                        };
                    }
                    results=materials.Cast<IGeoObject>().ToArray();
                    // Subtract or intersect can leave nothing, e.g. intersecting two disjoint
                    // solids.
                    if(results.Length==0)throw Invalid("Operation returned no material; original geometry is retained.");
                    remove=b.EntityIds;
                    break;
                case "solid.fillet":
                    var fillet=Parameters<FilletParameters>(context.request);
                    // SingleShell is called only as a check here; its return value is not used.
                    SingleShell(context.Solid(fillet.EntityId));
                    // Radius is range-checked inline, and the extra output of MakeFillet is
                    // discarded.
                    Shell? filletShell=Make3D.MakeFillet(context.Edges(fillet.EntityId,fillet.Edges),Number(fillet.Radius,1e-6,1e9),out _);
                    // Two distinct failures are reported: no shell produced, or a shell that does
                    // not close into a solid.
                    results=new[]{Solid.MakeSolid(filletShell??throw Invalid("Fillet failed."))??throw Invalid("Fillet is not a closed solid.")};
                    remove=new[]{fillet.EntityId};
                    break;
                case "solid.chamfer":
                    var chamfer=Parameters<ChamferParameters>(context.request);
                    SingleShell(context.Solid(chamfer.EntityId));
                    // The chamfer may return solids or shells. Shells are closed into solids, and
                    // any other geometry type aborts the whole operation.
                    results=(Make3D.MakeChamfer(context.Require<Face>(chamfer.ReferenceFace,chamfer.EntityId),
                        context.Edges(chamfer.EntityId,chamfer.Edges),Number(chamfer.Distance1,1e-6,1e9),
                        Number(chamfer.Distance2,1e-6,1e9),out _)??throw Invalid("Chamfer failed."))
                        .Select(o=>o is Solid?o:o is Shell chamferShell?(Solid.MakeSolid(chamferShell)
                            ??throw Invalid("Chamfer is not a closed solid.")):throw Invalid("Chamfer returned unsupported geometry.")).ToArray();
                    remove=new[]{chamfer.EntityId};
                    break;
                case "face.offset":
                    var offset=Parameters<FaceOffsetParameters>(context.request);Number(offset.Distance,-1e9,1e9);
                    // Distance is range-checked first, then rejected if its magnitude is below
                    // 1e-6.
                    if(Math.Abs(offset.Distance)<1e-6)throw Invalid("Distance must be nonzero.");
                    results=new[]{AutomationDirectEditing.Offset(context.Solid(offset.EntityId),context.Faces(offset.EntityId,offset.Faces),offset.Distance)};
                    remove=new[]{offset.EntityId};
                    break;
                case "face.remove":
                    var removeFaces=Parameters<RemoveFacesParameters>(context.request);
                    // Unlike the fillet case, the shell returned by SingleShell is the input to
                    // face removal.
                    var shell=SingleShell(context.Solid(removeFaces.EntityId));
                    results=new[]{Solid.MakeSolid(new RalveLin.RemoveFaces(shell,
                        context.Faces(removeFaces.EntityId,removeFaces.Faces)).Result()??throw Invalid("Face repair failed."))
                        ??throw Invalid("Repaired shape is not solid.")};
                    remove=new[]{removeFaces.EntityId};
                    break;
                case "solid.fillet.remove":
                    var filletRemove=Parameters<RemoveFacesParameters>(context.request);
                    var filletShell2=SingleShell(context.Solid(filletRemove.EntityId));
                    // Selected faces go into a HashSet, so duplicate selections collapse before
                    // fillet removal.
                    results=new[]{Solid.MakeSolid(new RemoveFillet(filletShell2,
                        context.Faces(filletRemove.EntityId,filletRemove.Faces).ToHashSet())
                        .Result()??throw Invalid("Fillet removal failed.")) ?? throw Invalid("Repaired shape is not solid.")};
                    remove=new[]{filletRemove.EntityId};
                    break;
                case "solid.fillet.resize":
                    var radius=Parameters<ResizeFilletParameters>(context.request);
                    results=new[]{AutomationDirectEditing.ResizeFillet(context.Solid(radius.EntityId),
                        context.Faces(radius.EntityId,radius.Faces),Number(radius.Radius,1e-6,1e9))};
                    remove=new[]{radius.EntityId};
                    break;
                case "surface.trim":
                    var trim=Parameters<SurfaceTrimParameters>(context.request);
                    // The target must be a standalone Face source; a face selected on a solid is
                    // refused even though Require could resolve it.
                    if(context.Get(trim.Target.EntityId) is not Face)
                            throw Invalid("Surface trim currently requires a standalone target Face.");
                    // Both faces are resolved with no owning entity id. The error text from
                    // TrySplitFace is passed through when present.
                    if(!SurfaceTrimOperation.TrySplitFace(context.Require<Face>(trim.Target,null),
                            context.Require<Face>(trim.Cutter,null),out var _trimmedFaces,out var _trimError))
                            throw Invalid(_trimError??"Surface trim failed.");
                    // The split pieces replace the target; only the target is removed, and the
                    // cutter is kept.
                    results=_trimmedFaces;
                    remove=new[]{trim.Target.EntityId};
                    break;
                case "surface.sew":
                    var sew=Parameters<SewParameters>(context.request);
                    if(sew.EntityIds.Length<1)throw Invalid("Choose surfaces.");
                    // All selected objects are sewn together in one call, which may yield several
                    // faces or shells.
                    results=Make3D.SewFacesAndShells(new GeoObjectList(sew.EntityIds.Select(context.Get).ToArray())).Cast<IGeoObject>().ToArray();
                    remove=sew.EntityIds;
                    break;
                case "surface.create":
                    var create=Parameters<CreateFaceParameters>(context.request);
                    results=new[]{Make3D.MakeFace(context.Curve(create.EntityId),(Project)null)??throw Invalid("Closed planar profile required.")};
                    if(create.DeleteSource)remove=new[]{create.EntityId};
                    break;
                case "sheet.plate":
                    // ThicknessSide outside 0..2 is rejected; the plate keeps its profile source,
                    // so nothing is removed.
                    var plate=Parameters<SheetPlateParameters>(context.request);if(plate.ThicknessSide is < 0 or > 2)throw Invalid("ThicknessSide must be 0..2.");
                    results=new[]{SheetMetalOperations.CreatePlate(context.Get(plate.ProfileId),Rules(plate.Rules),plate.ThicknessSide)};
                    break;
                case "sheet.recognize":
                    var recognize=Parameters<SheetRecognizeParameters>(context.request);
                    // The last argument is the negation of DetectThickness.
                    results=new[]{SheetMetalRecognition.Recognize(context.Solid(recognize.EntityId),context.Require<Face>(recognize.BaseFace,recognize.EntityId),Rules(recognize.Rules),!recognize.DetectThickness)};
                    remove=new[]{recognize.EntityId};
                    break;
                case "sheet.rules":
                    var rulesEdit=Parameters<SheetRulesParameters>(context.request);
                    results=new[]{SheetMetalMaterials.ChangeThickness(context.Solid(rulesEdit.EntityId),Rules(rulesEdit.Rules))};
                    remove=new[]{rulesEdit.EntityId};
                    break;
                case "sheet.flange":
                    var flange=Parameters<SheetFlangeParameters>(context.request);
                    var flangeEdges=context.Edges(flange.EntityId,flange.Edges);
                    // Supplying either distance makes this a partial flange. That needs both
                    // distances and exactly one edge, so StartDistance 5 with EndDistance null is
                    // rejected. Otherwise AddFlanges runs over every selected edge.
                    results=(flange.StartDistance is not null || flange.EndDistance is not null)?
                        (flange.StartDistance is null||flange.EndDistance is null||flangeEdges.Length!=1)
                        ?throw Invalid("A partial flange requires one edge and both startDistance/endDistance.")
                        :new[]{SheetMetalBending.AddFlange(context.Solid(flange.EntityId),flangeEdges[0],Rules(flange.Rules),
                            Number(flange.Length,1e-6,1e9),Number(flange.AngleDegrees,-1e9,1e9),Number(flange.StartDistance.Value,0,1e9),
                            Number(flange.EndDistance.Value,0,1e9),0,0,flange.AutoCorner,Number(flange.Gap,0,1e9),
                            flange.PositionReference,flange.LengthReference)}
                        :new[]{SheetMetalBending.AddFlanges(context.Solid(flange.EntityId),flangeEdges,Rules(flange.Rules),
                            Number(flange.Length,1e-6,1e9),Number(flange.AngleDegrees,-1e9,1e9),0,flange.AutoCorner,
                            Number(flange.Gap,0,1e9),flange.PositionReference,flange.LengthReference)};
                    remove=new[]{flange.EntityId};
                    break;
                case "sheet.bend":
                    var bend=Parameters<SheetBendParameters>(context.request);
                    // The bend line must be a Line object.
                    results=new[]{SheetMetalLineBend.Create(context.Solid(bend.EntityId),context.Get(bend.LineId) as Line??throw Invalid("A line is required."),context.Require<Face>(bend.FixedFace,bend.EntityId),Rules(bend.Rules),Number(bend.AngleDegrees,-1e9,1e9),bend.PositionReference)};
                    remove=new[]{bend.EntityId};
                    break;
                case "sheet.editBend":
                    var bendEdit=Parameters<SheetEditBendParameters>(context.request);
                    results=new[]{SheetMetalBending.Edit(context.Solid(bendEdit.EntityId),context.Require<Face>(bendEdit.BendFace,bendEdit.EntityId),Number(bendEdit.AngleDegrees,-1e9,1e9),Number(bendEdit.Radius,1e-6,1e9),Number(bendEdit.Length,1e-6,1e9),bendEdit.LengthReference)};
                    remove=new[]{bendEdit.EntityId};
                    break;
                case "sheet.hem":
                    var hem=Parameters<SheetHemParameters>(context.request);
                    results=new[]{SheetMetalProfiles.Hem(context.Solid(hem.EntityId),context.Edges(hem.EntityId,hem.Edges),Rules(hem.Rules),Number(hem.Length,1e-6,1e9),Number(hem.Gap,1e-6,1e9))};
                    remove=new[]{hem.EntityId};
                    break;
                case "sheet.jog":
                    var jog=Parameters<SheetJogParameters>(context.request);
                    results=new[]{SheetMetalProfiles.Jog(context.Solid(jog.EntityId),context.Require<Edge>(jog.Edge,jog.EntityId),Rules(jog.Rules),Number(jog.Height,-1e9,1e9),Number(jog.Length,1e-6,1e9),Number(jog.AngleDegrees,-1e9,1e9))};
                    remove=new[]{jog.EntityId};
                    break;
                case "sheet.contour":
                    var contour=Parameters<SheetContourParameters>(context.request);
                    // A missing step list or a count outside 1..64 is rejected. Each step's
                    // length, angle and radius are range-checked as they are mapped.
                    if(contour.Steps is null || contour.Steps.Length is < 1 or > 64)throw Invalid("Provide 1..64 profile steps.");
                    results=new[]{SheetMetalProfiles.Create(context.Solid(contour.EntityId),context.Require<Edge>(contour.Edge,contour.EntityId),Rules(contour.Rules),contour.Steps.Select(s=>new SheetMetalProfileStep
                        {Length=Number(s.Length,1e-6,1e9),Angle=Number(s.AngleDegrees,-1e9,1e9),Radius=Number(s.Radius,1e-6,1e9)}))};
                    remove=new[]{contour.EntityId};
                    break;
                case "sheet.relief":
                    var relief=Parameters<SheetReliefParameters>(context.request);
                    // Remove chooses relief removal on the edges. Otherwise width and depth are
                    // checked and a relief is cut.
                    results=new[]{relief.Remove?SheetMetalCuts.RemoveRelief(context.Solid(relief.EntityId),context.Edges(relief.EntityId,relief.Edges)):SheetMetalCuts.Relief(context.Solid(relief.EntityId),context.Edges(relief.EntityId,relief.Edges),Number(relief.Width,1e-6,1e9),Number(relief.Depth,1e-6,1e9),relief.Round)};
                    remove=new[]{relief.EntityId};
                    break;
                case "sheet.rip":
                    var rip=Parameters<SheetRipParameters>(context.request);
                    results=new[]{SheetMetalCuts.Rip(context.Solid(rip.EntityId),context.Edges(rip.EntityId,rip.Edges),Number(rip.Gap,1e-6,1e9),rip.Side)};
                    remove=new[]{rip.EntityId};
                    break;
                case "sheet.corner":
                    var corner=Parameters<SheetCornerParameters>(context.request);
                    // Kind is passed as its integer value.
                    results=new[]{SheetMetalCuts.Corner(context.Solid(corner.EntityId),context.Faces(corner.EntityId,corner.Faces),Number(corner.Gap,0,1e9),(int)corner.Kind)};
                    remove=new[]{corner.EntityId};
                    break;
                case "sheet.refold":case "sheet.unfold":
                    var body=Parameters<SheetBodyParameters>(context.request);
                    // Both operation names share this branch and differ only in the call chosen.
                    results=new[]{context.request.Operation=="sheet.unfold"?SheetMetalBending.Unfold(context.Solid(body.EntityId)):SheetMetalBending.Refold(context.Solid(body.EntityId))};
                    remove=new[]{body.EntityId};
                    break;
                case "sheet.flatPattern":
                    var flatPattern=Parameters<SheetFlatPatternParameters>(context.request);
                    // No source is removed. The null-forgiving operator only silences the
                    // compiler; a null array is still rejected after the switch.
                    results=SheetMetalFlatPattern
                        .Create(context.Solid(flatPattern.EntityId),Point(flatPattern.Placement),flatPattern.BendLines,
                            flatPattern.Annotations,default(Units),flatPattern.BendTable)!;
                    break;
                case "sheet.loft":
                    var rollParameters=Parameters<SheetLoftParameters>(context.request);
                    var sheetRules=Rules(rollParameters.Rules);
                    var loftProfile=LoftDimensions(rollParameters.Dimensions);
                    // Without EntityId a new rolled part is created; with it the existing solid is
                    // edited and then removed.
                    results=new[]{
                        rollParameters.EntityId is null
                            ?SheetMetalRoll.Create(sheetRules,loftProfile)
                            :SheetMetalRoll.Edit(context.Solid(rollParameters.EntityId),loftProfile,sheetRules)
                    };
                    if(rollParameters.EntityId is not null)remove=new[]{rollParameters.EntityId};
                    break;
                case "sheet.form":
                    var formParameters=Parameters<SheetFormParameters>(context.request);
                    results=new[]{SheetMetalForming.Create(context.Solid(formParameters.EntityId),
                        context.Require<Face>(formParameters.Face,formParameters.EntityId),Point(formParameters.Center),
                        Form(formParameters.Dimensions),Number(formParameters.RotationDegrees,-1e9,1e9),
                        formParameters.Reverse)};
                    remove=new[]{formParameters.EntityId};
                    break;
                case "sheet.editForm":
                    var formEdit=Parameters<SheetEditFormParameters>(context.request);
                    results=new[]{SheetMetalForming.Edit(context.Solid(formEdit.EntityId),formEdit.FormId,
                        Form(formEdit.Dimensions),formEdit.Delete)};
                    remove=new[]{formEdit.EntityId};
                    break;
                case "sheet.manageBend":
                    var bendManage=Parameters<SheetManageBendParameters>(context.request);
                    // Operation is cast straight to the bend-operation enum.
                    results=new[]{SheetMetalBendManagement.Apply(context.Solid(bendManage.EntityId),
                        bendManage.BendIndex,(SheetMetalBendOperation)bendManage.Operation,
                        bendManage.ParentIndex)};
                    remove=new[]{bendManage.EntityId};
                    break;
                default:
                    // Any other operation string is handed to the workspace worker along with the
                    // source map and the project. Its objects and consumed ids take the place of
                    // results and remove.
                    var workspace=ExecuteWorkspaceWorker(context.request,context.objects,project);
                    results=workspace.Objects;remove=workspace.Consumed;
                    // A data payload returns at once with no geometry and no removals, skipping
                    // the result checks below.
                    if(workspace.Data.HasValue)return new(Array.Empty<string>(),Array.Empty<string>(),null,null,workspace.Data);
                    break;
            }
            // Results must number 1..1000; null also fails here.
            if(results==null || results.Length is < 1 or > 1000)throw Invalid("No usable geometry result.");
            foreach(var result in results)
            {
                // For face edits, booleans, fillets, chamfers and shells, when the first removed
                // source carried sheet-metal part data and the result lost it, that data is copied
                // forward. Placement data is copied too when the original has it.
                if(result is Solid resultSolid && (context.request.Operation.StartsWith("face.") || context.request.Operation is "solid.boolean" or "solid.fillet" or "solid.chamfer" or "solid.shell") && remove.Length>0 &&
                    context.Get(remove[0]) is Solid originalSolid && SheetMetalPart.Read(originalSolid)!=null && SheetMetalPart.Read(resultSolid)==null)
                {
                    result.UserData["CyneVia.SheetMetal.Part.v1"]=originalSolid.UserData["CyneVia.SheetMetal.Part.v1"];
                    if(originalSolid.UserData.ContainsData("CyneVia.SheetMetal.Placement.v1"))
                        result.UserData["CyneVia.SheetMetal.Placement.v1"]=originalSolid.UserData["CyneVia.SheetMetal.Placement.v1"];
                }
                // A null entry inside the results array fails here.
                if(result==null)throw Invalid("No geometry result.");
                ValidateGeometry(result);
                if(result is Solid resultSolidForValidation)
                {
                    string validationError="";
                    // Solids get a strict B-rep check at tolerance 1e-6, and failures are reported
                    // with the code invalid_result.
                    if(!BRepDiagnostics.ValidateSolidStrict(resultSolidForValidation,1e-6,out validationError))
                        throw new CadApiException("invalid_result",validationError);
                }
            }
            // On success each result is serialized to text, and the remove ids are returned with
            // no error code, message or data.
            return new(results.Select(JsonSerialize.ToString).ToArray(),remove,null,null,null);
        }
        catch(Exception ex) {return new(Array.Empty<string>(),Array.Empty<string>(),(ex as CadApiException)?.Code??"geometry_failed",ex.Message,null);}
    }
}
