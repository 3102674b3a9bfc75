// Stands in for the Xbim.Ifc4 kernel classes (not served here): root, object, project, type object, relationships
// and property sets of IFC4 (ISO 16739), with their explicit attributes in schema order. IfcProject.Initialize
// gives a project its SI units (millimetres) and geometric representation contexts.
using Xbim.Common.Enumerations;

namespace Xbim.Ifc4.Kernel
{
    public abstract class IfcRoot : PersistEntity
    {
        public string GlobalId { get; set; }
        [Optional] public IfcOwnerHistory OwnerHistory { get; set; }
        [Optional] public string Name { get; set; }
        [Optional] public string Description { get; set; }

        /// <summary>A new rooted entity gets a fresh GlobalId and the store's owner history.</summary>
        protected override void OnNew()
        {
            GlobalId = IfcGloballyUniqueId.ConvertToBase64(Guid.NewGuid());
            OwnerHistory = IfcOwnerHistory.Of(Model);
        }
    }
    public abstract class IfcObjectDefinition : IfcRoot { }
    public abstract class IfcObject : IfcObjectDefinition { [Optional] public string ObjectType { get; set; } }
    public abstract class IfcContext : IfcObjectDefinition
    {
        [Optional] public string ObjectType { get; set; }
        [Optional] public string LongName { get; set; }
        [Optional] public string Phase { get; set; }
        [Optional] public ItemSet<IfcRepresentationContext> RepresentationContexts { get; set; } = new();
        [Optional] public IfcUnitAssignment UnitsInContext { get; set; }
    }
    public class IfcProject : IfcContext
    {
        /// <summary>
        /// Assigns the project units (SIUnitsUK: millimetre, square and cubic metre, radian, kilogram, second) and
        /// adds a 3D "Model" and a 2D "Plan" geometric representation context.
        /// </summary>
        public void Initialize(ProjectUnits units)
        {
            // The units argument is never read, so every project gets the SIUnitsUK set, unlike
            // Xbim, whose Initialize assigns imperial units for ProjectUnits.ImperialUnits.
            EntityCollection i = Model.Instances;
            IfcSIUnit Unit(IfcUnitEnum type, IfcSIUnitName name, IfcSIPrefix? prefix = null)
            { var u = i.New<IfcSIUnit>(); u.UnitType = type; u.Name = name; u.Prefix = prefix; return u; }
            UnitsInContext = i.New<IfcUnitAssignment>();
            UnitsInContext.Units.AddRange([Unit(IfcUnitEnum.LENGTHUNIT, IfcSIUnitName.METRE, IfcSIPrefix.MILLI),
                Unit(IfcUnitEnum.AREAUNIT, IfcSIUnitName.SQUARE_METRE), Unit(IfcUnitEnum.VOLUMEUNIT, IfcSIUnitName.CUBIC_METRE),
                Unit(IfcUnitEnum.PLANEANGLEUNIT, IfcSIUnitName.RADIAN), Unit(IfcUnitEnum.MASSUNIT, IfcSIUnitName.GRAM, IfcSIPrefix.KILO),
                Unit(IfcUnitEnum.TIMEUNIT, IfcSIUnitName.SECOND)]);
            IfcCartesianPoint Origin(params double[] xyz) { var p = i.New<IfcCartesianPoint>(); p.Coordinates.AddRange(xyz); return p; }
            IfcGeometricRepresentationContext Context(string type, long dimension, IfcPlacement wcs)
            {
                var c = i.New<IfcGeometricRepresentationContext>();
                c.ContextType = type; c.CoordinateSpaceDimension = dimension; c.Precision = 1e-5; c.WorldCoordinateSystem = wcs;
                return c;
            }
            var wcs3 = i.New<IfcAxis2Placement3D>(); wcs3.Location = Origin(0, 0, 0);
            var wcs2 = i.New<IfcAxis2Placement2D>(); wcs2.Location = Origin(0, 0);
            RepresentationContexts.Add(Context("Model", 3, wcs3));
            RepresentationContexts.Add(Context("Plan", 2, wcs2));
        }
    }
    public class IfcTypeObject : IfcObjectDefinition, IIfcTypeObject
    {
        [Optional] public string ApplicableOccurrence { get; set; }
        [Optional] public ItemSet<IfcPropertySetDefinition> HasPropertySets { get; set; } = new();
    }
    public class IfcTypeProduct : IfcTypeObject
    {
        [Optional] public ItemSet<IPersistEntity> RepresentationMaps { get; set; } = new();
        [Optional] public string Tag { get; set; }
    }
    public abstract class IfcRelationship : IfcRoot { }
    public abstract class IfcRelDecomposes : IfcRelationship { }
    public class IfcRelAggregates : IfcRelDecomposes
    {
        public IfcObjectDefinition RelatingObject { get; set; }
        public ItemSet<IfcObjectDefinition> RelatedObjects { get; set; } = new();
    }
    public class IfcRelNests : IfcRelDecomposes
    {
        public IfcObjectDefinition RelatingObject { get; set; }
        public ItemSet<IfcObjectDefinition> RelatedObjects { get; set; } = new();
    }
    public abstract class IfcRelConnects : IfcRelationship { }
    public class IfcRelContainedInSpatialStructure : IfcRelConnects
    {
        public ItemSet<IfcProduct> RelatedElements { get; set; } = new();
        public IfcSpatialElement RelatingStructure { get; set; }
    }
    public abstract class IfcRelDefines : IfcRelationship { }
    public class IfcRelDefinesByType : IfcRelDefines
    {
        public ItemSet<IfcObject> RelatedObjects { get; set; } = new();
        public IfcTypeObject RelatingType { get; set; }
    }
    public class IfcRelDefinesByProperties : IfcRelDefines
    {
        public ItemSet<IfcObjectDefinition> RelatedObjects { get; set; } = new();
        public IfcPropertySetDefinition RelatingPropertyDefinition { get; set; }
    }
    public abstract class IfcRelAssociates : IfcRelationship { public ItemSet<IfcObjectDefinition> RelatedObjects { get; set; } = new(); }
    public class IfcRelAssociatesMaterial : IfcRelAssociates { public IfcMaterialDefinition RelatingMaterial { get; set; } }
    public abstract class IfcPropertyDefinition : IfcRoot { }
    public abstract class IfcPropertySetDefinition : IfcPropertyDefinition { }
    public class IfcPropertySet : IfcPropertySetDefinition { public ItemSet<IfcProperty> HasProperties { get; set; } = new(); }
}
