using System;
using System.Drawing;
using System.Runtime.Serialization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// A named colour of the project's colour list. Source tells whether the colour is the object's
    /// own or comes from the layer, the parent (block) or the style.
    /// </summary>
    [Serializable]
    public class ColorDef : INamedAttribute, ISerializable
    {
        public enum ColorSource
        {
            fromObject,
            fromParent,
            fromLayer,
            fromStyle,
            Invalid,
            System, ColorNumber,
            FromParent = fromParent,
            ByLayer = fromLayer
        }

        private string name;
        private Color color;
        private ColorSource source;
        private bool isCadForegroundColor;

        private static ColorDef cdFromLayer;
        private static ColorDef cdFromParent;

        public ColorDef()
        {
            name = string.Empty;
            color = Color.Black;
            source = ColorSource.fromObject;
        }

        public ColorDef(string name, Color color) : this()
        {
            this.name = name ?? string.Empty;
            this.color = color;
            // Colour 7 ("7", or "7 : ..." as in the colour list) is the CAD foreground colour whatever its stored RGB.
            isCadForegroundColor = this.name == "7" || this.name.StartsWith("7 :", StringComparison.Ordinal);
        }

        public ColorDef(string name, Color color, ColorSource source) : this(name, color)
        {
            this.source = source;
        }

        protected ColorDef(SerializationInfo info, StreamingContext context)
        {
            name = info.GetString("Name");
            color = (Color)info.GetValue("Color", typeof(Color));
            source = (ColorSource)info.GetValue("Source", typeof(ColorSource));
            try { isCadForegroundColor = info.GetBoolean("IsCadForegroundColor"); } catch (SerializationException) { }
        }

        /// <summary>The colour that stands for "by layer".</summary>
        public static ColorDef CDfromLayer => cdFromLayer ??= new ColorDef("(by layer)", Color.Black, ColorSource.fromLayer);
        /// <summary>The colour that stands for "by block" (from the parent object).</summary>
        public static ColorDef CDfromParent => cdFromParent ??= new ColorDef("(by block)", Color.Black, ColorSource.fromParent);

        public string Name
        {
            get => name;
            set => name = value ?? string.Empty;
        }

        public Color Color
        {
            get => color;
            set => color = value;
        }

        public ColorSource Source
        {
            get => source;
            set => source = value;
        }

        /// <summary>
        /// The CAD foreground colour (colour 7): painted black on a light and white on a dark background.
        /// </summary>
        public bool IsCadForegroundColor
        {
            get => isCadForegroundColor;
            set => isCadForegroundColor = value;
        }

        public ColorDef Clone()
        {
            return new ColorDef(name, color, source) { isCadForegroundColor = isCadForegroundColor };
        }

        public override string ToString() => name;

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Name", name);
            info.AddValue("Color", color, typeof(Color));
            info.AddValue("Source", source, typeof(ColorSource));
            info.AddValue("IsCadForegroundColor", isCadForegroundColor);
        }
    }
}
