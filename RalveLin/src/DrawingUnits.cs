using System;
using System.Globalization;

namespace RalveLin
{
    /// <summary>
    /// Conversions between model lengths (millimetres) and the display unit of a model.
    /// </summary>
    public static partial class DrawingUnits
    {
        /// <summary>Millimetres of one <paramref name="unit"/>.</summary>
        public static double MillimetersPerUnit(Model.Units unit)
        {
            return unit == Model.Units.Inches ? 25.4 : 1.0;
        }

        public static string Symbol(Model.Units unit)
        {
            return unit == Model.Units.Inches ? "in" : "mm";
        }

        /// <summary>The unit whose length in millimetres is <paramref name="millimetersPerUnit"/> (millimetres if none fits).</summary>
        public static Model.Units DisplayUnitForFactor(double millimetersPerUnit)
        {
            foreach (Model.Units unit in Enum.GetValues(typeof(Model.Units)))
            {
                if (Math.Abs(MillimetersPerUnit(unit) - millimetersPerUnit) <= 1e-9 * Math.Max(1.0, millimetersPerUnit)) return unit;
            }
            return Model.Units.Millimeters;
        }

        /// <summary>The display unit of the active model of the frame (millimetres without one).</summary>
        public static Model.Units ForFrame(IFrame frame)
        {
            Model model = frame?.ActiveView?.Model ?? frame?.Project?.GetActiveModel();
            return model != null ? model.DisplayLengthUnit : Model.Units.Millimeters;
        }

        /// <summary>A model length (millimetres) in <paramref name="unit"/>.</summary>
        public static double ToDisplay(double length, Model.Units unit)
        {
            return length / MillimetersPerUnit(unit);
        }

        public static double ToDisplay(double length, IFrame frame)
        {
            return ToDisplay(length, ForFrame(frame));
        }

        /// <summary>A length given in <paramref name="unit"/> as model length (millimetres).</summary>
        public static double ToInternal(double length, Model.Units unit)
        {
            return length * MillimetersPerUnit(unit);
        }

        public static double ToInternal(double length, IFrame frame)
        {
            return ToInternal(length, ForFrame(frame));
        }
    }
}
