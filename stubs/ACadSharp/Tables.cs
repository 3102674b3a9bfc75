// Stands in for ACadSharp.Tables (ACadSharp is not served here): the table entries BlockRecord, AppId, Layer,
// LineType and TextStyle
// and the tables of the document, looked up by name.
using System;
using System.Collections;
using System.Collections.Generic;
using ACadSharp.Entities;
using ACadSharp.Objects.Evaluations;
using CSMath;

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

        /// <summary>The name of the model space block record.</summary>
        public const string ModelSpaceName = "*Model_Space";
        /// <summary>The name of the paper space block record.</summary>
        public const string PaperSpaceName = "*Paper_Space";

        public BlockRecord(string name)
            : base(name)
        {
            Entities = new CadObjectCollection<Entity>(this);
        }
        /// <summary>The base point of the block (group 10 of its BLOCK record).</summary>
        public XYZ BasePoint { get; set; }
        /// <summary>True for the model and paper spaces, which are not block definitions.</summary>
        public bool IsLayout
        {
            get { return Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) || Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase); }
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

    /// <summary>
    /// A layer: name, colour, line type and line weight of the entities drawn "by layer".
    /// </summary>
    public class Layer : TableEntry
    {
        public Layer(string name)
            : base(name)
        {
        }
        public override string ObjectName
        {
            get { return "LAYER"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbLayerTableRecord"; }
        }
        /// <summary>The colour (group 62, 420); a negative index in the file means the layer is off.</summary>
        public Color Color { get; set; } = new Color(7);
        /// <summary>Whether the layer is shown.</summary>
        public bool IsOn { get; set; } = true;
        /// <summary>Frozen or locked flags (group 70).</summary>
        public short Flags { get; set; }
        /// <summary>The line type name (group 6).</summary>
        public string LineTypeName { get; set; } = "Continuous";
        /// <summary>The line weight in 1/100 mm (group 370); -3 default.</summary>
        public short LineWeight { get; set; } = -3;
    }

    /// <summary>
    /// A line type: dash lengths (positive drawn, negative gaps, 0 a dot).
    /// </summary>
    public class LineType : TableEntry
    {
        public LineType(string name)
            : base(name)
        {
        }
        public override string ObjectName
        {
            get { return "LTYPE"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbLinetypeTableRecord"; }
        }
        public string Description { get; set; } = string.Empty;
        /// <summary>The dash lengths (group 49).</summary>
        public List<double> Segments { get; } = new List<double>();
    }

    /// <summary>
    /// A text style: the font file or font name.
    /// </summary>
    public class TextStyle : TableEntry
    {
        public TextStyle(string name)
            : base(name)
        {
        }
        public override string ObjectName
        {
            get { return "STYLE"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbTextStyleTableRecord"; }
        }
        /// <summary>The font file (group 3), e.g. "txt" or a TrueType name.</summary>
        public string Filename { get; set; } = "txt";
        /// <summary>The fixed height, 0 if the texts give their own (group 40).</summary>
        public double Height { get; set; }
        /// <summary>The width factor (group 41).</summary>
        public double Width { get; set; } = 1.0;
    }
}
