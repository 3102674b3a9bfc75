using System;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// The part of another curve between the positions from and to of that curve (to &lt; from runs backwards).
    /// </summary>
    [Serializable]
    public class Curve2DInterval : GeneralCurve2D
    {
        private ICurve2D curve;
        private double from;
        private double to;

        public Curve2DInterval(ICurve2D curve, double from, double to)
        {
            this.curve = curve;
            this.from = from;
            this.to = to;
        }
        public ICurve2D OriginalCurve => curve;
        /// <summary>
        /// True if the interval lies within the original curve (positions 0..1).
        /// </summary>
        public bool IsWithinSourceInterval => from >= 0.0 && from <= 1.0 && to >= 0.0 && to <= 1.0;
        /// <summary>
        /// True if the original curve may be replaced by an equivalent curve over the same positions.
        /// </summary>
        public bool CanPrepareVolumeSource => curve != null && IsWithinSourceInterval;
        /// <summary>
        /// The same interval of another (equivalent) source curve.
        /// </summary>
        public Curve2DInterval WithVolumeSource(ICurve2D source)
        {
            return new Curve2DInterval(source, from, to);
        }
        public override GeoPoint2D PointAt(double Position)
        {
            return curve.PointAt(from + Position * (to - from));
        }
        public override GeoVector2D DirectionAt(double Position)
        {
            return (to - from) * curve.DirectionAt(from + Position * (to - from));
        }
        public override ICurve2D Clone()
        {
            return new Curve2DInterval(curve, from, to);
        }
        public override void Copy(ICurve2D toCopyFrom)
        {
            Curve2DInterval c = (Curve2DInterval)toCopyFrom;
            curve = c.curve;
            from = c.from;
            to = c.to;
            ClearTriangulation();
        }
        public override void Reverse()
        {
            double t = from;
            from = to;
            to = t;
            ClearTriangulation();
        }
        public override ICurve2D GetModified(ModOp2D m)
        {
            return new Curve2DInterval(curve.GetModified(m), from, to);
        }
        public override ICurve2D Trim(double StartPos, double EndPos)
        {
            if (StartPos == EndPos) return null;
            return new Curve2DInterval(curve, from + StartPos * (to - from), from + EndPos * (to - from));
        }
    }
}
