// Stands in for ACadSharp.CadDocument (ACadSharp is not served here): the DXF document with its block
// records, layers, line types, text styles, registered applications, DXF classes, header and named objects.
using System.Collections.Generic;
using ACadSharp.Classes;
using ACadSharp.Objects;
using ACadSharp.Tables;

namespace ACadSharp
{
    /// <summary>
    /// A DXF/DWG document: tables, classes and the handle counter.
    /// </summary>
    public class CadDocument
    {
        private ulong nextHandle = 1;

        public CadDocument()
        {
            BlockRecords = new Table<BlockRecord>(this);
            AppIds = new Table<AppId>(this);
            Layers = new Table<Layer>(this);
            LineTypes = new Table<LineType>(this);
            TextStyles = new Table<TextStyle>(this);
            Classes = new DxfClassCollection();
            RootDictionary = new CadDictionary();
            Register(RootDictionary);
            Layers.Add(new Layer("0"));
            LineTypes.Add(new LineType("ByLayer"));
            LineTypes.Add(new LineType("ByBlock"));
            LineTypes.Add(new LineType("Continuous"));
            TextStyles.Add(new TextStyle("Standard"));
            AppIds.Add(new AppId("ACAD"));
            BlockRecords.Add(new BlockRecord(BlockRecord.ModelSpaceName));
            BlockRecords.Add(new BlockRecord(BlockRecord.PaperSpaceName));
        }
        /// <summary>The layers.</summary>
        public Table<Layer> Layers { get; }
        /// <summary>The line types.</summary>
        public Table<LineType> LineTypes { get; }
        /// <summary>The text styles.</summary>
        public Table<TextStyle> TextStyles { get; }
        /// <summary>The named object dictionary (root of the OBJECTS section).</summary>
        public CadDictionary RootDictionary { get; }
        /// <summary>The header variables by name (e.g. "$INSUNITS"), values as read or to be written.</summary>
        public Dictionary<string, object> Header { get; } = new Dictionary<string, object>(System.StringComparer.OrdinalIgnoreCase);
        /// <summary>The model space block record.</summary>
        public BlockRecord ModelSpace
        {
            get { return BlockRecords[BlockRecord.ModelSpaceName]; }
        }
        /// <summary>The next free handle (the $HANDSEED of the header).</summary>
        public ulong HandleSeed
        {
            get { return nextHandle; }
        }
        /// <summary>The block records (model space, paper spaces and block definitions).</summary>
        public Table<BlockRecord> BlockRecords { get; }
        /// <summary>The registered applications (names of extended data).</summary>
        public Table<AppId> AppIds { get; }
        /// <summary>The DXF classes of the objects that are not built-in.</summary>
        public DxfClassCollection Classes { get; }

        /// <summary>
        /// Gives the object the next free handle (if it has none) and makes this document its document.
        /// </summary>
        internal void Register(CadObject cadObject)
        {
            if (cadObject.Handle == 0) cadObject.Handle = nextHandle++;
            else if (cadObject.Handle >= nextHandle) nextHandle = cadObject.Handle + 1;
            cadObject.Document = this;
            if (cadObject is BlockRecord record) foreach (Entities.Entity e in record.Entities) Register(e);
            if (cadObject is Entities.Insert insert) foreach (Entities.Entity e in insert.Attributes) { e.Owner = insert; Register(e); }
            if (cadObject is CadDictionary dictionary) foreach (NonGraphicalObject o in dictionary) Register(o);
            if (cadObject.XDictionary != null) Register(cadObject.XDictionary);
        }
    }
}
