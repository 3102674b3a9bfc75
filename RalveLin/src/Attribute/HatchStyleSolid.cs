/*
 * Fills a compound shape with one optional colour by making a face for each of its simple shapes
 * on a plane surface built from the given plane. Update ties that colour to the owning project's
 * colour list by name, reached through Parent.Owner, so it does nothing until the style sits in a
 * HatchStyleList that has an Owner. GetObjectData and the serialization constructor use the same
 * "Color" key after the base class's name.
 */
using System;
using System.Runtime.Serialization;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Attribute
{
    /// <summary>
    /// Fills the shape with one colour (null: the colour of the hatch object).
    /// </summary>
    [Serializable]
    public class HatchStyleSolid : HatchStyle, ISerializable
    {
        private ColorDef color;

        public HatchStyleSolid()
        {
            resourceIdInternal = "HatchStyleNameSolid";
        }

        protected HatchStyleSolid(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            color = info.GetValue("Color", typeof(ColorDef)) as ColorDef;
        }

        public ColorDef Color
        {
            get => color;
            set
            {
                ColorDef old = color;
                color = value;
                FireDidChange("Color", old);
            }
        }

        /// <summary>One face per simple shape, in the given plane.</summary>
        public override GeoObjectList GenerateContent(CompoundShape shape, Plane plane)
        {
            GeoObjectList result = new GeoObjectList();
            if (shape == null) return result;
            PlaneSurface surface = new PlaneSurface(plane);
            foreach (SimpleShape simpleShape in shape.SimpleShapes)
            {
                Face face = Face.MakeFace(surface, simpleShape);
                // A null face is skipped, so the other simple shapes still get filled.
                if (face == null) continue;
                // With no colour set, the faces keep the colour they were made with.
                if (color != null) face.ColorDef = color;
                result.Add(face);
            }
            return result;
        }

        /// <summary>
        /// The clone shares the same ColorDef object and has no Parent, so its Update does nothing
        /// until it is added to a list.
        /// </summary>
        public override HatchStyle Clone() => new HatchStyleSolid { Name = Name, color = color };

        internal override void Update(bool addMissingToList)
        {
            IAttributeListContainer container = Parent?.Owner;
            if (container == null || color == null) return;
            // Example: if the list already holds a colour named like this one, that entry replaces
            // it; otherwise the colour is added only when addMissingToList is true.
            ColorDef found = container.ColorList.Find(color.Name);
            if (found != null) color = found;
            else if (addMissingToList) container.ColorList.Add(color);
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Color", color);
        }
    }
}
