namespace RalveLin
{
    /// <summary>
    /// The window that edits holes: a hole picked for editing (see <see cref="HoleEditing.Pick"/>) is handed to it,
    /// and it opens its hole editor on the picked holes.
    /// </summary>
    public interface IHoleEditorHost
    {
        void BeginHoleEdit(HoleEditSelection selection);
    }
}
