namespace RalveLin
{
    /// <summary>
    /// The writing side of an object's JSON data.
    /// </summary>
    public interface IJsonWriteData
    {
        void AddProperty(string name, object value);
    }
}
