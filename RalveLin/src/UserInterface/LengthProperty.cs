using System;
using System.Globalization;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// An entry that shows and edits a length in the display unit of the frame's model.
    /// </summary>
    public class LengthProperty : PropertyEntryImpl
    {
        public LengthProperty(IFrame frame, string resourceId) : base(frame, resourceId)
        {
            ShowMouseButton = true;
        }

        public Func<double> OnGetValue { get; set; }
        public Action<double> OnSetValue { get; set; }
        /// <summary>A button beside the value lets the mouse give the length.</summary>
        public bool ShowMouseButton { get; set; }
        /// <summary>The value is set only when editing ends.</summary>
        public bool DeferUpdate { get; set; }
        /// <summary><see cref="DeferUpdate"/> stays on for every edit.</summary>
        public bool PersistentDeferUpdate { get; set; }

        public double LengthValue => OnGetValue != null ? OnGetValue() : 0.0;
        public override string Value => DrawingUnits.ToDisplay(LengthValue, Frame).ToString("0.####", CultureInfo.CurrentCulture);
        public override PropertyEntryType Flags => ReadOnly || OnSetValue == null ? PropertyEntryType.None : PropertyEntryType.ValueEditable;

        /// <summary>The length changed outside: show it again.</summary>
        public void LengthChanged()
        {
            Refresh();
        }

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (aborted || !modified || ReadOnly || OnSetValue == null) return;
            if (double.TryParse(newValue, NumberStyles.Float, CultureInfo.CurrentCulture, out double d)) OnSetValue(DrawingUnits.ToInternal(d, Frame));
            Refresh();
        }
    }
}
