/*
 * Shows a group of property entries in the properties explorer as one input that holds no value:
 * GetPropertyEntry wraps the current entries in a group labeled like the input.
 */
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// An input that only shows a group of property entries (no value of its own).
    /// </summary>
    public class InputContainer : InputObject
    {
        private IPropertyEntry[] entries = new IPropertyEntry[0];

        public InputContainer(string resourceId) : base(resourceId)
        {
            // Optional and ManualSelectionOnly, so the action may end without it and
            // AcceptsMouseInput is false.
            Optional = true;
            ManualSelectionOnly = true;
        }

        public bool IsOpen { get; private set; }

        public IPropertyEntry[] Entries => entries;

        public void SetShowProperties(IPropertyEntry[] entries)
        {
            // A null array becomes empty, so Entries and GetPropertyEntry never see null.
            this.entries = entries ?? new IPropertyEntry[0];
        }

        public void SetShowProperties(IPropertyEntry entry)
        {
            SetShowProperties(new[] { entry });
        }

        public void Open(bool open)
        {
            IsOpen = open;
        }

        internal override IPropertyEntry GetPropertyEntry()
        {
            // Each call builds a new group from the entries held now.
            ShowPropertyGroup group = new ShowPropertyGroup(resourceId) { LabelText = LabelText };
            group.AddSubEntries(entries);
            return group;
        }
    }
}
