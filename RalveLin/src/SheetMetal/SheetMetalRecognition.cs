/*
 * Recognizes an ordinary solid of constant thickness as a sheet-metal part built from flat panels
 * and cylindrical bends, starting from a chosen planar base face. Recognize works on a clone with
 * merged faces and finds the face that matches the selection. It measures the thickness, then
 * walks outward breadth-first across tangent cylinder pairs, recording each pair as a bend with an
 * unfold transform and adding flat developed regions for panels and bends. The rebuilt part must
 * match the analysed solid's exterior before it is stored.
 */
using RalveLin.Shapes;
using RalveLin.GeoObject;
using MathNet.Numerics.LinearAlgebra;

namespace RalveLin.SheetMetal;
public static class SheetMetalRecognition
{
    const double Tolerance = 1.0e-6;
    /// <summary>
    /// The sign is flipped so the vector points out of the solid; it is sampled at one inner point,
    /// which is enough for planes.
    /// </summary>
    static GeoVector Normal(Face f) => (f.OrientedOutward ? 1 : -1) * f.Surface.GetNormal(f.Area.GetSomeInnerPoint()).Normalized;
    static bool SameArea(Face a,Face b,GeoVector translation) {
        ISurface s=a.Surface.Clone(); s.Modify(ModOp.Translate(translation));
        // Both one-way area differences must be near zero, so the translated face and b cover the
        // same region rather than one merely containing the other.
        return s.SameGeometry(a.Domain,b.Surface,b.Domain,Tolerance,out ModOp2D u) && CompoundShape.Difference(new CompoundShape(a.Area.GetModified(u)),new CompoundShape(b.Area),1e-8).Area<1e-7 && CompoundShape.Difference(new CompoundShape(b.Area),new CompoundShape(a.Area.GetModified(u)),1e-8).Area<1e-7;
    }
    static Face Opposite(Solid source,Face face,double thickness) {
        GeoVector n=Normal(face);
        // Returns the first plane face whose outward normal is antiparallel and which matches face
        // after moving it thickness against its normal, or null.
        return source.Shells[0].Faces.FirstOrDefault(f=>!ReferenceEquals(f,face) && f.Surface is PlaneSurface && Normal(f)*n<-0.999999 && SameArea(face,f,-thickness*n));
    }
    /// <summary>一定板厚のソリッドを、基準面から接線でつながる平面と円筒曲げの板金部品として認識する</summary>
    public static Solid Recognize(Solid source,Face fixedFace,SheetMetalRules rules,bool checkThickness=false)
    {
        rules.Validate(); SheetMetalOperations.ValidateSolid(source);
        if (fixedFace?.Surface is not PlaneSurface || !source.Shells[0].Faces.Contains(fixedFace)) throw SheetMetalOperations.Error("SelectBaseFace");
        if (SheetMetalPart.Read(source)!=null) throw SheetMetalOperations.Error("BoxOrdinaryOnly");
        // CombineConnectedFaces changes the shell, so analysis runs on a clone and source stays
        // untouched until Store.
        Solid analysis=(Solid)source.Clone();
        // Merging replaces faces, so a 3D point inside the selection is kept and the merged root
        // face is located by containing it.
        GeoPoint point=fixedFace.Surface.PointAt(fixedFace.Area.GetSomeInnerPoint());
        analysis.Shells[0].CombineConnectedFaces();
        Face root=analysis.Shells[0].Faces.FirstOrDefault(f=>f.Surface is PlaneSurface && Normal(f)*Normal(fixedFace)>0.999999 && f.Surface.SameGeometry(f.Domain,fixedFace.Surface,fixedFace.Domain,Tolerance,out _) && f.Area.Contains(f.Surface.PositionOf(point),true)) ?? throw SheetMetalOperations.Error("SelectBaseFace");
        GeoVector n=Normal(root);GeoPoint at=((PlaneSurface)root.Surface).Location;
        // Candidate thicknesses are positive distances from the root plane to each opposing plane,
        // taken in ascending order; the first one backed by a full opposite face wins. With planes
        // at 0 and -2 along n, d=2. If none qualifies, the result is 0, which is rejected below.
        double t=analysis.Shells[0].Faces.Where(f=>f.Surface is PlaneSurface && Normal(f)*n<-0.999999).Select(f=>(at-((PlaneSurface)f.Surface).Location)*n).Where(d=>d>Tolerance).OrderBy(d=>d).FirstOrDefault(d=>Opposite(analysis,root,d)!=null);
        if (t<=Tolerance) throw SheetMetalOperations.Error("UniformFlatOnly");
        if (checkThickness && Math.Abs(rules.Thickness-t)>Tolerance) throw SheetMetalOperations.Error("ThicknessMismatch");
        // The measured thickness replaces the rule value; checkThickness only decides whether a
        // difference is an error.
        SheetMetalRules rules0=rules.Clone();rules0.Thickness=t;
        SheetMetalPart part=new() { Rules=rules0,DevelopedRegions=new() };
        Dictionary<Face,int> panels=new();
        HashSet<Face> bent=new();
        // Assigns a panel face and its opposite to a bend index (-1 for the base). It extrudes the
        // face into the solid and flattens the result with unfold. For a bend, the length is the
        // farthest flat vertex along U minus the allowance, floored at Tolerance.
        void Mark(Face face,int index,ModOp unfold)
        {
            Face opposite=Opposite(analysis,face,t) ?? throw SheetMetalOperations.Error("ThicknessMismatch");
            // A face already assigned means the walk has reached a panel twice, which happens when
            // the bends form a closed ring.
            if (panels.ContainsKey(face) || panels.ContainsKey(opposite)) throw SheetMetalForming.Error("曲げが閉じた輪になっています。継ぎ目を開いてから認識してください。");
            panels[face]=index;panels[opposite]=index;
            Solid r=(Solid)Make3D.MakePrism((Face)face.Clone(),-t*Normal(face),null,false);r.Modify(unfold);SheetMetalOperations.ValidateSolid(r);
            string geometry=SheetMetalBending.Snapshot(r);
            part.DevelopedRegions.Add(new(){Bend=index,Geometry=new(){geometry}});
            if (index<0) part.BaseGeometry=geometry;
            else
            {
                SheetMetalBend bend=part.Bends[index];bend.MovingFlatGeometry=geometry;
                bend.Length=Math.Max(Tolerance,r.Shells[0].Vertices.Max(v=>(v.Position-bend.Origin)*bend.U)-bend.Allowance);
            }
        }
        Queue<(Face face,int parent,ModOp unfold)> unvisited=new();unvisited.Enqueue((root,-1,ModOp.Identity));Mark(root,-1,ModOp.Identity);
        while (unvisited.Count>0)
        {
            (Face face,int parent,ModOp unfold)=unvisited.Dequeue();
            // Both the panel and its opposite carry the parent index, so bends are searched from
            // either side of the sheet.
            Face[] skins=panels.Where(p=>p.Value==parent).Select(p=>p.Key).ToArray();
            foreach(Face skin in skins)
            foreach(Edge edge in skin.AllEdges)
            {
                // The bent set keeps a bend from being found again from its second cylinder or
                // from the other panel side.
                Face curved=edge.Faces.FirstOrDefault(f=>!ReferenceEquals(f,skin) && f.Surface is CylindricalSurface);
                if (curved!=null && !bent.Contains(curved) && Tangent(edge,skin,curved))
                {
                    var cylinder=(CylindricalSurface)curved.Surface;GeoVector axis=cylinder.Axis.Normalized;
                    // The partner cylinder must share the axis line and differ in radius by
                    // exactly t. Any count other than one is rejected.
                    Face[] adjacent=analysis.Shells[0].Faces.Where(f=>!ReferenceEquals(f,curved) && f.Surface is CylindricalSurface c && c.IsRealCylinder && ((GeoVector)c.Axis.Normalized^axis).Length<1e-8 && ((GeoVector)(c.Location-cylinder.Location)^axis).Length<Tolerance && Math.Abs(Math.Abs(c.RadiusX-cylinder.RadiusX)-t)<Tolerance).ToArray();
                    if (adjacent.Length!=1) throw SheetMetalOperations.Error("ThicknessMismatch");
                    Face opposite=adjacent[0];
                    bent.Add(curved);bent.Add(opposite);
                    // The smaller-radius face is the inner side, and its radius becomes the bend
                    // radius.
                    Face coaxial=cylinder.RadiusX<((CylindricalSurface)opposite.Surface).RadiusX ? curved : opposite;
                    double r=((CylindricalSurface)coaxial.Surface).RadiusX;
                    // Exactly one other tangent edge of the curved face must lead to a plane
                    // outside the current panel; that plane is the next panel.
                    var cut=curved.AllEdges.Where(e=>!ReferenceEquals(e,edge)).Select(e=>(e,o:e.Faces.FirstOrDefault(f=>!ReferenceEquals(f,curved) && f.Surface is PlaneSurface))).Where(p=>p.o!=null && !skins.Contains(p.o) && Tangent(p.e,p.o,curved)).ToArray();
                    if (cut.Length!=1) throw SheetMetalOperations.Error("SelectBend");
                    GeoPoint start=edge.Curve3D.StartPoint,end=cut[0].e.Curve3D.PointAt(.5);
                    GeoPoint flatCenter=cylinder.Location+(start-cylinder.Location)*axis*axis;
                    GeoVector arm=(flatCenter-start).Normalized,endArm=(end-(cylinder.Location+(end-cylinder.Location)*axis*axis)).Normalized;
                    // arm points toward the axis and endArm points away from it. A 90° bend makes
                    // them perpendicular, giving acos(0)=90°; with no turn, endArm=-arm gives 0.
                    double angle=Math.Acos(Math.Clamp(-arm*endArm,-1,1));
                    GeoVector toCenter=curved.Surface.PointAt(curved.Area.GetSomeInnerPoint())-start;
                    // This removes the axial and arm components, leaving the arc's tangent
                    // direction at start, pointed along the curved face.
                    GeoVector inward=toCenter-toCenter*axis*axis-toCenter*arm*arm;
                    if (inward.Length<Tolerance || angle<Tolerance || angle>Math.PI+1e-8) throw SheetMetalOperations.Error("SelectBend");
                    inward=inward.Normalized;
                    // An edge on the outer cylinder is moved t toward the axis, so start lies on
                    // the inner radius.
                    if (!ReferenceEquals(curved,coaxial)) start+=part.Rules.Thickness*arm;
                    GeoVector bendAxis=edge.Curve3D.EndPoint-edge.Curve3D.StartPoint;
                    // Points and directions are stored in the flattened frame of the parent.
                    // Length is a placeholder that Mark overwrites.
                    SheetMetalBend bend=new()
                    {
                        Start=SheetMetalBend.Pack(unfold*start),
                        Along=SheetMetalBend.Pack(unfold*bendAxis),
                        Normal=SheetMetalBend.Pack(unfold*arm),
                        Outward=SheetMetalBend.Pack(unfold*inward),
                        Radius=r,
                        Thickness=part.Rules.Thickness,
                        Angle=angle*180/Math.PI,
                        KFactor=rules0.EffectiveK(part.Rules.Thickness,r,angle*180/Math.PI),
                        ParentBend=parent>=0?parent:null,
                        Length=1
                    };
                    int index=part.Bends.Count;part.Bends.Add(bend);
                    var flat=new CylindricalSurface(start+r*arm,-r*arm,r*inward,bendAxis.Normalized);
                    // Matching the inner face against this reference cylinder gives u, which maps
                    // its area into angle-by-height parameters starting at start.
                    if (!coaxial.Surface.SameGeometry(coaxial.Domain,flat,coaxial.Domain,Tolerance,out ModOp2D u)) throw SheetMetalOperations.Error("SelectBend");
                    SimpleShape shape=coaxial.Area.GetModified(u);
                    // The angle is shifted by whole turns so the region starts near 0; for
                    // example, a left edge at -6.27 gives round(0.998)=1, a shift of 2π, and a
                    // left edge near 0.01.
                    double shift=Math.Round(-shape.GetExtent().Left/(2*Math.PI))*2*Math.PI;shape=shape.GetModified(ModOp2D.Translate(shift,0));
                    if (shape.GetExtent().Left<-1e-6 || shape.GetExtent().Right>angle+Tolerance) throw SheetMetalOperations.Error("SelectBend");
                    // Scaling the angle by the neutral radius r+K·t turns it into arc length: r=2,
                    // K=0.5, t=1 and π/2 give about 3.93.
                    shape=shape.GetModified(ModOp2D.Scale(r+bend.KFactor*part.Rules.Thickness,1));
                    Face developed=Face.MakeFace(new PlaneSurface(new Plane(bend.Origin,bend.U,bend.Axis.Normalized)),shape);
                    Solid region=(Solid)Make3D.MakePrism(developed,-part.Rules.Thickness*bend.N,null,false);SheetMetalOperations.ValidateSolid(region);
                    part.DevelopedRegions.Add(new(){Bend=index,Curved=true,Geometry=new(){SheetMetalBending.Snapshot(region)}});
                    // Composing the inverse fold with the parent's unfold maps the next panel into
                    // the base's flat layout.
                    ModOp child=bend.FlatToFolded.GetInverse()*unfold;
                    Mark(cut[0].o,index,child);unvisited.Enqueue((cut[0].o,index,child));
                }
            }
        }
        if (part.Bends.Count==0) throw SheetMetalForming.Error("接線で平面につながる円筒曲げが見つかりません。");
        // Any face the walk did not reach makes the rebuilt exterior differ from the analysed one,
        // so the recognition fails.
        Solid shadow=SheetMetalBending.Build(part,false);shadow.Shells[0].CombineConnectedFaces();
        if (!SheetMetalDevelopedEditing.SameExterior(analysis,shadow)) throw SheetMetalForming.Error("全ての面を一定板厚の曲げ板として認識できません。板厚・接線・継ぎ目を確認してください。");
        SheetMetalBending.Build(part,true);
        SheetMetalBending.Store(shadow,source,part,false);return shadow;
    }
    static bool Tangent(Edge edge,Face plane,Face cylinder)
    {
        // Missing faces, a non-cylindrical surface or an edge without a 3D curve count as not
        // tangent rather than as errors.
        if (plane?.Surface is not PlaneSurface || cylinder?.Surface is not CylindricalSurface c || !c.IsRealCylinder || edge.Curve3D==null) return false;
        PlaneSurface p=(PlaneSurface)plane.Surface;
        // 平面∥軸、直線∥軸、中心からの平面距離＝半径なら接する
        if (Math.Abs(p.Normal.Normalized*c.Axis.Normalized)>=1e-8) return false;
        // c.Location lies on the axis, so the projection of this vector onto the plane normal is
        // the distance from the axis to the plane.
        GeoVector center=c.Location-p.Location;
        if (Math.Abs(Math.Abs(center*p.Normal.Normalized)-c.RadiusX)>=Tolerance) return false;
        // Only the chord between the endpoints is tested, so the edge must run along the axis with
        // a nonzero length.
        GeoVector line=edge.Curve3D.EndPoint-edge.Curve3D.StartPoint;
        return line.Length>Tolerance && (line.Normalized^c.Axis.Normalized).Length<1e-8;
    }
}
