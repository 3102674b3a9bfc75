/*
 * Writes one component definition and its solids to an IFC file through Xbim. Write builds an
 * in-memory IFC4 or IFC2x3 model inside one transaction: a project, building and storey hierarchy,
 * one product occurrence with an optional type, body geometry for each solid, styles, property
 * sets and connection ports. After the commit, the model is validated and saved to a hidden
 * temporary file beside the target. That file is reopened to count solids and ports, and only then
 * moved over the target. The helpers all add entities through the same IfcBuilder, whose
 * SurfaceStyles cache lets faces with equal colours share one style assignment.
 */
#nullable disable
using System.Drawing;
using System.Globalization;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using Xbim.Common;
using Xbim.Common.Enumerations;
using Xbim.Common.ExpressValidation;
using Xbim.Common.Step21;
using Xbim.Ifc;
using Xbim.Ifc4.MeasureResource;
using Xbim.Ifc4.UtilityResource;
using RalveLin;
using XbimIo = Xbim.IO;

namespace CyneVia.Ifc;

public static class ComponentExporter
{
 public static ExportResult Write(string path,
  IReadOnlyList<Solid> solids,ComponentDefinition definition,
  IfcOutput output=IfcOutput.ExportableIfc4Advanced,
  CancellationToken token=default)
 {
  definition.Validate();
  if(solids.Count==0)
   throw new InvalidOperationException(DialogText.Get("ソリッドがありません。"));
  // Both IFC4 outputs use the IFC4 schema; only the faceted IFC2x3 option selects the older
  // schema.
  bool ifc4=output!=IfcOutput.ExportableIfc2x3Faceted;
  List<string> warnings=new();
  using IfcStore m=IfcStore.Create(new XbimEditorCredentials{
   ApplicationDevelopersName="LannoTor",
   ApplicationFullName="CyneVia IFC component export",
   ApplicationIdentifier="CyneVia",
   ApplicationVersion="1.0",
   EditorsFamilyName="CyneVia user",
   EditorsOrganisationName="CyneVia"
  },ifc4?XbimSchemaVersion.Ifc4:XbimSchemaVersion.Ifc2X3,XbimIo.XbimStoreType.InMemoryModel);
  var b=new IfcBuilder(m,ifc4);
  Classification classification=Catalog.Default.Find(definition.ClassificationId);
  // The mapping supplies the schema-specific occurrence and type entity names, plus an optional
  // predefined attribute and its owner.
  Mapping map=ifc4?classification.Ifc4:classification.Ifc2x3;
  int faceCount=0;
  using(var t=m.BeginTransaction("IFC component"))
  {
   object project=b.New("IfcProject",("Name",(object)definition.Name));
   if(ifc4)((Xbim.Ifc4.Kernel.IfcProject)project).Initialize(ProjectUnits.SIUnitsUK);
   else((Xbim.Ifc2x3.Kernel.IfcProject)project).Initialize(ProjectUnits.SIUnitsUK);
   // Initialize creates units and representation contexts. The first 3D geometric context is kept
   // and every other context is deleted, so the body representation refers to one context. First
   // throws if no context is 3D.
   Xbim.Ifc4.Interfaces.IIfcGeometricRepresentationContext context=
    m.Instances.OfType<Xbim.Ifc4.Interfaces.IIfcGeometricRepresentationContext>()
    .First(x=>x.CoordinateSpaceDimension==3);
   foreach(Xbim.Ifc4.Interfaces.IIfcGeometricRepresentationContext remove in
    m.Instances.OfType<Xbim.Ifc4.Interfaces.IIfcGeometricRepresentationContext>()
     .Where(x=>!ReferenceEquals(x,context)).ToArray()) m.Delete(remove);
   IfcBuilder.Set(context,"Precision",.001);
   object building=b.New("IfcBuilding",("Name","部品ライブラリ"),
    ("CompositionType","ELEMENT"),("ObjectPlacement",b.Placement()));
   object storey=b.New("IfcBuildingStorey",("Name","部品配置"),
    ("CompositionType","ELEMENT"),("ObjectPlacement",b.Placement()));
   b.Relation("IfcRelAggregates","RelatingObject",project,"RelatedObjects",building);
   b.Relation("IfcRelAggregates","RelatingObject",building,"RelatedObjects",storey);
   object placement=b.Placement();
   object product=b.New(map.Occurrence,("Name",definition.Name),
    ("Description",definition.Description),("ObjectType",classification.Name),
    ("ObjectPlacement",placement));
   // The GlobalId is derived from definition.Id, so exporting the same definition again yields the
   // same product id.
   IfcBuilder.Set(product,"GlobalId",GuidText(definition.Id));
   object? type=null;
   if(!string.IsNullOrEmpty(map.Type))
   {
    type=b.New(map.Type,
     ("Name",string.IsNullOrWhiteSpace(definition.Model)?definition.Name:definition.Model));
    // ElementType is set only when the created type entity has such a property, which is checked
    // by reflection.
    IfcBuilder.Set(type,"GlobalId",GuidText(definition.TypeId));if(type.GetType().GetProperty("ElementType")!=null)IfcBuilder.Set(type,"ElementType",classification.Name);
    b.Relation("IfcRelDefinesByType","RelatingType",type,"RelatedObjects",product);
   }
   if(!string.IsNullOrEmpty(map.Attribute)&&!string.IsNullOrEmpty(map.Value))
    IfcBuilder.Set(map.Owner==map.Type?type!:product,map.Attribute,map.Value);
   b.Relation("IfcRelContainedInSpatialStructure","RelatingStructure",storey,
    "RelatedElements",product);
   object representation=b.New("IfcShapeRepresentation",
    ("ContextOfItems",context),("RepresentationIdentifier","Body"),
    ("RepresentationType",output==IfcOutput.ExportableIfc4Advanced?"AdvancedBrep":"Brep"));
   var origin=new GeoPoint(definition.OriginX,definition.OriginY,definition.OriginZ);
   foreach(Solid solid in solids)
   {
    token.ThrowIfCancellationRequested();
    Solid copy=(Solid)solid.Clone();
    List<object> shells=new();
    foreach(Shell shell in copy.Shells)
    {
     // The advanced path turns each shell into a closed shell without tessellation. faceCount adds
     // source faces here, but triangles in the faceted path.
     if(output==IfcOutput.ExportableIfc4Advanced)
     {
      var geometry=new AdvancedGeometry(b,shell,origin,token);
      shells.Add(geometry.ClosedShell());
      geometry.PaintFaces((face,source)=>ApplyColor(b,face,source,ifc4));
      faceCount+=shell.Faces.Length;
      // Faces that are not planes, cylinders or NURBS add a warning; repeated warnings are
      // collapsed by Distinct when the result is built.
      if(shell.Faces.Any(f=>f.Surface is not PlaneSurface&&f.Surface is not CylindricalSurface&&f.Surface is not NurbsSurface))
       warnings.Add(DialogText.Get("一部の曲面は既存STEP変換と同じ精度検査を通したNURBS曲面として保持しました。三角形への置換はしていません。"));
      continue;
     }
     // The faceted path triangulates the shell within definition.Tolerance, with points taken
     // relative to the definition origin.
     FacetMesh mesh=ComponentGeometry.Mesh(shell,definition.Tolerance,origin,token);
     object[] points=mesh.Points.Select(p=>b.Point(p.x,p.y,p.z)).ToArray();
     var face=b.New("IfcClosedShell");
     for(int i=0;i<mesh.Triangles.Count;i++)
     {
      int[] tri=mesh.Triangles[i];
      // For every shell after the first (the voids), the winding is reversed by swapping the
      // second and third indices, so (0,1,2) becomes (0,2,1) and void faces face the other way.
      // The swap changes the mesh's own index array.
      if(shells.Count>0)(tri[1],tri[2])=(tri[2],tri[1]);
      var loop=b.New("IfcPolyLoop");
      IfcBuilder.Add(loop,"Polygon",tri.Select(i=>points[i]).ToArray());
      var bound=b.New("IfcFaceOuterBound",("Bound",loop),("Orientation",true));
      var facet=b.New("IfcFace");IfcBuilder.Add(facet,"Bounds",bound);
      IfcBuilder.Add(face,"CfsFaces",facet);
      // Each facet is styled with the appearance of the source face that produced its triangle.
      ApplyColor(b,facet,mesh.SourceFaces[i],ifc4);
     }
     shells.Add(face);faceCount+=mesh.Triangles.Count;
    }
    if(shells.Count==0)throw new InvalidOperationException(DialogText.Get("ソリッドの境界がありません。"));
    string breps=output==IfcOutput.ExportableIfc4Advanced?"IfcAdvancedBrep":"IfcFacetedBrep";
    // Several shells select the WithVoids variant. With three shells, for example, shells[0]
    // becomes Outer and the other two become Voids.
    var brep=b.New(breps+(shells.Count>1?"WithVoids":""),("Outer",shells[0]));
    if(shells.Count>1)IfcBuilder.Add(brep,"Voids",shells.Skip(1).ToArray());
    // The whole B-rep is also styled with the solid's appearance, in addition to the per-face
    // styles.
    IfcBuilder.Add(representation,"Items",brep);ApplyColor(b,brep,copy,ifc4);
   }
   var productShape=b.New("IfcProductDefinitionShape");
   IfcBuilder.Add(productShape,"Representations",representation);
   IfcBuilder.Set(product,"Representation",productShape);
   // The manufacturer and catalog property sets go on the type when one was created, otherwise on
   // the product.
   b.Pset(type??product,"Pset_ManufacturerTypeInformation",new object[]{
    b.Single("Manufacturer",b.Value("IfcLabel",definition.Manufacturer)),
    b.Single("ModelReference",b.Value("IfcLabel",definition.Model))});
   b.Pset(type??product,"JDC_Component",new object[]{
    b.Single("JapaneseClassification",b.Value("IfcLabel",classification.ToString())),
    b.Single("CatalogId",b.Value("IfcIdentifier",classification.Id))});
   if(!string.IsNullOrWhiteSpace(definition.Material))
   {
    object material=b.New("IfcMaterial",("Name",definition.Material));
    b.Relation("IfcRelAssociatesMaterial","RelatingMaterial",material,
     "RelatedObjects",product);
   }
   // Only properties that have a value and whose catalog set is listed by the classification are
   // kept, grouped by set name. Single throws if a key is missing from the catalog or appears in
   // it twice.
   foreach(var group in definition.Properties
    .Where(p=>!string.IsNullOrWhiteSpace(p.Value)&&
     classification.PropertySets.Contains(Catalog.Default.Properties.Single(d=>d.Key==p.Key).Set))
    .GroupBy(p=>Catalog.Default.Properties.Single(d=>d.Key==p.Key).Set))
   {
    var native=new List<object>();
    var fallback=new List<object>();
    foreach(var entry in group)
    {
     PropertyDefinition spec=Catalog.Default.Properties.Single(p=>p.Key==entry.Key);
     // In IFC2x3, properties the schema cannot hold become text values with the unit appended, so
     // "150" with unit "mm" becomes "150 mm". They are placed in a JDC_-prefixed set and add a
     // warning.
     if(!ifc4&&!spec.Ifc2x3Compatible)
     {
      fallback.Add(b.Single(spec.Name,
       b.Value("IfcText",entry.Value+(spec.Unit.Length>0?" "+spec.Unit:""))));
      warnings.Add(spec.Label+DialogText.Get("：IFC2x3では独自属性 JDC_")+group.Key+DialogText.Get(" に補完しました。"));continue;
     }
     object unit=Unit(b,spec.ValueType);
     object definitionValue;
     if(spec.Kind=="TypePropertyBoundedValue")
     {
      // Bounded values are expected as "lower;upper", for example "10;20". A value without a
      // semicolon makes parts[1] throw.
      string[] parts=entry.Value.Split(';');
      definitionValue=b.New("IfcPropertyBoundedValue",("Name",spec.Name),
       ("LowerBoundValue",Number(b,parts[0],spec)),("UpperBoundValue",Number(b,parts[1],spec)),
       ("Unit",unit));
     }else if(spec.Choices.Length>0)
     {
      definitionValue=b.New("IfcPropertyEnumeratedValue",("Name",spec.Name));
      IfcBuilder.Add(definitionValue,"EnumerationValues",Number(b,entry.Value,spec));
     }else
      definitionValue=b.Single(spec.Name,Number(b,entry.Value,spec),unit);
     native.Add(definitionValue);
    }
    // Property sets whose name contains "Type" are attached to the type when it exists; all other
    // sets go on the product.
    object owner=group.Key.Contains("Type")?type??product:product;
    b.Pset(owner,group.Key,native);
    // Both the native set and its JDC_ fallback set are passed for every group, and either list
    // may be empty.
    b.Pset(owner,"JDC_"+group.Key,fallback);
   }
   b.Pset(type??product,"JDC_ProductSpecifications",
    definition.AdditionalProperties.Where(p=>!string.IsNullOrWhiteSpace(p.Key)&&!string.IsNullOrWhiteSpace(p.Value))
    .Select(p=>b.Single(p.Key,b.Value("IfcText",p.Value))));
   foreach(ConnectionPort p in definition.Ports) AddPort(b,product,placement,definition,p,ifc4);
   t.Commit();
  }
  // The cast of -1 sets every validation flag. Bounded-value WR21 issues that ValidBoundedValue
  // accepts are removed before deciding whether the model failed.
  ValidationResult[] validation=new Validator{CreateEntityHierarchy=false,ValidateLevel=unchecked((ValidationFlags)(-1))}
   .Validate(m)
   .Where(e=>!ValidBoundedValue(e)).ToArray();
  // Only the first six issues go into the exception message.
  if(validation.Length>0)throw new InvalidDataException(DialogText.Get("IFC定義の検査に失敗しました：")+
   string.Join(" / ",validation.Take(6).Select(ValidationMessage)));
  string target=Path.GetFullPath(path);
  // The temporary file is dot-prefixed, uniquely named and placed in the target's directory, so
  // the final Move stays within one directory and the target is replaced only after every check
  // passes.
  string temporary=Path.Combine(Path.GetDirectoryName(target)!,
   "."+Guid.NewGuid().ToString("N")+".ifc");
  try
  {
   token.ThrowIfCancellationRequested();
   m.SaveAs(temporary);
   using(IfcStore write=IfcStore.Open(temporary))
   {
    // The saved file is reread. It must contain exactly one manifold B-rep per input solid and one
    // distribution port per defined port.
    if(write.Instances.OfType<Xbim.Ifc4.Interfaces.IIfcManifoldSolidBrep>().Count()!=solids.Count||
     write.Instances.OfType<Xbim.Ifc4.Interfaces.IIfcDistributionPort>().Count()!=definition.Ports.Count)
     throw new InvalidDataException(DialogText.Get("IFCの再読込検査で形状または接続口が不足しています。"));
   }
   token.ThrowIfCancellationRequested();
   File.Move(temporary,target,true);
  }
  finally{if(File.Exists(temporary))File.Delete(temporary);}
  // The result reports the full target path, the solid count, the accumulated face or triangle
  // count and the distinct warnings.
  return new ExportResult(target,solids.Count,faceCount,warnings.Distinct().ToArray());
 }

