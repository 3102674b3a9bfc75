// Stands in for the entity base of the Xbim toolkit (Xbim.Common; the package is not served here): the base of
// every IFC entity class, the aggregate (list/set) type, the base of the IFC value types (IfcLabel, measures) and
// the attribute metadata the STEP writer, the reader and the validator read. Written from CyneVia.Ifc's calls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Xbim.Ifc;

namespace Xbim.Common
{
    /// <summary>An entity instance of a model: its instance number (#n) and its model.</summary>
    public interface IPersistEntity
    {
        int EntityLabel { get; }
        IfcStore Model { get; }
    }

    /// <summary>
    /// Base of the entity classes. The explicit attributes are the public properties of the subclasses, in the
    /// schema's order: from the root class down, each class in declaration order.
    /// </summary>
    public abstract class PersistEntity : IPersistEntity
    {
        public int EntityLabel { get; internal set; }
        public IfcStore Model { get; internal set; }

        /// <summary>Called once when the store creates the instance (not when it is read from a file).</summary>
        protected internal virtual void OnNew() { }

        public override string ToString() => "#" + EntityLabel + "=" + GetType().Name;

        private static readonly Dictionary<Type, PropertyInfo[]> attributes = new();

        /// <summary>The explicit attributes of an entity class in STEP order.</summary>
        internal static PropertyInfo[] AttributesOf(Type type)
        {
            lock (attributes)
            {
                if (attributes.TryGetValue(type, out var known)) return known;
                var chain = new List<Type>();
                for (Type t = type; t != null && t != typeof(PersistEntity); t = t.BaseType) chain.Insert(0, t);
                known = chain.SelectMany(t => t.GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly)
                    .Where(p => p.CanRead && p.CanWrite).OrderBy(p => p.MetadataToken)).ToArray();
                attributes[type] = known;
                return known;
            }
        }

        /// <summary>Attributes that this class redeclares as derived (written as *).</summary>
        internal static bool IsDerived(Type type, PropertyInfo attribute) =>
            type.GetCustomAttributes<DerivedAttribute>(true).Any(d => d.Names.Contains(attribute.Name));
    }

    /// <summary>An ordered aggregate (LIST, SET) attribute.</summary>
    public class ItemSet<T> : List<T>
    {
        /// <summary>The inner list at <paramref name="index"/> of a list of lists; missing rows are added empty.</summary>
        public T GetAt(int index)
        {
            while (Count <= index) Add((T)Activator.CreateInstance(typeof(T)));
            return this[index];
        }
    }

    /// <summary>Marks an OPTIONAL attribute: it may be unset ($), and the validator does not ask for it.</summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class OptionalAttribute : Attribute { }

    /// <summary>Names inherited attributes that a subtype redeclares as DERIVED.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class DerivedAttribute(params string[] names) : Attribute
    {
        public string[] Names { get; } = names;
    }

    /// <summary>
    /// Base of the IFC defined types used where an attribute is a SELECT of values (IfcValue): the value keeps its
    /// type name, written as IFCLABEL('...') in the file.
    /// </summary>
    public abstract class ExpressValue(object value)
    {
        public object Value { get; } = value;
        public override string ToString() => Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture);
        public override bool Equals(object obj) => obj is ExpressValue other && other.GetType() == GetType() && Equals(other.Value, Value);
        public override int GetHashCode() => Value?.GetHashCode() ?? 0;
    }
}
