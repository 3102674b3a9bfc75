// Stands in for ACadSharp.Tables (ACadSharp is not served here): the table entries BlockRecord and AppId
// and the tables of the document, looked up by name.
using System;
using System.Collections;
using System.Collections.Generic;
using ACadSharp.Entities;
using ACadSharp.Objects.Evaluations;

namespace ACadSharp.Tables
{
    /// <summary>
    /// An entry of a symbol table, identified by its name.
    /// </summary>
    public abstract class TableEntry : CadObject
    {
        protected TableEntry(string name)
        {
            Name = name;
        }
        public string Name { get; set; }
    }

    /// <summary>
    /// A symbol table: its entries by name (case insensitive, as in DXF).
    /// </summary>
    public class Table<T> : IEnumerable<T> where T : TableEntry
    {
        private readonly CadDocument document;
        private readonly Dictionary<string, T> entries = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);

        internal Table(CadDocument document)
        {
            this.document = document;
        }
        public T this[string name]
        {
            get { return entries[name]; }
        }
        public bool Contains(string name)
        {
            return name != null && entries.ContainsKey(name);
        }
        /// <summary>
        /// Adds the entry; an entry with the same name must not exist.
        /// </summary>
        public void Add(T entry)
        {
            if (entry == null) throw new ArgumentNullException(nameof(entry));
            if (string.IsNullOrEmpty(entry.Name)) throw new ArgumentException("A table entry needs a name.", nameof(entry));
            entries.Add(entry.Name, entry);
            document?.Register(entry);
        }
        public IEnumerator<T> GetEnumerator()
        {
            return entries.Values.GetEnumerator();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>
    /// A registered application, the name under which extended data is stored.
    /// </summary>
    public class AppId : TableEntry
    {
        public AppId(string name)
            : base(name)
        {
        }
        public override string ObjectName
        {
            get { return "APPID"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbRegAppTableRecord"; }
        }
    }

    /// <summary>
    /// A block definition (or model/paper space): its entities and, for dynamic blocks, the evaluation graph.
    /// </summary>
    public class BlockRecord : TableEntry
    {
        private BlockRecord source;

        public BlockRecord(string name)
            : base(name)
        {
            Entities = new CadObjectCollection<Entity>(this);
        }
        public override string ObjectName
        {
            get { return "BLOCK_RECORD"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbBlockTableRecord"; }
        }
        /// <summary>The entities of the block.</summary>
        public CadObjectCollection<Entity> Entities { get; }
        /// <summary>The parameters and actions of a dynamic block, null for a plain block.</summary>
        public EvaluationGraph EvaluationGraph { get; set; }
        /// <summary>
        /// The dynamic block definition from which this (anonymous) block was evaluated; the block itself
        /// if it is not such a copy.
        /// </summary>
        public BlockRecord Source
        {
            get { return source ?? this; }
            set { source = value; }
        }
    }
}
