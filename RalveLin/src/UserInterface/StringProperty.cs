/*
 * Wraps a text for a property entry. Value comes from OnGetValue when it is set, otherwise from
 * the stored text. EndEdit stores the new text and passes it to OnSetValue only when the edit was
 * not aborted, changed the value and the entry is not read-only.
 */
using System;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// An editable text entry. Without <see cref="OnGetValue"/> it shows the text it was given.
    /// </summary>
    public partial class StringProperty : PropertyEntryImpl
    {
        private string text;

        public StringProperty(string initialValue, string resourceId) : base(resourceId)
        {
            text = initialValue;
        }

        public Func<string> OnGetValue { get; set; }
        public Action<string> OnSetValue { get; set; }
        public override string Value => OnGetValue != null ? OnGetValue() : text;
        /// <summary>
        /// With a getter but no setter the entry is not editable, because an edited text would be
        /// stored but Value would still show OnGetValue.
        /// </summary>
        public override PropertyEntryType Flags => ReadOnly || (OnSetValue == null && OnGetValue != null) ? PropertyEntryType.None : PropertyEntryType.ValueEditable;

        public void SetString(string value)
        {
            text = value;
            OnSetValue?.Invoke(value);
        }

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (!aborted && modified && !ReadOnly) SetString(newValue);
        }
    }
}
