// Stands in for ACadSharp.Objects (ACadSharp is not served here): the non-graphical objects that the
// kernel's DXF files create and read, dictionaries, XRecords and the block representation data.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ACadSharp.Tables;

namespace ACadSharp.Objects
{
    /// <summary>
    /// An object of the objects section, stored in a dictionary under its name.
    /// </summary>
    public abstract class NonGraphicalObject : CadObject
    {
        protected NonGraphicalObject()
        {
        }
        protected NonGraphicalObject(string name)
        {
            Name = name;
        }
        /// <summary>The name under which the object is stored in its owning dictionary.</summary>
        public string Name { get; set; }
    }

    /// <summary>
    /// A dictionary of named objects (e.g. an extension dictionary).
    /// </summary>
    public class CadDictionary : NonGraphicalObject, IEnumerable<NonGraphicalObject>
    {
        private readonly List<NonGraphicalObject> entries = new List<NonGraphicalObject>();

        public CadDictionary()
        {
        }
        public CadDictionary(string name)
            : base(name)
        {
        }
        public override string ObjectName
        {
            get { return "DICTIONARY"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbDictionary"; }
        }
        /// <summary>
        /// Adds the object under its name; an entry with the same name must not exist.
        /// </summary>
        public void Add(NonGraphicalObject value)
        {
            if (value == null) throw new ArgumentNullException(nameof(value));
            if (string.IsNullOrEmpty(value.Name)) throw new ArgumentException("A dictionary entry needs a name.", nameof(value));
            if (entries.Any(e => string.Equals(e.Name, value.Name, StringComparison.OrdinalIgnoreCase)))
                throw new ArgumentException("The dictionary already has an entry named " + value.Name + ".", nameof(value));
            value.Owner = this;
            entries.Add(value);
            Document?.Register(value);
        }
        /// <summary>
        /// The entry with the given name if it is a <typeparamref name="T"/>, otherwise null.
        /// </summary>
        public T GetEntry<T>(string name) where T : NonGraphicalObject
        {
            return entries.FirstOrDefault(e => string.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase)) as T;
        }
        public IEnumerator<NonGraphicalObject> GetEnumerator()
        {
            return entries.GetEnumerator();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>
    /// A record of free data: a list of group code / value pairs.
    /// </summary>
    public class XRecord : NonGraphicalObject
    {
        /// <summary>
        /// One group code and its value.
        /// </summary>
        public class Entry
        {
            public Entry(int code, object value)
            {
                Code = code;
                Value = value;
            }
            public int Code { get; }
            public object Value { get; set; }
        }

        public XRecord()
        {
        }
        public XRecord(string name)
            : base(name)
        {
        }
        public override string ObjectName
        {
            get { return "XRECORD"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbXrecord"; }
        }
        /// <summary>The entries in the order they were added.</summary>
        public List<Entry> Entries { get; } = new List<Entry>();
        /// <summary>
        /// Appends an entry with the code and value.
        /// </summary>
        public void CreateEntry(int code, object value)
        {
            Entries.Add(new Entry(code, value));
        }
    }

    /// <summary>
    /// Links an anonymous block reference to the dynamic block definition it represents.
    /// </summary>
    public class BlockRepresentationData : NonGraphicalObject
    {
        public override string ObjectName
        {
            get { return "ACDB_BLOCKREPRESENTATION_DATA"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbBlockRepresentationData"; }
        }
        /// <summary>The version of the data (1).</summary>
        public short Version { get; set; }
        /// <summary>The dynamic block definition.</summary>
        public BlockRecord Block { get; set; }
    }
}
