using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Base of the curves that are only known by their evaluation (PointAt, DirectionAt) and a set of
    /// base points (positions in 0..1 between which the curve behaves well). Gives the ICurve members
    /// that can be computed from these numerically.
    /// </summary>
    [Serializable]
    public abstract class GeneralCurve : IGeoObjectImpl, ICurve, ISerializable, Attribute.IColorDef, Attribute.ILineWidth, Attribute.ILinePattern
    {
        private Attribute.ColorDef colorDef;
        private Attribute.LineWidth lineWidth;
        private Attribute.LinePattern linePattern;

        protected GeneralCurve() { }
        protected GeneralCurve(SerializationInfo info, StreamingContext context)
        {
            colorDef = (Attribute.ColorDef)info.GetValue("ColorDef", typeof(Attribute.ColorDef));
            lineWidth = (Attribute.LineWidth)info.GetValue("LineWidth", typeof(Attribute.LineWidth));
            linePattern = (Attribute.LinePattern)info.GetValue("LinePattern", typeof(Attribute.LinePattern));
        }
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("ColorDef", colorDef);
            info.AddValue("LineWidth", lineWidth);
            info.AddValue("LinePattern", linePattern);
        }

        public Attribute.ColorDef ColorDef
        {
            get => colorDef;
            set { using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; } }
        }
        public void SetTopLevel(Attribute.ColorDef newValue, bool overwriteChildNullColor = false)
        {
            ColorDef = newValue;
        }
        public Attribute.LineWidth LineWidth
        {
            get => lineWidth;
            set { using (new ChangingAttribute(this, "LineWidth", lineWidth)) { lineWidth = value; } }
        }
        public Attribute.LinePattern LinePattern
        {
            get => linePattern;
            set { using (new ChangingAttribute(this, "LinePattern", linePattern)) { linePattern = value; } }
        }

        /// <summary>
        /// Positions (0..1, ascending, first 0 and last 1) between which the curve has no turning points.
        /// </summary>
        protected abstract double[] GetBasePoints();
        /// <summary>
        /// Called when the geometry changed: cached data must be recomputed.
        /// </summary>
        protected virtual void InvalidateSecondaryData() { }

        public abstract GeoPoint PointAt(double position);
        public abstract GeoVector DirectionAt(double position);
        public virtual bool TryPointDeriv2At(double position, out GeoPoint point, out GeoVector deriv, out GeoVector deriv2)
        {
            point = PointAt(position);
            deriv = DirectionAt(position);
            deriv2 = GeoVector.NullVector;
            return false;
        }
        public abstract void Reverse();
        public abstract void Trim(double startPos, double endPos);
        public abstract ICurve[] Split(double position);
        public virtual ICurve[] Split(double position1, double position2)
        {
            if (position1 > position2) { double t = position1; position1 = position2; position2 = t; }
            ICurve[] first = Split(position1);
            if (first.Length < 2) return Split(position2);
            ICurve second = first[1];
            double p2 = second.PositionOf(PointAt(position2));
            ICurve[] rest = second.Split(p2);
            List<ICurve> res = new List<ICurve> { first[0] };
            res.AddRange(rest);
            return res.ToArray();
        }

        /// <summary>
        /// Polygon through points of the curve, 16 per base interval.
        /// </summary>
        private GeoPoint[] SamplePoints(out double[] positions)
        {
            double[] bp = GetBasePoints();
            List<GeoPoint> points = new List<GeoPoint>();
            List<double> pos = new List<double>();
            for (int i = 0; i < bp.Length - 1; ++i)
            {
                if (bp[i + 1] <= bp[i]) continue; // a base point given twice
                for (int j = 0; j < 16; ++j)
                {
                    double t = bp[i] + j * (bp[i + 1] - bp[i]) / 16;
                    pos.Add(t);
                    points.Add(PointAt(t));
                }
            }
            pos.Add(bp[bp.Length - 1]);
            points.Add(PointAt(bp[bp.Length - 1]));
            positions = pos.ToArray();
            return points.ToArray();
        }
        public virtual double Length
        {
            get
            {
                GeoPoint[] pnts = SamplePoints(out double[] _);
                double l = 0.0;
                for (int i = 1; i < pnts.Length; ++i) l += pnts[i - 1] | pnts[i];
                return l;
            }
        }
        public virtual double PositionAtLength(double length)
        {
            GeoPoint[] pnts = SamplePoints(out double[] pos);
            double l = 0.0;
            for (int i = 1; i < pnts.Length; ++i)
            {
                double d = pnts[i - 1] | pnts[i];
                if (l + d >= length && d > 0) return pos[i - 1] + (length - l) / d * (pos[i] - pos[i - 1]);
                l += d;
            }
            return 1.0;
        }
        public virtual double PositionToParameter(double position) => position;
        public virtual double EndParameter => PositionToParameter(1.0);
        public virtual double ParameterToPosition(double parameter) => parameter;

        public virtual double PositionOf(GeoPoint p)
        {
            GeoPoint[] pnts = SamplePoints(out double[] pos);
            int best = 0;
            double bestDist = double.MaxValue;
            for (int i = 0; i < pnts.Length; ++i)
            {
                double d = pnts[i] | p;
                if (d < bestDist) { bestDist = d; best = i; }
            }
            // golden section search in the neighbouring intervals
            double lo = pos[Math.Max(0, best - 1)], hi = pos[Math.Min(pos.Length - 1, best + 1)];
            const double invPhi = 0.3819660112501051;
            for (int k = 0; k < 60; ++k)
            {
                double m1 = lo + (hi - lo) * invPhi, m2 = hi - (hi - lo) * invPhi;
                if ((PointAt(m1) | p) < (PointAt(m2) | p)) hi = m2; else lo = m1;
            }
            return (lo + hi) / 2;
        }
        public virtual double PositionOf(GeoPoint p, double prefer)
        {
            return PositionOf(p);
        }
        /// <summary>
        /// The position whose point, projected into <paramref name="pl"/>, is nearest to the projection of <paramref name="p"/>.
        /// </summary>
        public virtual double PositionOf(GeoPoint p, Plane pl)
        {
            GeoPoint[] pnts = SamplePoints(out double[] pos);
            GeoPoint2D q = pl.Project(p);
            Func<double, double> dist = t => pl.Project(PointAt(t)) | q;
            int best = 0;
            double bestDist = double.MaxValue;
            for (int i = 0; i < pnts.Length; ++i)
            {
                double d = pl.Project(pnts[i]) | q;
                if (d < bestDist) { bestDist = d; best = i; }
            }
            double lo = pos[Math.Max(0, best - 1)], hi = pos[Math.Min(pos.Length - 1, best + 1)];
            const double invPhi = 0.3819660112501051;
            for (int k = 0; k < 60; ++k)
            {
                double m1 = lo + (hi - lo) * invPhi, m2 = hi - (hi - lo) * invPhi;
                if (dist(m1) < dist(m2)) hi = m2; else lo = m1;
            }
            return (lo + hi) / 2;
        }
        public virtual double DistanceTo(GeoPoint p)
        {
            return p | PointAt(Math.Max(0.0, Math.Min(1.0, PositionOf(p))));
        }

        public virtual GeoPoint StartPoint
        {
            get => PointAt(0.0);
            set => Trim(PositionOf(value), 1.0); // moves the start along the curve to the point
        }
        public virtual GeoPoint EndPoint
        {
            get => PointAt(1.0);
            set => Trim(0.0, PositionOf(value)); // moves the end along the curve to the point
        }
        public virtual GeoVector StartDirection => DirectionAt(0.0);
        public virtual GeoVector EndDirection => DirectionAt(1.0);
        public virtual bool IsClosed => (StartPoint | EndPoint) < Precision.eps;
        public virtual bool IsSingular => Length < Precision.eps;
        public virtual bool IsComposed => false;
        public virtual ICurve[] SubCurves => new ICurve[0];

        ICurve ICurve.Clone() => (ICurve)Clone();
        public virtual ICurve CloneModified(ModOp m)
        {
            ICurve res = (ICurve)Clone();
            res.Modify(m);
            return res;
        }
        BoundingCube ICurve.GetExtent() => GetBoundingCube();

        public virtual PlanarState GetPlanarState()
        {
            Plane.FromPoints(SamplePoints(out double[] _), out double maxDistance, out bool isLinear);
            if (isLinear) return PlanarState.UnderDetermined;
            return maxDistance < Precision.eps ? PlanarState.Planar : PlanarState.NonPlanar;
        }
        public virtual Plane GetPlane()
        {
            return Plane.FromPoints(SamplePoints(out double[] _), out double _, out bool _);
        }
        public virtual bool IsInPlane(Plane p)
        {
            foreach (GeoPoint pnt in SamplePoints(out double[] _))
            {
                if (Math.Abs(p.Distance(pnt)) > Precision.eps) return false;
            }
            return true;
        }
        /// <summary>
        /// A cubic spline through the projected points (16 per base interval) with the same positions.
        /// </summary>
        public virtual ICurve2D GetProjectedCurve(Plane p)
        {
            GeoPoint[] pnts = SamplePoints(out double[] pos);
            GeoPoint2D[] p2d = new GeoPoint2D[pnts.Length];
            for (int i = 0; i < pnts.Length; ++i) p2d[i] = p.Project(pnts[i]);
            return new BSpline2D(p2d, pos, 3);
        }
        /// <summary>
        /// Positions where a planar curve runs parallel to <paramref name="direction"/> (sign changes of the tangent's
        /// component across the direction, refined by bisection).
        /// </summary>
        public virtual double[] TangentPosition(GeoVector direction)
        {
            if (GetPlanarState() != PlanarState.Planar) return SpatialTangentPosition(direction);
            GeoVector across = GetPlane().Normal ^ direction;
            GeoPoint[] pnts = SamplePoints(out double[] pos);
            List<double> res = new List<double>();
            for (int i = 1; i < pos.Length; ++i)
            {
                double lo = pos[i - 1], hi = pos[i], flo = DirectionAt(lo) * across, fhi = DirectionAt(hi) * across;
                if (flo == 0.0) res.Add(lo);
                if (flo * fhi >= 0.0) continue;
                for (int k = 0; k < 60; ++k)
                {
                    double m = (lo + hi) / 2, fm = DirectionAt(m) * across;
                    if (fm * flo > 0) { lo = m; flo = fm; } else hi = m;
                }
                res.Add((lo + hi) / 2);
            }
            return res.ToArray();
        }
        /// <summary>
        /// Positions where a non-planar curve's tangent is parallel to <paramref name="direction"/>: sampled minima of the
        /// sine of the angle, refined by golden section, kept where the angle vanishes.
        /// </summary>
        private double[] SpatialTangentPosition(GeoVector direction)
        {
            GeoVector d = direction.Normalized;
            Func<double, double> sine = t => { GeoVector v = DirectionAt(t); double l = v.Length; return l == 0.0 ? 1.0 : (v ^ d).Length / l; };
            SamplePoints(out double[] pos);
            List<double> res = new List<double>();
            for (int i = 0; i < pos.Length; ++i)
            {
                double f = sine(pos[i]);
                if ((i > 0 && sine(pos[i - 1]) < f) || (i < pos.Length - 1 && sine(pos[i + 1]) < f)) continue;
                double lo = pos[Math.Max(0, i - 1)], hi = pos[Math.Min(pos.Length - 1, i + 1)];
                for (int k = 0; k < 60; ++k)
                {
                    double m1 = lo + (hi - lo) * 0.3819660112501051, m2 = hi - (hi - lo) * 0.3819660112501051;
                    if (sine(m1) < sine(m2)) hi = m2; else lo = m1;
                }
                double t = (lo + hi) / 2;
                if (sine(t) < 1e-8 && (res.Count == 0 || t - res[res.Count - 1] > 1e-9)) res.Add(t);
            }
            return res.ToArray();
        }
        /// <summary>
        /// Positions where the curve runs perpendicular to the line from <paramref name="p"/> (sign changes of
        /// (C - p)·C' over the sample points, refined by bisection).
        /// </summary>
        private double[] FootPositions(GeoPoint p)
        {
            SamplePoints(out double[] pos);
            Func<double, double> f = t => (PointAt(t) - p) * DirectionAt(t);
            List<double> res = new List<double>();
            for (int i = 1; i < pos.Length; ++i)
            {
                double lo = pos[i - 1], hi = pos[i], flo = f(lo), fhi = f(hi);
                if (flo == 0.0) res.Add(lo);
                if (flo * fhi >= 0.0) continue;
                for (int k = 0; k < 60; ++k)
                {
                    double m = (lo + hi) / 2, fm = f(m);
                    if (fm * flo > 0) { lo = m; flo = fm; } else hi = m;
                }
                res.Add((lo + hi) / 2);
            }
            return res.ToArray();
        }
        /// <summary>
        /// Snap points of a curve: its ends (and the joints of composed curves), the middle, the point under the mouse, the
        /// feet of the perpendiculars from the base point and the points where a line from the base point touches it.
        /// </summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            if (!spf.Accept(this)) return;
            if (spf.SnapToObjectSnapPoint)
            {
                spf.Check(StartPoint, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
                spf.Check(EndPoint, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
                if (IsComposed) foreach (ICurve sub in SubCurves) spf.Check(sub.EndPoint, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
            }
            if (spf.SnapToObjectCenter) spf.Check(PointAt(PositionAtLength(Length / 2)), this, SnapPointFinder.DidSnapModes.DidSnapToObjectCenter);
            if (spf.SnapToObjectPoint && spf.Projection != null)
            {
                double t = Math.Max(0.0, Math.Min(1.0, PositionOf(spf.SourcePoint3D, spf.Projection.ProjectionPlane)));
                spf.Check(PointAt(t), this, SnapPointFinder.DidSnapModes.DidSnapToObjectPoint);
            }
            if (spf.SnapToDropPoint && spf.BasePointValid)
            {
                foreach (double t in FootPositions(spf.BasePoint)) spf.Check(PointAt(t), this, SnapPointFinder.DidSnapModes.DidSnapToDropPoint);
            }
            if (spf.SnapToTangentPoint && spf.BasePointValid && Curves.GetCommonPlane(spf.BasePoint, this, out Plane plane))
            {
                foreach (GeoPoint2D p in GetProjectedCurve(plane).TangentPoints(plane.Project(spf.BasePoint), plane.Project(spf.SourcePoint3D))) spf.Check(plane.ToGlobal(p), this, SnapPointFinder.DidSnapModes.DidSnapToDropPoint);
            }
        }
        public virtual double[] GetSavePositions()
        {
            return GetBasePoints();
        }
        public virtual double[] GetPlaneIntersection(Plane plane)
        {
            GeoPoint[] pnts = SamplePoints(out double[] pos);
            List<double> res = new List<double>();
            for (int i = 1; i < pnts.Length; ++i)
            {
                double d0 = plane.Distance(pnts[i - 1]), d1 = plane.Distance(pnts[i]);
                if (d0 == 0.0) res.Add(pos[i - 1]);
                if (d0 * d1 >= 0.0) continue;
                double lo = pos[i - 1], hi = pos[i];
                for (int k = 0; k < 60; ++k)
                {
                    double m = (lo + hi) / 2, dm = plane.Distance(PointAt(m));
                    if (dm * d0 > 0) { lo = m; d0 = dm; } else hi = m;
                }
                res.Add((lo + hi) / 2);
            }
            if (plane.Distance(pnts[pnts.Length - 1]) == 0.0) res.Add(pos[pos.Length - 1]);
            return res.ToArray();
        }
        public virtual ICurve Approximate(bool linesOnly, double maxError)
        {
            Polyline res = Polyline.Construct();
            res.SetPoints(SamplePoints(out double[] _), false);
            return res;
        }
        public virtual bool SameGeometry(ICurve other, double precision)
        {
            for (int i = 0; i <= 16; ++i)
            {
                if ((PointAt(i / 16.0) | other.PointAt(i / 16.0)) > precision) return false;
            }
            return true;
        }
        public virtual bool Extend(double atStart, double atEnd)
        {
            return false; // a general curve has no definition outside 0..1
        }

        /// <summary>
        /// True if the points of the 2D curve are found by iteration (curves projected from 3D onto a surface, also inside
        /// the wrappers of a transformation or a parameter interval).
        /// </summary>
        public static bool ProjectedVolumeCurveRequiresIteration(ICurve2D curve, int depth)
        {
            if (curve == null || depth > 8) return false;
            if (curve is TransformedCurve2D transformed) return ProjectedVolumeCurveRequiresIteration(transformed.OriginalCurve, depth + 1);
            if (curve is Curve2DInterval interval) return ProjectedVolumeCurveRequiresIteration(interval.OriginalCurve, depth + 1);
            if (curve is ProjectedCurve pc) return !(pc.Surface is PlaneSurface); // on a plane the projection is direct
            return curve is InterpolatedDualSurfaceCurve.ProjectedCurve;
        }
        /// <summary>
        /// The positions where the 2D curve may not be smooth (the base points of its 3D curve), for piecewise integration; null if unknown.
        /// </summary>
        public static double[] AnalyticProjectedVolumeKnots(ICurve2D curve)
        {
            if (curve is TransformedCurve2D transformed) return AnalyticProjectedVolumeKnots(transformed.OriginalCurve);
            if (curve is ProjectedCurve pc && pc.Curve3DFromParams != null)
            {
                double[] knots = pc.Curve3DFromParams.GetSavePositions();
                if (knots == null || knots.Length < 2) return null;
                if (!pc.IsForward)
                {
                    knots = Array.ConvertAll(knots, k => 1.0 - k);
                    Array.Reverse(knots);
                }
                return knots;
            }
            if (curve is InterpolatedDualSurfaceCurve.ProjectedCurve dual) return dual.Curve3D.GetSavePositions();
            return null;
        }
        /// <summary>
        /// The exact tangent of a projected 2D curve (from the 3D tangent and the surface derivatives); false for other curves.
        /// </summary>
        public static bool TryAnalyticProjectedVolumeDirection(ICurve2D curve, double position, out GeoVector2D direction)
        {
            direction = GeoVector2D.NullVector;
            if (!(curve is ProjectedCurve) && !(curve is InterpolatedDualSurfaceCurve.ProjectedCurve)) return false;
            direction = curve.DirectionAt(position);
            return double.IsFinite(direction.x) && double.IsFinite(direction.y);
        }
        /// <summary>
        /// True for a 2D curve projected onto a plane surface: smooth, evaluated without iteration.
        /// </summary>
        public static bool IsPlaneProjectedCurve(ICurve2D curve)
        {
            return curve is ProjectedCurve pc && pc.Surface is PlaneSurface;
        }
    }
}
