/*
 * Exercises the three-dimensional curves through their shared ICurve members: PointAt and
 * PositionOf, CloneModified, Split and Trim, and projection into a plane. It also covers plane and
 * curve intersection, joining arcs, chaining connected curves of a model into a path, a
 * surface–surface intersection curve, snapping to an arc and the section properties of a closed
 * polyline. EachKind returns new instances of a line, an elliptic arc, a spline, a polyline and a
 * path on every call, so the looping tests check each kind the same way. Arc builds circular arcs
 * in the plane through a center with normal z.
 */
using System.Collections.Generic;
using RalveLin;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using Path = RalveLin.GeoObject.Path;

namespace RalveLin.Tests
{
    public class CurvesTests
    {
        private static Ellipse Arc(GeoPoint center, double radius, double start, double sweep)
        {
            Ellipse e = Ellipse.Construct();
            e.SetArcPlaneCenterRadiusAngles(new Plane(center, GeoVector.ZAxis), center, radius, start, sweep);
            return e;
        }

        private static ICurve[] EachKind()
        {
            BSpline spline = BSpline.Construct();
            spline.ThroughPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(1, 2, 0), new GeoPoint(3, 1, 1), new GeoPoint(4, 3, 2) }, 3, false);
            Ellipse ellipse = Ellipse.Construct();
            ellipse.SetEllipseArcCenterAxis(new GeoPoint(1, 1, 1), new GeoVector(3, 0, 0), new GeoVector(0, 1, 1), 0.3, 2.0);
            Path path = Path.Construct();
            // The half circle about (2,1) starting at -π/2 begins at (2,0), where the line ends,
            // and ends at (2,2).
            path.Set(new ICurve[] { Line.MakeLine(new GeoPoint(0, 0, 0), new GeoPoint(2, 0, 0)), Arc(new GeoPoint(2, 1, 0), 1.0, -Math.PI / 2, Math.PI) });
            return new ICurve[]
            {
                Line.MakeLine(new GeoPoint(1, 2, 3), new GeoPoint(4, -1, 5)),
                ellipse,
                spline,
                Polyline.FromPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(1, 0, 0), new GeoPoint(1, 1, 1) }, false),
                path,
            };
        }

        [Fact]
        public void PointAtAndPositionOfRoundTripForEachCurveKind()
        {
            foreach (ICurve c in EachKind())
            {
                foreach (double t in new[] { 0.0, 0.37, 0.81, 1.0 })
                {
                    // PositionOf must invert PointAt at both ends and inside, within 1e-7.
                    Assert.True(Math.Abs(c.PositionOf(c.PointAt(t)) - t) < 1e-7, c.GetType().Name + " at " + t);
                }
            }
        }

        [Fact]
        public void ModOpMovesEveryPointOfEachCurveKind()
        {
            // m combines a rotation of 0.7 rad about (1,1,0) with a translation by (1,2,3). Each
            // clone must equal its original with m applied, compared at five parameters.
            ModOp m = ModOp.Translate(1, 2, 3) * ModOp.Rotate(new GeoVector(1, 1, 0), new SweepAngle(0.7));
            foreach (ICurve c in EachKind())
            {
                ICurve moved = c.CloneModified(m);
                for (int i = 0; i <= 4; ++i) Assert.True((moved.PointAt(i / 4.0) | (m * c.PointAt(i / 4.0))) < 1e-9, c.GetType().Name);
            }
        }

        [Fact]
        public void CircleMeetsPlaneTwiceOnceWhenTouchingAndNotWhenApart()
        {
            Ellipse circle = Arc(GeoPoint.Origin, 2.0, 0.0, 2 * Math.PI);
            // The circle has radius 2 in the xy plane: x = 1 cuts it at (1, ±√3, 0), x = 2 touches
            // it at (2,0,0) and x = 3 misses it.
            GeoPoint[] two = circle.PlaneIntersection(new Plane(new GeoPoint(1, 0, 0), GeoVector.XAxis));
            Assert.Equal(2, two.Length);
            foreach (GeoPoint p in two) Assert.Equal(1.0, p.x, 9);
            Assert.Single(circle.PlaneIntersection(new Plane(new GeoPoint(2, 0, 0), GeoVector.XAxis)));
            Assert.Empty(circle.GetPlaneIntersection(new Plane(new GeoPoint(3, 0, 0), GeoVector.XAxis)));
        }

        [Fact]
        public void CurvesInSpaceIntersectOnlyWhereTheyMeet()
        {
            Line l1 = Line.MakeLine(new GeoPoint(0, 0, 0), new GeoPoint(2, 2, 2));
            BSpline spline = BSpline.Construct();
            spline.ThroughPoints(new[] { new GeoPoint(0, 2, 0), new GeoPoint(1, 1, 1), new GeoPoint(2, 1, 3), new GeoPoint(3, 0, 2) }, 3, false);
            // (1,1,1) is the middle of the segment from the origin to (2,2,2), hence parameter
            // 0.5, and also a point the spline is built through.
            Assert.Equal(1, Curves.Intersect(l1, spline, out double[] on1, out double[] on2, out GeoPoint[] pts));
            Assert.True((pts[0] | new GeoPoint(1, 1, 1)) < 1e-7);
            Assert.Equal(0.5, on1[0], 7);
            // The same segment lifted by 5 in z meets the spline nowhere.
            Line apart = Line.MakeLine(new GeoPoint(0, 0, 5), new GeoPoint(2, 2, 7));
            Assert.Equal(0, Curves.Intersect(apart, spline, out _, out _, out _));
        }

        [Fact]
        public void SplitAndTrimKeepTheLength()
        {
            Ellipse arc = Arc(GeoPoint.Origin, 3.0, 0.0, Math.PI);
            // The half circle of radius 3 has length 3π, and the first piece split at 0.25 is a
            // quarter of it, 0.75π.
            ICurve[] parts = arc.Split(0.25);
            Assert.Equal(2, parts.Length);
            Assert.Equal(arc.Length, parts[0].Length + parts[1].Length, 9);
            Assert.Equal(0.75 * Math.PI, parts[0].Length, 9);
            // The trim works on a clone so arc keeps its length; keeping 0.5..1 leaves half, 1.5π.
            ICurve trimmed = ((ICurve)arc).Clone();
            trimmed.Trim(0.5, 1.0);
            Assert.Equal(1.5 * Math.PI, trimmed.Length, 9);
        }

        [Fact]
        public void PeriodicSplineSplitsIntoPiecesOnTheSameCurve()
        {
            BSpline closed = BSpline.Construct();
            // The closed spline has degree 2, four poles, nine evenly spaced knots each paired
            // with a 1, and the parameter range 0 to 4.
            Assert.True(closed.SetData(2, new[] { new GeoPoint(0, 0, 0), new GeoPoint(2, 0, 0), new GeoPoint(2, 2, 1), new GeoPoint(0, 2, 0) }, null,
                new double[] { -2, -1, 0, 1, 2, 3, 4, 5, 6 }, new[] { 1, 1, 1, 1, 1, 1, 1, 1, 1 }, true, 0.0, 4.0));
            ICurve[] parts = closed.Split(0.4);
            Assert.Equal(2, parts.Length);
            for (int i = 0; i <= 4; ++i)
            {
                // Each piece runs 0..1 on its own: the first covers 0..0.4 of the closed curve,
                // the second 0.4..1.
                Assert.True((parts[0].PointAt(i / 4.0) | closed.PointAt(0.4 * i / 4.0)) < 1e-9);
                Assert.True((parts[1].PointAt(i / 4.0) | closed.PointAt(0.4 + 0.6 * i / 4.0)) < 1e-9);
            }
        }

        [Fact]
        public void ProjectionIntoAPlaneMatchesTheProjectedPoints()
        {
            Plane plane = new Plane(new GeoPoint(0, 0, -1), new GeoVector(1, 0, 0.5), GeoVector.YAxis);
            foreach (ICurve c in EachKind())
            {
                ICurve2D c2d = c.GetProjectedCurve(plane);
                // The projected curve keeps the parameterization: its PointAt(t) equals the
                // projection of the 3D PointAt(t) in the tilted plane.
                for (int i = 0; i <= 4; ++i) Assert.True((c2d.PointAt(i / 4.0) | plane.Project(c.PointAt(i / 4.0))) < 1e-6, c.GetType().Name);
            }
            // a circle seen edge-on becomes a segment of the plane
            ICurve2D edgeOn = Arc(GeoPoint.Origin, 2.0, 0.0, Math.PI).GetProjectedCurve(new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.ZAxis));
            // Seen in the xz plane the semicircle loses its y, so its middle (0,2,0) goes to (0,0)
            // and its start (2,0,0) to (2,0).
            Assert.True((edgeOn.PointAt(0.5) | new GeoPoint2D(0, 0)) < 1e-6 && (edgeOn.StartPoint | new GeoPoint2D(2, 0)) < 1e-9);
        }

        [Fact]
        public void PathFromModelChainsTheConnectedCurves()
        {
            Model model = new Model();
            Line first = Line.MakeLine(new GeoPoint(0, 0, 0), new GeoPoint(1, 0, 0));
            model.Add(first);
            model.Add(Line.MakeLine(new GeoPoint(1, 1, 0), new GeoPoint(1, 0, 0))); // reversed neighbour
            model.Add(Line.MakeLine(new GeoPoint(-1, 0, 0), new GeoPoint(0, 0, 0)));
            model.Add(Line.MakeLine(new GeoPoint(5, 5, 5), new GeoPoint(6, 5, 5))); // not connected
            // Chaining from first grows at both ends: the line from (-1,0) joins before it, and
            // the line from (1,1) to (1,0), turned around, joins after it. The line at (5,5,5)
            // touches none. Three unit lines give length 3 from (-1,0,0) to (1,1,0).
            Path path = Path.CreateFromModel(first, model, true, go => go is ICurve);
            Assert.Equal(3, path.Curves.Length);
            Assert.True((path.StartPoint | new GeoPoint(-1, 0, 0)) < 1e-12 && (path.EndPoint | new GeoPoint(1, 1, 0)) < 1e-12);
            Assert.Equal(3.0, path.Length, 9);
        }

        [Fact]
        public void ArcsOfOneCircleCombineButOthersNot()
        {
            // Both arcs have radius 2 and b starts where a ends, so the join sweeps 1.5 rad,
            // length 3. An equal arc in the plane z = 1 lies on another circle and gives null.
            Ellipse a = Arc(GeoPoint.Origin, 2.0, 0.0, 1.0), b = Arc(GeoPoint.Origin, 2.0, 1.0, 0.5);
            Ellipse joined = Assert.IsType<Ellipse>(Curves.Combine(a, b, 1e-9));
            Assert.Equal(1.5 * 2.0, joined.Length, 9);
            Assert.True((joined.StartPoint | a.StartPoint) < 1e-9 && (joined.EndPoint | b.EndPoint) < 1e-9);
            Assert.Null(Curves.Combine(a, Arc(new GeoPoint(0, 0, 1), 2.0, 1.0, 0.5), 1e-9));
        }

        [Fact]
        public void IntersectionCurveOfTwoSurfacesFollowsBoth()
        {
            SphericalSurface sph = new SphericalSurface(GeoPoint.Origin, 3 * GeoVector.XAxis, 3 * GeoVector.YAxis, 3 * GeoVector.ZAxis);
            CylindricalSurface cyl = new CylindricalSurface(new GeoPoint(1, 0, 0), 1.0, GeoVector.XAxis, GeoVector.ZAxis);
            BoundingRect onCyl = new BoundingRect(0, 0, 2 * Math.PI, 3);
            IDualSurfaceCurve[] res = cyl.GetDualSurfaceCurves(onCyl, sph, new BoundingRect(0, 0, 2 * Math.PI, Math.PI / 2), new List<GeoPoint>(), null);
            // One closed curve is expected. Each sample must lie 3 from the origin,
            // CurveOnSurface1 mapped through the cylinder must give the same point, and PositionOf
            // must recover t.
            InterpolatedDualSurfaceCurve c = Assert.IsType<InterpolatedDualSurfaceCurve>(Assert.Single(res));
            Assert.True((c.StartPoint | c.EndPoint) < 1e-6);
            foreach (double t in new[] { 0.13, 0.5, 0.77 })
            {
                GeoPoint p = c.PointAt(t);
                Assert.Equal(3.0, p | GeoPoint.Origin, 7);
                Assert.True((cyl.PointAt(c.CurveOnSurface1.PointAt(t)) | p) < 1e-7);
                Assert.Equal(c.PositionOf(p), t, 4);
            }
            ICurve[] halves = c.Split(0.5);
            Assert.Equal(c.Length, halves[0].Length + halves[1].Length, 6);
        }

        [Fact]
        public void SnapFindsCenterEndAndFootOfAnArc()
        {
            Projection projection = new Projection(Projection.StandardProjection.FromTop);
            projection.SetPlacement(10.0, 0.0, 100.0); // window = (10·x, 100 - 10·y)
            Ellipse arc = Arc(new GeoPoint(5, 5, 0), 3.0, 0.0, Math.PI);
            SnapPointFinder spf = new SnapPointFinder();
            // The arc's center (5,5) maps to window point (50,50), where the cursor is.
            spf.Init(new System.Drawing.Point(50, 50), projection, SnapPointFinder.SnapModes.CENTER, 5);
            arc.FindSnapPoint(spf);
            Assert.Equal(SnapPointFinder.DidSnapModes.DidSnapCenter, spf.DidSnap);
            Assert.True((spf.SnapPoint | new GeoPoint(5, 5, 0)) < 1e-9);
            // near the end an end point beats the point on the curve
            spf.Init(new System.Drawing.Point(79, 49), projection, SnapPointFinder.SnapModes.SNAP_POINT | SnapPointFinder.SnapModes.ON_LINE, 5);
            // The arc starts at (8,5), window (80,50), one step off the cursor in each direction.
            arc.FindSnapPoint(spf);
            Assert.Equal(SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint, spf.DidSnap);
            Assert.True((spf.SnapPoint | new GeoPoint(8, 5, 0)) < 1e-9);
            // the foot of the perpendicular from the base point
            spf.Init(new System.Drawing.Point(50, 21), projection, SnapPointFinder.SnapModes.OR_POINT, 5);
            // From (5,20), outside the circle, the foot lies on the line to the center at radius
            // 3: (5,8), the top of the half circle, window (50,20).
            spf.BasePoint = new GeoPoint(5, 20, 0);
            spf.BasePointValid = true;
            arc.FindSnapPoint(spf);
            Assert.Equal(SnapPointFinder.DidSnapModes.DidSnapToDropPoint, spf.DidSnap);
            Assert.True((spf.SnapPoint | new GeoPoint(5, 8, 0)) < 1e-7);
        }

        [Fact]
        public void SectionMomentsOfAnLShapedPolylineInItsPlaneAreAboutTheXAndYDirections()
        {
            // The L is a 60 by 20 leg plus a 20 by 30 leg on top: area 1200 + 600 = 1800, centroid
            // (23.33, 18.33).
            Polyline l = Polyline.FromPoints(new[] { new GeoPoint(0, 0, 0), new GeoPoint(60, 0, 0), new GeoPoint(60, 20, 0), new GeoPoint(20, 20, 0), new GeoPoint(20, 50, 0), new GeoPoint(0, 50, 0) }, true);

            // measure.geometry takes the moments in the curve's own plane, as here
            double[] section = RalveLin.Actions.AutomationDirectEditing.SectionProperties(l, l.GetPlane());

            Assert.Equal(1800, section[0], 6);
            // About the centroid parallel to x, 940000 − 1800·18.33² = 335000. Parallel to y,
            // 1520000 − 1800·23.33² = 540000. In each case the moment about the origin's axis is
            // shifted by the parallel axis rule.
            Assert.Equal(335000, section[4], 3);
            Assert.Equal(540000, section[5], 3);
        }
    }
}
