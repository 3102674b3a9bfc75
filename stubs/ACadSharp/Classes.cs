// Stands in for ACadSharp.Classes (ACadSharp is not served here): the DXF class table (CLASSES section).
using System;
using System.Collections;
using System.Collections.Generic;

namespace ACadSharp.Classes
{
    /// <summary>
    /// What an application may do with a proxy of an object of the class (group 90 of a DXF class).
    /// </summary>
    [Flags]
    public enum ProxyFlags : ushort
    {
        None = 0,
        EraseAllowed = 1,
        CloningAllowed = 128,
        DisablesProxyWarningDialog = 1024
    }

    /// <summary>
    /// A DXF class: the record for an object kind that is not built into the format.
    /// </summary>
    public class DxfClass
    {
        /// <summary>The DXF record name (group 1).</summary>
        public string DxfName { get; set; }
        /// <summary>The C++ class name (group 2).</summary>
        public string CppClassName { get; set; }
        public ProxyFlags ProxyFlags { get; set; }
        /// <summary>True for entities, false for objects (group 281).</summary>
        public bool IsAnEntity { get; set; }
        /// <summary>The file version that introduced the class.</summary>
        public ACadVersion DwgVersion { get; set; }
    }

    /// <summary>
    /// The DXF classes of a document, one per DXF name.
    /// </summary>
    public class DxfClassCollection : IEnumerable<DxfClass>
    {
        private readonly Dictionary<string, DxfClass> classes = new Dictionary<string, DxfClass>(StringComparer.OrdinalIgnoreCase);

        public bool Contains(string dxfName)
        {
            return dxfName != null && classes.ContainsKey(dxfName);
        }
        /// <summary>
        /// Adds the class; a class with the same DXF name must not exist.
        /// </summary>
        public void Add(DxfClass dxfClass)
        {
            classes.Add(dxfClass.DxfName, dxfClass);
        }
        public IEnumerator<DxfClass> GetEnumerator()
        {
            return classes.Values.GetEnumerator();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
