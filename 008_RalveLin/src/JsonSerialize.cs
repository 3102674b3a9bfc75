using System;

namespace RalveLin
{
    /// <summary>
    /// Writes and reads object graphs of IJsonSerialize objects as JSON text.
    /// </summary>
    public class JsonSerialize
    {
        public JsonSerialize()
        {
        }

        /// <summary>
        /// The JSON text of the object and everything it refers to.
        /// </summary>
        public static string ToString(object toSerialize)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The object read from JSON text written by ToString.
        /// </summary>
        public static object FromString(string json)
        {
            throw new NotImplementedException();
        }
    }
}
