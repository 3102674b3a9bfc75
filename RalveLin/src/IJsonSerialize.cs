namespace RalveLin
{
    /// <summary>
    /// An object that JsonSerialize writes and reads through named properties.
    /// </summary>
    public interface IJsonSerialize
    {
        void GetObjectData(IJsonWriteData data);
        void SetObjectData(IJsonReadData data);
    }
}
