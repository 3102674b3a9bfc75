/*
 * Tests the surface kinds: uv-to-3D round trips, intersections of planes, cylinders, spheres and a
 * NURBS patch, projection of a curve that crosses a periodic seam, and silhouette curves.
 * Intersection results are checked by sampling them through AssertOnBoth, which bounds the
 * distance to both surfaces. Where 2D curves come back, they are mapped through PointAt and
 * compared with the 3D curve at the same parameter.
 */
using System.Collections.Generic;
using RalveLin;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin.Tests
{
    public class SurfacesTests
    {
        /// <summary>
        /// Parameter rectangle for the cylinders: u covers one full turn from 0 to 2π, and v runs
        /// from -3 to 3 along the axis.
        /// </summary>
        private static readonly BoundingRect FullTurn = new BoundingRect(0.0, -3.0, 2.0 * Math.PI, 3.0);

        /// <summary>
        /// Samples 21 points at parameters 0, 0.05, …, 1 and requires every one to lie within tol
        /// of both surfaces. The absolute value accepts a distance of either sign.
        /// </summary>
        private static void AssertOnBoth(ICurve curve, ISurface s1, ISurface s2, double tol)
        {
            for (int i = 0; i <= 20; ++i)
            {
                GeoPoint p = curve.PointAt(i / 20.0);
                Assert.True(s1.GetDistance(p) is double d1 && Math.Abs(d1) < tol, "not on first surface: " + p);
                Assert.True(s2.GetDistance(p) is double d2 && Math.Abs(d2) < tol, "not on second surface: " + p);
            }
        }

        [Fact]
        public void PointAtAndPositionOfRoundTripForEachSurfaceKind()
        {
            Line l1 = Line.MakeLine(new GeoPoint(0, 0, 0), new GeoPoint(4, 0, 1));
            Line l2 = Line.MakeLine(new GeoPoint(0, 3, 0), new GeoPoint(4, 3, -1));
            Line profile = Line.MakeLine(new GeoPoint(2, 0, 0), new GeoPoint(3, 0, 2));
            GeoPoint[,] grid = new GeoPoint[4, 4];
            for (int i = 0; i < 4; ++i) for (int j = 0; j < 4; ++j) grid[i, j] = new GeoPoint(i, j, 0.3 * Math.Sin(i) * Math.Cos(j));
            ISurface[] surfaces =
            {
                new PlaneSurface(new GeoPoint(1, 2, 3), new GeoVector(1, 0, 1), new GeoVector(0, 1, 0)),
                new CylindricalSurface(new GeoPoint(1, 0, 0), 2.0, GeoVector.XAxis, GeoVector.ZAxis),
                new ConicalSurface(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis, 0.4, 0.0),
                new SphericalSurface(new GeoPoint(0, 1, 0), 3 * GeoVector.XAxis, 3 * GeoVector.YAxis, 3 * GeoVector.ZAxis),
                new ToroidalSurface(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis, 5.0, 1.0),
                new NurbsSurface(grid, 3, 3, false, false),
                new RuledSurface(l1, l2),
                new SurfaceOfLinearExtrusion(profile, new GeoVector(0, 2, 1), 0.0, 1.0),
                new SurfaceOfRevolution(profile, GeoPoint.Origin, GeoVector.ZAxis),
                new OffsetSurface(new CylindricalSurface(GeoPoint.Origin, 2.0, GeoVector.XAxis, GeoVector.ZAxis), 0.5),
            };
            foreach (ISurface s in surfaces)
            {
                s.GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax);
                // Where a natural bound is infinite, that direction falls back to 0.1 to 0.9 so
                // the sample parameter stays finite.
                if (double.IsInfinity(umin) || double.IsInfinity(umax)) { umin = 0.1; umax = 0.9; }
                if (double.IsInfinity(vmin) || double.IsInfinity(vmax)) { vmin = 0.1; vmax = 0.9; }
                // Takes the point 30 % along u and 60 % along v. With the fallback range 0.1..0.9
                // this gives u = 0.1 + 0.3·0.8 = 0.34 and v = 0.1 + 0.6·0.8 = 0.58.
                GeoPoint2D uv = new GeoPoint2D(umin + 0.3 * (umax - umin), vmin + 0.6 * (vmax - vmin));
                GeoPoint p = s.PointAt(uv);
                GeoPoint2D back = s.PositionOf(p);
                // Points are compared rather than uv values, so a PositionOf result that is off by
                // a period on a closed surface still passes.
                Assert.True((s.PointAt(back) | p) < 1e-8, s.GetType().Name);
                Assert.True(Math.Abs(s.GetDistance(p)) < 1e-8, s.GetType().Name);
            }
        }

        [Fact]
        public void PlaneCutsObliqueCylinderInAnEllipseOnBothSurfaces()
        {
            CylindricalSurface cyl = new CylindricalSurface(GeoPoint.Origin, 2.0, GeoVector.XAxis, GeoVector.ZAxis);
            // The plane through (0,0,1) with normal (1,0,1) is tilted 45° to the z-axis cylinder
            // of radius 2. The section is therefore an ellipse with minor radius 2 and major
            // radius 2 / cos 45° = 2√2.
            PlaneSurface pl = new PlaneSurface(new Plane(new GeoPoint(0, 0, 1), new GeoVector(1, 0, 1)));
            bool ok = Surfaces.Intersect(cyl, FullTurn, pl, BoundingRect.EmptyBoundingRect, new List<GeoPoint>(),
                out ICurve[] curves, out ICurve2D[] on1, out ICurve2D[] on2, out _, out _, out _, out _, out _, Precision.eps);
            Assert.True(ok);
            Ellipse e = Assert.IsType<Ellipse>(Assert.Single(curves));
            Assert.Equal(2.0, e.MinorRadius, 9);
            Assert.Equal(2.0 * Math.Sqrt(2.0), e.MajorRadius, 9);
            AssertOnBoth(e, cyl, pl, 1e-9);
            // the 2D curves map back onto the 3D curve
            Assert.True((cyl.PointAt(on1[0].PointAt(0.3)) | e.PointAt(0.3)) < 1e-9);
            Assert.True((pl.PointAt(on2[0].PointAt(0.3)) | e.PointAt(0.3)) < 1e-9);
        }

        [Fact]
        public void PlaneParallelToCylinderAxisGivesLinesClippedToTheBounds()
        {
            CylindricalSurface cyl = new CylindricalSurface(GeoPoint.Origin, 2.0, GeoVector.XAxis, GeoVector.ZAxis);
            // The plane x = 1 cuts the radius-2 cylinder along the two lines x = 1, y = ±√3. With
            // v limited to -1..2, each line is 3 long.
            PlaneSurface pl = new PlaneSurface(new Plane(new GeoPoint(1, 0, 0), GeoVector.XAxis));
            IDualSurfaceCurve[] res = cyl.GetPlaneIntersection(pl, 0.0, 2.0 * Math.PI, -1.0, 2.0, Precision.eps);
            Assert.Equal(2, res.Length);
            foreach (IDualSurfaceCurve d in res)
            {
                Assert.IsType<Line>(d.Curve3D);
                Assert.Equal(3.0, d.Curve3D.Length, 6);
                AssertOnBoth(d.Curve3D, cyl, pl, 1e-9);
            }
            // a plane that misses the cylinder
            Assert.Empty(cyl.GetPlaneIntersection(new PlaneSurface(new Plane(new GeoPoint(3, 0, 0), GeoVector.XAxis)), 0.0, 2.0 * Math.PI, -1.0, 2.0, Precision.eps));
        }

        [Fact]
        public void PlaneCutsSphereInACircleThroughTheSeeds()
        {
            SphericalSurface sph = new SphericalSurface(new GeoPoint(1, 1, 1), 5 * GeoVector.XAxis, 5 * GeoVector.YAxis, 5 * GeoVector.ZAxis);
            // The plane z = 4 lies 3 from the centre (1,1,1) of the radius-5 sphere. It cuts the
            // circle of radius √(25 − 9) = 4 about (1,1,4), on which a and b lie a quarter turn
            // apart.
            PlaneSurface pl = new PlaneSurface(new Plane(new GeoPoint(0, 0, 4), GeoVector.ZAxis));
            GeoPoint a = new GeoPoint(5, 1, 4), b = new GeoPoint(1, 5, 4);
            // With the two seeds, the result is expected to be the single arc from a to b, not the
            // whole circle.
            ICurve arc = Surfaces.Intersect(sph, new BoundingRect(0, -Math.PI / 2, 2 * Math.PI, Math.PI / 2), pl, BoundingRect.EmptyBoundingRect, new List<GeoPoint> { a, b });
            Assert.NotNull(arc);
            Assert.True((arc.StartPoint | a) < 1e-9 && (arc.EndPoint | b) < 1e-9);
            Assert.Equal(4.0 * Math.PI / 2.0, arc.Length, 6); // a quarter of the circle of radius 4
            AssertOnBoth(arc, sph, pl, 1e-9);
        }

        [Fact]
        public void CrossingCylindersAreTracedOnBothSurfaces()
        {
            CylindricalSurface c1 = new CylindricalSurface(GeoPoint.Origin, 2.0, GeoVector.XAxis, GeoVector.ZAxis);
            // c2 (radius 1, along x) passes through c1 (radius 2). They meet where x = ±√(4 − y²)
            // with |y| ≤ 1, so |x| stays between √3 and 2, inside the v range -3..3 of FullTurn.
            CylindricalSurface c2 = new CylindricalSurface(GeoPoint.Origin, 1.0, GeoVector.YAxis, GeoVector.XAxis);
            ICurve[] curves = c1.Intersect(FullTurn, c2, FullTurn);
            Assert.Equal(2, curves.Length); // one closed loop on each side
            foreach (ICurve c in curves)
            {
                Assert.True((c.StartPoint | c.EndPoint) < 1e-6);
                AssertOnBoth(c, c1, c2, 1e-7);
            }
        }

        [Fact]
        public void ParallelCylindersMeetInTwoLines()
        {
            CylindricalSurface c1 = new CylindricalSurface(GeoPoint.Origin, 2.0, GeoVector.XAxis, GeoVector.ZAxis);
            // Both cylinders have radius 2 and axes 3 apart, so their circles cross at x = 1.5, y
            // = ±√(4 − 2.25) ≈ ±1.32, and the intersection is two lines parallel to the axes.
            CylindricalSurface c2 = new CylindricalSurface(new GeoPoint(3, 0, 0), 2.0, GeoVector.XAxis, GeoVector.ZAxis);
            ICurve[] curves = c1.Intersect(FullTurn, c2, FullTurn);
            Assert.Equal(2, curves.Length);
            foreach (ICurve c in curves) AssertOnBoth(c, c1, c2, 1e-9);
        }

        [Fact]
        public void NurbsSurfaceCutByPlaneLiesOnBoth()
        {
            GeoPoint[,] grid = new GeoPoint[5, 5];
            // The control points range from 0 up to about 0.41 and below 0, so the plane z = 0.1
            // crosses the net and at least one curve is expected.
            for (int i = 0; i < 5; ++i) for (int j = 0; j < 5; ++j) grid[i, j] = new GeoPoint(i, j, 0.5 * Math.Sin(i) * Math.Sin(j));
            NurbsSurface nurbs = new NurbsSurface(grid, 3, 3, false, false);
            nurbs.GetNaturalBounds(out double umin, out double umax, out double vmin, out double vmax);
            BoundingRect nb = new BoundingRect(umin, vmin, umax, vmax);
            PlaneSurface pl = new PlaneSurface(new Plane(new GeoPoint(0, 0, 0.1), GeoVector.ZAxis));
            IDualSurfaceCurve[] res = nurbs.GetDualSurfaceCurves(nb, pl, BoundingRect.EmptyBoundingRect, new List<GeoPoint>(), null);
            Assert.NotEmpty(res);
            foreach (IDualSurfaceCurve d in res)
            {
                AssertOnBoth(d.Curve3D, nurbs, pl, 1e-7);
                // The 2D curve and the 3D curve are evaluated at the same parameter 0.5, which
                // checks that their parameterizations match, not only their point sets.
                GeoPoint2D uv = d.Curve2D1.PointAt(0.5);
                Assert.True((nurbs.PointAt(uv) | d.Curve3D.PointAt(0.5)) < 1e-7);
            }
        }

        [Fact]
        public void CurveAcrossTheSeamMapsToAContinuous2DCurve()
        {
            CylindricalSurface cyl = new CylindricalSurface(GeoPoint.Origin, 2.0, GeoVector.XAxis, GeoVector.ZAxis);
            // The uv segment runs from u = 2π − 0.3 to 2π + 0.3 and crosses the seam halfway.
            // There v = 0.5 gives the 3D point (2, 0, 0.5) checked below.
            Line2D uvLine = new Line2D(new GeoPoint2D(2 * Math.PI - 0.3, 0.0), new GeoPoint2D(2 * Math.PI + 0.3, 1.0));
            ICurve c3d = cyl.Make3dCurve(uvLine);
            Assert.True((c3d.PointAt(0.5) | new GeoPoint(2, 0, 0.5)) < 1e-9);
            // The bounds u 5..7 contain both ends (about 5.98 and 6.58). The projection must
            // therefore report u past 2π instead of wrapping back near 0, and the 11 samples catch
            // any such jump.
            cyl.SetBounds(new BoundingRect(5.0, -1.0, 7.0, 2.0));
            ICurve2D back = cyl.GetProjectedCurve(c3d, Precision.eps);
            for (int i = 0; i <= 10; ++i)
            {
                GeoPoint2D uv = back.PointAt(i / 10.0);
                Assert.True((uv | uvLine.PointAt(i / 10.0)) < 1e-7, "jump at " + i);
            }
        }

        [Fact]
        public void SilhouetteOfACylinderSeenFromTheSideIsTwoAxisLines()
        {
            CylindricalSurface cyl = new CylindricalSurface(GeoPoint.Origin, 2.0, GeoVector.XAxis, GeoVector.ZAxis);
            // Viewed along x, the normal is perpendicular to the view where y = ±2. This gives two
            // straight uv curves spanning the whole v range 0..5.
            ICurve2D[] tangent = cyl.GetTangentCurves(GeoVector.XAxis, 0.0, 2.0 * Math.PI, 0.0, 5.0);
            Assert.Equal(2, tangent.Length);
            foreach (ICurve2D c in tangent)
            {
                Assert.Equal(5.0, Math.Abs(c.EndPoint.y - c.StartPoint.y), 9);
                for (int i = 0; i <= 4; ++i)
                {
                    GeoPoint2D uv = c.PointAt(i / 4.0);
                    Assert.True(Math.Abs(cyl.GetNormal(uv).Normalized * GeoVector.XAxis) < 1e-9);
                }
            }
        }
    }
}
