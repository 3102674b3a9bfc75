/*
 * Builds a trimmed face that closes an open end where a sphere of the given radius, rolling on a
 * cylindrical face, meets a second face. TryCreate offsets the cylinder by the radius toward the
 * starting centre. It finds where the centre path, held at the radius from the pole, reaches the
 * edge shared with the second face, and builds a corner surface along that path. It then solves,
 * station by station, the curve where the corner surface meets the second face, trims the surface
 * by it, and returns the face with three of its edges. SphereCylinderPCurve supplies that centre
 * path in the offset surface's parameters.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    internal static class RollingBallOpenEndCap
    {
        /// <summary>
        /// Reports failure by returning false with reason set: every check below throws, and the
        /// catch turns the message into reason and clears the face and edge outputs.
        /// </summary>
        internal static bool TryCreate(Face common, Face terminal, GeoPoint pole, GeoPoint startCenter,
            double radius, out Face result, out Edge commonEdge, out Edge terminalEdge, out Edge sectionEdge,
            out GeoPoint endContact, out string reason)
        {
            result = null; commonEdge = terminalEdge = sectionEdge = null; endContact = GeoPoint.Origin; reason = null;
            if (common.Surface is not CylindricalSurface) return false;
            try
            {
                bool IsCommon(Edge e) => e.OtherFace(common) == terminal && e.Curve3D is not null;
                // Signed distance of p from the terminal surface, measured along the unit normal
                // at its projected foot point; zero means p lies on that surface.
                double residual(GeoPoint p) { GeoPoint2D q = terminal.Surface.PositionOf(p); return (p - terminal.Surface.PointAt(q)) * terminal.Surface.GetNormal(q).Normalized; }
            var startUv = common.Surface.PositionOf(startCenter);
            // The sign tells on which side of the cylinder the start centre lies, so the offset by
            // radius goes to that side.
            double sign = common.Surface.GetNormal(startUv) * (startCenter - common.Surface.PointAt(startUv));
            var offset = common.Surface.GetOffsetSurface(sign < 0 ? -radius : radius);
            startUv = offset.PositionOf(startCenter);
            // Both tolerances must hold: the start centre lies on the offset surface, and it lies
            // exactly radius from the pole; otherwise the construction is rejected.
            if ((offset.PointAt(startUv) | startCenter) > 1e-7 || Math.Abs((startCenter | pole) - radius) > 1e-7) throw new InvalidOperationException("inexact starting sphere");
            double best = double.MaxValue; GeoPoint2D endUv = GeoPoint2D.Origin;
            foreach (var edge in common.AllEdges.Where(IsCommon))
            {
                var pc = edge.Curve2D(common);
                double F(double t) => (offset.PointAt(pc.PointAt(t)) | pole) - radius;
                // Scans each shared edge's curve in 128 equal steps; every step whose ends differ
                // in the sign of F is bisected 45 times, narrowing it to 1/128 · 2^-45 = 2^-52 of
                // the curve parameter.
                for (int i = 0; i < 128; i++)
                {
                    double a = i / 128.0, b = (i + 1) / 128.0, fa = F(a), fb = F(b);
                    if (fa * fb > 0) continue;
                    for (int j = 0; j < 45; j++) { double m = 0.5 * (a + b), fm = F(m); if (fa * fm <= 0) { b = m; fb = fm; } else { a = m; fa = fm; } }
                    var q = pc.PointAt(0.5 * (a + b));
                    double d = offset.PointAt(q) | startCenter;
                    // Keeps the root nearest the start centre, skipping a root at the start itself
                    // (within 1e-6) and any root at or beyond two radii.
                    if (d > 1e-6 && d < best && d < 2 * radius) { best = d; endUv = q; }
                }
            }
            if (best == double.MaxValue) throw new InvalidOperationException("no bounded sphere/support/terminal contact");
            // Moves endUv into the period nearest startUv, so dv below is the span without a seam
            // crossing.
            SurfaceHelper.AdjustPeriodic(common.Surface, new BoundingRect(new[] { startUv }), ref endUv);
            double dv = endUv.y - startUv.y;
            if (Math.Abs(dv) < 1e-8) throw new InvalidOperationException("axial centre span degenerates");
            // Starts u at the linear interpolation between start and end for the given v, then
            // takes Newton steps in u alone to drive |P - pole|^2 - radius^2 to zero; at v =
            // startUv.y the first guess is startUv.x.
            GeoPoint2D EndUv(double vv) { double uu = startUv.x + (vv - startUv.y) / dv * (endUv.x - startUv.x); for (int n = 0; n < 40; n++) { var q = new GeoPoint2D(uu, vv); var v = offset.PointAt(q) - pole; double f = v * v - radius * radius; if (Math.Abs(f) < 1e-10) return q; double d = 2 * (v * offset.UDirection(q)); if (Math.Abs(d) < 1e-12) break; uu -= f / d; } throw new InvalidOperationException("sphere/offset station failed"); }
            endUv = EndUv(endUv.y);
            // The contact is taken on the original cylinder, not the offset, and must then lie on
            // the terminal surface and inside the terminal face.
            endContact = common.Surface.PointAt(endUv);
            var endTerm = terminal.Surface.PositionOf(endContact);
            if ((terminal.Surface.PointAt(endTerm) | endContact) > 1e-7 || !terminal.Contains(ref endTerm, true)) throw new InvalidOperationException("terminal contact outside face");
            // The guide curve runs 5% past the end contact in v, so the contact sits at parameter
            // 1/1.05 ≈ 0.95238 on it, which is the first guess for s below.
            double vScale = 1.05 * dv;
            var basis = new SphereCylinderPCurve(offset, pole, radius, startUv, EndUv(startUv.y + vScale));
            var rail = new SurfaceCurve(offset, basis.Clone());
            var cornerSurface = new RollingBallCornerSurface(rail, common.Surface, basis, pole, radius);
            var poleNormal = terminal.Surface.GetNormal(terminal.Surface.PositionOf(pole)).Normalized;
            // s is carried from one station to the next as the Newton starting value.
            BSpline2D section = null; double s = 0.9523809523809523;
            var points = new GeoPoint2D[1025];
            for (int i = 0; i <= 1024; i++)
            {
                double u = i / 1024.0;
                // For u below 1 the condition is the terminal residual divided by 1 - u. At u = 1,
                // where that division is undefined, the condition is instead that the corner
                // surface's u direction is perpendicular to the terminal normal at the pole.
                double F(double v) => i == 1024 ? poleNormal * cornerSurface.UDirection(new GeoPoint2D(1, v)) : residual(cornerSurface.PointAt(new GeoPoint2D(u, v))) / (1 - u);
                // Newton with a central-difference derivative (step 1e-5), clamping v to [0, 1]
                // after each step.
                for (int n = 0; n < 30; n++) { double v = F(s); if (Math.Abs(v) < 1e-9) break; double d = (F(s + 1e-5) - F(s - 1e-5)) / 2e-5; if (Math.Abs(d) < 1e-12) throw new InvalidOperationException("terminal cut derivative degenerates"); s = Math.Clamp(s - v / d, 0, 1); }
                if (Math.Abs(F(s)) > 1e-7) throw new InvalidOperationException("terminal cut failed");
                points[i] = new GeoPoint2D(u, s);
            }
            // Cubic spline through the 1025 solved points, parameterised by their u values.
            section = new BSpline2D(points, Enumerable.Range(0, 1025).Select(i => i / 1024.0).ToArray(), 3);
            // Checks the spline itself, not just its nodes, against the terminal surface at 4097
            // samples.
            for (int i = 0; i <= 4096; i++) if (Math.Abs(residual(cornerSurface.PointAt(section.PointAt(i / 4096.0)))) > 1e-7) throw new InvalidOperationException("terminal cut residual");
            var face = Face.MakeFace(cornerSurface, new SimpleShape(Border.FromUnorientedList(new ICurve2D[]
            {
                new Line2D(GeoPoint2D.Origin, new GeoPoint2D(1, 0)), new Line2D(new GeoPoint2D(1, 0), section.EndPoint),
                section,
                new Line2D(section.StartPoint, GeoPoint2D.Origin)
            }, true)));
            // Edges are recovered by their parameter lines: v = 0 at both ends gives sectionEdge,
            // and u = 0 gives commonEdge. Single throws into the catch if a match is not unique.
            sectionEdge = (result = face).AllEdges.Single(e => Math.Abs(e.Curve2D(face).StartPoint.y) < 1e-8 && Math.Abs(e.Curve2D(face).EndPoint.y) < 1e-8);
            commonEdge = face.AllEdges.Single(e => Math.Abs(e.Curve2D(face).StartPoint.x) < 1e-8 && Math.Abs(e.Curve2D(face).EndPoint.x) < 1e-8);
            var sec = sectionEdge; var railEdge = commonEdge;
            // Takes the remaining edge with nonzero 3D length, which excludes an edge that
            // collapses to a point.
            terminalEdge = face.AllEdges.Single(e => e != sec && e != railEdge && e.Curve3D is { Length: > 1e-6 });
            var midUv = new GeoPoint2D(0, .5 * section.StartPoint.y); var midCornerNormal = cornerSurface.GetNormal(midUv); var midCommonNormal = common.Surface.GetNormal(basis.PointAt(midUv.y));
            // Flips the face when its normal on the u = 0 side opposes the cylinder's normal at
            // the matching guide point.
            if (midCornerNormal * midCommonNormal < 0) result.ReverseOrientation();
            if (!BRepDiagnostics.ValidateFaceLoopsStrict(result, 1e-6, out reason)) throw new InvalidOperationException(reason);
            return true;
                }
            catch (Exception ex) { reason = ex.Message; result = null; commonEdge = terminalEdge = sectionEdge = null; return false; }
        }

        [Serializable]
        private sealed class SphereCylinderPCurve : GeneralCurve2D, ISerializable
        {
            /// <summary>
            /// start and end are the uv endpoints of the guide path on the given surface, and
            /// transform is applied to every output point and direction.
            /// </summary>
            private ISurface cylinder; private GeoPoint pole; private double radius; private GeoPoint2D start, end;
            private ModOp2D transform = ModOp2D.Identity;
            internal SphereCylinderPCurve(ISurface cylinder, GeoPoint pole, double radius, GeoPoint2D start, GeoPoint2D end)
            { this.cylinder = cylinder.Clone(); this.pole = pole; this.radius = radius; this.start = start; this.end = end; }
            private SphereCylinderPCurve(SerializationInfo info, StreamingContext context) : base(info, context)
            {
                cylinder = (ISurface)info.GetValue("Cylinder", typeof(ISurface)); pole = (GeoPoint)info.GetValue("Pole", typeof(GeoPoint));
                radius = info.GetDouble("Radius"); start = (GeoPoint2D)info.GetValue("Start", typeof(GeoPoint2D));
                end = (GeoPoint2D)info.GetValue("End", typeof(GeoPoint2D)); transform = (ModOp2D)info.GetValue("Transform", typeof(ModOp2D));
            }
            /// <summary>
            /// Interpolates uv linearly in t, then corrects only u, so v stays start.y + t·(end.y −
            /// start.y).
            /// </summary>
            private GeoPoint2D Station(double t)
            {
                // Holding the guide ball centre fixed gives the
                // Newton equation |C - Center|^2=rho^2 in u.
                GeoPoint2D q = start + t * (end - start);
                for (int i = 0; i < 40; i++) {
                    var d = cylinder.PointAt(q) - pole; double f = d * d - radius * radius;
                    if (Math.Abs(f) < 1e-10) return q;
                    double df = 2 * (d * cylinder.UDirection(q)); if (Math.Abs(df) < 1e-12) break; q.x -= f / df;
                }
                throw new InvalidOperationException("Sphere/cylinder guide branch failed.");
            }
            public override GeoPoint2D PointAt(double t) => transform * Station(t);
            /// <summary>
            /// Gets the tangent by implicit differentiation of |C(u,v) − pole|^2 = radius^2 with
            /// dv/dt fixed: du/dt = −dv·(d·Cv)/(d·Cu).
            /// </summary>
            public override GeoVector2D DirectionAt(double t)
            {
                var q = Station(t); var d = cylinder.PointAt(q) - pole; double dv = end.y - start.y;
                return transform * new GeoVector2D(-dv * (d * cylinder.VDirection(q)) / (d * cylinder.UDirection(q)), dv);
            }
            public override ICurve2D Clone()
            { var c = new SphereCylinderPCurve(cylinder, pole, radius, start, end) { transform = transform }; c.UserData.CloneFrom(UserData); return c; }
            public override void Copy(ICurve2D source)
            { var c = (SphereCylinderPCurve)source; cylinder = c.cylinder.Clone(); pole = c.pole; radius = c.radius; start = c.start; end = c.end; transform = c.transform; ClearTriangulation(); }
            /// <summary>
            /// Swapping the endpoints runs the same path backwards; the transform is kept.
            /// </summary>
            public override void Reverse() { var temp = end; end = start; start = temp; ClearTriangulation(); }
            public override ICurve2D Trim(double from, double to) => from == to ? null : new Curve2DInterval(this, from, to);
            /// <summary>
            /// A split point at or outside the ends yields one clone instead of two pieces.
            /// </summary>
            public override ICurve2D[] Split(double p) => p <= 0 || p >= 1 ? new[]{Clone()} : new[]{Trim(0, p),Trim(p, 1.0)};
            /// <summary>
            /// The new transform is applied after the existing one.
            /// </summary>
            public override ICurve2D GetModified(ModOp2D m) { var c = (SphereCylinderPCurve)Clone(); c.transform = m * transform; return c; }
            public override void Move(double x, double y) { transform = ModOp2D.Translate(x, y) * transform; ClearTriangulation(); }
            /// <summary>
            /// Stores values under the same keys the deserialising constructor reads.
            /// </summary>
            void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context) { base.GetObjectData(info, context); info.AddValue("Cylinder", cylinder); info.AddValue("Pole", pole); info.AddValue("Radius", radius); info.AddValue("Start", start); info.AddValue("End", end); info.AddValue("Transform", transform); }
        }
    }
}