 /// <summary>
 /// Converts the GUID to the 22-character compressed text form that IFC uses for GlobalId.
 /// </summary>
 private static string GuidText(Guid id)=>IfcGloballyUniqueId.ConvertToBase64(id);
 /// <summary>
 /// Returns true for an IFC2x3 bounded value flagged under WR21 when a bound is missing or both
 /// bounds have the same runtime type; such issues are treated as acceptable.
 /// </summary>
 private static bool ValidBoundedValue(ValidationResult e)=>
  e.IssueSource==typeof(Xbim.Ifc2x3.PropertyResource.IfcPropertyBoundedValue).Name+".WR21"&&
  e.Item is Xbim.Ifc2x3.PropertyResource.IfcPropertyBoundedValue bounded&&
  (bounded.UpperBoundValue==null||bounded.LowerBoundValue==null||
   bounded.UpperBoundValue.GetType()==bounded.LowerBoundValue.GetType());
 /// <summary>
 /// Builds a message from the public fields of a result and then recurses into its Details, shown
 /// in brackets.
 /// </summary>
 private static string ValidationMessage(ValidationResult e)=>
  $"{string.Join(", ",e.GetType().GetFields().Select(p=>$"{p.Name}={p.GetValue(e)}"))} [{string.Join("; ",e.Details.Select(ValidationMessage))}]";

