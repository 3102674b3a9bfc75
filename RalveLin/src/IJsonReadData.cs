namespace RalveLin
{
    /// <summary>
    /// The reading side of an object's JSON data.
    /// </summary>
    public interface IJsonReadData
    {
        bool HasProperty(string name);
        object GetProperty(string name);
        T GetProperty<T>(string name);
        T GetPropertyOrDefault<T>(string name);
        double GetDoubleProperty(string name);
        int GetIntProperty(string name);
        string GetStringProperty(string name);
        void RegisterForSerializationDoneCallback(IJsonSerializeDone toCall);
    }
}
