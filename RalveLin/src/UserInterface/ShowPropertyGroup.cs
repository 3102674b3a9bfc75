/*
 * Shows a group title with sub entries collected in a list; each added entry becomes a child
 * because its Parent is set to the group.
 */
using System.Collections.Generic;

namespace RalveLin.UserInterface
{
    /// <summary>
    /// A titled group of entries in the properties explorer.
    /// </summary>
    public class ShowPropertyGroup : PropertyEntryImpl
    {
        private readonly List<IPropertyEntry> subEntries = new List<IPropertyEntry>();

        public ShowPropertyGroup()
        {
        }

        public ShowPropertyGroup(string resourceId) : base(resourceId)
        {
        }

        public override PropertyEntryType Flags => PropertyEntryType.GroupTitle | PropertyEntryType.HasSubEntries;
        /// <summary>
        /// Returns a copy of the list, so changing the returned array does not change the group.
        /// </summary>
        public override IPropertyEntry[] SubItems => subEntries.ToArray();

        public void AddSubEntry(IPropertyEntry entry)
        {
            entry.Parent = this;
            subEntries.Add(entry);
        }

        public void AddSubEntries(params IPropertyEntry[] entries)
        {
            foreach (IPropertyEntry entry in entries) AddSubEntry(entry);
        }

        public void ClearSubEntries()
        {
            // Removed entries keep this group as their Parent.
            subEntries.Clear();
        }
    }
}
