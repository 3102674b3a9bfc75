namespace RalveLin
{
    /// <summary>
    /// Called by FinishDeserialization once the whole graph is read, with the data it was added with.
    /// </summary>
    public interface IFinishDeserialization
    {
        void DeserializationDone(object[] data);
    }
}
