/*
 * Unrolls and builds a sheet-metal loft whose surface is ruled between a bottom circle at the
 * origin and a top circle raised by Height and shifted by OffsetX and OffsetY, with a seam gap
 * removed. Derivative, RK4 and Advance integrate where the bottom edge and its ruling land in the
 * flat; ArcBoundary samples that into cubic B-splines, and Build either extrudes that outline or
 * forms the bent solid, then applies the placement.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal
{
    /// <summary>
    /// Developable rolling for convex smooth loft kinds. The flat pattern integrates the developable involute
    /// of the ruled surface between the bottom and the offset top circle.
    /// </summary>
    public static class SheetMetalSmoothLoft
    {
        /// <summary>Shape tolerance for spline fitting.</summary>
        public const double CurveTolerance = 1e-5;
        internal static void Validate(SheetMetalRollData d)
        {
            // The seam gap must be positive and narrower than the smaller radius, which keeps the
            // Asin argument in Start and End below 0.5.
            if (d.LoftKind != SheetMetalLoftKinds.ConvexSmooth || !double.IsFinite(d.OffsetX) || !double.IsFinite(d.OffsetY) || !double.IsFinite(d.SeamGap) || d.SeamGap <= 1e-6 || d.SeamGap >= Math.Min(d.BottomRadius, d.TopRadius)) throw SheetMetalLoft.Invalid();
        }
        /// <summary>
        /// The gap is a chord of the smaller circle, so each side loses asin(gap / 2r): gap 2 on
        /// radius 50 trims about 0.02 rad, leaving a sweep near 2π − 0.04.
        /// </summary>
        internal static double Start(SheetMetalRollData d) => d.SeamRadians + Math.Asin(d.SeamGap / (2 * Math.Min(d.BottomRadius, d.TopRadius)));
        internal static double End(SheetMetalRollData d) => d.SeamRadians + 2 * Math.PI - Math.Asin(d.SeamGap / (2 * Math.Min(d.BottomRadius, d.TopRadius)));
        /// <summary>
        /// Limit for the inward offset k·thickness: smaller radius times h² / (h² + off²), off
        /// being radius change plus horizontal shift. Radius 50, height 100 gives 50 when coaxial
        /// and 25 when off is 100.
        /// </summary>
        internal static double RadiusBound(SheetMetalRollData d)
        {
            if (d.LoftKind >= SheetMetalLoftKinds.ConvexSmoothRoundedSeam) return SheetMetalRoundedLoft.RadiusBound(d);
            double off = Math.Abs(d.TopRadius - d.BottomRadius) + Math.Sqrt(d.OffsetX * d.OffsetX + d.OffsetY * d.OffsetY), s = Math.Min(d.BottomRadius, d.TopRadius);
            double h2 = d.Height * d.Height; return s * h2 / (h2 + off * off);
        }
        private static GeoVector Generator(SheetMetalRollData d, double u) => new(d.OffsetX + (d.TopRadius - d.BottomRadius) * Math.Cos(u), d.OffsetY + (d.TopRadius - d.BottomRadius) * Math.Sin(u), d.Height);
        // Developability equations integrated as a coupled ODE in the flat position and rotation.
        private static double[] Derivative(SheetMetalRollData d, double u, double[] state)
        {
            // State is the flat x, y of the bottom edge and the ruling angle p, the ruling
            // pointing along (sin p, cos p). v is the bottom edge's speed along the unit ruling
            // and ds its speed across it; the flat velocity is (ds, v) turned clockwise by p. A
            // coaxial cylinder has v = 0, ds = BottomRadius and no turning, so x grows as
            // BottomRadius·u.
            var g = Generator(d, u); double q = g.Length;
            double v = d.BottomRadius * (-d.OffsetX * Math.Sin(u) + d.OffsetY * Math.Cos(u)) / q;
            double ds = Math.Sqrt(Math.Max(0d, d.BottomRadius * d.BottomRadius - v * v)), p = state[2];
            return new[] { ds * Math.Cos(p) + v * Math.Sin(p), -ds * Math.Sin(p) + v * Math.Cos(p), (d.TopRadius - d.BottomRadius) * ds / (d.BottomRadius * q) };
        }
        private static double[] RK4(SheetMetalRollData d, double u, double[] y, double h)
        {
            var k1 = Derivative(d, u, y); var k2 = Derivative(d, u + h / 2, Sum(y, k1, h / 2)); var k3 = Derivative(d, u + h / 2, Sum(y, k2, h / 2)); var k4 = Derivative(d, u + h, Sum(y, k3, h));
            return Enumerable.Range(0, 3).Select(i => y[i] + h * (k1[i] + 2 * k2[i] + 2 * k3[i] + k4[i]) / 6).ToArray();
        }
        private static double[] Advance(SheetMetalRollData d, double u, double[] y, double h, int depth = 0)
        {
            // Step doubling: one h step against two h/2 steps, with rotation error scaled to a
            // length by the largest of height and radii. Below 1e-10·max(1, h) the result is
            // Richardson-extrapolated by (split − whole)/15 for fourth order; otherwise each half
            // recurses, failing after 20 levels.
            var whole = RK4(d, u, y, h); var half = RK4(d, u, y, h / 2); var split = RK4(d, u + h / 2, half, h / 2);
            if (Enumerable.Range(0, 3).Max(i => Math.Abs(whole[i] - split[i]) * (i == 2 ? Math.Max(d.Height, Math.Max(d.BottomRadius, d.TopRadius)) : 1)) < 1e-10 * Math.Max(1, h)) return Enumerable.Range(0, 3).Select(i => split[i] + (split[i] - whole[i]) / 15).ToArray();
            if (depth >= 20) throw SheetMetalLoft.Invalid(); return Advance(d, u + h / 2, Advance(d, u, y, h / 2, depth + 1), h / 2, depth + 1);
        }
        private static GeoPoint Point(SheetMetalRollData d, double u, double[] y, bool top)
        { double r = top ? Generator(d, u).Length : 0; return new GeoPoint(y[0] + r * Math.Sin(y[2]), y[1] + r * Math.Cos(y[2]), 0); }
        /// <summary>
        /// Flat velocity of the bottom edge, scaled by TopRadius / BottomRadius for the top edge,
        /// used as tangents per unit of u.
        /// </summary>
        private static GeoVector Tangent(SheetMetalRollData d, double u, double[] y, bool top)
        { var whole = Derivative(d, u, y); double r = top ? d.TopRadius / d.BottomRadius : 1; return r * new GeoVector(whole[0], whole[1], 0); }
        internal static ICurve[] FlatBoundary(SheetMetalRollData d) => ArcBoundary(d, Start(d), End(d));
        // Closed boundary of the developed bottom and top edges. The cubic pieces adaptively follow the involute.
        internal static ICurve[] ArcBoundary(SheetMetalRollData d, double start, double end, bool analytic = true)
        {
            double offset = d.TopRadius - d.BottomRadius;
            // Coaxial case: a cylinder unrolls to a rectangle, a cone to an annular sector.
            if (analytic && Math.Abs(d.OffsetX) + Math.Abs(d.OffsetY) < 1e-12)
            {
                if (Math.Abs(offset) < 1e-12)
                {
                    double flatCylinderLength = (end - start) * d.BottomRadius; var cylinderPoints = new[] { GeoPoint.Origin, new GeoPoint(flatCylinderLength, 0, 0), new GeoPoint(flatCylinderLength, d.Height, 0), new GeoPoint(0, d.Height, 0) };
                    return Enumerable.Range(0, 4).Select(i => (ICurve)Line.TwoPoints(cylinderPoints[i], cylinderPoints[(i + 1) % 4])).ToArray();
                }
                // Arc radii are edge radius times slant / |radius change|, the distance to the
                // apex. Bottom 30, top 60, height 40: slant 50, radii 50 and 100, and a full sweep
                // gives 1.2π, so the outer arc length 120π matches the top circumference.
                double slant = Math.Sqrt(offset * offset + d.Height * d.Height);
                // The sector angle is the sweep times the ratio of radius change to slant length.
                double flatSectorAngle = (end - start) * Math.Abs(offset) / slant;
                var outerArc = Ellipse.Construct(); outerArc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, Math.Max(d.BottomRadius, d.TopRadius) * slant / Math.Abs(offset), 0, flatSectorAngle);
                var innerArc = Ellipse.Construct(); innerArc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, Math.Min(d.BottomRadius, d.TopRadius) * slant / Math.Abs(offset), flatSectorAngle, -flatSectorAngle);
                return new ICurve[] { outerArc, Line.TwoPoints(outerArc.EndPoint, innerArc.StartPoint), innerArc, Line.TwoPoints(innerArc.EndPoint, outerArc.StartPoint) };
            }
            // Samples start from the zero state, bottom at the origin with the ruling along +y.
            // Subdivide handles the left half first, so states[^1] is the left half's end when the
            // right half begins.
            var parameters = new List<double> { start }; var states = new List<double[]> { new double[3] }; Subdivide(start, states[0], end - start, 0); ICurve Make(bool top)
            {
                var points = new List<GeoPoint> { Point(d, start, states[0], top) };
                for (int i = 1; i < parameters.Count; i++)
                {
                    var last = parameters[i - 1]; var next = parameters[i]; double length = next - last;
                    // Inner control points lie a third of the span along the end tangents, turning
                    // each span into one Bézier piece.
                    points.Add(Point(d, last, states[i - 1], top) + length / 3 * Tangent(d, last, states[i - 1], top));
                    points.Add(Point(d, next, states[i], top) - length / 3 * Tangent(d, next, states[i], top)); points.Add(Point(d, next, states[i], top));
                }
                var curve = BSpline.Construct(); if (!curve.SetData(3, points.ToArray(), null, parameters.ToArray(), Enumerable.Range(0, parameters.Count).Select(i => i == 0 || i == parameters.Count - 1 ? 4 : 3).ToArray(), false)) throw SheetMetalLoft.Invalid(); return curve;
            }
            void Subdivide(double u, double[] y, double h, int depth)
            {
                // A span passes only if at most π/16 wide and, for both edges, the cubic at t =
                // 1/8 … 7/8 stays within CurveTolerance / 2 of points integrated from u. A full
                // sweep thus needs at least 32 spans; failures halve, up to 18 levels or 16384
                // samples.
                var end = Advance(d, u, y, h); bool accepted = h <= Math.PI / 16;
                foreach (bool top in new[] { false, true })
                {
                    var a = Point(d, u, y, top); var b = Point(d, u + h, end, top);
                    var c1 = a + h / 3 * Tangent(d, u, y, top); var c2 = b - h / 3 * Tangent(d, u + h, end, top);
                    for (int i = 1; i < 8 && accepted; i++)
                    {
                        double t = i / 8.0, s = 1 - t;
                        var bezier = new GeoPoint(s * s * s * a.x + 3 * s * s * t * c1.x + 3 * s * t * t * c2.x + t * t * t * b.x, s * s * s * a.y + 3 * s * s * t * c1.y + 3 * s * t * t * c2.y + t * t * t * b.y, 0);
                        accepted = bezier.Distance(Point(d, u + h * t, Advance(d, u, y, h * t), top)) <= CurveTolerance / 2;
                    }
                }
                if (accepted) { parameters.Add(u + h); states.Add(end); return; }
                if (depth >= 18 || parameters.Count > 16384) throw SheetMetalLoft.Invalid(); Subdivide(u, y, h / 2, depth + 1); Subdivide(u + h / 2, states[^1], h / 2, depth + 1);
            }
            // Reversing the top edge lets bottom, connector, top and connector chain into one
            // closed loop.
            var bottomCurve = Make(false); var topCurve = Make(true); topCurve.Reverse();
            return new ICurve[] { bottomCurve, Line.TwoPoints(bottomCurve.EndPoint, topCurve.StartPoint), topCurve, Line.TwoPoints(topCurve.EndPoint, bottomCurve.StartPoint) };
        }
        internal static Solid Build(SheetMetalPart part, bool flat)
        {
            // The neutral surface lies k·thickness from the inner side, and that inward distance
            // must stay below RadiusBound.
            var d = part.Roll; d.Validate(); double thickness = part.Rules.Thickness, k = part.Rules.KFactor;
            if (k * thickness >= RadiusBound(d) - 1e-6) throw SheetMetalLoft.Invalid(); Solid result;
            if (flat)
            {
                var profile = Path.Construct(); profile.Set(FlatBoundary(d)); result = (Solid)Make3D.MakePrism(profile, -thickness * GeoVector.ZAxis, null, false);
            }
            else if (Math.Abs(d.OffsetX) + Math.Abs(d.OffsetY) < 1e-12)
            {
                // The coaxial section is a quadrilateral around the slanted neutral line with unit
                // normal (cos, −sin): inner corners k·thickness against it, outer (1 −
                // k)·thickness along it. It is revolved by the sweep, then rotated by Start.
                double slope = d.TopRadius - d.BottomRadius, slant = Math.Sqrt(slope * slope + d.Height * d.Height); double cos = d.Height / slant, sin = slope / slant;
                var section = new[] { new GeoPoint(d.BottomRadius - k * thickness * cos, 0, k * thickness * sin), new GeoPoint(d.TopRadius - k * thickness * cos, 0, d.Height + k * thickness * sin), new GeoPoint(d.TopRadius + (1 - k) * thickness * cos, 0, d.Height - (1 - k) * thickness * sin), new GeoPoint(d.BottomRadius + (1 - k) * thickness * cos, 0, -(1 - k) * thickness * sin) };
                var path = Path.Construct(); path.Set(Enumerable.Range(0, 4).Select(i => (ICurve)Line.TwoPoints(section[i], section[(i + 1) % 4])).ToArray()); result = (Solid)Make3D.MakeRevolution(path, GeoPoint.Origin, GeoVector.ZAxis, End(d) - Start(d), null);
                result.Modify(ModOp.Rotate(GeoVector.ZAxis, Start(d)));
            }
            else
            {
                double start = Start(d), sweep = End(d) - start;
                var bottom = Ellipse.Construct(); bottom.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, GeoPoint.Origin, d.BottomRadius, start, sweep);
                var top = Ellipse.Construct(); top.SetArcPlaneCenterRadiusAngles(Plane.XYPlane, new GeoPoint(d.OffsetX, d.OffsetY, d.Height), d.TopRadius, start, sweep);
                var neutral = new RuledSurface(bottom, top); var domain = new BoundingRect(0, 0, 1, 1);
                var inner = new OffsetSurface(neutral.Clone(), -k * thickness, domain);
                var outer = new OffsetSurface(neutral.Clone(), (1 - k) * thickness, domain);
                var faces = new List<Face> { Face.MakeFace(inner, domain), Face.MakeFace(outer, domain) };
                // Faces at v = 0 and 1 close the bottom and top rims; planar faces at u = 0 and 1
                // close the seam ends.
                foreach (double v in new[] { 0.0, 1.0 }) faces.Add(Face.MakeFace(new RuledSurface(inner.FixedV(v, 0, 1), outer.FixedV(v, 0, 1)), domain));
                foreach (double u in new[] { 0.0, 1.0 })
                {
                    var p0 = inner.PointAt(new GeoPoint2D(u, 0)); var p1 = inner.PointAt(new GeoPoint2D(u, 1)); var p2 = outer.PointAt(new GeoPoint2D(u, 1)); var p3 = outer.PointAt(new GeoPoint2D(u, 0));
                    faces.Add(Face.MakeFace(new PlaneSurface(new Plane(p0, p1, p2)), new ICurve[] { Line.TwoPoints(p0, p1), Line.TwoPoints(p1, p2), Line.TwoPoints(p2, p3), Line.TwoPoints(p3, p0) }));
                }
                // Sewing must give one shell with no open edges; it is flipped if the
                // largest-offset face's normal at the parameter center opposes the neutral normal.
                var shells = Make3D.SewFaces(faces.ToArray(), 1e-6, true); if (shells == null || shells.Length != 1 || shells[0].OpenEdges.Length != 0) throw SheetMetalLoft.Invalid(); shells[0].AssertOutwardOrientation();
                var outerFace = shells[0].Faces.Select(f => f.Surface).OfType<OffsetSurface>().OrderByDescending(s => s.Offset).First();
                var center = new GeoPoint2D(.5, .5); if (outerFace.GetNormal(center) * neutral.GetNormal(center) < 0) shells[0].ReverseOrientation();
                result = Solid.Construct(); result.SetShell(shells[0]);
            }
            SheetMetalOperations.ValidateSolid(result); result.Modify(d.Placement); return result;
        }
        private static double[] Sum(double[] y, double[] k, double a) => Enumerable.Range(0, 3).Select(i => y[i] + a * k[i]).ToArray();
    }
}
