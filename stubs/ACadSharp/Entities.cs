// Stands in for ACadSharp.Entities (ACadSharp is not served here): Entity and the entity kinds that the
// kernel's DXF files test for, Insert and Polyline3D.
using System.Collections.Generic;
using ACadSharp.Tables;

namespace ACadSharp.Entities
{
    /// <summary>
    /// A graphical object of a block record.
    /// </summary>
    public abstract class Entity : CadObject
    {
    }

    /// <summary>
    /// A block reference.
    /// </summary>
    public class Insert : Entity
    {
        public Insert(BlockRecord block)
        {
            Block = block;
        }
        public override string ObjectName
        {
            get { return "INSERT"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDbBlockReference"; }
        }
        /// <summary>The referenced block record.</summary>
        public BlockRecord Block { get; set; }
        /// <summary>The attributes that follow the INSERT record (up to its SEQEND).</summary>
        public List<Entity> Attributes { get; } = new List<Entity>();
    }

    /// <summary>
    /// A 3D polyline (a POLYLINE record with its VERTEX records and SEQEND).
    /// </summary>
    public class Polyline3D : Entity
    {
        public override string ObjectName
        {
            get { return "POLYLINE"; }
        }
        public override string SubclassMarker
        {
            get { return "AcDb3dPolyline"; }
        }
    }
}
