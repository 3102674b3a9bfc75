// Stands in for the Xbim.Ifc4 property classes (not served here): single, bounded and enumerated property values
// with their IFC4 attributes in schema order, and the bounded value's where rule on its value types.
using Xbim.Common.ExpressValidation;

namespace Xbim.Ifc4.PropertyResource
{
    public abstract class IfcPropertyAbstraction : PersistEntity { }
    public abstract class IfcProperty : IfcPropertyAbstraction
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
        [Optional] public ExpressValue SetPointValue { get; set; }

        /// <summary>SameUnitUpperLower: both bounds, where given, are of one value type.</summary>
        IEnumerable<string> IWhereRules.BrokenRules()
        {
            if (UpperBoundValue != null && LowerBoundValue != null && UpperBoundValue.GetType() != LowerBoundValue.GetType())
                yield return "SameUnitUpperLower";
        }
    }
    public class IfcPropertyEnumeratedValue : IfcSimpleProperty
    {
        [Optional] public ItemSet<ExpressValue> EnumerationValues { get; set; } = new();
        [Optional] public object EnumerationReference { get; set; }
    }
}
