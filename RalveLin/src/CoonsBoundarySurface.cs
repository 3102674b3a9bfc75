/*
 * Evaluates a Coons patch over the unit square from four boundary curves: bottom and top run in u,
 * left and right run in v. PointAt adds the linear blends of opposite boundaries and subtracts the
 * bilinear blend of the corners, which are read from the bottom and top endpoints; UDirection,
 * VDirection and GetNormal are the matching analytic derivatives. The inherited sweep definition
 * is rebuilt from the owned bottom and left curves after every change to the boundaries, and
 * PositionOf uses that base inversion. The two pcurve helpers snap an edge onto an exact parameter
 * line of the square and accept it only after sampling it against the 3D edge.
 */
using System;
using System.Runtime.Serialization;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    [Serializable]
    internal sealed class CoonsBoundarySurface : GeneralSweptCurve, ISerializable
    {
        /// <summary>
        /// Owned boundary curves, evaluated with parameters clamped to [0, 1]; Modify replaces
        /// them, and ReverseOrientation reverses or swaps them in place.
        /// </summary>
        private ICurve bottom;
        private ICurve right;
        private ICurve top;
        private ICurve left;

        public override ISurface GetOffsetSurface(double offset)
        {
            // The offset wraps a clone, so a later Modify or ReverseOrientation on this patch does
            // not move the offset surface.
            return new OffsetSurface(Clone(), offset, null);
        }

        internal void GetBoundaryClones(out ICurve bottomBoundary,
            out ICurve rightBoundary, out ICurve topBoundary, out ICurve leftBoundary)
        {
            // Clones are handed out so callers can inspect or reverse them without touching this
            // patch; each call allocates four new curves.
            bottomBoundary = bottom.Clone();
            rightBoundary = right.Clone();
            topBoundary = top.Clone();
            leftBoundary = left.Clone();
        }

        internal bool TryGetExactBoundaryPCurve(ICurve curve3D, bool forwardOnFace,
            double tolerance, out ICurve2D curve2D, out double residual)
        {
            // Projects both ends of curve3D onto each boundary and, for any boundary that contains
            // both, builds the straight segment on the matching side of the square: bottom v=0,
            // right u=1, top v=1, left u=0. For example, ends found at 0.25 and 0.75 on the bottom
            // give (0.25, 0)-(0.75, 0).
            curve2D = null;
            residual = double.PositiveInfinity;
            // A NaN, infinite, zero or negative tolerance returns false with residual left at
            // infinity.
            if (curve3D == null || !double.IsFinite(tolerance) || tolerance <= 0.0)
                return false;
            ICurve[] boundaries = { bottom, right, top, left };
            for (int i = 0; i < boundaries.Length; ++i)
            {
                if (boundaries[i] == null)
                    continue;
                double start, end;
                // A projection that throws only rules out this boundary.
                try
                {
                    start = boundaries[i].PositionOf(curve3D.StartPoint);
                    end = boundaries[i].PositionOf(curve3D.EndPoint);
                }
                catch
                {
                    continue;
                }
                // Allows 1e-7 of slack outside [0, 1], then clamps, so an end lying just past a
                // corner still matches.
                if (!double.IsFinite(start) || !double.IsFinite(end) ||
                    start < -1e-7 || start > 1.0000001 || end < -1e-7 || end > 1.0000001)
                    continue;
                start = Math.Max(0.0, Math.Min(1.0, start));
                end = Math.Max(0.0, Math.Min(1.0, end));
                ICurve2D candidate;
                switch (i)
                {
                    case 0: candidate = new Line2D(new GeoPoint2D(start, 0.0), new GeoPoint2D(end, 0.0)); break;
                    case 1: candidate = new Line2D(new GeoPoint2D(1.0, start), new GeoPoint2D(1.0, end)); break;
                    case 2: candidate = new Line2D(new GeoPoint2D(start, 1.0), new GeoPoint2D(end, 1.0)); break;
                    default: candidate = new Line2D(new GeoPoint2D(0.0, start), new GeoPoint2D(0.0, end)); break;
                }
                // After reversal the candidate runs from the end position to the start position,
                // so sample t on it is compared with curve3D at 1 - t.
                if (!forwardOnFace)
                    candidate.Reverse();
                double maximum = 0.0;
                try
                {
                    // 65 samples at t = 0, 1/64, ..., 1; the largest point distance is the
                    // candidate's residual.
                    for (int k = 0; k <= 64; ++k)
                    {
                        double t = k / 64.0;
                        GeoPoint expected = curve3D.PointAt(forwardOnFace ? t : 1.0 - t);
                        GeoPoint actual = PointAt(candidate.PointAt(t));
                        maximum = Math.Max(maximum, expected | actual);
                    }
                }
                catch
                {
                    // A failing evaluation rejects this candidate instead of aborting the search.
                    maximum = double.PositiveInfinity;
                }
                // The strict comparison keeps the earlier boundary on ties, in the order bottom,
                // right, top, left.
                if (maximum <= tolerance && maximum < residual)
                {
                    residual = maximum;
                    curve2D = candidate;
                }
            }
            return curve2D != null;
        }

        /// <summary>
        /// Replaces an already matching projected UV curve with one of the Coons patch's exact
        /// parameter lines. The accepted line is verified by sampling against the supplied
        /// carrier before use.
        /// </summary>
        internal bool TryNormalizeBoundaryPCurve(ICurve curve3D, bool forwardOnFace,
            ICurve2D projectedHint, double tolerance, out ICurve2D curve2D, out double residual)
        {
            curve2D = null;
            residual = double.PositiveInfinity;
            if (curve3D == null || projectedHint == null || !double.IsFinite(tolerance) || tolerance <= 0.0)
                return false;
            GeoPoint2D start, end;
            try
            {
                start = projectedHint.StartPoint;
                end = projectedHint.EndPoint;
            }
            catch
            {
                return false;
            }
            // Snaps the hint to each side of the square while keeping its clamped coordinate along
            // that side. For example, a hint from (0.02, 0.3) to (0.01, 0.8) yields the left
            // candidate (0, 0.3)-(0, 0.8). No reversal is applied, so the hint must already run in
            // the face's direction.
            double startParameter = Math.Max(0.0, Math.Min(1.0, start.x));
            double startOrdinate = Math.Max(0.0, Math.Min(1.0, start.y));
            double endParameter = Math.Max(0.0, Math.Min(1.0, end.x));
            double endOrdinate = Math.Max(0.0, Math.Min(1.0, end.y));
            ICurve2D[] candidates =
            {
                new Line2D(new GeoPoint2D(0.0, startOrdinate), new GeoPoint2D(0.0, endOrdinate)),
                new Line2D(new GeoPoint2D(1.0, startOrdinate), new GeoPoint2D(1.0, endOrdinate)),
                new Line2D(new GeoPoint2D(startParameter, 0.0), new GeoPoint2D(endParameter, 0.0)),
                new Line2D(new GeoPoint2D(startParameter, 1.0), new GeoPoint2D(endParameter, 1.0))
            };
            // Candidates are tried in the order left, right, bottom, top; the first one with the
            // smallest residual within tolerance wins.
            for (int i = 0; i < candidates.Length; ++i)
            {
                double maximum = 0.0;
                try
                {
                    for (int k = 0; k <= 64; ++k)
                    {
                        double t = k / 64.0;
                        GeoPoint expected = curve3D.PointAt(forwardOnFace ? t : 1.0 - t);
                        GeoPoint actual = PointAt(candidates[i].PointAt(t));
                        maximum = Math.Max(maximum, expected | actual);
                    }
                }
                catch
                {
                    maximum = double.PositiveInfinity;
                }
                if (maximum <= tolerance && maximum < residual)
                {
                    residual = maximum;
                    curve2D = candidates[i];
                }
            }
            return curve2D != null;
        }

        /// <summary>
        /// The arguments are cloned, so the caller's curves can later change without affecting the
        /// patch; the sweep definition is then pointed at the owned bottom and left clones.
        /// </summary>
        internal CoonsBoundarySurface(ICurve bottom, ICurve right, ICurve top,
            ICurve left) : base(bottom, left, true)
        {
            if (bottom == null || right == null || top == null || left == null)
                throw new ArgumentException("Coons patch requires four boundaries.");
            this.bottom = bottom.Clone();
            this.right = right.Clone();
            this.top = top.Clone();
            this.left = left.Clone();
            ResetSweepDefinition(this.bottom, this.left, false);
        }

        private CoonsBoundarySurface(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            // Setting the environment variable to "1" traces the start and end of the read to
            // standard error.
            bool traceRead = Environment.GetEnvironmentVariable("IXVITO_TRACE_READ_JDC") == "1";
            if (traceRead)
                Console.Error.WriteLine("[JDC read] CoonsBoundarySurface begin");
            // Reads the keys written by GetObjectData and then rebuilds the sweep from them, as
            // the constructor does.
            bottom = (ICurve)info.GetValue("CoonsBottom", typeof(ICurve));
            right = (ICurve)info.GetValue("CoonsRight", typeof(ICurve));
            top = (ICurve)info.GetValue("CoonsTop", typeof(ICurve));
            left = (ICurve)info.GetValue("CoonsLeft", typeof(ICurve));
            ResetSweepDefinition(bottom, left, false);
            if (traceRead)
                Console.Error.WriteLine("[JDC read] CoonsBoundarySurface completed");
        }

        /// <summary>
        /// Linear interpolation: t=0 gives first and t=1 gives second.
        /// </summary>
        private static GeoPoint Blend(GeoPoint first, GeoPoint second, double t) =>
            first + t * (second - first);

        public override GeoPoint2D PositionOf(GeoPoint point)
        {
            // Clamping makes points beyond the patch report parameters on its border.
            GeoPoint2D uv = base.PositionOf(point);
            return new GeoPoint2D(Math.Max(0.0, Math.Min(1.0, uv.x)), Math.Max(0.0, Math.Min(1.0, uv.y)));
        }

        /// <summary>
        /// Parameters outside the square are clamped, so the patch never extrapolates. On the edge
        /// u=0 the terms reduce to left(v), because bottom(0) and top(0) cancel against the corner
        /// blend; the other edges likewise reproduce their boundary.
        /// </summary>
        public override GeoPoint PointAt(GeoPoint2D uv)
        {
            double u = Math.Max(0.0, Math.Min(1.0, uv.x));
            double v = Math.Max(0.0, Math.Min(1.0, uv.y));
            GeoPoint bottomPoint = bottom.PointAt(u), topPoint = top.PointAt(u);
            GeoPoint leftPoint = left.PointAt(v), rightPoint = right.PointAt(v);
            GeoPoint c00 = bottom.StartPoint, c10 = bottom.EndPoint;
            GeoPoint c01 = top.StartPoint, c11 = top.EndPoint;
            GeoPoint bilinear = Blend(Blend(c00, c10, u), Blend(c01, c11, u), v);
            // Points are turned into vectors from the origin so they can be scaled and summed.
            GeoVector offset = (1.0 - v) * (bottomPoint - GeoPoint.Origin) + v * (topPoint - GeoPoint.Origin)
                + (1.0 - u) * (leftPoint - GeoPoint.Origin) + u * (rightPoint - GeoPoint.Origin)
                - (bilinear - GeoPoint.Origin);
            return GeoPoint.Origin + offset;
        }

        /// <summary>
        /// This is the u-derivative of PointAt: the u-blend of left and right contributes right(v)
        /// - left(v), and the corner term contributes the v-blend of the two corner chords.
        /// </summary>
        public override GeoVector UDirection(GeoPoint2D uv)
        {
            double u = Math.Max(0.0, Math.Min(1.0, uv.x));
            double v = Math.Max(0.0, Math.Min(1.0, uv.y));
            GeoPoint c00 = bottom.StartPoint, c10 = bottom.EndPoint;
            GeoPoint c01 = top.StartPoint, c11 = top.EndPoint;
            GeoVector cornerSlope = (1.0 - v) * (c10 - c00) + v * (c11 - c01);
            return (1.0 - v) * bottom.DirectionAt(u) + v * top.DirectionAt(u)
                + (right.PointAt(v) - left.PointAt(v)) - cornerSlope;
        }

        /// <summary>
        /// This is the v-derivative of PointAt: top(u) - bottom(u) from the v-blend, minus the
        /// difference of the two u-blended corner points.
        /// </summary>
        public override GeoVector VDirection(GeoPoint2D uv)
        {
            double u = Math.Max(0.0, Math.Min(1.0, uv.x));
            double v = Math.Max(0.0, Math.Min(1.0, uv.y));
            GeoPoint bottomPoint = bottom.PointAt(u), topPoint = top.PointAt(u);
            GeoPoint c00 = bottom.StartPoint, c10 = bottom.EndPoint;
            GeoPoint c01 = top.StartPoint, c11 = top.EndPoint;
            GeoVector cornerSlope = Blend(c01, c11, u) - Blend(c00, c10, u);
            return topPoint - bottomPoint + (1.0 - u) * left.DirectionAt(v)
                + u * right.DirectionAt(v) - cornerSlope;
        }

        public override GeoVector GetNormal(GeoPoint2D uv)
        {
            // When exactly one tangent vanishes on a patch edge, the twist vector stands in
            // for the missing tangent.
            GeoVector du = UDirection(uv);
            GeoVector dv = VDirection(uv);
            GeoVector normal = du ^ dv;
            if (!normal.IsNullVector())
                return normal;

            // The twist is the v-derivative of UDirection. Its sign is flipped on the far edge
            // (u=1 or v=1), so the substitute normal keeps the orientation of the interior. Exact
            // 0 or 1 after clamping is required; anywhere else the null normal is returned.
            double u = Math.Max(0.0, Math.Min(1.0, uv.x));
            double v = Math.Max(0.0, Math.Min(1.0, uv.y));
            GeoVector twist = top.DirectionAt(u) - bottom.DirectionAt(u)
                + right.DirectionAt(v) - left.DirectionAt(v)
                - (top.EndPoint - top.StartPoint - (bottom.EndPoint - bottom.StartPoint));
            if (dv.IsNullVector() && !du.IsNullVector())
            {
                if (u == 0.0) return du ^ twist;
                if (u == 1.0) return du ^ (-twist);
            }
            if (du.IsNullVector() && !dv.IsNullVector())
            {
                if (v == 0.0) return twist ^ dv;
                if (v == 1.0) return (-twist) ^ dv;
            }
            return normal;
        }

        public override void DerivationAt(GeoPoint2D uv, out GeoPoint location,
            out GeoVector du, out GeoVector dv)
        {
            // Each of the three calls evaluates the boundaries again on its own.
            location = PointAt(uv);
            du = UDirection(uv);
            dv = VDirection(uv);
        }

        private static ICurve TrimmedClone(ICurve source, double start, double end)
        {
            // The clone keeps the shared boundary unchanged.
            ICurve result = source.Clone();
            // Trim expects ordered bounds; a reversed interval is trimmed in order and then
            // the result is reversed.
            if (start <= end)
                result.Trim(start, end);
            else
            {
                result.Trim(end, start);
                result.Reverse();
            }
            return result;
        }

        public override ICurve FixedU(double u, double vmin, double vmax)
        {
            // On u=0 or u=1, within 1e-12, the real boundary is returned trimmed to [vmin, vmax];
            // for example, FixedU(0, 0.8, 0.2) trims the left boundary to 0.2..0.8 and reverses
            // it. Any other u gives a surface curve along a straight line in u, v.
            if (Math.Abs(u) <= 1e-12) return TrimmedClone(left, vmin, vmax);
            if (Math.Abs(u - 1.0) <= 1e-12) return TrimmedClone(right, vmin, vmax);
            return new SurfaceCurve(this, new Line2D(new GeoPoint2D(u, vmin), new GeoPoint2D(u, vmax)));
        }

        public override ICurve FixedV(double v, double umin, double umax)
        {
            if (Math.Abs(v) <= 1e-12) return TrimmedClone(bottom, umin, umax);
            if (Math.Abs(v - 1.0) <= 1e-12) return TrimmedClone(top, umin, umax);
            return new SurfaceCurve(this, new Line2D(new GeoPoint2D(umin, v), new GeoPoint2D(umax, v)));
        }

        public override ICurve Make3dCurve(ICurve2D curve2d)
        {
            // The choice rests only on the 2D endpoints: equal u within 1e-12 goes to FixedU,
            // equal v goes to FixedV, and anything else becomes a surface curve on a clone of the
            // 2D curve.
            if (curve2d == null) return null;
            GeoPoint2D start = curve2d.StartPoint, end = curve2d.EndPoint;
            if (Math.Abs(start.x - end.x) <= 1e-12) return FixedU(start.x, start.y, end.y);
            if (Math.Abs(start.y - end.y) <= 1e-12) return FixedV(start.y, start.x, end.x);
            return new SurfaceCurve(this, (ICurve2D)curve2d.Clone());
        }

        /// <summary>
        /// The constructor clones again, so the copy shares no curve with this patch.
        /// </summary>
        public override ISurface Clone() => new CoonsBoundarySurface(bottom.Clone(), right.Clone(), top.Clone(), left.Clone());
        public override ISurface GetModified(ModOp m) => new CoonsBoundarySurface(bottom.CloneModified(m), right.CloneModified(m), top.CloneModified(m), left.CloneModified(m));
        /// <summary>
        /// The sweep is reset after the boundaries are replaced, so the base class matches the
        /// moved geometry.
        /// </summary>
        public override void Modify(ModOp m) { bottom = bottom.CloneModified(m); right = right.CloneModified(m); top = top.CloneModified(m); left = left.CloneModified(m); ResetSweepDefinition(bottom, left, false); }
        public override void CopyData(ISurface copyFrom)
        {
            // Only another Coons patch can be copied; any other surface type throws.
            if (!(copyFrom is CoonsBoundarySurface source)) throw new ArgumentException("Surface type mismatch.");
            bottom = source.bottom.Clone(); right = source.right.Clone(); top = source.top.Clone(); left = source.left.Clone();
            ResetSweepDefinition(bottom, left, false);
        }

        public override ModOp2D ReverseOrientation()
        {
            // Mirror in U for both horizontal boundaries and swap the vertical boundary records.
            bottom.Reverse(); top.Reverse();
            ICurve oldLeft = left; left = right; right = oldLeft;
            ResetSweepDefinition(bottom, left, false);
            // The returned map sends (u, v) to (1 - u, v); for example, u = 0.25 becomes 0.75,
            // which matches the reversed bottom and top boundaries.
            return ModOp2D.Translate(1.0, 0.0) * ModOp2D.Scale(-1.0, 1.0);
        }

        void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The sweep keys are written with fixed values: an invalid normal, a v range of 0 to 1
            // and no parallel transport. The private constructor re-derives the sweep from the
            // four boundary keys after reading them.
            info.AddValue("ToSweep", this.SweepCurve, this.SweepCurve.GetType());
            info.AddValue("Along", this.AlongCurve, this.AlongCurve.GetType());
            info.AddValue("Normal", GeoVector.Invalid, typeof(GeoVector));
            info.AddValue("Vmin", 0.0); info.AddValue("Vmax", 1.0);
            info.AddValue("UseParallelTransport", false);
            info.AddValue("CoonsBottom", bottom, bottom.GetType());
            info.AddValue("CoonsRight", right, right.GetType());
            info.AddValue("CoonsTop", top, top.GetType());
            info.AddValue("CoonsLeft", left, left.GetType());
        }
    }
}
