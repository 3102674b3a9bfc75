// Stands in for ACadSharp.CadDocument (ACadSharp is not served here): the DXF document with its block
// records, registered applications and DXF classes.
using System.Collections.Generic;
using ACadSharp.Classes;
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
            Classes = new DxfClassCollection();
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
        }
    }
}
