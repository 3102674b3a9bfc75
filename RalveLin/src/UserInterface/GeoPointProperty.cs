/*
 * Shows a point as three coordinates joined by "; ", each converted to the frame's display unit.
 * On edit it parses the same form back, converts each coordinate to internal units and hands a new
 * point to the setter.
 */
using System;
using System.Globalization;
using System.Linq;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// An entry that shows and edits a point (x, y, z).
    /// </summary>
    public class GeoPointProperty : PropertyEntryImpl
    {
        public GeoPointProperty(IFrame frame, string resourceId) : base(frame, resourceId)
        {
        }

        public Func<GeoPoint> OnGetValue { get; set; }
        public Action<GeoPoint> OnSetValue { get; set; }
        public GeoPoint GeoPointValue => OnGetValue != null ? OnGetValue() : GeoPoint.Origin;
        public override string Value
        {
            get
            {
                GeoPoint p = GeoPointValue;
                return string.Join("; ", new[] { p.x, p.y, p.z }.Select(c => DrawingUnits.ToDisplay(c, Frame).ToString(CultureInfo.CurrentCulture)));
            }
        }
        public override PropertyEntryType Flags => ReadOnly || OnSetValue == null ? PropertyEntryType.None : PropertyEntryType.ValueEditable;

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (aborted || !modified || ReadOnly || OnSetValue == null || newValue == null) return;
            // Splitting on ';' undoes the "; " join, and NumberStyles.Float allows the leading
            // space, so "1; 2; 3" gives 1, 2 and 3. Any other count of parts, or a part that fails
            // to parse, ends the edit with no change and no refresh.
            string[] parts = newValue.Split(';');
            if (parts.Length != 3) return;
            double[] c = new double[3];
            for (int i = 0; i < 3; i++)
            {
                if (!double.TryParse(parts[i], NumberStyles.Float, CultureInfo.CurrentCulture, out c[i])) return;
                c[i] = DrawingUnits.ToInternal(c[i], Frame);
            }
            OnSetValue(new GeoPoint(c[0], c[1], c[2]));
            Refresh();
        }
    }
}
