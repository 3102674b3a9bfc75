namespace RalveLin.Attribute
{
    /// <summary>
    /// The common view of the project's attribute lists: a count, positional access and the current entry.
    /// </summary>
    public interface IAttributeList
    {
        int Count { get; }
        INamedAttribute Item(int index);
        INamedAttribute Current { get; }
    }
}
