// Stands in for the Xbim.Ifc2x3 measure classes (not served here): the defined value types that property values
// carry (written as IFCLABEL('...'), IFCPRESSUREMEASURE(1.5) ...) and the SI, derived unit and unit assignment
// entities, with their IFC2x3 attributes in schema order.
namespace Xbim.Ifc2x3.MeasureResource
{
    public sealed class IfcLabel(string value) : ExpressValue(value) { }
    public sealed class IfcText(string value) : ExpressValue(value) { }
    public sealed class IfcIdentifier(string value) : ExpressValue(value) { }
    public sealed class IfcBoolean(bool value) : ExpressValue(value) { }
    public sealed class IfcInteger(long value) : ExpressValue(value) { }
    public sealed class IfcLengthMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcPositiveLengthMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcPressureMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcPowerMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcMassFlowRateMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcVolumeMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcVolumetricFlowRateMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcRotationalFrequencyMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcPlaneAngleMeasure(double value) : ExpressValue(value) { }
    public sealed class IfcThermalTransmittanceMeasure(double value) : ExpressValue(value) { }

    public abstract class IfcNamedUnit : PersistEntity
    {
        public object Dimensions { get; set; }
        public IfcUnitEnum UnitType { get; set; }
    }
    /// <summary>Dimensions is derived from the unit name in an SI unit.</summary>
    [Derived("Dimensions")]
    public class IfcSIUnit : IfcNamedUnit
    {
        [Optional] public IfcSIPrefix? Prefix { get; set; }
        public IfcSIUnitName Name { get; set; }
    }
    public class IfcDerivedUnit : PersistEntity
    {
        public ItemSet<IfcDerivedUnitElement> Elements { get; set; } = new();
        public IfcDerivedUnitEnum UnitType { get; set; }
        [Optional] public string UserDefinedType { get; set; }
    }
    public class IfcDerivedUnitElement : PersistEntity
    {
        public IfcNamedUnit Unit { get; set; }
        public long Exponent { get; set; }
    }
    public class IfcUnitAssignment : PersistEntity { public ItemSet<IPersistEntity> Units { get; set; } = new(); }
}
