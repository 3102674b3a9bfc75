namespace RalveLin.UserInterface
{
    /// <summary>
    /// A titled group of given entries in the properties explorer.
    /// </summary>
    public class GroupProperty : PropertyEntryImpl
    {
        private readonly IPropertyEntry[] entries;

        public GroupProperty(string resourceId, IPropertyEntry[] entries) : base(resourceId)
        {
            this.entries = entries ?? new IPropertyEntry[0];
        }

        public override PropertyEntryType Flags => PropertyEntryType.GroupTitle | PropertyEntryType.HasSubEntries;
        public override IPropertyEntry[] SubItems => entries;
    }
}
