/*
 * Models a surface made of straight segments joining points of two 3D curves taken at the same u,
 * with v blending from the first curve (v=0) to the second (v=1). Point and derivative evaluation
 * query both curves at uv.x. Iso-lines at fixed u are straight lines between two surface points.
 * Clone and CopyData clone both curves and copy the pole list, while Modify transforms the held
 * curves in place. Serialization writes the curves and poles under named keys, which the protected
 * constructor reads back.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Surface of the straight lines between two curves: (1-v)·FirstCurve(u) + v·SecondCurve(u), u and v in 0..1.
    /// </summary>
    [Serializable]
    public class RuledSurface : ISurfaceImpl, ISerializable
    {
        private ICurve firstCurve;
        private ICurve secondCurve;
        /// <summary>
        /// u values of declared poles; DeclareTopologicalPole skips a value already within 1e-9 of
        /// one in the list.
        /// </summary>
        private List<double> topologicalPoles = new List<double>();

        public RuledSurface(ICurve firstCurve, ICurve secondCurve)
        {
            this.firstCurve = firstCurve;
            this.secondCurve = secondCurve;
            // no used area yet: PositionOf searches the natural bounds 0..1
            usedArea = BoundingRect.EmptyBoundingRect;
        }

        /// <summary>
        /// Lower limit of the precision with which the surface is displayed.
        /// </summary>
        public double MinimumDisplayPrecision { get; set; }
        public ICurve FirstCurve => firstCurve;
        public ICurve SecondCurve => secondCurve;
        /// <summary>
        /// Marks the u iso-line at <paramref name="u"/> as a pole: the surface degenerates to a point there.
        /// </summary>
        public void DeclareTopologicalPole(double u)
        {
            if (!IsTopologicalPole(u)) topologicalPoles.Add(u);
        }
        public bool IsTopologicalPole(double u)
        {
            // Linear scan with a fixed absolute tolerance of 1e-9 in u, whatever the curves'
            // length.
            foreach (double p in topologicalPoles) if (Math.Abs(p - u) < 1e-9) return true;
            return false;
        }

        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            GeoPoint p1 = firstCurve.PointAt(uv.x), p2 = secondCurve.PointAt(uv.x);
            // Linear blend: v=0 gives p1, v=1 gives p2, v=0.5 the midpoint.
            return p1 + uv.y * (p2 - p1);
        }
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            // Derivative of the blend in u, with the same weights (1-v) and v as PointAt.
            return (1.0 - uv.y) * firstCurve.DirectionAt(uv.x) + uv.y * secondCurve.DirectionAt(uv.x);
        }
        public override GeoVector VDirection(GeoPoint2D uv)
        {
            // Does not depend on v because the blend is linear in v; it is the full ruling from
            // first to second curve.
            return secondCurve.PointAt(uv.x) - firstCurve.PointAt(uv.x);
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            // Rulings are straight, so their two end points define the curve exactly.
            return Line.MakeLine(PointAt(new GeoPoint2D(u, vmin)), PointAt(new GeoPoint2D(u, vmax)));
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            return Make3dCurve(new Line2D(new GeoPoint2D(umin, v), new GeoPoint2D(umax, v)));
        }
        public override ISurface Clone()
        {
            RuledSurface res = new RuledSurface(firstCurve.Clone(), secondCurve.Clone());
            // The constructor leaves the clone with an empty pole list, so the poles are added
            // here.
            res.topologicalPoles.AddRange(topologicalPoles);
            return res;
        }
        public override void CopyData(ISurface copyFrom)
        {
            RuledSurface o = (RuledSurface)copyFrom;
            firstCurve = o.firstCurve.Clone();
            secondCurve = o.secondCurve.Clone();
            // A new list, so later DeclareTopologicalPole calls on either surface do not affect
            // the other.
            topologicalPoles = new List<double>(o.topologicalPoles);
        }
        public override void Modify(ModOp m)
        {
            firstCurve.Modify(m);
            secondCurve.Modify(m);
        }
        public override ModOp2D ReverseOrientation()
        {
            // swap the curves: v -> 1-v
            ICurve t = firstCurve;
            firstCurve = secondCurve;
            secondCurve = t;
            // Maps (u,v) to (u,1-v); a point at v=0.25 before the swap lies at v=0.75 after it.
            // Poles are in u and stay valid.
            return new ModOp2D(1.0, 0.0, 0.0, 0.0, -1.0, 1.0);
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            // The curves are always evaluated with u in 0..1, so the bounds are fixed.
            umin = vmin = 0.0;
            umax = vmax = 1.0;
        }

        protected RuledSurface(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            firstCurve = (ICurve)info.GetValue("FirstCurve", typeof(ICurve));
            secondCurve = (ICurve)info.GetValue("SecondCurve", typeof(ICurve));
            topologicalPoles = new List<double>((double[])info.GetValue("TopologicalPoles", typeof(double[])));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("FirstCurve", firstCurve);
            info.AddValue("SecondCurve", secondCurve);
            info.AddValue("TopologicalPoles", topologicalPoles.ToArray());
        }
    }
}
