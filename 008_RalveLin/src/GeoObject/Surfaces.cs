using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Intersections between surfaces.
    /// </summary>
    public static class Surfaces
    {
        /// <summary>
        /// The intersection curves of two surfaces within the given parameter bounds, with their 2D curves
        /// on both surfaces. <paramref name="seeds"/> are known points of the intersection (e.g. the ends).
        /// </summary>
        public static bool Intersect(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, List<GeoPoint> seeds,
            out ICurve[] curves3D, out ICurve2D[] curvesOnSurface1, out ICurve2D[] curvesOnSurface2,
            out double[,] parameters3D, out double[,] parametersOnSurface1, out double[,] parametersOnSurface2,
            out GeoPoint2D[] seedsOnSurface1, out GeoPoint2D[] seedsOnSurface2, double precision)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The intersection curve of the two surfaces through the given points (e.g. from the first to the second point);
        /// null if there is none.
        /// </summary>
        public static ICurve Intersect(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, List<GeoPoint> points)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The common point of three surfaces near <paramref name="point"/>, with its (u,v) on each surface.
        /// </summary>
        public static bool IntersectThreeSurfaces(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, ISurface surface3, BoundingRect bounds3,
            ref GeoPoint point, out GeoPoint2D uv1, out GeoPoint2D uv2, out GeoPoint2D uv3)
        {
            return NewtonIntersect(surface1, bounds1, surface2, bounds2, surface3, bounds3, ref point, out uv1, out uv2, out uv3);
        }
        /// <summary>
        /// Newton iteration for the common point of three surfaces, starting at <paramref name="point"/>.
        /// </summary>
        public static bool NewtonIntersect(ISurface surface1, BoundingRect bounds1, ISurface surface2, BoundingRect bounds2, ISurface surface3, BoundingRect bounds3,
            ref GeoPoint point, out GeoPoint2D uv1, out GeoPoint2D uv2, out GeoPoint2D uv3)
        {
            uv1 = surface1.PositionOf(point);
            uv2 = surface2.PositionOf(point);
            uv3 = surface3.PositionOf(point);
            if (!bounds1.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface1, bounds1, ref uv1);
            if (!bounds2.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface2, bounds2, ref uv2);
            if (!bounds3.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface3, bounds3, ref uv3);
            for (int k = 0; k < 32; ++k)
            {
                // S1 - S2 = 0 and S1 - S3 = 0: six equations in (u1,v1,u2,v2,u3,v3)
                surface1.DerivationAt(uv1, out GeoPoint p1, out GeoVector su1, out GeoVector sv1);
                surface2.DerivationAt(uv2, out GeoPoint p2, out GeoVector su2, out GeoVector sv2);
                surface3.DerivationAt(uv3, out GeoPoint p3, out GeoVector su3, out GeoVector sv3);
                GeoVector f1 = p1 - p2, f2 = p1 - p3;
                if (f1.Length < Precision.eps * 1e-3 && f2.Length < Precision.eps * 1e-3)
                {
                    point = p1;
                    return true;
                }
                var a = MathNet.Numerics.LinearAlgebra.Matrix<double>.Build.Dense(6, 6);
                var b = MathNet.Numerics.LinearAlgebra.Vector<double>.Build.Dense(6);
                GeoVector[] columns = { su1, sv1, -su2, -sv2 };
                for (int col = 0; col < 4; ++col)
                {
                    a[0, col] = columns[col].x; a[1, col] = columns[col].y; a[2, col] = columns[col].z;
                }
                GeoVector[] columns3 = { su1, sv1, -su3, -sv3 };
                int[] target = { 0, 1, 4, 5 };
                for (int col = 0; col < 4; ++col)
                {
                    a[3, target[col]] = columns3[col].x; a[4, target[col]] = columns3[col].y; a[5, target[col]] = columns3[col].z;
                }
                b[0] = -f1.x; b[1] = -f1.y; b[2] = -f1.z;
                b[3] = -f2.x; b[4] = -f2.y; b[5] = -f2.z;
                var lu = a.LU();
                if (Math.Abs(lu.Determinant) < 1e-300) return false;
                var x = lu.Solve(b);
                uv1 = new GeoPoint2D(uv1.x + x[0], uv1.y + x[1]);
                uv2 = new GeoPoint2D(uv2.x + x[2], uv2.y + x[3]);
                uv3 = new GeoPoint2D(uv3.x + x[4], uv3.y + x[5]);
            }
            return false;
        }
    }
}
