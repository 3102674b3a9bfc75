using System;
using System.Runtime.Serialization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// A named dimension style: text, terminal symbols, extension lines and number format of the
    /// dimensions that use it.
    /// </summary>
    [Serializable]
    public partial class DimensionStyle : INamedAttribute, ISerializable
    {
        /// <summary>The terminal symbol at the ends of the dimension line.</summary>
        public enum ESymbol
        {
            DimNone,
            DimOpenArrow,
            DimClosedArrow,
            DimFilledArrow,
            DimSlash,
            DimCircle,
            DimFilledCircle,
            DimSmallDot,
            SYMBOL_SMALL_DOT = DimSmallDot
        }

        /// <summary>Where the terminal symbols are placed: inside, outside, or decided by the available space.</summary>
        public enum ESymbolPlacement
        {
            DimInside,
            DimOutside,
            DimAutomatic
        }

        /// <summary>What an angular dimension shows: the angle or the length of the arc.</summary>
        public enum EAngleText
        {
            Angle,
            ArcLength
        }

        public DimensionStyle()
        {
            Name = string.Empty;
        }

        protected DimensionStyle(SerializationInfo info, StreamingContext context)
        {
            foreach (SerializationEntry entry in info)
            {
                System.Reflection.PropertyInfo property = GetType().GetProperty(entry.Name);
                if (property != null && property.CanWrite) property.SetValue(this, entry.Value, null);
            }
        }

        public string Name { get; set; }
        public ColorDef DimLineColor { get; set; }
        public ColorDef TextColor { get; set; }
        public LineWidth LineWidth { get; set; }
        public string Font { get; set; } = "Arial";
        public double TextSize { get; set; } = 3.5;
        public double SymbolSize { get; set; } = 2.5;
        public ESymbol Symbol { get; set; } = ESymbol.DimFilledArrow;
        public ESymbolPlacement SymbolPlacement { get; set; } = ESymbolPlacement.DimAutomatic;
        public EAngleText AngleText { get; set; } = EAngleText.Angle;
        /// <summary>Gap between the measured point and the start of the extension line.</summary>
        public double ExtLineOffset { get; set; } = 1.0;
        /// <summary>How far the extension line reaches beyond the dimension line.</summary>
        public double ExtLineExtension { get; set; } = 2.0;
        public bool DimNoExtLine { get; set; }
        public bool DimNoDimLine { get; set; }
        /// <summary>The text is placed automatically (centred, outside when it doesn't fit).</summary>
        public bool DimTxtAutomatic { get; set; } = true;
        /// <summary>Factor from measured lengths to the displayed value.</summary>
        public double Scale { get; set; } = 1.0;
        /// <summary>The displayed value is rounded to a multiple of Round (0: no rounding).</summary>
        public double Round { get; set; } = 0.01;

        public DimensionStyle Clone() => (DimensionStyle)MemberwiseClone();

        public override string ToString() => Name;

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            foreach (System.Reflection.PropertyInfo property in GetType().GetProperties())
            {
                if (property.CanRead && property.CanWrite && property.GetIndexParameters().Length == 0) info.AddValue(property.Name, property.GetValue(this, null), property.PropertyType);
            }
        }
    }
}
