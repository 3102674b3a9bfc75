/*
 * Builds and edits bent sheet metal parts whose full description is a JSON part record kept in the
 * solid's user data. Each public operation reads that record with SheetMetalPart.Prepared and
 * compares the solid with the stored LastGeometry snapshot to catch outside edits. It then changes
 * the record and regenerates the whole solid through Build. For parts without roll or
 * developed-region data, Build starts from the stored base geometry, adds bend pieces with parents
 * before children, and subtracts recorded flat cuts. Store finishes each successful operation by
 * writing the new state, a fresh snapshot and the record back onto the result.
 */
using System;using System.Collections.Generic;using System.Linq;
using RalveLin.GeoObject;using RalveLin.Shapes;
namespace RalveLin.SheetMetal
{
 /// <summary>Applies validated sheet metal features to the current solid.</summary>
 public static class SheetMetalBending
 {
  /// <summary>
  /// Serializes a clone with the part record, placement and hole metadata removed, so snapshots
  /// compare geometry only and a stored snapshot never embeds the previous part record.
  /// </summary>
  internal static string Snapshot(Solid source)
  {
   // Cloning keeps the caller's solid and its user data unchanged.
   Solid solid=(Solid)source.Clone();
   solid.UserData.RemoveUserData("CyneVia.SheetMetal.Part.v1");solid.UserData.RemoveUserData("CyneVia.SheetMetal.Placement.v1");
   foreach(string key in HoleEditing.MetadataKeys)solid.UserData.RemoveUserData(key);
   foreach(Shell shell in solid.Shells)shell.ForgetRememberedFaces();
   return JsonSerialize.ToString(solid);
  }
  internal static Solid Read(string json)
  {
   // Anything that does not deserialize to a Solid becomes an InvalidData error rather than a
   // null.
   return JsonSerialize.FromString(json) as Solid??throw SheetMetalOperations.Error("InvalidData");
  }
  internal static bool Same(Solid a,Solid b)
  {
   // Compares every face of every shell, so a solid counts as unchanged only if its faces match
   // the snapshot's.
   return HoleEditing.SameFaces(a.Shells.SelectMany(s=>s.Faces),b.Shells.SelectMany(s=>s.Faces));
  }
  public static Solid AddFlange(Solid source,Edge selected,SheetMetalRules rules,double length,double angle)
  {
   // Uses the whole edge, from 0 to its length; a null edge gives length 0, and the full overload
   // then rejects it with PositiveBendOnly.
   return AddFlange(source,selected,rules,length,angle,0,selected?.Curve3D?.Length??0);
  }
  public static Solid AddFlanges(Solid source,IEnumerable<Edge> selected,SheetMetalRules rules,
   double length,double angle,double taper=0,bool autoCorner=false,double gap=0.1,
   int position=0,int lengthReference=0)
  {
   // Duplicate edges are collapsed, so each edge gets one flange.
   Edge[] edges=selected?.Distinct().ToArray();
   if(edges==null||edges.Length==0||edges.Any(e=>!(e.Curve3D is Line)||!source.Shells[0].Edges.Contains(e)))
    throw SheetMetalOperations.Error("OneEdge");
   // Each flange rebuilds the solid, so the edges of source do not belong to the next result;
   // geometry copies are kept to find the matching edge again.
   ICurve[] guides=edges.Select(e=>e.Curve3D.Clone()).ToArray();
   Solid result=(Solid)source.Clone();
   foreach(ICurve guide in guides)
   {
    // Matches by line geometry within 1e-7; an edge consumed by an earlier flange in this call
    // raises OneEdge.
    Edge target=result.Shells[0].Edges.FirstOrDefault(e=>
     e.Curve3D is Line&&Curves.SameGeometry(e.Curve3D,guide,1e-7,out _))
     ??throw SheetMetalOperations.Error("OneEdge");
    // Both tapers take the same value, and each flange runs the full pipeline, including Store,
    // before the next one.
    result=AddFlange(result,target,rules,length,angle,0,target.Curve3D.Length,taper,taper,
     autoCorner,gap,position,lengthReference);
   }
   return result;
  }
  public static Solid AddFlange(Solid source,Edge selected,SheetMetalRules rules,
   double length,double angle,double startDistance,double endDistance)
  {
   return AddFlange(source,selected,rules,length,angle,startDistance,endDistance,0,0);
  }
  public static Solid AddFlange(Solid source,Edge selected,SheetMetalRules rules,
   double length,double angle,double startDistance,double endDistance,
   double startTaper,double endTaper)
  {
   return AddFlange(source,selected,rules,length,angle,startDistance,endDistance,
    startTaper,endTaper,false,.1);
  }
  public static Solid AddFlange(Solid source,Edge selected,SheetMetalRules rules,
   double length,double angle,double startDistance,double endDistance,
   double startTaper,double endTaper,bool autoCorner,double cornerGap)
  {
   return AddFlange(source,selected,rules,length,angle,startDistance,endDistance,
    startTaper,endTaper,autoCorner,cornerGap,0,0);
  }
  public static Solid AddFlange(Solid source,Edge selected,SheetMetalRules rules,
   double length,double angle,double startDistance,double endDistance,
   double startTaper,double endTaper,bool autoCorner,double cornerGap,
   int position,int lengthReference)
  {
   // Rules are validated before anything else, so invalid rules fail even when the edge is also
   // invalid.
   rules.Validate();
   // Converts the requested length into the straight length according to lengthReference, using
   // angle, radius and thickness, before the positivity check below.
   length=SheetMetalDimensions.StraightLength(length,lengthReference,angle,rules.Radius,rules.Thickness);
   SheetMetalPart part=SheetMetalPart.Prepared(source)??throw SheetMetalOperations.Error("NotRecognized");
   if(!(selected?.Curve3D is Line)||length<=0||angle<=0||angle>180)throw SheetMetalOperations.Error("PositiveBendOnly");
   double edgeLength=selected.Curve3D.Length;
   // Accepts only 0 <= start, end <= edge length + 1e-7, and a span of at least 1e-6; for example,
   // on a 10 mm edge, 2..10.00000005 passes and 5..5 fails.
   if(!double.IsFinite(startDistance)||!double.IsFinite(endDistance)||startDistance<0
    ||endDistance>edgeLength+1e-7||endDistance-startDistance<1e-6)throw SheetMetalOperations.Error("FlangeRange");
   // Trims the 1e-7 overshoot allowed above so the fractions used with PointAt stay within 0..1.
   startDistance=Math.Min(startDistance,edgeLength);endDistance=Math.Min(endDistance,edgeLength);
   // New flanges are only added to a fully folded part once it has bends.
   if(part.Bends.Count>0&&part.State!="Folded")throw SheetMetalOperations.Error("RefoldFirst");
   // The solid differs from the last stored result. A folded part with bends takes in that edit;
   // any other part rejects it.
   if(part.LastGeometry!=null&&!Same(source,Read(part.LastGeometry)))
   {
    if(part.State!="Folded"||part.Bends.Count==0)throw SheetMetalOperations.Error("FoldedChanged");
    SheetMetalDevelopedEditing.AcceptFolded(part,source);
   }
   // The first flange fixes the base geometry that later builds start from; later flanges keep it.
   part.BaseGeometry??=Snapshot(source);
   // The edge must belong to the first shell and lie only between planar faces.
   if(!source.Shells[0].Edges.Contains(selected)||selected.Faces.Any(f=>!(f.Surface is PlaneSurface)))
    throw SheetMetalOperations.Error("FlangePanelEdge");
   // -2 never survives: it is either replaced by a found panel index (-1 for the base) or
   // FlangePanelEdge is thrown.
   int parentIndex=-2;
   FlatSheetInfo flat=null;Line localGuide=null;
   // Tries the base panel (-1) first, then each bend's moving panel, and stops at the first panel
   // whose flat thickness matches the rules.
   for(int parent=-1;parent<part.Bends.Count&&flat==null;parent++)
   {
    ICurve candidate=(ICurve)selected.Curve3D.Clone();
    // Moves the selected edge from folded space into that panel's own flat frame, which is where
    // PanelGeometry lives.
    candidate.Modify(PanelTransform(part,parent).GetInverse());
    Solid panelFrame=PanelGeometry(part,parent);
    // Larger planar faces are tried first, so a main sheet face is preferred over a narrow side
    // face that also contains the edge.
    foreach(Face panelFace in panelFrame.Shells[0].Faces.Where(f=>f.Surface is PlaneSurface&&
     f.OutlineEdges.Any(e=>ContainsEdge(e,candidate))).OrderByDescending(SheetMetalOperations.PlanarArea))
    {
     FlatSheetInfo recognized;
     try{recognized=SheetMetalOperations.RecognizeFlat(panelFrame,panelFace);}
     catch(InvalidOperationException){continue;}
     // A recognized sheet whose thickness differs from the rules by more than 1e-6 is skipped.
     if(Math.Abs(recognized.Thickness-rules.Thickness)<=1e-6){flat=recognized;parentIndex=parent;localGuide=(Line)candidate;break;}
    }
   }
   if(flat==null)throw SheetMetalOperations.Error("FlangePanelEdge");
   Face baseFace=flat.BaseFace;
   // The base face outline edge may be longer than the selected edge; ContainsEdge only requires
   // the selection to lie on it.
   Edge baseEdge=baseFace.OutlineEdges.First(e=>ContainsEdge(e,localGuide));
   // Start and span follow the selected edge's own direction. For example, on a 10 mm edge,
   // distances 2 and 7 give points at fractions 0.2 and 0.7.
   GeoPoint start=localGuide.PointAt(startDistance/edgeLength);
   GeoVector along=localGuide.PointAt(endDistance/edgeLength)-start;
   GeoVector normal=-flat.Extrusion.Normalized;
   GeoVector guideDirection=baseEdge.Curve3D.StartDirection.Normalized;
   // Following the face's loop direction instead of the edge's stored direction makes the cross
   // product below independent of how the edge curve was oriented.
   if(!baseEdge.Forward(baseFace))guideDirection=-guideDirection;
   // The cross product gives a unit vector in the panel plane, perpendicular to the edge.
   GeoVector outward=(guideDirection^normal).Normalized;
   // The bend is recorded in the parent's flat frame, and ParentBend stays null for flanges on the
   // base.
   SheetMetalBend bend=new SheetMetalBend{Start=SheetMetalBend.Pack(start),Along=SheetMetalBend.Pack(along),
    Outward=SheetMetalBend.Pack(outward),Normal=SheetMetalBend.Pack(normal),Length=length,
    Angle=angle,Radius=rules.Radius,Thickness=flat.Thickness,
    KFactor=rules.EffectiveK(flat.Thickness,rules.Radius,angle),
    ParentBend=parentIndex>=0?parentIndex:(int?)null,StartTaper=startTaper,EndTaper=endTaper,LengthReference=lengthReference};
   SheetMetalCuts.AddFlangeReliefs(bend,baseFace,baseEdge,rules);
   // Setback is computed with the same effective K factor stored on the bend.
   double setback=SheetMetalDimensions.Setback(position,angle,rules.Radius,flat.Thickness,
    rules.EffectiveK(flat.Thickness,rules.Radius,angle));
   // Only a positive setback shortens the parent panel; 1e-8 is treated as zero.
   if(setback>1e-8)SheetMetalDevelopedEditing.RecessPanel(part,parentIndex,bend,setback);
   if(part.DevelopedRegions!=null)SheetMetalDevelopedEditing.AppendFlange(part,bend,parentIndex);
   else part.Bends.Add(bend);
   // Corner adjustment runs over every bend, not just the new one.
   if(autoCorner)SheetMetalCorners.Adjust(part,Enumerable.Range(0,part.Bends.Count).ToArray(),cornerGap,false);
   // This flat build's result is discarded; any exception it throws aborts the flange before
   // anything is stored.
   if(autoCorner||setback>1e-8||part.DevelopedRegions!=null)Build(part,true);
   Solid result=Build(part,false);
   Store(result,source,part,false);
   return result;
  }
  private static bool ContainsEdge(Edge outer,ICurve selected)
  {
   // Only straight edges are compared; any curve makes the test fail.
   if(!(outer.Curve3D is Line)||!(selected is Line))return false;
   GeoPoint origin=outer.Curve3D.StartPoint;GeoVector vector=outer.Curve3D.EndPoint-origin;
   double length=vector.Length;if(length<1e-7)return false;GeoVector direction=vector/length;
   foreach(GeoPoint point in new[]{selected.StartPoint,selected.EndPoint})
   {
    // t is the position of the endpoint projected onto the outer line. For outer (0,0,0)-(10,0,0)
    // and endpoint (2,0,0), t = 2, and the offset from the line is 0.
    double t=(point-origin)*direction;
    // Both endpoints must lie within the segment and within 1e-6 of the line. Because the segment
    // is straight, this also places every point between them on it.
    if(t<-1e-6||t>length+1e-6||(point-(origin+t*direction)).Length>1e-6)return false;
   }
   return true;
  }
  internal static Solid Build(SheetMetalPart part,bool flat)
  {
   // Forming features are applied after the bent material is complete.
   return SheetMetalForming.Apply(BuildMaterial(part,flat),part,flat);
  }
  internal static Solid BuildMaterial(SheetMetalPart part,bool flat)
  {
   // Roll parts and parts with developed regions have their own builders; the rest of this method
   // handles plain bend trees.
   if(part.Roll!=null)return SheetMetalRoll.Build(part,flat);
   if(part.DevelopedRegions!=null)return SheetMetalDevelopedEditing.Build(part,flat);
   Solid folded=Read(part.BaseGeometry);
   // Reliefs of flanges attached directly to the base are cut from the base before any piece is
   // added.
   foreach(SheetMetalBend bend in part.Bends.Where(b=>!b.ParentBend.HasValue))
    folded=SheetMetalCuts.ApplyBaseReliefs(folded,bend);
   // Placed pieces are keyed by bend index; -1 holds the base as it was before any union, for
   // collision tests.
   Dictionary<int,Solid> folded_pieces=new Dictionary<int,Solid>{{-1,folded}};
   // Parents are always added before their children.
   foreach(int index in BendOrder(part))
   {SheetMetalBend bend=part.Bends[index];
    Solid moving=null;
    // Reliefs of child flanges are cut into this bend's moving panel before the piece is made.
    foreach(SheetMetalBend relief in part.Bends.Where(b=>b.ParentBend==index&&b.Reliefs.Count>0))
     moving=SheetMetalCuts.ApplyBaseReliefs(moving??bend.MovingPanel(),relief);
    Solid piece=bend.MakePiece(flat,moving);
    // Pieces of nested bends are made in their parent's frame and moved into place through all
    // folded ancestors.
    if(!flat&&bend.ParentBend.HasValue)piece.Modify(ParentTransform(part,index));
    if(!flat&&bend.ParentBend.HasValue)
    foreach(var other in folded_pieces.Where(p=>p.Key!=bend.ParentBend.Value))
    {
     // A cheap bounding-box test skips the boolean intersection when the boxes touch by 1e-7 or
     // less on any axis.
     BoundingCube a=piece.GetExtent();BoundingCube b=other.Value.GetExtent();
     if(Math.Min(a.Xmax,b.Xmax)-Math.Max(a.Xmin,b.Xmin)<=1e-7||
      Math.Min(a.Ymax,b.Ymax)-Math.Max(a.Ymin,b.Ymin)<=1e-7||
      Math.Min(a.Zmax,b.Zmax)-Math.Max(a.Zmin,b.Zmin)<=1e-7)continue;
   // Clones are intersected so the stored pieces are not altered; any overlap larger than 1e-6 in
   // volume with a piece other than the parent is a conflict.
   if(Solid.Intersect((Solid)piece.Clone(),(Solid)other.Value.Clone()).Any(s=>Math.Abs(s.Volume())>1e-6))throw SheetMetalOperations.Error("FlangeConflict");
   }
    folded_pieces[index]=piece;
    // Union should add volumes exactly; a shortfall means the new piece overlaps existing
    // material.
    double expected=folded.Volume()+piece.Volume();
    folded=Solid.Unite(folded,piece);SheetMetalOperations.ValidateSolid(folded);
    // The tolerance is the larger of 1e-5 and a relative 1e-7. For example, 1000 + 200 gives
    // expected 1200 and tolerance 1.2e-4.
    if(Math.Abs(folded.Volume()-expected)>Math.Max(1e-5,expected*1e-7))throw SheetMetalOperations.Error("FlangeConflict");
   }
   // In the flat layout, coplanar faces left over from joining pieces are merged.
   if(flat){folded.Shells[0].CombineConnectedFaces(f=>f.Surface is PlaneSurface);SheetMetalOperations.ValidateSolid(folded);}
   // Cuts are stored in the flat layout and mapped into the folded pose only for the folded build.
   foreach(string text in part.FlatCuts)
   {
    Solid cut=Read(text);if(!flat)cut=MapCut(part,cut);
    Solid[] pieces=Solid.Subtract(folded,cut);
    // A cut that splits the part, or a failed subtraction, is rejected.
    if(pieces==null||pieces.Length!=1)throw SheetMetalOperations.Error("Disconnected");
    folded=pieces[0];SheetMetalOperations.ValidateSolid(folded);
   }
   return folded;
  }
  /// <summary>
  /// Yields indices in rounds of bends whose parent is no longer pending, ascending within a round.
  /// For example, bends 0 (root), 1 (parent 2) and 2 (parent 0) come out as 0, 2, 1.
  /// </summary>
  internal static IEnumerable<int> BendOrder(SheetMetalPart part)
  {
   HashSet<int> pending=new HashSet<int>(Enumerable.Range(0,part.Bends.Count));
   while(pending.Count>0)
   {
    int[] ready=pending.Where(i=>!part.Bends[i].ParentBend.HasValue||!pending.Contains(part.Bends[i].ParentBend.Value)).OrderBy(i=>i).ToArray();
    // No ready bend while some are pending means the parent links form a cycle.
    if(ready.Length==0)throw SheetMetalOperations.Error("InvalidData");
    foreach(int index in ready){pending.Remove(index);yield return index;}
   }
  }
  internal static ModOp ParentTransform(SheetMetalPart part,int index)
  {
   ModOp result=ModOp.Identity;
   // Walks from the nearest parent up to the root and multiplies each parent's fold on the left.
   // For bend 2 with parent 1 and grandparent 0, this gives F0*F1; ancestors with IsFlatBend true
   // contribute nothing.
   for(int? parent=part.Bends[index].ParentBend;parent.HasValue;parent=part.Bends[parent.Value].ParentBend)
    if(!part.IsFlatBend(parent.Value))result=part.Bends[parent.Value].FlatToFolded*result;
   return result;
  }
  internal static ModOp PanelTransform(SheetMetalPart part,int index)
  {
   // -1 is the base panel. Otherwise the panel is first folded by its own bend (unless that bend
   // is flat), then by its ancestors.
   return index<0?ModOp.Identity:ParentTransform(part,index)*(part.IsFlatBend(index)?ModOp.Identity:part.Bends[index].FlatToFolded);
  }
  internal static Solid PanelGeometry(SheetMetalPart part,int index)
  {
   if(part.DevelopedRegions!=null)
   {
    // Single requires exactly one non-curved region per panel, and that region must hold exactly
    // one solid.
    SheetMetalRegion region=part.DevelopedRegions.Single(r=>r.Bend==index&&!r.Curved);
    if(region.Geometry.Count!=1)throw SheetMetalOperations.Error("SheetEditRegion");
    return Read(region.Geometry[0]);
   }
   return index<0?Read(part.BaseGeometry):part.Bends[index].MovingPanel();
  }
  /// <summary>
  /// scope 0 builds only the folded solid, 1 only the flat one, and any other value both; the
  /// rebuilt results are discarded, so the method's effect is to throw on invalid parts.
  /// </summary>
  public static void Check(Solid source,int scope)
  {
   SheetMetalOperations.ValidateSolid(source);SheetMetalPart part=
    SheetMetalPart.Prepared(source)??throw SheetMetalOperations.Error("NotRecognized");
   if(part.Roll!=null)
   {
    if(part.State=="Unfolded")SheetMetalRoll.ChangeState(source,part,false);
    else{SheetMetalRoll.CheckUnchanged(source,part);SheetMetalRoll.Build(part,true);SheetMetalRoll.Build(part,false);}
    return;
   }
   if(part.Bends.Count==0&&part.Forms.Count==0)
   {
    // A plain sheet with no bends or forms only has its thickness compared with the rules.
    if(Math.Abs(SheetMetalOperations.RecognizeFlat(source).Thickness-part.Rules.Thickness)>1e-6)
     throw SheetMetalOperations.Error("ThicknessMismatch");
    return;
   }
   if(part.State=="Folded"&&!Same(source,Read(part.LastGeometry)))throw SheetMetalOperations.Error("FoldedChanged");
   // Flat or partial parts are refolded in memory only; the caller's solid is not replaced.
   if(part.State=="Unfolded"||part.State=="Partial")source=Refold(source);
   part=SheetMetalPart.Prepared(source);
   if(scope!=1)Build(part,false);
   if(scope!=0)Build(part,true);
  }
  public static int FindBend(Solid source,Face face)
  {
   // Uses Positioned rather than Prepared for the lookup.
   SheetMetalPart part=SheetMetalPart.Positioned(source)??throw SheetMetalOperations.Error("NotRecognized");
   CylindricalSurface cylinder=face?.Surface as CylindricalSurface;
   if(cylinder==null)throw SheetMetalOperations.Error("SelectBend");
   for(int i=0;i<part.Bends.Count;i++)
   {
    SheetMetalBend bend=part.Bends[i];
    ModOp transform=ParentTransform(part,i);
    // Bend origin, axis and arc centre are moved into the folded pose of the bend's parents.
    GeoPoint origin=transform*bend.Origin;GeoVector axis=(transform*bend.Axis).Normalized;
    GeoPoint center=transform*(bend.Origin+bend.Radius*bend.N);
    // Skips bends whose axis span does not contain the face's parameter-centre point.
    double along=(face.Surface.PointAt(face.Domain.GetCenter())-origin)*axis;if(along<-1e-6||along>bend.Axis.Length+1e-6)continue;
    // A match needs a parallel axis, a centre line through the cylinder's location, and either the
    // inner radius or the inner radius plus thickness; the first matching bend wins.
    if(((cylinder.Axis.Normalized^axis).Length<1e-7)&&((cylinder.Location-center)^axis).Length<1e-6&&
     (Math.Abs(cylinder.RadiusX-bend.Radius)<1e-6||Math.Abs(cylinder.RadiusX-bend.Radius-bend.Thickness)<1e-6))return i;
   }
   throw SheetMetalOperations.Error("SelectBend");
  }
  public static Solid Edit(Solid source,Face face,double angle,double radius,double length)
  {
   return Edit(source,face,angle,radius,length,0);
  }
  public static Solid Edit(Solid source,Face face,double angle,double radius,double length,int lengthReference)
  {
   if(!double.IsFinite(angle)||angle<=0||angle>180||!double.IsFinite(radius)||radius<=0||
    !double.IsFinite(length)||length<=0)throw SheetMetalOperations.Error("PositiveBendOnly");
   SheetMetalPart part=SheetMetalPart.Prepared(source)??throw SheetMetalOperations.Error("NotRecognized");
   if(part.State!="Folded")throw SheetMetalOperations.Error("RefoldFirst");
   if(!Same(source,Read(part.LastGeometry)))throw SheetMetalOperations.Error("FoldedChanged");
   // The old allowance is kept to decide which flat cuts lie beyond the bend and must move.
   int index=FindBend(source,face);SheetMetalBend bend=part.Bends[index];double oldAllowance=bend.Allowance;
   // With a bend table or forms, the edit goes through developed regions computed from the current
   // part.
   if(part.Rules.BendTable!=null||part.Forms.Count>0)part.DevelopedRegions=SheetMetalDevelopedEditing.Regions(part,null);
   // Only a bend table makes the K factor depend on the new radius and angle.
   if(part.Rules.BendTable!=null)bend.KFactor=part.Rules.EffectiveK(bend.Thickness,radius,angle);
   length=SheetMetalDimensions.StraightLength(length,lengthReference,angle,radius,bend.Thickness);
   bend.LengthReference=lengthReference;
   if(part.DevelopedRegions!=null||bend.MovingFlatGeometry!=null)
   {
    // On this path the flange length comes from its outline, so only an unchanged length is
    // accepted.
    if(Math.Abs(length-bend.Length)>1e-6)throw SheetMetalOperations.Error("BendLengthFromOutline");
    SheetMetalDevelopedEditing.EditParameters(part,index,angle,radius);
    Build(part,true);Solid developed=Build(part,false);Store(developed,source,part,false);return developed;
   }
   // Bends carrying child flanges need their subtrees shifted.
   if(part.Bends.Any(b=>b.ParentBend==index))
   {
    EditWithAttachedFlanges(part,index,angle,radius,length);Solid edited=Build(part,false);
    Store(edited,source,part,false);return edited;
   }
   bend.Angle=angle;bend.Radius=radius;bend.Length=length;
   for(int i=0;i<part.FlatCuts.Count;i++)
   {
    Solid cut=Read(part.FlatCuts[i]);GeoPoint[] points=cut.Shells[0].Vertices.Select(v=>v.Position).ToArray();
    // Moves only cuts whose vertices all lie at or beyond the old bend zone along U; cuts with no
    // vertices are left as they are.
    if(points.Length==0||!points.All(p=>(p-bend.Origin)*bend.U>=oldAllowance-1e-6))continue;
    // Shifts the cut by the difference between the allowance read now and the one read before the
    // edit.
    cut.Modify(ModOp.Translate((bend.Allowance-oldAllowance)*bend.U));
    // The mapped clone is discarded; MapCut is called so a cut that now crosses a bend throws
    // CutAcrossBend.
    MapCut(part,(Solid)cut.Clone());part.FlatCuts[i]=Snapshot(cut);
   }
   Solid result=Build(part,false);
   Store(result,source,part,false);return result;
  }
  private static void EditWithAttachedFlanges(SheetMetalPart part,int index,double angle,double radius,double length)
  {
   SheetMetalBend bend=part.Bends[index];
   // Arc length of the neutral layer: angle in radians times (R + K·T). For example, 90°, R=2,
   // K=0.44, T=1 gives π/2·2.44 ≈ 3.833.
   double newAllowance=angle*Math.PI/180*(radius+bend.KFactor*bend.Thickness);
   GeoVector setback=(newAllowance-bend.Allowance)*bend.U;
   // The edited bend's own entry is used only for cuts on its panel; the Start and geometry loop
   // below excludes it.
   Dictionary<int,GeoVector> shifts=new Dictionary<int,GeoVector>{{index,setback}};
   void Collect(int parent,GeoVector shift)
   {
    shifts[parent]=shift;
    foreach(int child in Enumerable.Range(0,part.Bends.Count).Where(i=>part.Bends[i].ParentBend==parent))Collect(child,shift);
   }
   // Direct children are found before any bend data changes.
   int[] children=Enumerable.Range(0,part.Bends.Count).Where(i=>part.Bends[i].ParentBend==index).ToArray();
   foreach(int child in children)
   {
    SheetMetalBend b=part.Bends[child];
    // startAcross is the old flange's far edge measured along U, using the old allowance and
    // length.
    double startAcross=bend.Allowance+bend.Length;
    // A child lying on that far edge, parallel to it, also moves by the change in length; other
    // children only move by the allowance change.
    bool alongEdge=Math.Abs((b.Origin-bend.Origin)*bend.U-startAcross)<1e-6&&Math.Abs(b.Axis*bend.U)<1e-6;
    Collect(child,setback+(alongEdge?(length-bend.Length)*bend.U:GeoVector.NullVector));
   }
   // Each cut's panel is found from the pre-edit geometry, so this must run before the bend's
   // parameters change.
   for(int i=0;i<part.FlatCuts.Count;i++)
   {
    Solid cut=Read(part.FlatCuts[i]);int panel=CutPanel(part,cut);
    if(shifts.TryGetValue(panel,out GeoVector shift)){cut.Modify(ModOp.Translate(shift));part.FlatCuts[i]=Snapshot(cut);}
   }
   // The bend's own origin stays fixed; only its descendants move.
   bend.Angle=angle;bend.Radius=radius;bend.Length=length;
   foreach(KeyValuePair<int,GeoVector> p in shifts.Where(p=>p.Key!=index))
   {
    SheetMetalBend moving=part.Bends[p.Key];
    moving.Start=SheetMetalBend.Pack(moving.Origin+p.Value);
    if(moving.MovingFlatGeometry!=null)
    {
     Solid geometry=Read(moving.MovingFlatGeometry);geometry.Modify(ModOp.Translate(p.Value));
     moving.MovingFlatGeometry=Snapshot(geometry);
    }
   }
   // After the move, each direct child's hinge line must still lie on an edge of the edited panel.
   Solid edited=bend.MovingPanel();
   foreach(int child in children)
   {
    SheetMetalBend moving=part.Bends[child];
    Line edge=Line.TwoPoints(moving.Origin,moving.Origin+moving.Axis);
    if(!edited.Shells[0].Faces.Any(f=>f.OutlineEdges.Any(e=>ContainsEdge(e,edge))))
     throw SheetMetalOperations.Error("FlangeConflict");
   }
  }
  private static int CutPanel(SheetMetalPart part,Solid cut)
  {
   // The cut is treated as a flat sheet so its base face can be matched against the panel faces.
   FlatSheetInfo cutInfo=SheetMetalOperations.RecognizeFlat(cut);
   for(int parent=-1;parent<part.Bends.Count;parent++)
   {
    Solid frame=PanelGeometry(part,parent);
    // Looks for a planar panel face that lies on the same plane as the cut's base face, within
    // 1e-6.
    Face cutFace=frame.Shells[0].Faces.FirstOrDefault(f=>f.Surface is PlaneSurface&&
     cutInfo.BaseFace.Surface.SameGeometry(cutInfo.BaseFace.Domain,f.Surface,f.Domain,1e-6,out _));
    if(cutFace==null)continue;
    cutInfo.BaseFace.Surface.SameGeometry(cutInfo.BaseFace.Domain,cutFace.Surface,cutFace.Domain,1e-6,out ModOp2D frameToCut);
    // Subtracts the panel face area from the cut area, after mapping the cut area with the 2D
    // transform that SameGeometry reported.
    CompoundShape overlap=CompoundShape.Difference(new CompoundShape(new SimpleShape[]{cutInfo.BaseFace.Area.GetModified(frameToCut)}),
     new CompoundShape(new SimpleShape[]{cutFace.Area}),1e-7);
    // Nothing left over means the cut lies inside this panel; panels are tried from the base up,
    // and a cut matching none crosses a bend.
    if(!overlap.SimpleShapes.Any(s=>Math.Abs(s.Area)>1e-8))return parent;
   }
   throw SheetMetalOperations.Error("CutAcrossBend");
  }
  private static Solid MapCut(SheetMetalPart part,Solid cut)
  {
   // Nested bends or bends with their own flat geometry use the panel lookup; otherwise each bend
   // is tested in its local frame.
   if(part.Bends.Any(b=>b.ParentBend.HasValue||b.MovingFlatGeometry!=null))
   {
    cut.Modify(PanelTransform(part,CutPanel(part,cut)));
    return cut;
   }
   foreach(SheetMetalBend bend in part.Bends)
   {
    // The local frame has x along U from the bend origin, y along the axis and z along N.
    Solid probe=(Solid)cut.Clone();probe.Modify(ModOp.Fit(bend.Origin,new[]{bend.U,bend.Axis.Normalized,bend.N},GeoPoint.Origin,new[]{GeoVector.XAxis,GeoVector.YAxis,GeoVector.ZAxis}));
    BoundingCube e=probe.GetExtent();
    // Skips bends whose axis span does not overlap the cut and bends the cut lies entirely before
    // along U.
    if(e.Ymax<-1e-6||e.Ymin>bend.Axis.Length+1e-6||e.Xmax<1e-6)continue;
    // The cut must fit between the end of the bend zone and the flange end. For example, with
    // allowance 3.83 and length 20, a cut from x=5 to 10 folds, but x=2 to 6 throws.
    if(e.Xmin<bend.Allowance-1e-6||e.Xmax>bend.Allowance+bend.Length+1e-6||e.Ymin<-1e-6||e.Ymax>bend.Axis.Length+1e-6)
     throw SheetMetalOperations.Error("CutAcrossBend");
    // The first bend that fully holds the cut folds it; a cut held by none stays on the base
    // unchanged.
    cut.Modify(bend.FlatToFolded);return cut;
   }
   return cut;
  }
  public static Solid Unfold(Solid source)
  {
   SheetMetalPart part=SheetMetalPart.Prepared(source)??throw SheetMetalOperations.Error("NotRecognized");
   if(part.Roll!=null)return SheetMetalRoll.ChangeState(source,part,true);
   // A partly unfolded part is first refolded, then fully unfolded.
   if(part.State=="Partial")return Unfold(Refold(source));
   if(part.Bends.Count==0&&part.Forms.Count==0)throw SheetMetalOperations.Error("NoBends");
   if(part.State!="Folded")throw SheetMetalOperations.Error("AlreadyFlat");
   if(part.LastGeometry==null)throw SheetMetalOperations.Error("FoldedChanged");
   // Edits made while folded are taken into the record before unfolding.
   if(!Same(source,Read(part.LastGeometry)))SheetMetalDevelopedEditing.AcceptFolded(part,source);
   Solid result=Build(part,true);
   // Region edges are added only when there are bends; a part with only forms skips this step.
   if(part.Bends.Count>0)result=SheetMetalDevelopedEditing.WithRegionEdges(result,part);
   Store(result,source,part,true);
   return result;
  }
  public static Solid Refold(Solid source)
  {
   SheetMetalOperations.ValidateSolid(source);
   SheetMetalPart part=SheetMetalPart.Prepared(source)??throw SheetMetalOperations.Error("NotRecognized");
   if(part.Roll!=null)return SheetMetalRoll.ChangeState(source,part,false);
   if(part.State=="Partial")return SheetMetalPartialUnfold.Refold(source,part);
   if((part.Bends.Count==0&&part.Forms.Count==0)||part.State!="Unfolded")throw SheetMetalOperations.Error("NotUnfolded");
   Solid old=Read(part.LastGeometry);
   // Edits made on the flat layout are either recorded as flat cuts or taken in as developed
   // geometry.
   if(!Same(source,old))
   {
    Solid[] removed=null;
    // Removed material is only turned into cuts for parts without developed regions or forms.
    if(part.DevelopedRegions==null&&part.Forms.Count==0)
     try{removed=SheetMetalOperations.RemovedFlatMaterial(old,source);
     // Each removed piece is mapped on a clone so that a cut crossing a bend throws; an
     // InvalidOperationException here makes removed null, and the edit is then taken in as
     // developed geometry.
     foreach(Solid piece in removed)MapCut(part,(Solid)piece.Clone());}
     catch(InvalidOperationException){removed=null;}
    // An edit that removed no material (such as one that adds material) is also handled by
    // AcceptFlat.
    if(removed!=null&&removed.Length>0)foreach(Solid piece in removed)part.FlatCuts.Add(Snapshot(piece));
    else SheetMetalDevelopedEditing.AcceptFlat(part,source);
   }
   Solid folded=Build(part,false);Store(folded,source,part,false);
   return folded;
  }
  internal static void Store(Solid result,Solid source,SheetMetalPart part,bool flat)
  {
   // Other attributes are copied from the source, but placement and hole metadata do not carry
   // over.
   result.CopyAttributes(source);
   result.UserData.RemoveUserData("CyneVia.SheetMetal.Placement.v1");
   foreach(string key in HoleEditing.MetadataKeys)result.UserData.RemoveUserData(key);
   // A folded result with any bends still listed as unfolded is recorded as Partial.
   part.State=flat?"Unfolded":part.UnfoldedBends.Count>0?"Partial":"Folded";
   // The snapshot is taken before the part record is written, so it holds the result's geometry
   // only.
   part.LastGeometry=Snapshot(result);
   result.UserData["CyneVia.SheetMetal.Part.v1"]=part.ToJson();
  }
 }
}
