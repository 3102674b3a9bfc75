/*
 * Lets deserialization continue when a stored type no longer resolves. Type names that carry this
 * assembly's version are rewritten with a wildcard. Lookup then falls back to a special case for
 * Color and to the recorded assembly name, and anything still unresolved binds to DummySerialized,
 * which absorbs the stored fields into a dictionary so the stream is read through without an
 * exception.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin
{
	/// <summary>
	/// ブロック等のSerializationBinder。指定した型でデシリアライズできない場合にはDummySerializedを使うことにより
	/// 例外発生を防ぐ
	/// </summary>
    class SettingSerializationBinder : System.Runtime.Serialization.SerializationBinder
    {
        /// <summary>
        /// A bare type name of Color resolves to System.Drawing.Color. Any exception, including the
        /// one thrown when no comma follows the version, yields DummySerialized; only
        /// ThreadAbortException is rethrown.
        /// </summary>
        public override Type BindToType(string assemblyName, string typeName)
        {
            try
            {
                Type type;
                if (typeName.Contains("RalveLin, Version="))
                {
                    // Versionなど異なると、正しくbindされないので、* に置き換える。

                    int pos = typeName.IndexOf("RalveLin, Version=");
                    int end = typeName.IndexOf(",", pos + 20);
                    typeName = typeName.Remove(pos + 20, end - pos - 20);
                    typeName = typeName.Insert(pos + 20, "*");
                }
                type = Type.GetType(typeName);
                if (type == null && typeName == "Color")
                {
                    System.Drawing.Color dummy = System.Drawing.Color.Black;
                    type = dummy.GetType();
                }
                if (type == null)
                {
                    type = Type.GetType(typeName + ", " + assemblyName); //普通はこれで落ちる
                    if (type == null)
                    {
                        type = Type.GetType(typeName);
                    }
                    if (type == null)
                    {
                        type = typeof(DummySerialized); // Dummy
                    }
                }
                return type;
            }
            catch (Exception err)
            {
                if (err is System.Threading.ThreadAbortException)
                    throw err;
                return typeof(DummySerialized); // Dummy
            }
        }
    }
	/// <summary>
	/// 他のバージョンのものをデシリアライズした時に使うダミークラス
	/// </summary>
    [Serializable()]
    class DummySerialized : ISerializable
    {
        /// <summary>
        /// Copies every stored name and value into the dictionary, so the members of an unknown
        /// type are read and kept instead of causing a failure.
        /// </summary>
        protected DummySerialized(SerializationInfo info, StreamingContext context)
        {
            deserializedObjects = new Dictionary<string, object>();
            SerializationInfoEnumerator enumerator = info.GetEnumerator();
            while (enumerator.MoveNext())
            {
                deserializedObjects[enumerator.Name] = enumerator.Value;
            }
        }
        #region ISerializable メンバ

        /// <summary>
        /// Writes nothing, so serializing a dummy again stores none of the values it read.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
        }

        #endregion
        private Dictionary<string, object> deserializedObjects;
    }
}
