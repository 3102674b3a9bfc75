namespace RalveLin
{
    /// <summary>
    /// Called once the whole JSON graph is read, for objects that registered through
    /// IJsonReadData.RegisterForSerializationDoneCallback.
    /// </summary>
    public interface IJsonSerializeDone
    {
        void SerializationDone(JsonSerialize jsonSerialize);
    }
}
