/*
 * Shows a number through a getter callback and writes edited text back through a setter callback,
 * with DecimalDigits places in the current culture.
 */
using System;
using System.Globalization;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// An editable number entry, read and written through two callbacks.
    /// </summary>
    public class DoubleProperty : PropertyEntryImpl
    {
        private readonly Func<double> getValue;
        private readonly Action<double> setValue;

        public DoubleProperty(Func<double> getValue, Action<double> setValue, IFrame frame, string resourceId) : base(frame, resourceId)
        {
            this.getValue = getValue;
            this.setValue = setValue;
            DecimalDigits = 3;
        }

        public int DecimalDigits { get; set; }
        public double DoubleValue => getValue != null ? getValue() : 0.0;
        /// <summary>
        /// With DecimalDigits 3 the format is "F3", so 2.5 shows as "2.500" in a culture that uses
        /// a point.
        /// </summary>
        public override string Value => DoubleValue.ToString("F" + DecimalDigits, CultureInfo.CurrentCulture);
        public override PropertyEntryType Flags => ReadOnly || setValue == null ? PropertyEntryType.None : PropertyEntryType.ValueEditable;

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (aborted || !modified || ReadOnly || setValue == null) return;
            // Text that does not parse leaves the value unchanged, but the entry is still
            // refreshed to show the stored number.
            if (double.TryParse(newValue, NumberStyles.Float, CultureInfo.CurrentCulture, out double d)) setValue(d);
            Refresh();
        }
    }
}
