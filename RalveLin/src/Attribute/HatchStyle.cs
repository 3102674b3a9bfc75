using System;
using System.Runtime.Serialization;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.UserInterface;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The base of the hatch styles (solid, lines, masonry ...): a named entry of the project's
    /// hatch style list that fills a shape with its content.
    /// </summary>
    [Serializable]
    public abstract class HatchStyle : PropertyEntryImpl, INamedAttribute, ISerializable
    {
        private string name;

        /// <summary>Raised after a property of the style changed (property name, old value).</summary>
        [field: NonSerialized]
        public event Action<HatchStyle, string, object> DidChangeEvent;

        protected HatchStyle()
        {
            name = string.Empty;
        }

        protected HatchStyle(SerializationInfo info, StreamingContext context)
        {
            name = info.GetString("Name");
        }

        public string Name
        {
            get => name;
            set
            {
                string old = name;
                name = value ?? string.Empty;
                FireDidChange("Name", old);
            }
        }

        public override string LabelText => name;

        /// <summary>The list that holds this style (its Owner gives the other attribute lists).</summary>
        public new HatchStyleList Parent { get; set; }

        /// <summary>The objects (lines, faces) that fill the shape, which lies in the plane.</summary>
        public abstract GeoObjectList GenerateContent(CompoundShape shape, Plane plane);

        public abstract HatchStyle Clone();

        /// <summary>Resets the style for a new project (and takes the project's current attributes).</summary>
        internal virtual void Init(Project project)
        {
        }

        /// <summary>Points the style's attributes at the owner's list entries with the same names.</summary>
        internal virtual void Update(bool addMissingToList)
        {
        }

        public virtual IShowProperty GetShowProperty() => this;

        protected void FireDidChange(string propertyName, object oldValue)
        {
            DidChangeEvent?.Invoke(this, propertyName, oldValue);
        }

        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Name", name);
        }

        public override string ToString() => name;
    }
}