 /// <summary>
 /// Parses the text by value type: IfcBoolean through bool.Parse, labels and text unchanged, and
 /// all other types as an invariant-culture double, so "1.5" parses the same under any locale.
 /// </summary>
 private static object Number(IfcBuilder b,string value,PropertyDefinition spec)=>
  b.Value(spec.ValueType,spec.ValueType=="IfcBoolean"?(object)bool.Parse(value):
   spec.ValueType is "IfcLabel" or "IfcText"?(object)value:
   (object)double.Parse(value,CultureInfo.InvariantCulture));

 private static void AddPort(IfcBuilder b,object product,object placement,
  ComponentDefinition d,ConnectionPort p,bool ifc4)
 {
  // The reference direction is the cross product of the port axis with Z, or with X when |axis.z|
  // is at least .9, which keeps the product away from zero for near-vertical axes.
  var axis=new GeoVector(p.Nx,p.Ny,p.Nz).Normalized;
  var reference=(System.Math.Abs(axis.z)<.9?GeoVector.ZAxis:GeoVector.XAxis)^axis;
  reference.Norm();
  // Roll is given in degrees; 90 becomes π/2 radians and turns the reference direction about the
  // port axis.
  reference=ModOp.Rotate(axis,new SweepAngle(p.Roll*System.Math.PI/180d))*reference;
  // A SINK port points its placement axis against the given normal.
  GeoVector flow=p.Flow=="SINK"?-axis:axis;
  // The port placement is nested in the product placement and offset by the port position minus
  // the definition origin.
  object port=b.New("IfcDistributionPort",("Name",p.Name),("FlowDirection",p.Flow),
   ("GlobalId",GuidText(p.Id)),
   ("ObjectPlacement",b.Placement(placement,b.Axis(p.X-d.OriginX,p.Y-d.OriginY,p.Z-d.OriginZ,
    flow.x,flow.y,flow.z,reference.x,reference.y,reference.z))));
  // IFC4 nests the port under the product, while IFC2x3 links them with
  // IfcRelConnectsPortToElement.
  if(ifc4)
  {IfcBuilder.Set(port,"PredefinedType",p.Domain);IfcBuilder.Set(port,"SystemType",p.System);
   b.Relation("IfcRelNests","RelatingObject",product,"RelatedObjects",port);
  }else b.New("IfcRelConnectsPortToElement",("RelatingPort",port),("RelatedElement",product));
  var properties=new List<object>{b.Single("Domain",b.Value("IfcLabel",p.Domain)),
   b.Single("System",b.Value("IfcLabel",p.System)),b.Single("Shape",b.Value("IfcLabel",p.Shape)),
   b.Single("ConnectionSpecification",b.Value("IfcLabel",p.Connection)),
   b.Single("NominalLabel",b.Value("IfcLabel",p.NominalLabel))};
  // Only dimensions that have a value are added, each with a millimetre length unit.
  foreach((string name,double? value) in new[]{("NominalDiameter",p.Diameter),("InnerDiameter",p.InnerDiameter),
   ("OuterDiameter",p.OuterDiameter),("Width",p.Width),("Height",p.Height)})
   if(value is not null)properties.Add(b.Single(name,b.Value("IfcPositiveLengthMeasure",value.Value),
    Unit(b,"IfcPositiveLengthMeasure")));
  b.Pset(port,"JDC_Connection",properties.ToArray());
  // The pipe property set reuses the diameter property objects already placed in JDC_Connection,
  // so both sets share those entities.
  if(ifc4&&p.Domain=="PIPE")
   b.Pset(port,"Pset_DistributionPortTypePipe",properties.Where(o=>o is Xbim.Ifc4.Interfaces.IIfcPropertySingleValue value&&
    new[]{"NominalDiameter","InnerDiameter","OuterDiameter"}.Contains(value.Name.ToString())).ToArray());
 }

