/*
 * Shows another curve through a 2D affine map without changing that curve: each point and
 * direction is the wrapped curve's value at the same parameter, multiplied by the map. Editing
 * operations either replace the wrapped curve with a clone or change only the stored map.
 */
using System;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// Another curve seen through an affine map; the original curve is not changed.
    /// </summary>
    [Serializable]
    public class TransformedCurve2D : GeneralCurve2D
    {
        private ICurve2D curve;
        private ModOp2D transform;

        public TransformedCurve2D(ICurve2D curve, ModOp2D transform)
        {
            this.curve = curve;
            this.transform = transform;
        }
        public ICurve2D OriginalCurve => curve;
        public ModOp2D Transform => transform;
        public override GeoPoint2D PointAt(double Position)
        {
            return transform * curve.PointAt(Position);
        }
        public override GeoVector2D DirectionAt(double Position)
        {
            return transform * curve.DirectionAt(Position);
        }
        public override ICurve2D Clone()
        {
            return new TransformedCurve2D(curve.Clone(), transform);
        }
        /// <summary>
        /// Throws an InvalidCastException when the source is not a TransformedCurve2D; the source's
        /// curve is cloned, so the two objects do not share it afterwards.
        /// </summary>
        public override void Copy(ICurve2D toCopyFrom)
        {
            TransformedCurve2D c = (TransformedCurve2D)toCopyFrom;
            curve = c.curve.Clone();
            transform = c.transform;
            ClearTriangulation();
        }
        public override void Reverse()
        {
            // The parameter range stays the same, so only the wrapped curve has to run the other
            // way; the map is unchanged.
            curve = curve.CloneReverse(true);
            ClearTriangulation();
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            // The new map applies the current one first and then m.
            return new TransformedCurve2D(curve.Clone(), m * transform);
        }
        public override void Move(double x, double y)
        {
            // The translation comes after the existing map, so the whole mapped curve moves by (x,
            // y).
            transform = ModOp2D.Translate(x, y) * transform;
            ClearTriangulation();
        }
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            // Equal positions yield no curve; otherwise the wrapped curve is trimmed at the same
            // positions, because PointAt passes its parameter straight through.
            if (StartPos == EndPos) return null;
            return new TransformedCurve2D(curve.Trim(StartPos, EndPos), transform);
        }
    }
}
