/*
 * Holds an integer in a private field or through get and set events, optionally clamped to a
 * range. Assigning IntegerValue clamps the value, stores the field, raises the set event and
 * refreshes. An edit that parses as an integer goes through the same setter.
 */
using System;
using System.Globalization;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// An editable integer entry, optionally limited to a range.
    /// </summary>
    public class IntegerProperty : PropertyEntryImpl
    {
        public delegate int GetIntDelegate(IntegerProperty sender);
        public delegate void SetIntDelegate(IntegerProperty sender, int newValue);

        public event GetIntDelegate GetIntEvent;
        public event SetIntDelegate SetIntEvent;

        private int internalValue;
        private int min, max;
        private bool limited;

        public IntegerProperty(int initialValue, string resourceId) : base(resourceId)
        {
            internalValue = initialValue;
        }

        /// <summary>Limits the value to [min, max] when <paramref name="useMinMax"/> is true.</summary>
        public void SetMinMax(int min, int max, bool useMinMax)
        {
            this.min = min;
            this.max = max;
            // Setting the range does not clamp the current value; the range takes effect on the
            // next assignment.
            limited = useMinMax;
        }

        public int IntegerValue
        {
            // When a get event is attached, it alone gives the value, so the clamped field is
            // shown only if the handler returns it.
            get { return GetIntEvent != null ? GetIntEvent(this) : internalValue; }
            set
            {
                // With min 0 and max 10, 15 becomes 10 and -3 becomes 0.
                if (limited) value = Math.Max(min, Math.Min(max, value));
                internalValue = value;
                SetIntEvent?.Invoke(this, value);
                Refresh();
            }
        }

        public override string Value => IntegerValue.ToString(CultureInfo.CurrentCulture);
        public override PropertyEntryType Flags => ReadOnly ? PropertyEntryType.None : PropertyEntryType.ValueEditable;

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (aborted || !modified || ReadOnly) return;
            if (int.TryParse(newValue, NumberStyles.Integer, CultureInfo.CurrentCulture, out int i)) IntegerValue = i;
        }
    }
}
