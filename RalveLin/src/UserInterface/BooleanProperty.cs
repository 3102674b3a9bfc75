/*
 * Holds a yes/no value and shows it as one of two texts from the string table. Reading takes the
 * first source available: the get event, else the reflected property on the target object, else a
 * private field. Writing stores the field, then goes to the set event or, failing that, a writable
 * reflected property, and refreshes the entry. An edit must end with a text that equals one of the
 * two choices exactly.
 */
using System;
using System.Reflection;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// A yes/no entry. The two texts come from the resource "<c>resourceIdValues</c>" ("no|yes");
    /// the value is read and written through the events or through a bool property of an object.
    /// </summary>
    public class BooleanProperty : PropertyEntryImpl
    {
        public delegate bool GetBooleanDelegate();
        public delegate void SetBooleanDelegate(bool val);

        public event GetBooleanDelegate GetBooleanEvent;
        public event SetBooleanDelegate SetBooleanEvent;

        private readonly string resourceIdValues;
        private readonly object target;
        private readonly PropertyInfo propertyInfo;
        private bool internalValue;

        public BooleanProperty(string resourceId, string resourceIdValues) : base(resourceId)
        {
            this.resourceIdValues = resourceIdValues;
        }

        public BooleanProperty(object target, string propertyName, string resourceId, string resourceIdValues) : this(resourceId, resourceIdValues)
        {
            this.target = target;
            // The lookup includes non-public instance properties. A null target or an unknown name
            // leaves propertyInfo null, so the value then lives only in internalValue.
            propertyInfo = target?.GetType().GetProperty(propertyName, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
        }

        public bool BooleanValue
        {
            get
            {
                if (GetBooleanEvent != null) return GetBooleanEvent();
                // The cast unboxes, so a reflected property of a type other than bool makes it
                // throw.
                if (propertyInfo != null) return (bool)propertyInfo.GetValue(target);
                return internalValue;
            }
            set
            {
                internalValue = value;
                if (SetBooleanEvent != null) SetBooleanEvent(value);
                else if (propertyInfo != null && propertyInfo.CanWrite) propertyInfo.SetValue(target, value);
                Refresh();
            }
        }

        /// <summary>The two texts, for false and for true.</summary>
        public string[] Choices
        {
            get
            {
                string values = resourceIdValues == null ? null : StringTable.GetString(resourceIdValues);
                string[] parts = values?.Split('|');
                // With fewer than two parts the texts fall back to the names of false and true;
                // with more, the last two win, so "a|no|yes" gives "no" and "yes".
                if (parts == null || parts.Length < 2) return new[] { false.ToString(), true.ToString() };
                return new[] { parts[parts.Length - 2], parts[parts.Length - 1] };
            }
        }

        public override string Value => Choices[BooleanValue ? 1 : 0];
        public override PropertyEntryType Flags => ReadOnly ? PropertyEntryType.None : PropertyEntryType.ValueEditable | PropertyEntryType.DropDown;

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (aborted || !modified || ReadOnly) return;
            string[] choices = Choices;
            if (newValue == choices[1]) BooleanValue = true;
            else if (newValue == choices[0]) BooleanValue = false;
        }
    }
}
