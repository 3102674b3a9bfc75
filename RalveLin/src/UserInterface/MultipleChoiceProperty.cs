/*
 * Offers a list of texts and keeps the chosen one as the entry's value. The choices are given
 * directly or read from the string table. An edit is accepted only if its text is one of the
 * choices. It then goes through OnSelectionChanged, which stores the text and raises
 * ValueChangedEvent, and the entry is refreshed.
 */
using System;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// An entry that offers a fixed list of texts to choose from.
    /// </summary>
    public class MultipleChoiceProperty : PropertyEntryImpl
    {
        public delegate void ValueChangedDelegate(object sender, object newValue);

        public event ValueChangedDelegate ValueChangedEvent;

        protected string[] choices;
        protected string selectedText;
        protected string propertyLabelText;

        public MultipleChoiceProperty()
        {
        }

        public MultipleChoiceProperty(string resourceId, string[] choices, string initialValue) : base(resourceId)
        {
            this.choices = choices;
            selectedText = initialValue;
        }

        /// <summary>
        /// The choices come from the resource "<c>resourceId.Values</c>" ("|first|second|...").
        /// </summary>
        public MultipleChoiceProperty(string resourceId, int initialIndex) : base(resourceId)
        {
            string values = StringTable.GetString(resourceId + ".Values");
            // The first character of the resource text is the separator, so "|a|b" splits into "a"
            // and "b". RemoveEmptyEntries drops the empty piece before the leading separator.
            choices = string.IsNullOrEmpty(values) ? new string[0] : values.Split(new[] { values[0] }, StringSplitOptions.RemoveEmptyEntries);
            // An index outside the choices leaves no selection, and Value is then null.
            if (initialIndex >= 0 && initialIndex < choices.Length) selectedText = choices[initialIndex];
        }

        public string[] Choices => choices ?? new string[0];

        public string SelectedText
        {
            get { return selectedText; }
            protected set { selectedText = value; }
        }

        public override string LabelText
        {
            // A label set here is stored in this class, and the base lookup applies only while
            // none is set.
            get { return propertyLabelText ?? base.LabelText; }
            set { propertyLabelText = value; }
        }

        public override string Value => selectedText;

        public override PropertyEntryType Flags => ReadOnly ? PropertyEntryType.None : PropertyEntryType.ValueEditable | PropertyEntryType.DropDown;

        /// <summary>Index of <paramref name="text"/> among the choices, -1 if it is none of them.</summary>
        public int ChoiceIndex(string text)
        {
            return Array.IndexOf(Choices, text);
        }

        public void SetSelection(int index)
        {
            // Unlike an edit, SetSelection raises no event and does not refresh.
            if (index >= 0 && index < Choices.Length) selectedText = Choices[index];
            else selectedText = null;
        }

        protected virtual void OnSelectionChanged(string selected)
        {
            selectedText = selected;
            ValueChangedEvent?.Invoke(this, selected);
        }

        public override void EndEdit(bool aborted, bool modified, string newValue)
        {
            if (aborted || !modified || ReadOnly || ChoiceIndex(newValue) < 0) return;
            OnSelectionChanged(newValue);
            Refresh();
        }
    }
}