 /// <summary>
 /// Maps a measure type to a new unit entity on each call. Unknown measures return null, and the
 /// property is then written without a unit.
 /// </summary>
 private static object? Unit(IfcBuilder b,string measure)=>measure switch
 {
  "IfcPositiveLengthMeasure" or "IfcLengthMeasure"=>Unit(b,"LENGTHUNIT","METRE",prefix:"MILLI"),
  "IfcPressureMeasure"=>Unit(b,"PRESSUREUNIT","PASCAL"),
  "IfcPowerMeasure"=>Unit(b,"POWERUNIT","WATT"),
  "IfcVolumeMeasure"=>Unit(b,"VOLUMEUNIT","CUBIC_METRE"),
  "IfcPlaneAngleMeasure"=>Unit(b,"PLANEANGLEUNIT","RADIAN"),
  "IfcRotationalFrequencyMeasure"=>Unit(b,"ROTATIONALFREQUENCYUNIT",(Unit(b,"TIMEUNIT","SECOND"),-1)),
  "IfcMassFlowRateMeasure"=>Unit(b,"MASSFLOWRATEUNIT",(Unit(b,"MASSUNIT","GRAM",prefix:"KILO"),1),(Unit(b,"TIMEUNIT","SECOND"),-1)),
  "IfcVolumetricFlowRateMeasure"=>Unit(b,"VOLUMETRICFLOWRATEUNIT",(Unit(b,"LENGTHUNIT","METRE"),3),(Unit(b,"TIMEUNIT","SECOND"),-1)),
  "IfcThermalTransmittanceMeasure"=>Unit(b,"THERMALTRANSMITTANCEUNIT",(Unit(b,"POWERUNIT","WATT"),1),
   (Unit(b,"LENGTHUNIT","METRE"),-2),(Unit(b,"THERMODYNAMICTEMPERATUREUNIT","KELVIN"),-1)),
  _=>null
 };

