/*
 * Holds a named bundle of six attribute references and serializes them by hand. GetObjectData
 * writes the name and each attribute under a fixed key, and the protected constructor reads them
 * back under the same keys, so the two key lists must stay in step.
 */
using System;
using System.Runtime.Serialization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// A named set of attributes (layer, colour, line width, pattern, hatch and dimension style)
    /// that objects can take together.
    /// </summary>
    [Serializable]
    public class Style : INamedAttribute, ISerializable
    {
        public Style(string name)
        {
            // A null name is stored as the empty string, but the Name setter and deserialization
            // do not apply this rule, so Name can still become null.
            Name = name ?? string.Empty;
        }

        /// <summary>
        /// Deserialization constructor used by the formatter. Every key read here must have been
        /// written by GetObjectData, because SerializationInfo throws for a missing key.
        /// </summary>
        protected Style(SerializationInfo info, StreamingContext context)
        {
            Name = info.GetString("Name");
            Layer = info.GetValue("Layer", typeof(Layer)) as Layer;
            ColorDef = info.GetValue("ColorDef", typeof(ColorDef)) as ColorDef;
            LineWidth = info.GetValue("LineWidth", typeof(LineWidth)) as LineWidth;
            LinePattern = info.GetValue("LinePattern", typeof(LinePattern)) as LinePattern;
            HatchStyle = info.GetValue("HatchStyle", typeof(HatchStyle)) as HatchStyle;
            DimensionStyle = info.GetValue("DimensionStyle", typeof(DimensionStyle)) as DimensionStyle;
        }

        public string Name { get; set; }
        public Layer Layer { get; set; }
        public ColorDef ColorDef { get; set; }
        public LineWidth LineWidth { get; set; }
        public LinePattern LinePattern { get; set; }
        public HatchStyle HatchStyle { get; set; }
        public DimensionStyle DimensionStyle { get; set; }

        /// <summary>
        /// Returns the raw Name, which is null if a caller set it to null.
        /// </summary>
        public override string ToString() => Name;

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Name", Name);
            info.AddValue("Layer", Layer);
            info.AddValue("ColorDef", ColorDef);
            info.AddValue("LineWidth", LineWidth);
            info.AddValue("LinePattern", LinePattern);
            info.AddValue("HatchStyle", HatchStyle);
            info.AddValue("DimensionStyle", DimensionStyle);
        }
    }
}
