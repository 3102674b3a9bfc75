/*
 * Models the curve where two surfaces meet as an ordered list of stations, each a 3D point with
 * its (u,v) on both surfaces, held in three parallel arrays. Station i sits at parameter i/n for
 * n+1 stations. Refine interpolates linearly between the two neighbouring stations and then pulls
 * that guess onto both surfaces with the Newton search in TryRefineStation, which solves each
 * linear step with Solve4. PointAt, DirectionAt, Trim, UvAt and, through PointAt, GetBoundingCube
 * all evaluate the curve this way. Trim, Reverse, the end point setters and the surface
 * replacements rewrite the station arrays, so the arrays must keep the same length and stay in
 * curve order.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The intersection curve of two surfaces, given by points on both surfaces (base points) with their
    /// (u,v) on each surface; between them the curve is found on both surfaces.
    /// </summary>
    [Serializable]
    public partial class InterpolatedDualSurfaceCurve : GeneralCurve, IDualSurfaceCurve
    {
        private ISurface surface1;
        private BoundingRect bounds1;
        private ISurface surface2;
        private BoundingRect bounds2;
        /// <summary>
        /// Stations in curve order. Refine reads station i+1 for the segment it picks, so at least
        /// two stations are needed.
        /// </summary>
        private GeoPoint[] basePoints;
        /// <summary>
        /// Entry i is the (u,v) of basePoints[i] on surface1, and the same holds for uvOnSurface2;
        /// every member that adds, drops or reorders stations rewrites all three arrays together.
        /// </summary>
        private GeoPoint2D[] uvOnSurface1;
        private GeoPoint2D[] uvOnSurface2;
        /// <summary>
        /// Flipped by Reverse and carried through Clone, CopyGeometry and serialization.
        /// </summary>
        private bool forwardOriented;

        /// <summary>
        /// The points are copied into a new array, so later changes to the caller's list do not
        /// reach the curve. A null uv list makes each station's (u,v) come from PositionOf on that
        /// surface. A given list is read by index and needs at least as many entries as there are
        /// points.
        /// </summary>
        public InterpolatedDualSurfaceCurve(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, IList<GeoPoint> points,
            IList<GeoPoint2D> uvOnSurface1 = null, IList<GeoPoint2D> uvOnSurface2 = null, bool forwardOriented = false)
        {
            this.surface1 = surface1;
            this.bounds1 = bounds1;
            this.surface2 = surface2;
            this.bounds2 = bounds2;
            basePoints = new GeoPoint[points.Count];
            points.CopyTo(basePoints, 0);
            this.uvOnSurface1 = new GeoPoint2D[basePoints.Length];
            this.uvOnSurface2 = new GeoPoint2D[basePoints.Length];
            for (int i = 0; i < basePoints.Length; ++i)
            {
                this.uvOnSurface1[i] = uvOnSurface1 != null ? uvOnSurface1[i] : surface1.PositionOf(basePoints[i]);
                this.uvOnSurface2[i] = uvOnSurface2 != null ? uvOnSurface2[i] : surface2.PositionOf(basePoints[i]);
            }
            this.forwardOriented = forwardOriented;
        }
        /// <summary>
        /// Builds a two-station curve; both (u,v) pairs come from PositionOf, and points in between
        /// come from refining the straight chord.
        /// </summary>
        public InterpolatedDualSurfaceCurve(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, GeoPoint startPoint, GeoPoint endPoint)
            : this(surface1, bounds1, surface2, bounds2, new GeoPoint[] { startPoint, endPoint })
        {
        }

        public GeoPoint[] BasePoints => (GeoPoint[])basePoints.Clone();
        public ISurface Surface1 => surface1;
        public ISurface Surface2 => surface2;
        public ICurve Curve3D => this;
        /// <summary>
        /// Each access builds a new ProjectedCurve over this curve; the flag picks surface1 (true)
        /// or surface2 (false).
        /// </summary>
        public ProjectedCurve CurveOnSurface1 => new ProjectedCurve(this, true);
        public ProjectedCurve CurveOnSurface2 => new ProjectedCurve(this, false);
        public ICurve2D Curve2D1 => CurveOnSurface1;
        public ICurve2D Curve2D2 => CurveOnSurface2;
        /// <summary>
        /// Matches by reference, not by equality; a surface that is neither of the two yields null.
        /// </summary>
        public ICurve2D GetCurveOnSurface(ISurface surface)
        {
            if (ReferenceEquals(surface, surface1)) return CurveOnSurface1;
            if (ReferenceEquals(surface, surface2)) return CurveOnSurface2;
            return null;
        }
        /// <summary>
        /// Replaces one of the two surfaces by another surface of the same geometry; <paramref name="toNew"/>
        /// maps the (u,v) of the old surface onto the new one.
        /// </summary>
        public void ReplaceSurface(ISurface oldSurface, ISurface newSurface, ModOp2D toNew)
        {
            // The 3D stations stay as they are and only their (u,v) are mapped. If oldSurface is
            // the same reference as both surfaces, only surface1 is replaced; if it is neither,
            // nothing changes.
            if (ReferenceEquals(oldSurface, surface1))
            {
                surface1 = newSurface;
                for (int i = 0; i < uvOnSurface1.Length; ++i) uvOnSurface1[i] = toNew * uvOnSurface1[i];
            }
            else if (ReferenceEquals(oldSurface, surface2))
            {
                surface2 = newSurface;
                for (int i = 0; i < uvOnSurface2.Length; ++i) uvOnSurface2[i] = toNew * uvOnSurface2[i];
            }
        }
        /// <summary>
        /// The point on both surfaces in the plane through <paramref name="predicted"/> perpendicular to
        /// <paramref name="direction"/>, starting from the given (u,v) on each surface.
        /// </summary>
        public static bool TryRefineStation(ISurface surface1, ISurface surface2, GeoPoint predicted, GeoVector direction, ref GeoPoint2D uv1, ref GeoPoint2D uv2, out GeoPoint point, double tolerance)
        {
            // point starts at predicted, so a caller gets a defined value even when the method
            // returns false at once.
            point = predicted;
            // A zero direction defines no plane, so there is nothing to solve.
            if (direction.IsNullVector()) return false;
            GeoVector d = direction.Normalized;
            // A tolerance of 0, as Refine passes, still gets a floor of Precision.eps*1e-4 so the
            // loop can end.
            double tol = Math.Max(tolerance, Precision.eps * 1e-4);
            // The unknowns are the steps in u1, v1, u2 and v2. After 32 steps without convergence
            // the method returns false, with uv1 and uv2 left at their last iterates.
            for (int k = 0; k < 32; ++k)
            {
                // Newton for S1(u1,v1) - S2(u2,v2) = 0 and (S1 - predicted)·d = 0
                surface1.DerivationAt(uv1, out GeoPoint p1, out GeoVector su1, out GeoVector sv1);
                surface2.DerivationAt(uv2, out GeoPoint p2, out GeoVector su2, out GeoVector sv2);
                GeoVector diff = p1 - p2;
                double inPlane = (p1 - predicted) * d;
                // The result is the midpoint of the two surface points, which differ by at most
                // tol when the method succeeds.
                point = p1 + 0.5 * (p2 - p1);
                if (diff.Length <= tol && Math.Abs(inPlane) <= tol) return true;
                // Linearising S1+Su1·du1+Sv1·dv1 − (S2+Su2·du2+Sv2·dv2) = 0 gives the first three
                // rows, and (S1−predicted)·d + d·Su1·du1 + d·Sv1·dv1 = 0 gives the last one; the
                // fifth column is the right-hand side.
                double[,] a =
                {
                    { su1.x, sv1.x, -su2.x, -sv2.x, -diff.x },
                    { su1.y, sv1.y, -su2.y, -sv2.y, -diff.y },
                    { su1.z, sv1.z, -su2.z, -sv2.z, -diff.z },
                    { d * su1, d * sv1, 0.0, 0.0, -inPlane }
                };
                // A singular system ends the search with false. Surfaces whose tangent planes are
                // parallel at the current points give such a system.
                if (!Solve4(a, out double[] x)) return false;
                uv1 = new GeoPoint2D(uv1.x + x[0], uv1.y + x[1]);
                uv2 = new GeoPoint2D(uv2.x + x[2], uv2.y + x[3]);
            }
            return false;
        }
        /// <summary>
        /// Gaussian elimination with partial pivoting of a 4×4 system given as the augmented matrix.
        /// </summary>
        private static bool Solve4(double[,] a, out double[] x)
        {
            // Works on a in place. After elimination the left 4×4 block is upper triangular and
            // column 4 holds the transformed right-hand side.
            x = new double[4];
            for (int c = 0; c < 4; ++c)
            {
                int pivot = c;
                for (int r = c + 1; r < 4; ++r) if (Math.Abs(a[r, c]) > Math.Abs(a[pivot, c])) pivot = r;
                // A column whose largest remaining entry is below 1e-300 in magnitude marks the
                // matrix as singular; x is then left all zeros and false is returned.
                if (Math.Abs(a[pivot, c]) < 1e-300) return false;
                // The swap covers all five columns so that the right-hand side moves with its row.
                for (int k = 0; k < 5; ++k) { double t = a[c, k]; a[c, k] = a[pivot, k]; a[pivot, k] = t; }
                for (int r = c + 1; r < 4; ++r)
                {
                    double f = a[r, c] / a[c, c];
                    for (int k = c; k < 5; ++k) a[r, k] -= f * a[c, k];
                }
            }
            // Back substitution runs from the last row up, using the x values already found below.
            for (int r = 3; r >= 0; --r)
            {
                double s = a[r, 4];
                for (int k = r + 1; k < 4; ++k) s -= a[r, k] * x[k];
                x[r] = s / a[r, r];
            }
            return true;
        }
        /// <summary>
        /// The point at <paramref name="position"/>: interpolated between the neighbouring base points and moved onto both surfaces
        /// in the plane perpendicular to their chord.
        /// </summary>
        private GeoPoint Refine(double position, out GeoPoint2D uv1, out GeoPoint2D uv2)
        {
            // Example with five stations (n = 4): position 0.6 gives 2.4, so segment i = 2 and t =
            // 0.4. Position 1.0 gives 4, which is clamped to i = 3 with t = 1. Positions outside
            // [0,1] are clamped to the first or last segment and extrapolate along it, with t
            // below 0 or above 1.
            int n = basePoints.Length - 1;
            int i = Math.Max(0, Math.Min(n - 1, (int)Math.Floor(position * n)));
            double t = position * n - i;
            GeoPoint predicted = basePoints[i] + t * (basePoints[i + 1] - basePoints[i]);
            // The (u,v) starting values are interpolated the same way as the 3D point.
            uv1 = new GeoPoint2D(uvOnSurface1[i].x + t * (uvOnSurface1[i + 1].x - uvOnSurface1[i].x), uvOnSurface1[i].y + t * (uvOnSurface1[i + 1].y - uvOnSurface1[i].y));
            uv2 = new GeoPoint2D(uvOnSurface2[i].x + t * (uvOnSurface2[i + 1].x - uvOnSurface2[i].x), uvOnSurface2[i].y + t * (uvOnSurface2[i + 1].y - uvOnSurface2[i].y));
            // A position that hits a station exactly returns it unrefined, with its stored (u,v).
            if (t == 0.0) return basePoints[i];
            if (t == 1.0) return basePoints[i + 1];
            // The Newton search works on copies, so that on failure uv1 and uv2 keep the
            // interpolated values and not the last iterate.
            GeoPoint2D s1 = uv1, s2 = uv2;
            // The plane passes through the interpolated point, perpendicular to the segment's
            // chord, so the refined point stays at about the same place along the segment.
            // Tolerance 0 asks for the tightest fit.
            if (TryRefineStation(surface1, surface2, predicted, basePoints[i + 1] - basePoints[i], ref s1, ref s2, out GeoPoint p, 0.0))
            {
                uv1 = s1;
                uv2 = s2;
                return p;
            }
            // If refinement fails, the point on the chord is returned, and it may lie off both
            // surfaces.
            return predicted;
        }
        /// <summary>
        /// A copy trimmed to [from, to] with the 2D curves on both surfaces trimmed the same way.
        /// </summary>
        public InterpolatedDualSurfaceCurve CloneTrimmed(double from, double to, ProjectedCurve onSurface1, ProjectedCurve onSurface2, out ICurve2D trimmedOnSurface1, out ICurve2D trimmedOnSurface2)
        {
            // The 2D results are fresh ProjectedCurves of the trimmed copy; this curve itself is
            // left unchanged.
            InterpolatedDualSurfaceCurve res = (InterpolatedDualSurfaceCurve)Clone();
            res.Trim(from, to);
            trimmedOnSurface1 = res.CurveOnSurface1;
            trimmedOnSurface2 = res.CurveOnSurface2;
            return res;
        }

        protected override double[] GetBasePoints()
        {
            // Station parameters are evenly spaced by index: five stations give 0, 0.25, 0.5, 0.75
            // and 1.
            double[] res = new double[basePoints.Length];
            for (int i = 0; i < res.Length; ++i) res[i] = (double)i / (res.Length - 1);
            return res;
        }
        public override GeoPoint PointAt(double position)
        {
            return Refine(position, out GeoPoint2D _, out GeoPoint2D _);
        }
        public override GeoVector DirectionAt(double position)
        {
            // the tangent of an intersection is perpendicular to both normals, oriented and scaled like the chord
            Refine(position, out GeoPoint2D uv1, out GeoPoint2D uv2);
            // The chord is multiplied by n because one segment spans 1/n in parameter. With n = 4
            // and a chord of length 2, the chord derivative has length 8.
            int n = basePoints.Length - 1;
            int i = Math.Max(0, Math.Min(n - 1, (int)Math.Floor(position * n)));
            GeoVector chord = n * (basePoints[i + 1] - basePoints[i]);
            // The cross product of the two normals points along the intersection. It is normalised
            // and then flipped where needed so that it agrees with the chord.
            GeoVector t = surface1.GetNormal(uv1) ^ surface2.GetNormal(uv2);
            if (t.IsNullVector()) return chord; // tangential surfaces
            t = t.Normalized;
            if (t * chord < 0) t = -t;
            // The result has the length of the chord's projection onto the tangent, so it follows
            // the chord's parameter speed and is not a unit vector.
            return (t * chord) * t;
        }
        public override GeoPoint StartPoint
        {
            get => basePoints[0];
            set => SetEndStation(0, value);
        }
        public override GeoPoint EndPoint
        {
            get => basePoints[basePoints.Length - 1];
            set => SetEndStation(basePoints.Length - 1, value);
        }
        /// <summary>
        /// Moves the first or last station to <paramref name="p"/> (e.g. onto a vertex), with its (u,v) next to the old ones.
        /// </summary>
        private void SetEndStation(int i, GeoPoint p)
        {
            // The new (u,v) come from PositionOf. The old station's (u,v) on each surface is then
            // passed to AdjustPeriodicStartPoint as the reference for the new one.
            GeoPoint2D uv1 = surface1.PositionOf(p), uv2 = surface2.PositionOf(p);
            SurfaceHelper.AdjustPeriodicStartPoint(surface1, uvOnSurface1[i], ref uv1);
            SurfaceHelper.AdjustPeriodicStartPoint(surface2, uvOnSurface2[i], ref uv2);
            basePoints[i] = p;
            uvOnSurface1[i] = uv1;
            uvOnSurface2[i] = uv2;
            InvalidateSecondaryData();
        }
        /// <summary>
        /// Replaces surface 1 or 2 by <paramref name="surface"/> when all stations lie on it; the (u,v) are found anew and kept continuous.
        /// </summary>
        internal bool RebindSurface(bool first, ISurface surface)
        {
            // The (u,v) collect in a separate array and replace the stored ones only after every
            // station has passed, so a false result leaves the curve unchanged.
            GeoPoint2D[] uvs = new GeoPoint2D[basePoints.Length];
            // The tolerance scales with the curve: 1e-6 of its bounding cube, but never below
            // 1e3*Precision.eps. The bounding cube is computed with the current surfaces.
            double tol = Math.Max(1e3 * Precision.eps, 1e-6 * GetBoundingCube().Size);
            for (int i = 0; i < basePoints.Length; ++i)
            {
                uvs[i] = surface.PositionOf(basePoints[i]);
                if ((surface.PointAt(uvs[i]) | basePoints[i]) > tol) return false;
                // Each station's (u,v) is adjusted against the previous station's, so consecutive
                // values stay next to each other.
                if (i > 0) SurfaceHelper.AdjustPeriodicStartPoint(surface, uvs[i - 1], ref uvs[i]);
            }
            if (first) { surface1 = surface; uvOnSurface1 = uvs; }
            else { surface2 = surface; uvOnSurface2 = uvs; }
            return true;
        }
        public override void Reverse()
        {
            // Because parameters are spaced evenly by index, reversing the arrays maps the point
            // at position p to 1 − p.
            Array.Reverse(basePoints);
            Array.Reverse(uvOnSurface1);
            Array.Reverse(uvOnSurface2);
            forwardOriented = !forwardOriented;
        }
        public override void Trim(double startPos, double endPos)
        {
            // The new stations are the refined point at startPos, every old station strictly
            // between the two positions, and the refined point at endPos. Example with five
            // stations and Trim(0.3, 0.8): the stations at 0.5 and 0.75 are kept, giving four
            // stations that now sit at 0, 1/3, 2/3 and 1, so positions on the trimmed curve are
            // spaced anew.
            int n = basePoints.Length - 1;
            List<GeoPoint> points = new List<GeoPoint>();
            List<GeoPoint2D> uvs1 = new List<GeoPoint2D>(), uvs2 = new List<GeoPoint2D>();
            points.Add(Refine(startPos, out GeoPoint2D a1, out GeoPoint2D a2));
            uvs1.Add(a1);
            uvs2.Add(a2);
            for (int i = 0; i <= n; ++i)
            {
                double pos = (double)i / n;
                // Stations exactly at startPos or endPos are skipped because the refined end
                // points already stand for them.
                if (pos <= Math.Min(startPos, endPos) || pos >= Math.Max(startPos, endPos)) continue;
                points.Add(basePoints[i]);
                uvs1.Add(uvOnSurface1[i]);
                uvs2.Add(uvOnSurface2[i]);
            }
            GeoPoint e = Refine(endPos, out GeoPoint2D e1, out GeoPoint2D e2);
            // When startPos > endPos the result runs backwards. With Trim(0.8, 0.3) the interior
            // stations 0.5 and 0.75 become 0.75 and 0.5 after the first entry, and only then is
            // the end point appended.
            if (startPos > endPos)
            {
                // reversed: the interior stations were collected ascending
                points.Reverse(1, points.Count - 1);
                uvs1.Reverse(1, uvs1.Count - 1);
                uvs2.Reverse(1, uvs2.Count - 1);
            }
            points.Add(e);
            uvs1.Add(e1);
            uvs2.Add(e2);
            basePoints = points.ToArray();
            uvOnSurface1 = uvs1.ToArray();
            uvOnSurface2 = uvs2.ToArray();
            InvalidateSecondaryData();
        }
        public override ICurve[] Split(double position)
        {
            // Positions at or beyond the ends give a single unsplit copy.
            if (position <= 0.0 || position >= 1.0) return new ICurve[] { (ICurve)Clone() };
            // Both halves compute the split point with Refine in their Trim, so they meet at the
            // same point.
            InterpolatedDualSurfaceCurve c1 = (InterpolatedDualSurfaceCurve)Clone(), c2 = (InterpolatedDualSurfaceCurve)Clone();
            c1.Trim(0.0, position);
            c2.Trim(position, 1.0);
            return new ICurve[] { c1, c2 };
        }
        public override IGeoObject Clone()
        {
            // The constructor copies the station and (u,v) arrays, so the clone's stations are
            // independent; the surface objects are shared.
            return new InterpolatedDualSurfaceCurve(surface1, bounds1, surface2, bounds2, basePoints, uvOnSurface1, uvOnSurface2, forwardOriented);
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            InterpolatedDualSurfaceCurve o = (InterpolatedDualSurfaceCurve)toCopyFrom;
            surface1 = o.surface1;
            bounds1 = o.bounds1;
            surface2 = o.surface2;
            bounds2 = o.bounds2;
            // The arrays are cloned, while the surfaces are taken by reference.
            basePoints = (GeoPoint[])o.basePoints.Clone();
            uvOnSurface1 = (GeoPoint2D[])o.uvOnSurface1.Clone();
            uvOnSurface2 = (GeoPoint2D[])o.uvOnSurface2.Clone();
            forwardOriented = o.forwardOriented;
        }
        public override void Modify(ModOp m)
        {
            // the surfaces are modified with the curve, their (u,v) stay the same
            surface1 = surface1.GetModified(m);
            surface2 = surface2.GetModified(m);
            for (int i = 0; i < basePoints.Length; ++i) basePoints[i] = m * basePoints[i];
        }
        public override BoundingCube GetBoundingCube()
        {
            // Samples every station and the refined midpoint of each segment, 2n + 1 points in
            // all; with three stations these are positions 0, 0.25, 0.5, 0.75 and 1. Points
            // between these samples are not examined.
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            int n = basePoints.Length - 1;
            for (int i = 0; i < n; ++i)
            {
                res.MinMax(basePoints[i]);
                res.MinMax(PointAt((i + 0.5) / n));
            }
            res.MinMax(basePoints[n]);
            return res;
        }
        /// <summary>
        /// The (u,v) of the point at <paramref name="position"/> on surface 1 or 2.
        /// </summary>
        private GeoPoint2D UvAt(double position, bool onSurface1)
        {
            // Refines the point at the position and keeps only the (u,v) for the requested
            // surface.
            Refine(position, out GeoPoint2D uv1, out GeoPoint2D uv2);
            return onSurface1 ? uv1 : uv2;
        }

        /// <summary>
        /// Reads the same keys that GetObjectData writes, so the two key lists must stay in step.
        /// </summary>
        protected InterpolatedDualSurfaceCurve(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            surface1 = (ISurface)info.GetValue("Surface1", typeof(ISurface));
            bounds1 = (BoundingRect)info.GetValue("Bounds1", typeof(BoundingRect));
            surface2 = (ISurface)info.GetValue("Surface2", typeof(ISurface));
            bounds2 = (BoundingRect)info.GetValue("Bounds2", typeof(BoundingRect));
            basePoints = (GeoPoint[])info.GetValue("BasePoints", typeof(GeoPoint[]));
            uvOnSurface1 = (GeoPoint2D[])info.GetValue("UvOnSurface1", typeof(GeoPoint2D[]));
            uvOnSurface2 = (GeoPoint2D[])info.GetValue("UvOnSurface2", typeof(GeoPoint2D[]));
            forwardOriented = info.GetBoolean("ForwardOriented");
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // Base class data goes first, matching the base(info, context) call in the reading
            // constructor.
            base.GetObjectData(info, context);
            info.AddValue("Surface1", surface1);
            info.AddValue("Bounds1", bounds1);
            info.AddValue("Surface2", surface2);
            info.AddValue("Bounds2", bounds2);
            info.AddValue("BasePoints", basePoints);
            info.AddValue("UvOnSurface1", uvOnSurface1);
            info.AddValue("UvOnSurface2", uvOnSurface2);
            info.AddValue("ForwardOriented", forwardOriented);
        }
    }
}
