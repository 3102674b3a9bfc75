// Stands in for the Xbim.Ifc2x3 property classes (not served here): single, bounded and enumerated property values
// with their IFC2x3 attributes in schema order, and the bounded value's where rule on its value types.
using Xbim.Common.ExpressValidation;

namespace Xbim.Ifc2x3.PropertyResource
{
    public abstract class IfcProperty : PersistEntity
    {
        public string Name { get; set; }
        [Optional] public string Description { get; set; }
    }
    public abstract class IfcSimpleProperty : IfcProperty { }
    public class IfcPropertySingleValue : IfcSimpleProperty, IIfcPropertySingleValue
    {
        [Optional] public ExpressValue NominalValue { get; set; }
        [Optional] public IPersistEntity Unit { get; set; }
    }
    public class IfcPropertyBoundedValue : IfcSimpleProperty, IWhereRules
    {
        [Optional] public ExpressValue UpperBoundValue { get; set; }
        [Optional] public ExpressValue LowerBoundValue { get; set; }
        [Optional] public IPersistEntity Unit { get; set; }

        /// <summary>WR21: both bounds, where given, are of one value type.</summary>
        IEnumerable<string> IWhereRules.BrokenRules()
        {
            if (UpperBoundValue != null && LowerBoundValue != null && UpperBoundValue.GetType() != LowerBoundValue.GetType())
                yield return "WR21";
        }
    }
    public class IfcPropertyEnumeratedValue : IfcSimpleProperty
    {
        public ItemSet<ExpressValue> EnumerationValues { get; set; } = new();
        [Optional] public object EnumerationReference { get; set; }
    }
}
