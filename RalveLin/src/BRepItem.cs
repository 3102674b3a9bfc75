/*
 * Wraps either an edge or a face of a BRep operation so that it can be stored in the octree. Each
 * octree query is forwarded to the edge's 3D curve or to the face, depending on the Type fixed by
 * the constructor.
 */
using System;

namespace RalveLin
{
    /// <summary>
    /// An edge or a face of the two operands of a BRepOperation, as kept in its OctTree.
    /// </summary>
    public class BRepItem : IOctTreeInsertable
    {
        public enum ItemType
        {
            Edge,
            Face
        }

        private readonly BRepOperation operation;
        public Edge edge;
        public Face face;

        public BRepItem(BRepOperation operation, Edge edge)
        {
            this.operation = operation;
            this.edge = edge;
            Type = ItemType.Edge;
        }

        public BRepItem(BRepOperation operation, Face face)
        {
            this.operation = operation;
            this.face = face;
            Type = ItemType.Face;
        }

        /// <summary>
        /// Set only by the constructors. It decides which of edge or face the Item property uses,
        /// and the field that is not used stays null.
        /// </summary>
        public ItemType Type { get; }

        /// <summary>
        /// True for an edge that the operation created as an intersection of two faces.
        /// </summary>
        public bool isIntersection
        {
            // Gives false for face items and for edges that have no edgeInfo, instead of throwing.
            get { return edge != null && edge.edgeInfo != null && edge.edgeInfo.isIntersection; }
        }

        private IOctTreeInsertable Item
        {
            get
            {
                switch (Type)
                {
                    // The as cast gives null when the curve does not implement IOctTreeInsertable,
                    // and every query below then takes its fallback.
                    case ItemType.Edge: return edge.Curve3D as IOctTreeInsertable;
                    case ItemType.Face: return face as IOctTreeInsertable;
                    default: return null;
                }
            }
        }

        public BoundingCube GetExtent(double precision)
        {
            IOctTreeInsertable item = Item;
            // When there is no usable item, the result is an empty cube rather than an exception.
            return item == null ? BoundingCube.EmptyBoundingCube : item.GetExtent(precision);
        }

        public bool HitTest(ref BoundingCube cube, double precision)
        {
            IOctTreeInsertable item = Item;
            return item != null && item.HitTest(ref cube, precision);
        }

        public bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            IOctTreeInsertable item = Item;
            return item != null && item.HitTest(area, onlyInside);
        }

        public double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            IOctTreeInsertable item = Item;
            // When there is no item, it reports double.MaxValue, which is farther away than any
            // real position.
            return item == null ? double.MaxValue : item.Position(fromHere, direction, precision);
        }
    }
}
