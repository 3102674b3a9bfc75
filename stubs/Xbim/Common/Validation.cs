// Stands in for the Xbim toolkit's schema validator (Xbim.Common.ExpressValidation; the package is not served here):
// checks every instance of a model for unset required attributes, empty required aggregates and the where rules
// the entity classes declare. Written from CyneVia.Ifc's calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Xbim.Ifc;

namespace Xbim.Common.Enumerations
{
    /// <summary>Which checks the validator runs.</summary>
    [Flags]
    public enum ValidationFlags
    {
        None = 0,
        Properties = 1,
        Inverses = 2,
        EntityWhereClauses = 4,
        TypeWhereClauses = 8,
        All = Properties | Inverses | EntityWhereClauses | TypeWhereClauses,
    }
}

namespace Xbim.Common.ExpressValidation
{
    using Xbim.Common.Enumerations;

    /// <summary>One issue found: where (IssueSource, e.g. "IfcShapeRepresentation.Items"), on what, and why.</summary>
    public sealed class ValidationResult
    {
        public string IssueSource;
        public ValidationFlags IssueType;
        public object Item;
        public string Message;
        public List<ValidationResult> Details = new();
    }

    /// <summary>Where rules of an entity class: the names of the rules the instance breaks.</summary>
    public interface IWhereRules
    {
        IEnumerable<string> BrokenRules();
    }

    public sealed class Validator
    {
        /// <summary>True: one result per faulty instance with its issues as Details; false: one result per issue.</summary>
        public bool CreateEntityHierarchy { get; set; }
        public ValidationFlags ValidateLevel { get; set; } = ValidationFlags.Properties;

        public IEnumerable<ValidationResult> Validate(IfcStore model)
        {
            var results = new List<ValidationResult>();
            foreach (PersistEntity entity in model.Instances.Cast<PersistEntity>())
            {
                List<ValidationResult> issues = Check(entity).ToList();
                if (issues.Count == 0) continue;
                if (CreateEntityHierarchy)
                    results.Add(new ValidationResult { IssueSource = entity.GetType().Name, Item = entity, Message = entity.ToString(), Details = issues });
                else results.AddRange(issues);
            }
            return results;
        }

        private IEnumerable<ValidationResult> Check(PersistEntity entity)
        {
            Type type = entity.GetType();
            if (ValidateLevel.HasFlag(ValidationFlags.Properties))
                foreach (PropertyInfo attribute in PersistEntity.AttributesOf(type))
                {
                    if (attribute.IsDefined(typeof(OptionalAttribute)) || PersistEntity.IsDerived(type, attribute)) continue;
                    object value = attribute.GetValue(entity);
                    bool logical = Nullable.GetUnderlyingType(attribute.PropertyType) == typeof(bool);
                    string problem = value == null && !logical ? "required attribute is not set" :
                        value is IList { Count: 0 } ? "required aggregate is empty" :
                        value is PersistEntity target && !ReferenceEquals(target.Model, entity.Model) ? "refers to an instance outside the model" : null;
                    if (problem != null)
                        yield return new ValidationResult { IssueSource = type.Name + "." + attribute.Name, IssueType = ValidationFlags.Properties, Item = entity, Message = entity + ": " + problem };
                }
            if (ValidateLevel.HasFlag(ValidationFlags.EntityWhereClauses) && entity is IWhereRules rules)
                foreach (string rule in rules.BrokenRules())
                    yield return new ValidationResult { IssueSource = type.Name + "." + rule, IssueType = ValidationFlags.EntityWhereClauses, Item = entity, Message = entity + ": where rule " + rule + " is not met" };
        }
    }
}
