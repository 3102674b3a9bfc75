using RalveLin.UserInterface;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The property page entry of a multiline text: a group whose entry edits the raw content
    /// (with its MTEXT formatting codes).
    /// </summary>
    internal class ShowPropertyMText : PropertyEntryImpl
    {
        private readonly MText mText;
        private IPropertyEntry[] subItems;

        public ShowPropertyMText(MText mText, IFrame frame) : base(frame, "MText.Object")
        {
            this.mText = mText;
        }

        public override PropertyEntryType Flags => PropertyEntryType.GroupTitle | PropertyEntryType.HasSubEntries;

        public override IPropertyEntry[] SubItems
        {
            get
            {
                if (subItems != null) return subItems;
                StringProperty content = new StringProperty(mText.RawContent, "MText.Content")
                {
                    OnGetValue = () => mText.RawContent,
                    OnSetValue = value => { using (Frame.Project.Undo.UndoFrame) mText.RawContent = value; }
                };
                subItems = new IPropertyEntry[] { content };
                return subItems;
            }
        }
    }
}
