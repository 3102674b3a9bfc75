using System;
using System.Linq;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The animation drive of an object and the attribute use check; every object has a layer (<see cref="ILayer"/>).
    /// </summary>
    public abstract partial class IGeoObjectImpl : ILayer
    {
        [NonSerialized]
        private IDrive drive;

        /// <summary>
        /// The animation drive that moves this object. Setting it moves the object from the moved objects of the old
        /// drive to those of the new one.
        /// </summary>
        public IDrive Drive
        {
            get => drive;
            set
            {
                if (ReferenceEquals(drive, value)) return;
                drive?.MovedObjects.Remove(this);
                drive = value;
                if (value != null && !value.MovedObjects.Contains(this)) value.MovedObjects.Add(this);
            }
        }

        /// <summary>True if this object or one of its children refers to <paramref name="attribute"/> (layer, colour, style ...).</summary>
        public bool IsAttributeUsed(INamedAttribute attribute)
        {
            if (attribute == null) return false;
            if (ReferenceEquals(Layer, attribute)) return true;
            INamedAttribute[] attributes = Attributes;
            if (attributes != null && attributes.Any(a => ReferenceEquals(a, attribute))) return true;
            for (int i = 0; i < NumChildren; i++)
            {
                IGeoObject child = Child(i);
                if (child != null && child.IsAttributeUsed(attribute)) return true;
            }
            return false;
        }
    }
}
