/*
 * Prepares visible CAD solids for IFC export. CloneSolids walks a selection, descending through
 * blocks and flattened block references, and clones each visible solid with per-face colour and
 * transparency taken from Appearance. Stamp hashes face and edge counts and sampled surface and
 * edge points into a hex SHA-256 string. Mesh welds a closed shell's face triangulations into one
 * mesh, rejects open, degenerate or oversized results, and flips triangles so the signed volume is
 * positive. IfcBuilder builds IFC2x3 or IFC4 entities by class name through reflection, and
 * PortGeometryResult copies a position, direction and optional profile onto a port.
 */
using System.Text;
using System.Security.Cryptography;
using Xbim.Ifc;
using Xbim.Common;
using Xbim.Ifc4.Interfaces;
using Xbim.Ifc4.Kernel;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
namespace CyneVia.Ifc;
public sealed class FacetMesh
{
    public List<GeoPoint> Points { get; } = [];
    /// <summary>
    /// Holds vertex indices into Points; Mesh fills SourceFaces in step, so SourceFaces[i] is the
    /// face that produced Triangles[i].
    /// </summary>
    public List<int[]> Triangles { get; } = [];
    public double Volume { get; internal set; }
    public List<Face> SourceFaces { get; } = [];
}
/// <summary>Selects and converts only visible displayed solids, even through Block/BlockRef owners.</summary>
public static class ComponentGeometry
{
 public static List<Solid> CloneSolids(IEnumerable<IGeoObject> selection)
 {
  var result = new List<Solid>();
  // A hidden object is skipped before any type test, so a hidden block hides all its children. The
  // clone's faces are styled by the same shell and face indices as the source. Any other visible
  // object aborts the whole selection.
  void Visit(IGeoObject obj){ if(!obj.IsVisible) return; if(obj is Solid s){ var c=(Solid)s.Clone(); for(int sh=0;sh<s.Shells.Length;sh++) for(int f=0;f<s.Shells[sh].Faces.Length;f++){var(col,t)=Appearance(s.Shells[sh].Faces[f]); c.Shells[sh].Faces[f].ColorDef=new ColorDef("IFC",col); c.Shells[sh].Faces[f].Transparency=t;} result.Add(c); return;} if(obj is Block b){for(int i=0;i<b.NumChildren;i++)Visit(b.Child(i));return;} if(obj is BlockRef r){Visit(r.Flattened);return;} throw new InvalidOperationException(DialogText.Get("IFC部品にはソリッドまたはソリッドを含むブロックを選択してください。面・線だけの要素は出力できません。"));}
  // A selection with nothing visible raises an error instead of returning an empty list.
  foreach(var o in selection) Visit(o); if(result.Count==0)throw new InvalidOperationException(DialogText.Get("出力する表示中のソリッドを選択してください。")); return result;
 }
 internal static (System.Drawing.Color Color,int Transparency) Appearance(IGeoObject source)
 {
  ColorDef? inherited=null; int transparency=0;
  for(IGeoObject? current=source;current is not null;current=current.Owner as IGeoObject)
  {
   // The nearest colour that is not ByLayer wins, so a ByLayer face passes the choice up to its
   // owners.
   if(inherited is null&&current is IColorDef def&&(def.ColorDef is not{Source:ColorDef.ColorSource.ByLayer})) inherited=LayerAttributeResolver.ResolveColor(current,def.ColorDef);
   if(current is ITransparency t) transparency=Math.Max(transparency,t.Transparency);
   // Transparency is the maximum over the whole owner chain, objects and layers alike, so a child
   // can never be less transparent than an ancestor.
   if(current.Layer is{} layer) transparency=Math.Max(transparency,layer.EffectiveTransparency);
  }
  var color=inherited is null||inherited.IsCadForegroundColor?System.Drawing.Color.LightGray:inherited.Color;
  // Alpha is turned into transparency: alpha 200 gives 55, and with a chain value of 30 the result
  // is 55.
  return (color,Math.Max(transparency,255-color.A));
 }
 /// <summary>
 /// The "R" format with invariant culture makes the same coordinates give the same text in any
 /// locale. Each face adds nine points at 20, 50 and 80 percent of its parameter domain in both
 /// directions.
 /// </summary>
 public static string Stamp(IEnumerable<Solid> solids){var sb=new StringBuilder();foreach(var so in solids)foreach(var sh in so.Shells){sb.Append(sh.Faces.Length).Append('/').Append(sh.Edges.Length).Append(':');foreach(var f in sh.Faces){sb.Append(f.Surface.GetType().FullName);var d=f.Domain;foreach(var u in new[]{.2,.5,.8})foreach(var v in new[]{.2,.5,.8}){var p=f.Surface.PointAt(new GeoPoint2D(d.Left+u*d.Width,d.Bottom+v*d.Height));sb.Append(p.x.ToString("R",System.Globalization.CultureInfo.InvariantCulture))
.Append(',').Append(p.y.ToString("R",System.Globalization.CultureInfo.InvariantCulture)).Append(',').Append(p.z.ToString("R",System.Globalization.CultureInfo.InvariantCulture)).Append(';');}
 foreach(var e in f.AllEdges) if(e.Curve3D is not null) foreach(var u in new[]{0.0,.25,.5,.75,1.0}){var p=e.Curve3D.PointAt(u);sb.Append(p.x.ToString("R",System.Globalization.CultureInfo.InvariantCulture)).Append(',').Append(p.y.ToString("R",System.Globalization.CultureInfo.InvariantCulture)).Append(',').Append(p.z.ToString("R",System.Globalization.CultureInfo.InvariantCulture)).Append(';');}}}
// Any change in counts, surface types or sampled points changes the hash.
return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(sb.ToString())));}
 public static FacetMesh Mesh(Shell shell,double precision,GeoPoint origin,CancellationToken token)
 {
  if(!shell.IsClosed||shell.OpenEdgesExceptPoles.Length!=0) throw new InvalidOperationException(DialogText.Get("閉じていないソリッドがあります。元の形状を確認してください。"));
  var mesh=new FacetMesh();
  // Weld distance scales with precision but has a floor: precision 0.01 gives 1e-7, and precision
  // 1 gives 1e-5.
  double weld=Math.Max(1e-7,precision*1e-5);
  var buckets=new Dictionary<(long,long,long),List<int>>();
  // Points are shifted by origin before hashing, so Points are stored relative to origin. The cell
  // size equals weld.
  int Vertex(GeoPoint p){p=new GeoPoint(p.x-origin.x,p.y-origin.y,p.z-origin.z);var k=((long)Math.Floor(p.x/weld),(long)Math.Floor(p.y/weld),(long)Math.Floor(p.z/weld));
   // Because cells are weld wide, searching the 27 surrounding cells finds any earlier point
   // within weld, even across a cell boundary.
   for(int dx=-1;dx<=1;dx++)for(int dy=-1;dy<=1;dy++)for(int dz=-1;dz<=1;dz++)if(buckets.TryGetValue((k.Item1+dx,k.Item2+dy,k.Item3+dz),out var cand))foreach(int c in cand)if((mesh.Points[c]|p)<weld)return c;
   int n=mesh.Points.Count;mesh.Points.Add(p);if(!buckets.TryGetValue(k,out var b))buckets[k]=b=[];b.Add(n);return n;}
  GeoPoint[] pts=default!;GeoPoint2D[] uv=default!;int[] tris=default!;BoundingCube extent=default;
  foreach(var f in shell.Faces)
  {
   token.ThrowIfCancellationRequested();
   f.GetTriangulation(precision,out pts,out uv,out tris,out extent);
   if(tris.Length==0||tris.Length%3!=0)throw new InvalidOperationException(DialogText.Get("面を分割できませんでした。欠落したままIFCは保存しません。"));
   // Maps face-local indices to shared mesh indices, so the edges of neighbouring faces end up
   // using the same vertices.
   var map=pts.Select(Vertex).ToArray();
   // Triangles with two corners welded together are dropped. The triangle and its source face are
   // added together to keep both lists aligned.
   for(int i=0;i<tris.Length;i+=3){var tri=new[]{map[tris[i]],map[tris[i+1]],map[tris[i+2]]};if(tri.Distinct().Count()==3){mesh.Triangles.Add(tri);mesh.SourceFaces.Add(f);}}
  }
  if(mesh.Triangles.Count>2_000_000)throw new InvalidOperationException(DialogText.Get("面数が多すぎます。曲面分割精度を少し大きくしてください。"));
  var edgeUse=new Dictionary<(int,int),(int count,int net)>();
  // For each undirected edge this counts its uses and a net direction, +1 for a to b with a<b and
  // -1 otherwise. Edge (3,7) used as 3→7 and 7→3 gives (2,0). Used twice as 3→7, it gives (2,2).
  foreach(var t in mesh.Triangles) for(int i=0;i<3;i++){int a=t[i],b=t[(i+1)%3];var key=(Math.Min(a,b),Math.Max(a,b));edgeUse.TryGetValue(key,out var u);edgeUse[key]=(u.count+1,u.net+(a<b?1:-1));}
  // A closed, consistently oriented mesh has every edge at count 2 and net 0; anything else counts
  // as a boundary.
  int boundary=edgeUse.Values.Count(e=>e.count!=2||e.net!=0);
  if(boundary>0)throw new InvalidOperationException(DialogText.Format("面分割後に閉じていない境界が{0}本あります。IFCは保存していません。分割精度を変更するか、形状を確認してください。",boundary));
  // Sums the signed tetrahedra from Points[0] to each triangle, using the scalar triple product
  // divided by 6.
  double volume=0;var o=mesh.Points[0];foreach(var t in mesh.Triangles)volume+=(mesh.Points[t[0]]-o)*((mesh.Points[t[1]]-o)^(mesh.Points[t[2]]-o))/6.0;
  if(!double.IsFinite(volume)||Math.Abs(volume)<=1e-12)throw new InvalidOperationException(DialogText.Get("ソリッドの体積を確認できません。"));
  // A negative volume means the triangles face inward. Swapping two corners of each array in place
  // reverses every triangle.
  if(volume<0)foreach(var t in mesh.Triangles)(t[1],t[2])=(t[2],t[1]);
  mesh.Volume=Math.Abs(volume);
  return mesh;
 }
}
/// <summary>Version-independent construction helpers for fields shared by IFC2x3 and IFC4.</summary>
internal sealed class IfcBuilder
{
 public IfcStore Model{get;}
 public Dictionary<(int semantic,int layer),object> SurfaceStyles{get;}=[];
 readonly Dictionary<string,Type> types;
 /// <summary>
 /// Maps simple class names to types in the chosen schema assembly. Grouping keeps the first of any
 /// duplicate name, so ToDictionary does not throw.
 /// </summary>
 public IfcBuilder(IfcStore model,bool ifc4){Model=model;var asm=ifc4?typeof(IfcProject).Assembly:typeof(Xbim.Ifc2x3.Kernel.IfcProject).Assembly;types=asm.GetTypes().Where(t=>t.IsPublic&&!t.IsInterface).GroupBy(t=>t.Name).ToDictionary(g=>g.Key,g=>g.First());}
 public object New(string name,params (string,object?)[] values)
 {
  var obj=Model.Instances.New(types[name]);
  // Every writable enum property that has a NOTDEFINED member starts at that member. The values
  // passed in are applied afterwards and override it.
  foreach(var p in obj.GetType().GetProperties().Where(p=>p.CanWrite&&p.PropertyType.IsEnum)) if(Enum.GetNames(p.PropertyType).Contains("NOTDEFINED"))p.SetValue(obj,Enum.Parse(p.PropertyType,"NOTDEFINED"));
  foreach(var(n,v) in values)Set(obj,n,v); return obj;
 }
 public object? Value(string name,object? value)=>ConvertValue(types[name],value);
 /// <summary>
 /// Tries in order: null, an already assignable value, enum by name, primitive or string via
 /// ChangeType, a one-argument constructor of the exact value type, then a one-argument primitive
 /// or string constructor after conversion.
 /// </summary>
 public static object? ConvertValue(Type target,object? value)
 { if(value==null)return null; target=Nullable.GetUnderlyingType(target)??target; if(target.IsInstanceOfType(value))return value;
   if(target.IsEnum)return Enum.Parse(target,value.ToString()!);
   if(target.IsPrimitive||target==typeof(string))return Convert.ChangeType(value,target,System.Globalization.CultureInfo.InvariantCulture);
   foreach(var ctor in target.GetConstructors().Where(c=>c.GetParameters().Length==1)){var p=ctor.GetParameters()[0].ParameterType;if(p==value.GetType())return ctor.Invoke([value]);}
   // Only FormatException moves on to the next constructor; any other conversion failure
   // propagates.
   foreach(var ctor in target.GetConstructors().Where(c=>c.GetParameters().Length==1)){var p=ctor.GetParameters()[0].ParameterType;if(p.IsPrimitive||p==typeof(string))try{return ctor.Invoke([Convert.ChangeType(value,p,System.Globalization.CultureInfo.InvariantCulture)]);}catch(FormatException){}}
   throw new InvalidOperationException(DialogText.Get("IFC値への変換に対応していません：")+target.Name);
 }
 public static void Set(object obj,string name,object? value){var p=obj.GetType().GetProperty(name)??throw new InvalidOperationException(obj.GetType().Name+"."+name);p.SetValue(obj,ConvertValue(p.PropertyType,value));}
 /// <summary>
 /// Uses the first one-argument Add on the collection's runtime type and converts each item to that
 /// parameter type.
 /// </summary>
 public static void Add(object obj,string property,params object[] items)
 {var coll=obj.GetType().GetProperty(property)!.GetValue(obj)!;var add=coll.GetType().GetMethods().First(m=>m.Name=="Add"&&m.GetParameters().Length==1);foreach(var i in items)add.Invoke(coll,[ConvertValue(add.GetParameters()[0].ParameterType,i)]);}
 public object Point(double x,double y,double z)
 {
  var p=New("IfcCartesianPoint");Add(p,"Coordinates",x,y,z);return p;
 }
 public object Direction(double x,double y,double z)
 {
  var d=New("IfcDirection");Add(d,"DirectionRatios",x,y,z);return d;
 }
 public object Axis(double x=0,double y=0,double z=0,double nx=0,double ny=0,double nz=1,double xx=1,double xy=0,double xz=0)
 {
  // The defaults give the origin, a Z axis and an X reference direction.
  return New("IfcAxis2Placement3D",("Location",Point(x,y,z)),("Axis",Direction(nx,ny,nz)),("RefDirection",Direction(xx,xy,xz)));
 }
 /// <summary>
 /// A null parent leaves PlacementRelTo empty.
 /// </summary>
 public object Placement(object? parent=null,object? axis=null)=>New("IfcLocalPlacement",("PlacementRelTo",parent),("RelativePlacement",axis??Axis()));
 public void Relation(string kind,string parentProp,object parent,string childProp,params object[] children){var r=New(kind,(parentProp,parent));Add(r,childProp,children);}
 public object Single(string name,object? val,object? unit=null)=>New("IfcPropertySingleValue",("Name",name),("NominalValue",val),("Unit",unit));
 /// <summary>
 /// An empty property list creates nothing. Type objects hold the set directly, while other owners
 /// are linked through IfcRelDefinesByProperties.
 /// </summary>
 public void Pset(object owner,string name,IEnumerable<object> props){var items=props.ToArray();if(items.Length==0)return;var set=New("IfcPropertySet",("Name",name));Add(set,"HasProperties",items);if(owner is IIfcTypeObject)Add(owner,"HasPropertySets",set);else Relation("IfcRelDefinesByProperties","RelatingPropertyDefinition",set,"RelatedObjects",owner);}
}
public sealed record PortGeometryResult(GeoPoint Position,GeoVector Outward,string? Shape=null,double? InnerDiameter=null,double? OuterDiameter=null,double? Width=null,double? Height=null,double Roll=0)
{
 /// <summary>Copies geometry only; the operations never create or exchange port nodes.</summary>
 public void Apply(ConnectionPort port)
 {
  port.X=Position.x;port.Y=Position.y;port.Z=Position.z;
  port.Nx=Outward.x;port.Ny=Outward.y;port.Nz=Outward.z;
  // A null Shape copies only position and direction and keeps the port's existing profile.
  // Otherwise every profile field is overwritten, including with nulls.
  if(Shape!=null){port.Shape=Shape;port.InnerDiameter=InnerDiameter;port.OuterDiameter=OuterDiameter;port.Width=Width;port.Height=Height;port.Roll=Roll;}
 }
}
