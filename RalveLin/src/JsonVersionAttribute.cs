using System;

namespace RalveLin
{
    /// <summary>
    /// The version of a class's JSON data, written with its objects.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct, AllowMultiple = false)]
    public class JsonVersionAttribute : System.Attribute
    {
        public JsonVersionAttribute(int version)
        {
            Version = version;
        }

        public int Version { get; }
    }
}
