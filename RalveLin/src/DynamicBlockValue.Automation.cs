using System;
using System.Globalization;
using System.Linq;

namespace RalveLin
{
	public sealed partial class DynamicBlockValue
	{
		/// <summary>
		/// True if <paramref name="input"/> may be set as this value as it is (without snapping): not for a read-only
		/// value; for lookups, flips and visibility states one of the choices; otherwise a finite number (a distance
		/// above 0) within the minimum and maximum of the limits, on the increment counted from the minimum and, with a
		/// choice list, one of the choices.
		/// </summary>
		public bool IsCorrectValue(string input)
		{
			if (input == null || ReadOnly) return false;
			if (Component is "Lookup" or "Flip" or "Visibility") return Choices.Contains(input);
			if (!double.TryParse(input, NumberStyles.Float, CultureInfo.InvariantCulture, out double number) || !double.IsFinite(number)) return false;
			if (Component == "Distance" && number <= 1e-9) return false;
			double unit = IsAngle ? 180 / Math.PI : 1;
			int type = (int)DynamicBlockDefinition.Number(Limits, "Type");
			double min = DynamicBlockDefinition.Number(Limits, "Minimum") * unit;
			double max = DynamicBlockDefinition.Number(Limits, "Maximum") * unit;
			// limit type bits: 1 a minimum, 2 a maximum, 4 an increment, 8 a choice list
			if ((type & 1) != 0 && number < min) return false;
			if ((type & 2) != 0 && number > max) return false;
			double increment = DynamicBlockDefinition.Number(Limits, "Increment") * unit;
			if ((type & 4) != 0 && increment > 0 && !NearlyEqual(number, min + Math.Round((number - min) / increment) * increment)) return false;
			if (Choices.Length > 0 && !Choices.Any(c => double.TryParse(c, NumberStyles.Float, CultureInfo.InvariantCulture, out double choice) && NearlyEqual(number, choice))) return false;
			return true;
		}

		private static bool NearlyEqual(double actual, double expected) =>
			double.IsFinite(actual) && double.IsFinite(expected) && Math.Abs(actual - expected) <= 1e-8 * Math.Max(1, Math.Abs(expected));
	}
}
