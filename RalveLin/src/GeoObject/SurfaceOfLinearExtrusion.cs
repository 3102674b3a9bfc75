/*
 * Implements an extruded surface, a basis curve swept along a fixed vector, for the shared
 * ISurfaceImpl machinery. Points and derivatives come directly from the curve at u plus the vector
 * scaled by v. PositionOf inverts this by finding u on the curve in a plane with the direction as
 * its normal, then v along the direction. Iso-curves, cloning, transformation, orientation
 * reversal, bounds and serialization all keep the four fields consistent, and a basis line is
 * reported as a plane by GetCanonicalForm.
 */
using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A curve moved along a direction: BasisCurve(u) + v·Direction, u the curve's position between
    /// the given bounds (curveStartParameter..curveEndParameter).
    /// </summary>
    [Serializable]
    public class SurfaceOfLinearExtrusion : ISurfaceImpl, ISerializable
    {
        /// <summary>
        /// The basis curve is owned by the surface: Clone and CopyData clone it, and Modify changes
        /// it in place.
        /// </summary>
        private ICurve basisCurve;
        private GeoVector direction;
        /// <summary>
        /// The u range reported by GetNaturalBounds; evaluation does not clamp u to it.
        /// </summary>
        private double curveStartParameter;
        private double curveEndParameter;

        public SurfaceOfLinearExtrusion(ICurve basisCurve, GeoVector direction, double curveStartParameter, double curveEndParameter)
        {
            this.basisCurve = basisCurve;
            this.direction = direction;
            this.curveStartParameter = curveStartParameter;
            this.curveEndParameter = curveEndParameter;
        }

        public ICurve BasisCurve => basisCurve;
        public GeoVector Direction => direction;
        /// <summary>
        /// The basis curve at v = 0 and at v = 1.
        /// </summary>
        public ICurve StartCurve => basisCurve.Clone();
        /// <summary>
        /// EndCurve is a copy translated by the full direction (v = 1); StartCurve is a plain copy
        /// (v = 0).
        /// </summary>
        public ICurve EndCurve => basisCurve.CloneModified(ModOp.Translate(direction));

        /// <summary>
        /// S(u,v) = C(u) + v·D, so u is the curve's own parameter and one unit of v moves by the
        /// whole direction vector, not by one unit of length.
        /// </summary>
        public override GeoPoint PointAt(GeoPoint2D uv) => basisCurve.PointAt(uv.x) + uv.y * direction;
        /// <summary>
        /// ∂S/∂u is the curve tangent at u and ∂S/∂v is the constant direction, both independent of
        /// v.
        /// </summary>
        public override GeoVector UDirection(GeoPoint2D uv) => basisCurve.DirectionAt(uv.x);
        public override GeoVector VDirection(GeoPoint2D uv) => direction;
        public override GeoPoint2D PositionOf(GeoPoint p)
        {
            // project the curve and the point along the direction into a plane, find the curve position there
            double u = basisCurve.PositionOf(p, new Plane(basisCurve.StartPoint, direction));
            GeoPoint onCurve = basisCurve.PointAt(u);
            // v is the remaining offset projected on the direction, divided by |D|²; e.g. D =
            // (0,0,2) and a point 3 above the curve point give 6/4 = 1.5.
            double v = ((p - onCurve) * direction) / (direction * direction);
            return new GeoPoint2D(u, v);
        }
        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            // A u iso-curve is the straight segment from the point at vmin to the point at vmax.
            return Line.MakeLine(PointAt(new GeoPoint2D(u, vmin)), PointAt(new GeoPoint2D(u, vmax)));
        }
        public override ICurve FixedV(double v, double umin, double umax)
        {
            // A v iso-curve is the basis curve shifted by v·D; it is trimmed to umin..umax only
            // when that range differs from 0..1.
            ICurve res = basisCurve.CloneModified(ModOp.Translate(v * direction));
            if (umin != 0.0 || umax != 1.0) res.Trim(umin, umax);
            return res;
        }
        /// <summary>
        /// The points where <paramref name="curve"/> (with its 2D curve on this surface) meets the surface.
        /// </summary>
        public GeoPoint[] Intersect(ICurve curve, ICurve2D curveOnSurface, bool onlyInside)
        {
            // With onlyInside the search is limited to usedArea, otherwise an empty rectangle is
            // passed; the uv points and the curve parameters found are discarded.
            Intersect(curve, onlyInside ? usedArea : BoundingRect.EmptyBoundingRect, out GeoPoint[] ips, out GeoPoint2D[] _, out double[] _);
            return ips;
        }
        /// <summary>
        /// The pcurve of a 3D curve that is a u or v iso-line of this surface; null if it is none.
        /// </summary>
        internal ICurve2D IxviToTryMakeCanonicalIsoPcurve(ICurve curve, GeoPoint2D startUv, GeoPoint2D endUv, double precision)
        {
            if (curve == null) return null;
            // a line along the direction (u fixed) or a copy of the basis curve (v fixed)
            bool uIso = Math.Abs(startUv.x - endUv.x) <= 1e-9 * Math.Max(1.0, Math.Abs(startUv.x));
            bool vIso = Math.Abs(startUv.y - endUv.y) <= 1e-9 * Math.Max(1.0, Math.Abs(startUv.y));
            if (uIso == vIso) return null;
            // The constant coordinate is copied exactly, so the resulting Line2D is exactly
            // axis-parallel.
            if (uIso) endUv.x = startUv.x;
            else endUv.y = startUv.y;
            bool forward = true, backward = true;
            // Nine samples at t = 0, 1/8, …, 1 compare the straight uv interpolation with the
            // curve at t (forward) and at 1 − t (reversed); a sense drops out at its first sample
            // farther than precision, and the loop stops once both have.
            for (int i = 0; i <= 8 && (forward || backward); ++i)
            {
                double t = i / 8.0;
                GeoPoint onSurface = PointAt(new GeoPoint2D(startUv.x + t * (endUv.x - startUv.x), startUv.y + t * (endUv.y - startUv.y)));
                forward &= (onSurface | curve.PointAt(t)) <= precision;
                backward &= (onSurface | curve.PointAt(1.0 - t)) <= precision;
            }
            // Either matching sense is accepted, and the Line2D always runs from startUv to endUv.
            return forward || backward ? new Line2D(startUv, endUv) : null;
        }
        /// <summary>
        /// Clones the basis curve, so the copy can be modified independently of this surface.
        /// </summary>
        public override ISurface Clone() => new SurfaceOfLinearExtrusion(basisCurve.Clone(), direction, curveStartParameter, curveEndParameter);
        public override void CopyData(ISurface copyFrom)
        {
            SurfaceOfLinearExtrusion o = (SurfaceOfLinearExtrusion)copyFrom;
            basisCurve = o.basisCurve.Clone();
            direction = o.direction;
            curveStartParameter = o.curveStartParameter;
            curveEndParameter = o.curveEndParameter;
        }
        public override void Modify(ModOp m)
        {
            basisCurve.Modify(m);
            // The curve and the direction are transformed together; the u bounds are left
            // unchanged.
            direction = m * direction;
        }
        public override ModOp2D ReverseOrientation()
        {
            // (u,v) -> (u,-v)
            direction = -direction;
            // Callers apply the returned map to their uv data so each point keeps its 3D position:
            // C(u) + (−v)(−D) = C(u) + v·D.
            return new ModOp2D(1.0, 0.0, 0.0, 0.0, -1.0, 0.0);
        }
        public override void GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax)
        {
            umin = curveStartParameter;
            umax = curveEndParameter;
            // v is unbounded both ways; the extrusion has no natural ends.
            vmin = double.NegativeInfinity;
            vmax = double.PositiveInfinity;
        }
        /// <summary>
        /// u is periodic exactly when the basis curve is closed, with period 1; otherwise UPeriod
        /// is 0.
        /// </summary>
        public override bool IsUPeriodic => basisCurve.IsClosed;
        public override double UPeriod => basisCurve.IsClosed ? 1.0 : 0.0;
        public override ISurface GetCanonicalForm(double precision, BoundingRect? bounds = null)
        {
            // Only a straight basis curve has a canonical form, the plane spanned by the line and
            // the direction; any other curve gives null.
            if (basisCurve is Line line)
            {
                return new PlaneSurface(line.StartPoint, line.EndPoint - line.StartPoint, direction);
            }
            return null;
        }

        protected SurfaceOfLinearExtrusion(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // Reads the same four keys that GetObjectData writes; the names in both methods must
            // stay the same.
            basisCurve = (ICurve)info.GetValue("BasisCurve", typeof(ICurve));
            direction = (GeoVector)info.GetValue("Direction", typeof(GeoVector));
            curveStartParameter = info.GetDouble("CurveStartParameter");
            curveEndParameter = info.GetDouble("CurveEndParameter");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("BasisCurve", basisCurve);
            info.AddValue("Direction", direction);
            info.AddValue("CurveStartParameter", curveStartParameter);
            info.AddValue("CurveEndParameter", curveEndParameter);
        }
    }
}