 /// <summary>
 /// The cache key drops the alpha byte of the colour and pairs the RGB value with the transparency.
 /// For example, opaque red with transparency 128 gives the key (0xFF0000,128) and a rendering
 /// Transparency of about 0.502.
 /// </summary>
 private static void ApplyColor(IfcBuilder b,object brep,IGeoObject source,bool ifc4)
 {
  (Color color,int transparency)=ComponentGeometry.Appearance(source);
  (int rgb,int alpha)key=(color.ToArgb()&0xffffff,transparency);
  if(!b.SurfaceStyles.TryGetValue(key,out object? assignment))
  {
   object rgb=b.New("IfcColourRgb",("Red",color.R/255.0),("Green",color.G/255.0),("Blue",color.B/255.0));
   object rendering=b.New("IfcSurfaceStyleRendering",("SurfaceColour",rgb),
    ("Transparency",key.alpha/255.0),("ReflectanceMethod","NOTDEFINED"));
   object surfaceStyle=b.New("IfcSurfaceStyle",("Side","BOTH"));
   IfcBuilder.Add(surfaceStyle,"Styles",rendering);
   assignment=b.New("IfcPresentationStyleAssignment");
   IfcBuilder.Add(assignment,"Styles",surfaceStyle);
   b.SurfaceStyles.Add(key,assignment);
  }
  // A new styled item is created for each call, but it points to the cached assignment shared by
  // all items with the same key.
  object style=b.New("IfcStyledItem",("Item",brep));
  IfcBuilder.Add(style,"Styles",assignment);
 }

 private static object? Unit(IfcBuilder b,string type,string name,string? prefix=null)=>
  b.New("IfcSIUnit",("UnitType",type),("Name",name),("Prefix",prefix));
 /// <summary>
 /// Builds a derived unit from unit and exponent pairs; volumetric flow rate, for example, becomes
 /// metre^3 · second^-1.
 /// </summary>
 private static object Unit(IfcBuilder b,string type,params (object unit,int exponent)[] parts)
 {
  object derived=b.New("IfcDerivedUnit",("UnitType",type));
  foreach((object unit,int exponent) in parts)
   IfcBuilder.Add(derived,"Elements",b.New("IfcDerivedUnitElement",
    ("Unit",unit),("Exponent",exponent)));
  return derived;
 }
}
