using System;
using System.Globalization;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// An entry that shows and edits an angle in degrees.
    /// </summary>
    public class AngleProperty : PropertyEntryImpl
    {
        public AngleProperty(IFrame frame, string resourceId) : base(frame, resourceId)
        {
            ShowMouseButton = true;
        }

        public Func<Angle> OnGetValue { get; set; }
        public Action<Angle> OnSetValue { get; set; }
        /// <summary>A button beside the value lets the mouse give the angle.</summary>
        public bool ShowMouseButton { get; set; }

        public Angle AngleValue => OnGetValue != null ? OnGetValue() : new Angle(0.0);
        public override string Value => AngleValue.Degree.ToString("0.####", CultureInfo.CurrentCulture) + "°";
        public override PropertyEntryType Flags => ReadOnly || OnSetValue == null ? PropertyEntryType.None : PropertyEntryType.ValueEditable;

        /// <summary>The angle changed outside: show it again.</summary>
        public void AngleChanged()
        {
            Refresh();
        }

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (aborted || !modified || ReadOnly || OnSetValue == null || newValue == null) return;
            if (double.TryParse(newValue.TrimEnd('°'), NumberStyles.Float, CultureInfo.CurrentCulture, out double d)) OnSetValue(new Angle(d * Math.PI / 180.0));
            Refresh();
        }
    }
}
