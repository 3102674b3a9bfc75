// Stands in for ACadSharp.CadObject and ACadSharp.ACadVersion (ACadSharp is not served here): the base of all
// objects of a DXF document, with handle, owner, extended data and extension dictionary.
using ACadSharp.Objects;
using ACadSharp.XData;

namespace ACadSharp
{
    /// <summary>
    /// The AutoCAD file versions (the value written into the DXF header and class table).
    /// </summary>
    public enum ACadVersion
    {
        Unknown = 0,
        AC1009,
        AC1012,
        AC1014,
        AC1015,
        AC1018,
        AC1021,
        AC1024,
        AC1027,
        AC1032
    }

    /// <summary>
    /// An object of a DXF document: entities, table entries and non-graphical objects.
    /// </summary>
    public abstract class CadObject
    {
        /// <summary>The handle (unique id in the document, written as hex in group 5); 0 while not in a document.</summary>
        public ulong Handle { get; set; }
        /// <summary>The object that owns this object (a block record, dictionary, table).</summary>
        public CadObject Owner { get; set; }
        /// <summary>The document this object belongs to.</summary>
        public CadDocument Document { get; internal set; }
        /// <summary>The extended data (XDATA) of this object, by application name.</summary>
        public ExtendedDataDictionary ExtendedData { get; } = new ExtendedDataDictionary();
        /// <summary>The extension dictionary of this object, null if there is none.</summary>
        public CadDictionary XDictionary { get; internal set; }
        /// <summary>The DXF object name (group 0).</summary>
        public abstract string ObjectName { get; }
        /// <summary>The DXF subclass marker (group 100) of the most derived class.</summary>
        public abstract string SubclassMarker { get; }

        /// <summary>
        /// Returns the extension dictionary, creating it first if there is none.
        /// </summary>
        public CadDictionary CreateExtendedDictionary()
        {
            if (XDictionary == null)
            {
                XDictionary = new CadDictionary();
                XDictionary.Owner = this;
                Document?.Register(XDictionary);
            }
            return XDictionary;
        }
    }
}
