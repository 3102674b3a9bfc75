using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The members of Make3D that its callers use and the first-commit parts do not write.
    /// </summary>
    public partial class Make3D
    {
        /// <summary>
        /// Makes a box (a parallelepiped) with the corner <paramref name="location"/> and the three edge vectors.
        /// </summary>
        public static Solid MakeBox(GeoPoint location, GeoVector directionX, GeoVector directionY, GeoVector directionZ)
        {
            GeoPoint[] p = new GeoPoint[8];
            for (int i = 0; i < 8; i++)
            {
                p[i] = location;
                if ((i & 1) != 0) p[i] = p[i] + directionX;
                if ((i & 2) != 0) p[i] = p[i] + directionY;
                if ((i & 4) != 0) p[i] = p[i] + directionZ;
            }
            int[][] quads = { new[] { 0, 2, 3, 1 }, new[] { 4, 5, 7, 6 }, new[] { 0, 1, 5, 4 }, new[] { 2, 6, 7, 3 }, new[] { 0, 4, 6, 2 }, new[] { 1, 3, 7, 5 } };
            List<Face> faces = new List<Face>();
            foreach (int[] q in quads)
            {
                faces.Add(MakePlanarPolygonFace(q.Select(i => p[i]).ToArray()));
            }
            return SolidFromFaces(faces);
        }
        /// <summary>
        /// Makes a cylinder with the center of the base circle at <paramref name="location"/>, the radius vector
        /// <paramref name="directionX"/> and the axis (length and direction) <paramref name="directionZ"/>.
        /// </summary>
        public static Solid MakeCylinder(GeoPoint location, GeoVector directionX, GeoVector directionZ)
        {
            GeoVector axis = directionZ.Normalized;
            GeoVector x = directionX - (directionX * axis) * axis;
            x = directionX.Length * x.Normalized;
            GeoVector y = (axis ^ x).Normalized * x.Length;
            CylindricalSurface cs = new CylindricalSurface(location, x, y, directionZ);
            // two half cylinders (no face needs a seam), the caps bounded by the two half circles
            Ellipse[] bottom = HalfCircles(location, x, y), top = HalfCircles(location + directionZ, x, y);
            List<Face> faces = new List<Face>();
            for (int k = 0; k < 2; k++)
            {
                double u0 = k * Math.PI, u1 = (k + 1) * Math.PI;
                GeoPoint p0 = location + Math.Cos(u0) * x + Math.Sin(u0) * y, p1 = location + Math.Cos(u1) * x + Math.Sin(u1) * y;
                faces.Add(FaceFromCurves(cs.Clone(), new[] {
                    ((ICurve)bottom[k].Clone(), (ICurve2D)new Line2D(new GeoPoint2D(u0, 0), new GeoPoint2D(u1, 0))),
                    (Line.MakeLine(p1, p1 + directionZ), new Line2D(new GeoPoint2D(u1, 0), new GeoPoint2D(u1, 1))),
                    ((ICurve)top[k].Clone(), new Line2D(new GeoPoint2D(u1, 1), new GeoPoint2D(u0, 1))),
                    (Line.MakeLine(p0, p0 + directionZ), new Line2D(new GeoPoint2D(u0, 1), new GeoPoint2D(u0, 0))) }));
            }
            faces.Add(CircularCap(bottom));
            faces.Add(CircularCap(top));
            return SolidFromFaces(faces);
        }
        /// <summary>
        /// Makes a cone (or frustum) with the base circle of <paramref name="radius1"/> about <paramref name="location"/>, the axis
        /// (length and direction) <paramref name="directionZ"/> and the radius <paramref name="radius2"/> at the other end (0: apex).
        /// </summary>
        public static Solid MakeCone(GeoPoint location, GeoVector directionX, GeoVector directionZ, double radius1, double radius2)
        {
            double h = directionZ.Length;
            if (h < Precision.eps || radius1 < 0 || radius2 < 0 || (radius1 < Precision.eps && radius2 < Precision.eps)) return null;
            GeoVector axis = directionZ.Normalized;
            GeoVector xn = (directionX - (directionX * axis) * axis).Normalized;
            if (Math.Abs(radius1 - radius2) < Precision.eps) return MakeCylinder(location, radius1 * xn, directionZ);
            GeoVector yn = (axis ^ xn).Normalized;
            // apex on the side of the smaller circle; the cone's axis runs from the apex to the greater circle
            double tan = Math.Abs(radius1 - radius2) / h;
            GeoPoint apex;
            GeoVector z;
            if (radius1 > radius2)
            {
                apex = location + (radius1 / tan) * axis;
                z = -axis;
            }
            else
            {
                apex = location - (radius1 / tan) * axis;
                z = axis;
            }
            ConicalSurface surface = new ConicalSurface(apex, xn, z ^ xn, z, Math.Atan(tan), 0.0);
            double v1 = radius1 / tan / Math.Cos(0.0), v2 = radius2 / tan;
            // v runs from the apex along the surface line
            GeoPoint b1 = location + radius1 * xn, b2 = location + directionZ + radius2 * xn;
            GeoPoint2D uv1 = surface.PositionOf(b1), uv2 = surface.PositionOf(b2);
            double w1 = uv1.y, w2 = uv2.y;
            // on the cone u runs about z: with z against the axis the circles run the other way round
            bool uWithAxis = z * axis > 0;
            Ellipse[] h1 = radius1 < Precision.eps ? null : HalfCircles(location, radius1 * xn, radius1 * yn);
            Ellipse[] h2 = radius2 < Precision.eps ? null : HalfCircles(location + directionZ, radius2 * xn, radius2 * yn);
            List<Face> faces = new List<Face>();
            for (int k = 0; k < 2; k++)
            {
                double u0 = k * Math.PI, u1 = (k + 1) * Math.PI;
                double a0 = uWithAxis ? u0 : -u0, a1 = uWithAxis ? u1 : -u1;
                GeoVector r0 = Math.Cos(a0) * xn + Math.Sin(a0) * yn, r1 = Math.Cos(a1) * xn + Math.Sin(a1) * yn;
                ICurve e1 = h1 == null ? (ICurve)Line.MakeLine(location, location) : ArcOf(location, radius1 * xn, radius1 * yn, a0, a1 - a0);
                ICurve e2 = h2 == null ? (ICurve)Line.MakeLine(location + directionZ, location + directionZ) : ArcOf(location + directionZ, radius2 * xn, radius2 * yn, a0, a1 - a0);
                faces.Add(FaceFromCurves(surface.Clone(), new[] {
                    (e1, (ICurve2D)new Line2D(new GeoPoint2D(u0, w1), new GeoPoint2D(u1, w1))),
                    (Line.MakeLine(location + radius1 * r1, location + directionZ + radius2 * r1), new Line2D(new GeoPoint2D(u1, w1), new GeoPoint2D(u1, w2))),
                    (e2, new Line2D(new GeoPoint2D(u1, w2), new GeoPoint2D(u0, w2))),
                    (Line.MakeLine(location + radius1 * r0, location + directionZ + radius2 * r0), new Line2D(new GeoPoint2D(u0, w2), new GeoPoint2D(u0, w1))) }));
            }
            if (h1 != null) faces.Add(CircularCap(h1));
            if (h2 != null) faces.Add(CircularCap(h2));
            return SolidFromFaces(faces);
        }
        /// <summary>
        /// Makes a sphere about <paramref name="center"/>.
        /// </summary>
        public static Solid MakeSphere(GeoPoint center, double radius)
        {
            if (radius < Precision.eps) return null;
            SphericalSurface surface = new SphericalSurface(center, radius * GeoVector.XAxis, radius * GeoVector.YAxis, radius * GeoVector.ZAxis);
            GeoPoint south = center - radius * GeoVector.ZAxis, north = center + radius * GeoVector.ZAxis;
            double h = Math.PI / 2;
            List<Face> faces = new List<Face>();
            for (int k = 0; k < 2; k++)
            {
                double u0 = k * Math.PI, u1 = (k + 1) * Math.PI;
                faces.Add(FaceFromCurves(surface.Clone(), new[] {
                    ((ICurve)Line.MakeLine(south, south), (ICurve2D)new Line2D(new GeoPoint2D(u0, -h), new GeoPoint2D(u1, -h))),
                    (ArcOf(center, radius * (Math.Cos(u1) * GeoVector.XAxis + Math.Sin(u1) * GeoVector.YAxis), radius * GeoVector.ZAxis, -h, Math.PI), new Line2D(new GeoPoint2D(u1, -h), new GeoPoint2D(u1, h))),
                    (Line.MakeLine(north, north), new Line2D(new GeoPoint2D(u1, h), new GeoPoint2D(u0, h))),
                    (ArcOf(center, radius * (Math.Cos(u0) * GeoVector.XAxis + Math.Sin(u0) * GeoVector.YAxis), radius * GeoVector.ZAxis, -h, Math.PI), new Line2D(new GeoPoint2D(u0, h), new GeoPoint2D(u0, -h))) }));
            }
            return SolidFromFaces(faces);
        }
        /// <summary>
        /// Makes a torus about <paramref name="center"/> with the axis <paramref name="axis"/>, the radius of the middle circle
        /// <paramref name="majorRadius"/> and the radius of the tube <paramref name="minorRadius"/>.
        /// </summary>
        public static Solid MakeTorus(GeoPoint center, GeoVector axis, double majorRadius, double minorRadius)
        {
            if (minorRadius < Precision.eps || majorRadius <= minorRadius) return null;
            GeoVector z = axis.Normalized;
            GeoVector x = Precision.SameDirection(z, GeoVector.XAxis, false) ? (z ^ GeoVector.YAxis).Normalized : (GeoVector.XAxis - (GeoVector.XAxis * z) * z).Normalized;
            GeoVector y = (z ^ x).Normalized;
            ToroidalSurface surface = new ToroidalSurface(center, x, y, z, majorRadius, minorRadius);
            // four patches of pi by pi (no face needs a seam)
            ICurve Parallel(double v, double u0, double u1) => ArcOf(center + minorRadius * Math.Sin(v) * z, (majorRadius + minorRadius * Math.Cos(v)) * x, (majorRadius + minorRadius * Math.Cos(v)) * y, u0, u1 - u0);
            ICurve Meridian(double u, double v0, double v1)
            {
                GeoVector radial = Math.Cos(u) * x + Math.Sin(u) * y;
                return ArcOf(center + majorRadius * radial, minorRadius * radial, minorRadius * z, v0, v1 - v0);
            }
            List<Face> faces = new List<Face>();
            for (int i = 0; i < 2; i++)
            {
                for (int j = 0; j < 2; j++)
                {
                    double u0 = i * Math.PI, u1 = (i + 1) * Math.PI, v0 = j * Math.PI, v1 = (j + 1) * Math.PI;
                    faces.Add(FaceFromCurves(surface.Clone(), new[] {
                        (Parallel(v0, u0, u1), (ICurve2D)new Line2D(new GeoPoint2D(u0, v0), new GeoPoint2D(u1, v0))),
                        (Meridian(u1, v0, v1), new Line2D(new GeoPoint2D(u1, v0), new GeoPoint2D(u1, v1))),
                        (Parallel(v1, u0, u1), new Line2D(new GeoPoint2D(u1, v1), new GeoPoint2D(u0, v1))),
                        (Meridian(u0, v0, v1), new Line2D(new GeoPoint2D(u0, v1), new GeoPoint2D(u0, v0))) }));
                }
            }
            return SolidFromFaces(faces);
        }
        /// <summary>
        /// Makes a planar face from a closed planar curve or path.
        /// </summary>
        public static Face MakeFace(IGeoObject faceShape, Project project)
        {
            return MakeFace(faceShape, project, false);
        }
        /// <summary>
        /// Makes a planar face from a closed planar curve or path; with <paramref name="useOrientation"/> the
        /// face normal follows the orientation of the curve.
        /// </summary>
        public static Face MakeFace(IGeoObject faceShape, Project project, bool useOrientation)
        {
            if (faceShape is Face f) return (Face)f.Clone();
            if (!(faceShape is ICurve curve) || !curve.IsClosed || curve.GetPlanarState() == PlanarState.NonPlanar) return null;
            ICurve[] curves = new ICurve[] { curve.Clone() };
            if (curves[0] is Path path)
            {   // a path's polylines, like a polyline below, give one edge per segment (edges to sew faces along)
                path.Flatten();
                curves = path.Curves;
            }
            if (curve is Polyline polyline)
            {   // one edge per segment: a polyline as a single edge gives a single (non-planar) side face
                GeoPoint[] v = polyline.Vertices;
                curves = Enumerable.Range(0, v.Length).Where(i => (v[(i + 1) % v.Length] - v[i]).Length > Precision.eps).Select(i => (ICurve)Line.MakeLine(v[i], v[(i + 1) % v.Length])).ToArray();
            }
            Plane plane = curve.GetPlane();
            if (!curve.IsInPlane(plane)) return null;
            if (useOrientation)
            {
                ICurve2D[] c2d = curves.Select(c => c.GetProjectedCurve(plane)).ToArray();
                if (Border.SignedArea(c2d) < 0.0) plane.Reverse();
            }
            Face res = Face.FromEdges(new PlaneSurface(plane), new ICurve[][] { curves });
            if (project != null) project.SetDefaults(res);
            return res;
        }
        /// <summary>
        /// Extrudes the face along <paramref name="extrusion"/> and returns the solid.
        /// </summary>
        public static Solid MakePrism(Face faceShape, GeoVector extrusion, Project project = null, bool makeShell = false)
        {
            if (faceShape == null || extrusion.Length < Precision.eps) return null;
            Face bottom = (Face)faceShape.Clone();
            SplitClosedEdges(bottom);
            Face top = (Face)bottom.Clone();
            top.Modify(ModOp.Translate(extrusion));
            List<Face> faces = new List<Face> { bottom, top };
            foreach (Edge edge in bottom.AllEdges)
            {
                if (edge.Curve3D == null || edge.IsSingular()) continue;
                faces.Add(ExtrudeCurveToFace(edge.Curve3D, extrusion));
            }
            Solid res = SolidFromFaces(faces);
            if (res != null && project != null) project.SetDefaults(res);
            return res;
        }
        /// <summary>
        /// Extrudes a face or a closed curve along <paramref name="extrusion"/>: a solid, or a shell if requested or the curve is open.
        /// </summary>
        public static IGeoObject MakePrism(IGeoObject faceShape, GeoVector extrusion, Project project = null, bool makeShell = false)
        {
            if (faceShape is Face face && !makeShell) return MakePrism(face, extrusion, project, makeShell);
            if (!makeShell && MakeFace(faceShape, null) is Face profile) return MakePrism(profile, extrusion, project, makeShell);
            // open curves (or a shell requested): the faces swept by the curves
            List<ICurve> curves = new List<ICurve>();
            if (faceShape is Face f) curves.AddRange(f.AllEdges.Where(e => e.Curve3D != null && !e.IsSingular()).Select(e => e.Curve3D));
            else if (faceShape is Path path) curves.AddRange(path.Curves);
            else if (faceShape is ICurve curve) curves.Add(curve);
            if (curves.Count == 0 || extrusion.Length < Precision.eps) return null;
            Shell[] shells = SewFaces(curves.Select(c => ExtrudeCurveToFace(c, extrusion)).ToArray(), Precision.eps, false);
            if (shells.Length != 1) return null;
            if (project != null) project.SetDefaults(shells[0]);
            return shells[0];
        }
        /// <summary>
        /// Rotates a face or closed curve about the axis through <paramref name="location"/> with direction <paramref name="direction"/>.
        /// </summary>
        public static Solid MakeRevolution(IGeoObject faceShape, GeoPoint location, GeoVector direction, double sweep, Project project = null)
        {
            Face profile = MakeFace(faceShape, null);
            if (profile == null || direction.Length < Precision.eps || Math.Abs(sweep) < 1e-9) return null;
            SplitClosedEdges(profile);
            bool full = Math.Abs(sweep) >= 2 * Math.PI - 1e-9;
            if (full) sweep = 2 * Math.PI;
            if (sweep < 0)
            {
                direction = -direction;
                sweep = -sweep;
            }
            GeoVector axis = direction.Normalized;
            List<Face> faces = new List<Face>();
            foreach (Edge edge in profile.AllEdges)
            {
                ICurve c = edge.Curve3D;
                if (c == null || edge.IsSingular()) continue;
                if (DistanceToAxis(c.StartPoint, location, axis) < Precision.eps && DistanceToAxis(c.EndPoint, location, axis) < Precision.eps && DistanceToAxis(c.PointAt(0.5), location, axis) < Precision.eps) continue; // lies on the axis
                if (full)
                {   // two halves, so that no face needs a seam
                    faces.Add(RevolveCurveToFace(c, location, axis, Math.PI));
                    faces.Add(RevolveCurveToFace(c.CloneModified(ModOp.Rotate(location, axis, Math.PI)), location, axis, Math.PI, Math.PI));
                }
                else faces.Add(RevolveCurveToFace(c, location, axis, sweep));
            }
            if (!full)
            {
                Face end = (Face)profile.Clone();
                end.Modify(ModOp.Rotate(location, axis, sweep));
                faces.Add(profile);
                faces.Add(end);
            }
            Solid res = SolidFromFaces(faces);
            if (res != null && project != null) project.SetDefaults(res);
            return res;
        }
        /// <summary>
        /// Rotates a face or curve about the axis, starting at <paramref name="offset"/> over <paramref name="sweep"/>.
        /// </summary>
        public static IGeoObject Rotate(IGeoObject faceShape, Axis rotationAxis, SweepAngle sweep, SweepAngle offset, Project project)
        {
            IGeoObject shape = faceShape.Clone();
            if (offset.Radian != 0.0) shape.Modify(ModOp.Rotate(rotationAxis.Location, rotationAxis.Direction, offset));
            return MakeRevolution(shape, rotationAxis.Location, rotationAxis.Direction, sweep.Radian, project);
        }
        /// <summary>
        /// Sweeps the profile face along the path.
        /// </summary>
        public static Solid MakePipe(Face profile, Path along, Project project)
        {
            if (profile == null || along == null || along.CurveCount == 0) return null;
            // the profile is moved along the lines and turned along the arcs of the path; its edges sweep the side faces
            Face current = (Face)profile.Clone();
            List<Face> faces = new List<Face> { (Face)profile.Clone() };
            foreach (ICurve part in along.Curves)
            {
                ModOp move;
                if (part is Line)
                {
                    GeoVector v = part.EndPoint - part.StartPoint;
                    foreach (Edge edge in current.AllEdges)
                    {
                        if (edge.Curve3D != null && !edge.IsSingular()) faces.Add(ExtrudeCurveToFace(edge.Curve3D, v));
                    }
                    move = ModOp.Translate(v);
                }
                else if (part is Ellipse e && e.IsCircle)
                {
                    GeoVector axis = e.Normal;
                    double sweep = e.SweepParameter;
                    if (sweep < 0)
                    {
                        axis = -axis;
                        sweep = -sweep;
                    }
                    foreach (Edge edge in current.AllEdges)
                    {
                        if (edge.Curve3D != null && !edge.IsSingular()) faces.Add(RevolveCurveToFace(edge.Curve3D, e.Center, axis, sweep));
                    }
                    move = ModOp.Rotate(e.Center, axis, sweep);
                }
                else return null;
                current.Modify(move);
            }
            faces.Add(current);
            Solid res = SolidFromFaces(faces);
            if (res != null && project != null) project.SetDefaults(res);
            return res;
        }
        /// <summary>
        /// Sweeps the profile (a face or a closed planar curve) along the curve.
        /// </summary>
        public static Solid MakePipe(IGeoObject profile, ICurve along, Project project)
        {
            Face face = MakeFace(profile, null);
            Path path = along as Path;
            if (path == null && along != null)
            {
                path = Path.Construct();
                path.Set(new ICurve[] { along.Clone() });
            }
            return face == null || path == null ? null : MakePipe(face, path, project);
        }
        /// <summary>
        /// Rounds the edges (which must belong to one shell) with the radius; <paramref name="filletFaces"/> gets the fillet faces.
        /// </summary>
        public static Shell MakeFillet(Edge[] edges, double radius, out Shell filletFaces)
        {
            filletFaces = null;
            if (edges == null || edges.Length == 0) return null;
            Shell shell = edges[0].PrimaryFace?.Owner as Shell;
            if (shell == null) return null;
            Shell res = BRepOperation.RoundEdges(shell, edges, radius);
            if (res == null) return null;
            // the fillet faces are those of the result that lie on no surface of the original shell
            Face[] original = shell.Faces;
            Face[] fillets = res.Faces.Where(f => !original.Any(o => o.SameSurface(f))).ToArray();
            filletFaces = Shell.MakeShell(fillets.Select(f => (Face)f.Clone()).ToArray());
            return res;
        }
        /// <summary>
        /// Makes the face swept by <paramref name="toExtrude"/> along <paramref name="along"/>.
        /// </summary>
        public static Face ExtrudeCurveToFace(ICurve toExtrude, ICurve along)
        {
            if (toExtrude == null || along == null) return null;
            if (along is Line line) return ExtrudeCurveToFace(toExtrude, line.EndPoint - line.StartPoint);
            if (along is Ellipse e && e.IsCircle)
            {   // sweep along an arc: rotate about the arc's axis; a section reaching past the arc's centre would come out on the
                // other side of it, overlapping itself: no face
                GeoVector axis = e.Normal;
                GeoVector[] radial = new[] { toExtrude.StartPoint, toExtrude.PointAt(0.5), toExtrude.EndPoint }.Select(p => (p - e.Center) - ((p - e.Center) * axis) * axis).ToArray();
                if (radial.Any(a => radial.Any(b => a * b < 0.0))) return null;
                double sweep = e.SweepParameter;
                if (sweep < 0)
                {
                    axis = -axis;
                    sweep = -sweep;
                }
                return RevolveCurveToFace(toExtrude, e.Center, axis, sweep);
            }
            return null;
        }
        /// <summary>
        /// Sews faces with common edges (within <paramref name="precision"/>) to shells.
        /// </summary>
        public static Shell[] SewFaces(Face[] faces, double precision, bool connectOpenEdges)
        {
            if (faces == null || faces.Length == 0) return new Shell[0];
            Shell.ConnectFaces(faces, precision, connectOpenEdges ? precision * 10.0 : 0.0);
            Wintellect.PowerCollections.Set<Face> toCollect = new Wintellect.PowerCollections.Set<Face>(faces);
            List<Shell> res = new List<Shell>();
            while (toCollect.Count > 0)
            {
                Shell shell = Shell.CollectConnected(toCollect);
                OrientConsistently(shell);
                if (!shell.HasOpenEdgesExceptPoles())
                {
                    if (shell.Volume(precision) < 0.0) foreach (Face face in shell.Faces) face.MakeInverseOrientation();
                    // closed with a positive volume: every face's normal points out of the solid
                    foreach (Face face in shell.Faces) face.OrientedOutward = true;
                }
                res.Add(shell);
            }
            return res.ToArray();
        }
        public static Shell[] SewFaces(Face[] faces, bool connectOpenEdges)
        {
            return SewFaces(faces, Precision.eps, connectOpenEdges);
        }
        public static List<Shell> SewFaces(Face[] faces)
        {
            return new List<Shell>(SewFaces(faces, Precision.eps, false));
        }
        private static Shell[] SewFacesWithKnownOutwardOrientation(Face[] faces, double precision)
        {
            Shell.ConnectFaces(faces, precision);
            Wintellect.PowerCollections.Set<Face> toCollect = new Wintellect.PowerCollections.Set<Face>(faces);
            List<Shell> res = new List<Shell>();
            while (toCollect.Count > 0) res.Add(Shell.CollectConnected(toCollect));
            return res.ToArray();
        }
        private static ISurface MakeRuledSurface(ICurve first, ICurve second)
        {
            if (first is Line && second is Line)
            {
                GeoVector d1 = first.EndPoint - first.StartPoint, d2 = second.StartPoint - first.StartPoint, d3 = second.EndPoint - first.StartPoint;
                GeoVector n = d1 ^ d2;
                if (n.Length > Precision.eps && Math.Abs(n.Normalized * d3) < Precision.eps) return new PlaneSurface(new Plane(first.StartPoint, d1, d2));
            }
            if (first is Ellipse e1 && second is Ellipse e2 && e1.IsCircle && e2.IsCircle && Math.Abs(e1.Radius - e2.Radius) < Precision.eps)
            {   // two circles of one radius, the second moved along or against their normal: a cylinder, u along the first arc from its middle
                // (no jump at ±π), v from the first to the second
                GeoVector height = e2.Center - e1.Center;
                if (height.Length > Precision.eps && Precision.SameDirection(height, e1.Normal, true) && Precision.SameDirection(e1.Normal, e2.Normal, false))
                    return new CylindricalSurface(e1.Center, e1.Radius * (e1.PointAt(0.5) - e1.Center).Normalized, e1.Radius * e1.DirectionAt(0.5).Normalized, height);
            }
            return new RuledSurface(first, second);
        }
        /// <summary>
        /// Shifts and reverses <paramref name="section"/> so that its start and direction match <paramref name="previous"/> best.
        /// </summary>
        private static void AlignLoftSection(LoftSection previous, LoftSection section)
        {
            const int samples = 32;
            GeoPoint[] target = new GeoPoint[samples + 1];
            for (int i = 0; i <= samples; ++i) target[i] = LoftSectionPoint(previous, (double)i / samples);
            if (!section.Path.IsClosed)
            {   // an open section starts at its start or, turned round, at its end
                double straight = 0.0, reversed = 0.0;
                for (int i = 0; i <= samples; ++i)
                {
                    straight += target[i] | section.Path.PointAt((double)i / samples);
                    reversed += target[i] | section.Path.PointAt(1.0 - (double)i / samples);
                }
                if (reversed < straight) (section.Path as ICurve).Reverse();
                return;
            }
            // a closed section: the starts of its segments (first, so that they win a tie) and a fine grid are tried in
            // both directions, the least sum of squared distances to the previous section wins
            int n = section.Path.CurveCount;
            IEnumerable<double> shifts = Enumerable.Range(0, n).Select(i => (double)i / n).Concat(Enumerable.Range(0, 64).Select(i => i / 64.0));
            double best = double.MaxValue;
            LoftSection candidate = new LoftSection { Path = section.Path };
            foreach (bool reverse in new bool[] { false, true })
            {
                foreach (double shift in shifts)
                {
                    candidate.Reverse = reverse;
                    candidate.Shift = shift;
                    double sum = 0.0;
                    for (int i = 0; i < samples; ++i)
                    {
                        double d = target[i] | candidate.PointAt((double)i / samples);
                        sum += d * d;
                    }
                    if (sum < best)
                    {
                        best = sum;
                        section.Reverse = reverse;
                        section.Shift = shift;
                    }
                }
            }
        }
        /// <summary>
        /// The point of the section at the loft parameter <paramref name="u"/>; an open section is used as it is (its end at u = 1).
        /// </summary>
        private static GeoPoint LoftSectionPoint(LoftSection section, double u)
        {
            return section.Path.IsClosed ? section.PointAt(u) : section.Path.PointAt(u);
        }
        private static bool LoftSectionsCoincide(LoftSection first, LoftSection second, double scale)
        {
            double tolerance = Math.Max(Precision.eps * 100.0, scale * 1e-8);
            for (int i = 0; i <= 32; ++i)
            {
                if ((LoftSectionPoint(first, i / 32.0) | LoftSectionPoint(second, i / 32.0)) > tolerance) return false;
            }
            return true;
        }
        /// <summary>
        /// The parameters (0..1) of the sections across the loft: the mean distances of corresponding points of neighbouring
        /// sections, summed up and normalized; null if two neighbours do not stand apart.
        /// </summary>
        private static double[] GetLoftSectionParameters(List<LoftSection> sections, double scale)
        {
            double tolerance = Math.Max(Precision.eps * 100.0, scale * 1e-8);
            double[] res = new double[sections.Count];
            for (int i = 1; i < sections.Count; ++i)
            {
                double d = 0.0;
                for (int k = 0; k < 16; ++k) d += LoftSectionPoint(sections[i - 1], (k + 0.5) / 16) | LoftSectionPoint(sections[i], (k + 0.5) / 16);
                if (d / 16 <= tolerance) return null;
                res[i] = res[i - 1] + d / 16;
            }
            double total = res[res.Length - 1];
            for (int i = 1; i < res.Length; ++i) res[i] /= total;
            return res;
        }
        /// <summary>
        /// The loft parameters where patches meet: the segment starts of all sections, 0 and 1. A patch on which a section
        /// has an arc of more than a quarter turn is halved (its profile stays a rational quadratic), and a closed loft gets
        /// two patches at least (no patch closes on itself).
        /// </summary>
        private static List<double> GetLoftPatchBreaks(List<LoftSection> sections, bool closed)
        {
            List<double> res = new List<double> { 0.0, 1.0 };
            foreach (LoftSection section in sections)
            {
                int n = section.Path.CurveCount;
                for (int i = 0; i < n; ++i)
                {
                    double u = section.Reverse ? section.Shift - (double)i / n : (double)i / n - section.Shift;
                    u -= Math.Floor(u);
                    if (res.All(b => Math.Abs(b - u) > 1e-9)) res.Add(u);
                }
            }
            res.Sort();
            for (int i = 0; i + 1 < res.Count;)
            {
                bool split = closed && res.Count < 3;
                foreach (LoftSection section in sections) split |= LoftSectionPiece(section, res[i], res[i + 1]) is Ellipse e && Math.Abs(e.SweepParameter) > Math.PI / 2 + 1e-9;
                if (split) res.Insert(i + 1, (res[i] + res[i + 1]) / 2.0);
                else ++i;
            }
            return res;
        }
        /// <summary>
        /// The part of the section between the loft parameters (in the direction of the loft), null if they lie on different
        /// segments of the section.
        /// </summary>
        private static ICurve LoftSectionPiece(LoftSection section, double startParameter, double endParameter)
        {
            int n = section.Path.CurveCount;
            double s0 = section.Reverse ? section.Shift - startParameter : section.Shift + startParameter;
            double s1 = section.Reverse ? section.Shift - endParameter : section.Shift + endParameter;
            double k = Math.Floor((s0 + s1) / 2.0);
            int i = Math.Max(0, Math.Min(n - 1, (int)Math.Floor(((s0 + s1) / 2.0 - k) * n)));
            double t0 = (s0 - k) * n - i, t1 = (s1 - k) * n - i;
            if (Math.Min(t0, t1) < -1e-8 || Math.Max(t0, t1) > 1.0 + 1e-8) return null;
            ICurve res = section.Path.Curve(i).Clone();
            res.Trim(Math.Max(0.0, Math.Min(t0, t1)), Math.Min(1.0, Math.Max(t0, t1)));
            if (t0 > t1) res.Reverse();
            return res;
        }
        /// <summary>
        /// The surface of the patch between the loft parameters: the profiles of the sections (exact, if they are lines and
        /// arcs, else interpolated through samples) interpolated across the sections. With a guide, rows between the sections
        /// blend the two neighbours in the sweep frame of the guide and are moved along it.
        /// </summary>
        private static NurbsSurface MakeLoftPatchSurface(List<LoftSection> sections, double[] sectionParameters, double startParameter, double endParameter, LoftGuide guide)
        {
            GeoPoint[][] rows;
            double[] weights, uKnots;
            int[] uMults;
            int uDegree;
            if (TryMakeAnalyticLoftProfileBasis(sections, startParameter, endParameter, out rows, out weights))
            {
                uDegree = weights.Length - 1;
                uKnots = new double[] { 0.0, 1.0 };
                uMults = new int[] { uDegree + 1, uDegree + 1 };
            }
            else
            {
                weights = null;
                double[] par = Enumerable.Range(0, 9).Select(j => j / 8.0).ToArray();
                GeoPoint[][] points = sections.Select(s => par.Select(t => LoftSectionPoint(s, startParameter + t * (endParameter - startParameter))).ToArray()).ToArray();
                if (!BSpline.InterpolateSharedNonPeriodicBasis(points, 3, par, out rows, out uKnots, out uMults, out uDegree)) return null;
            }
            List<GeoPoint[]> vRows = new List<GeoPoint[]>();
            List<double> vPar = new List<double>();
            for (int i = 0; i < sections.Count; ++i)
            {
                vRows.Add(rows[i]);
                vPar.Add(sectionParameters[i]);
                if (guide == null || i + 1 == sections.Count) continue;
                double Station(double v) => guide.StartParameter + v * (guide.EndParameter - guide.StartParameter);
                ModOp from0 = guide.Frame.GetSweepTransformation(Station(sectionParameters[i])).GetInverse();
                ModOp from1 = guide.Frame.GetSweepTransformation(Station(sectionParameters[i + 1])).GetInverse();
                for (int k = 1; k < 4; ++k)
                {
                    double f = k / 4.0, v = sectionParameters[i] + f * (sectionParameters[i + 1] - sectionParameters[i]);
                    ModOp to = guide.Frame.GetSweepTransformation(Station(v));
                    GeoPoint[] row = new GeoPoint[rows[i].Length];
                    for (int j = 0; j < row.Length; ++j)
                    {
                        GeoPoint a = from0 * rows[i][j], b = from1 * rows[i + 1][j];
                        row[j] = to * (a + f * (b - a));
                    }
                    vRows.Add(row);
                    vPar.Add(v);
                }
            }
            int nu = rows[0].Length, nv = vRows.Count;
            GeoPoint[][] columns = Enumerable.Range(0, nu).Select(j => vRows.Select(r => r[j]).ToArray()).ToArray();
            if (!BSpline.InterpolateSharedNonPeriodicBasis(columns, 3, vPar.ToArray(), out GeoPoint[][] q, out double[] vKnots, out int[] vMults, out int vDegree)) return null;
            GeoPoint[,] poles = new GeoPoint[nu, nv];
            double[,] w = weights == null ? null : new double[nu, nv];
            for (int i = 0; i < nu; ++i)
            {
                for (int j = 0; j < nv; ++j)
                {
                    poles[i, j] = q[i][j];
                    if (w != null) w[i, j] = weights[i];
                }
            }
            return new NurbsSurface(poles, w, uKnots, vKnots, uMults, vMults, uDegree, vDegree, false, false);
        }
        /// <summary>
        /// The exact profiles of the patch, if every section is a line or an arc there: per section the poles of a line
        /// (degree 1) or, if there is an arc, of a rational quadratic (a line gets its middle pole halfway), with the weights
        /// that all sections share (so arcs must have the same sweep).
        /// </summary>
        private static bool TryMakeAnalyticLoftProfileBasis(List<LoftSection> sections, double startParameter, double endParameter, out GeoPoint[][] poles, out double[] weights)
        {
            poles = null;
            weights = null;
            ICurve[] pieces = sections.Select(s => LoftSectionPiece(s, startParameter, endParameter)).ToArray();
            if (pieces.Any(c => !(c is Line) && !(c is Ellipse))) return false;
            double middle = 1.0;
            bool rational = false;
            foreach (Ellipse e in pieces.OfType<Ellipse>())
            {
                double we = Math.Cos(Math.Abs(e.SweepParameter) / 2.0);
                if (we < 1e-3 || (rational && Math.Abs(we - middle) > 1e-9)) return false;
                middle = we;
                rational = true;
            }
            weights = rational ? new double[] { 1.0, middle, 1.0 } : new double[] { 1.0, 1.0 };
            poles = new GeoPoint[pieces.Length][];
            for (int i = 0; i < pieces.Length; ++i)
            {
                ICurve c = pieces[i];
                if (!rational) poles[i] = new GeoPoint[] { c.StartPoint, c.EndPoint };
                else if (c is Ellipse e) poles[i] = new GeoPoint[] { c.StartPoint, e.Center + (1.0 / middle) * (c.PointAt(0.5) - e.Center), c.EndPoint };
                else poles[i] = new GeoPoint[] { c.StartPoint, new GeoPoint(c.StartPoint, c.EndPoint), c.EndPoint };
            }
            return true;
        }
        /// <summary>
        /// Gives the edge the exact curve of the section between the loft parameters (in the direction of the edge).
        /// </summary>
        private static void PreserveAnalyticLoftBoundary(Edge edge, LoftSection section, double startParameter, double endParameter)
        {
            ICurve piece = LoftSectionPiece(section, startParameter, endParameter);
            if (piece == null || edge.Curve3D == null) return;
            if ((piece.StartPoint | edge.Curve3D.StartPoint) > (piece.StartPoint | edge.Curve3D.EndPoint)) piece.Reverse();
            edge.Curve3D = piece;
        }
        /// <summary>
        /// Makes the edge of the first patch the common edge of both patches (the edge of the second one is dropped and its
        /// vertices merged), if the two edges have the same curve.
        /// </summary>
        private static bool ConnectLoftPatchEdges(Face first, int firstEdgeIndex, Face second, int secondEdgeIndex, double tolerance)
        {
            Edge a = first.OutlineEdges[firstEdgeIndex], b = second.OutlineEdges[secondEdgeIndex];
            if (a == b) return true;
            if (a.SecondaryFace != null || b.SecondaryFace != null || a.Curve3D == null || b.Curve3D == null) return false;
            if (!Shell.SameEdgeGeometry(a.Curve3D, b.Curve3D, tolerance, out bool sameDirection)) return false;
            bool forward = b.Forward(second);
            a.SetSecondary(second, b.PrimaryCurve2D, sameDirection ? forward : !forward);
            second.IxviToReplaceBoundaryEdgeReference(b, a);
            Vertex bStart = sameDirection ? b.Vertex1 : b.Vertex2, bEnd = sameDirection ? b.Vertex2 : b.Vertex1;
            b.DisconnectFromVertices();
            b.RemovePrimaryFace();
            if (a.Vertex1 != null && bStart != null && bStart != a.Vertex1) a.Vertex1.MergeWith(bStart);
            if (a.Vertex2 != null && bEnd != null && bEnd != a.Vertex2) a.Vertex2.MergeWith(bEnd);
            first.ClearVertices();
            second.ClearVertices();
            return true;
        }
        /// <summary>
        /// The planar face on the plane bounded by the given (chained) edges of the patches; null if they leave the plane.
        /// </summary>
        private static Face MakeLoftCap(Edge[] boundary, Plane plane, double tolerance)
        {
            if (boundary == null || boundary.Length == 0 || boundary.Any(e => e.Curve3D == null)) return null;
            foreach (Edge e in boundary)
            {
                if (Math.Abs(plane.Distance(e.Curve3D.StartPoint)) > tolerance || Math.Abs(plane.Distance(e.Curve3D.PointAt(0.5))) > tolerance) return null;
            }
            Face cap = Face.Construct();
            cap.Set(new PlaneSurface(plane), (Edge[])boundary.Clone(), null, true, true);
            return cap;
        }
            /// <summary>
        /// A planar face bounded by the polygon through the points.
        /// </summary>
        private static Face MakePlanarPolygonFace(GeoPoint[] points)
        {
            Plane plane = new Plane(points[0], points[1] - points[0], points[points.Length - 1] - points[0]);
            ICurve[] lines = new ICurve[points.Length];
            for (int i = 0; i < points.Length; i++) lines[i] = Line.MakeLine(points[i], points[(i + 1) % points.Length]);
            return Face.FromEdges(new PlaneSurface(plane), new ICurve[][] { lines });
        }
        private static Ellipse FullCircle(GeoPoint center, GeoVector x, GeoVector y)
        {
            Ellipse e = Ellipse.Construct();
            e.SetEllipseArcCenterAxis(center, x, y, 0.0, 2 * Math.PI);
            return e;
        }
        /// <summary>
        /// The planar face bounded by the (full) circle.
        /// </summary>
        private static Face CircularCap(Ellipse[] halves)
        {
            return Face.FromEdges(new PlaneSurface(new Plane(halves[0].Center, halves[0].MajorAxis, halves[0].MinorAxis)), new ICurve[][] { halves.Select(h => (ICurve)h.Clone()).ToArray() });
        }
        private static Ellipse ArcOf(GeoPoint center, GeoVector x, GeoVector y, double start, double sweep)
        {
            Ellipse e = Ellipse.Construct();
            e.SetEllipseArcCenterAxis(center, x, y, start, sweep);
            return e;
        }
        private static Ellipse[] HalfCircles(GeoPoint center, GeoVector x, GeoVector y)
        {
            return new Ellipse[] { ArcOf(center, x, y, 0.0, Math.PI), ArcOf(center, x, y, Math.PI, Math.PI) };
        }
        /// <summary>
        /// Splits the closed edges of the face in two (so that the faces swept by them need no seam).
        /// </summary>
        private static void SplitClosedEdges(Face face)
        {
            foreach (Edge edge in face.AllEdges)
            {
                if (edge.Curve3D != null && edge.Curve3D.IsClosed && !edge.IsSingular())
                {
                    edge.Split(new SortedList<double, Vertex> { { 0.5, new Vertex(edge.Curve3D.PointAt(0.5)) } }, Precision.eps);
                }
            }
        }
        /// <summary>
        /// A face on the surface bounded by loops of 3D curves with their 2D curves (first loop the outline).
        /// </summary>
        private static Face FaceFromCurves(ISurface surface, params (ICurve curve, ICurve2D curve2d)[][] loops)
        {
            Face res = Face.Construct();
            Edge[][] edges = loops.Select(l => l.Select(c => new Edge(res, c.curve, res, c.curve2d, true)).ToArray()).ToArray();
            res.Set(surface, edges[0], edges.Skip(1).ToArray(), true, true);
            return res;
        }
        private static double DistanceToAxis(GeoPoint p, GeoPoint location, GeoVector axis)
        {
            GeoVector d = p - location;
            return (d - (d * axis) * axis).Length;
        }
        /// <summary>
        /// The arc of the point rotated about the axis by sweep (a degenerate line if the point is on the axis).
        /// </summary>
        private static ICurve RotationArc(GeoPoint p, GeoPoint location, GeoVector axis, double sweep)
        {
            GeoVector d = p - location;
            GeoPoint center = location + (d * axis) * axis;
            GeoVector major = p - center;
            if (major.Length < Precision.eps) return Line.MakeLine(p, p);
            Ellipse e = Ellipse.Construct();
            e.SetEllipseArcCenterAxis(center, major, axis ^ major, 0.0, sweep);
            return e;
        }
        /// <summary>
        /// The face swept by the curve translated along the vector: a plane for a line, a cylinder for a circle or
        /// ellipse perpendicular to the vector, else a surface of linear extrusion.
        /// </summary>
        private static Face ExtrudeCurveToFace(ICurve curve, GeoVector extrusion)
        {
            ISurface surface;
            double u0 = 0.0, u1 = 1.0;
            if (curve is Line)
            {
                surface = new PlaneSurface(curve.StartPoint, curve.EndPoint - curve.StartPoint, extrusion);
            }
            else if (curve is Ellipse e && Precision.SameDirection(e.Normal, extrusion, true))
            {
                surface = new CylindricalSurface(e.Center, e.MajorAxis, e.MinorAxis, extrusion);
                u0 = e.StartParameter;
                u1 = e.StartParameter + e.SweepParameter;
            }
            else
            {
                surface = new SurfaceOfLinearExtrusion(curve.Clone(), extrusion, 0.0, 1.0);
            }
            ModOp move = ModOp.Translate(extrusion);
            Face res = FaceFromCurves(surface, new[] {
                (curve.Clone(), (ICurve2D)new Line2D(new GeoPoint2D(u0, 0), new GeoPoint2D(u1, 0))),
                (Line.MakeLine(curve.EndPoint, curve.EndPoint + extrusion), new Line2D(new GeoPoint2D(u1, 0), new GeoPoint2D(u1, 1))),
                (curve.CloneModified(move), new Line2D(new GeoPoint2D(u1, 1), new GeoPoint2D(u0, 1))),
                (Line.MakeLine(curve.StartPoint, curve.StartPoint + extrusion), new Line2D(new GeoPoint2D(u0, 1), new GeoPoint2D(u0, 0))) });
            if (curve.IsClosed) Shell.ConnectFaces(new Face[] { res }, Precision.eps);
            return res;
        }
        /// <summary>
        /// The face swept by the curve rotated about the axis (unit vector) by sweep (positive); start: the angle at which the
        /// curve already lies (a line's analytic surface is parametrised from there).
        /// </summary>
        private static Face RevolveCurveToFace(ICurve curve, GeoPoint location, GeoVector axis, double sweep, double start = 0.0)
        {
            ISurface surface = new SurfaceOfRevolution(curve.Clone(), location, axis);
            double v0 = 0.0, v1 = 1.0, u0 = 0.0;
            if (curve is Line && (DistanceToAxis(curve.StartPoint, location, axis) > Precision.eps || DistanceToAxis(curve.EndPoint, location, axis) > Precision.eps))
            {   // a line gives a plane (perpendicular to the axis), a cylinder (parallel) or a cone (inclined)
                double r0 = DistanceToAxis(curve.StartPoint, location, axis), r1 = DistanceToAxis(curve.EndPoint, location, axis);
                double h0 = (curve.StartPoint - location) * axis, h1 = (curve.EndPoint - location) * axis;
                GeoPoint c0 = location + h0 * axis;
                GeoVector radial = r0 > Precision.eps ? (curve.StartPoint - c0).Normalized : (curve.EndPoint - (location + h1 * axis)).Normalized;
                u0 = start; // the second half of a full revolution shares the frame of the first
                radial = Math.Cos(start) * radial - Math.Sin(start) * (axis ^ radial);
                if (Math.Abs(h1 - h0) < Precision.eps)
                {
                    ICurve[] loop = new ICurve[] { RotationArc(curve.StartPoint, location, axis, sweep), curve.CloneModified(ModOp.Rotate(location, axis, sweep)), RotationArc(curve.EndPoint, location, axis, sweep), curve.Clone() };
                    loop[2].Reverse();
                    loop[3].Reverse();
                    return Face.FromEdges(new PlaneSurface(new Plane(c0, radial, axis ^ radial)), new ICurve[][] { loop.Where(c => c.Length > Precision.eps).ToArray() });
                }
                if (Math.Abs(r1 - r0) < Precision.eps) surface = new CylindricalSurface(c0, r0 * radial, r0 * (axis ^ radial), curve.EndPoint - curve.StartPoint);
                else
                {
                    double hApex = h0 - r0 * (h1 - h0) / (r1 - r0);
                    GeoVector z = (r1 - r0) / (h1 - h0) > 0 ? axis : -axis;
                    double halfAngle = Math.Atan(Math.Abs((r1 - r0) / (h1 - h0)));
                    surface = new ConicalSurface(location + hApex * axis, radial, axis ^ radial, z, halfAngle, 0.0);
                    // v runs along the surface line from the apex
                    v0 = Math.Abs(h0 - hApex) / Math.Cos(halfAngle);
                    v1 = Math.Abs(h1 - hApex) / Math.Cos(halfAngle);
                }
            }
            else if (curve is Ellipse arc && arc.IsCircle && Math.Abs(arc.Normal * axis) < Precision.eps && DistanceToAxis(arc.Center, location, axis) > arc.Radius
                && Math.Abs(arc.Normal * (arc.Center - location)) < Precision.eps)
            {   // a circular arc in a plane through the axis gives a torus; the arc lies at u = start, v is its angle about its centre
                GeoPoint center = location + ((arc.Center - location) * axis) * axis;
                GeoVector radial = (arc.Center - center).Normalized;
                radial = Math.Cos(start) * radial - Math.Sin(start) * (axis ^ radial);
                ToroidalSurface torus = new ToroidalSurface(center, radial, axis ^ radial, axis, arc.Center | center, arc.Radius);
                double vm = torus.PositionOf(arc.PointAt(0.5)).y;
                v0 = torus.PositionOf(arc.StartPoint).y;
                vm = Math.IEEERemainder(vm - v0, 2.0 * Math.PI);
                v1 = v0 + 2.0 * vm;
                if (v1 < v0)
                {   // v must grow along the curve, as on the surface of revolution: the mirrored frame runs v the other way
                    torus = new ToroidalSurface(center, radial, axis ^ radial, -axis, arc.Center | center, arc.Radius);
                    v0 = -v0;
                    v1 = -v1;
                }
                u0 = start;
                surface = torus;
            }
            Face res = FaceFromCurves(surface, new[] {
                (RotationArc(curve.StartPoint, location, axis, sweep), (ICurve2D)new Line2D(new GeoPoint2D(u0, v0), new GeoPoint2D(u0 + sweep, v0))),
                (curve.CloneModified(ModOp.Rotate(location, axis, sweep)), new Line2D(new GeoPoint2D(u0 + sweep, v0), new GeoPoint2D(u0 + sweep, v1))),
                (RotationArc(curve.EndPoint, location, axis, sweep), new Line2D(new GeoPoint2D(u0 + sweep, v1), new GeoPoint2D(u0, v1))),
                (curve.Clone(), new Line2D(new GeoPoint2D(u0, v1), new GeoPoint2D(u0, v0))) });
            if (sweep >= 2 * Math.PI - 1e-9 || curve.IsClosed) Shell.ConnectFaces(new Face[] { res }, Precision.eps);
            return res;
        }
        /// <summary>
        /// Turns the faces of the shell so that every inner edge is used in opposite directions by its two faces.
        /// </summary>
        internal static void OrientConsistently(Shell shell)
        {
            HashSet<Face> ready = new HashSet<Face>();
            foreach (Face start in shell.Faces)
            {
                if (!ready.Add(start)) continue;
                Queue<Face> queue = new Queue<Face>();
                queue.Enqueue(start);
                while (queue.Count > 0)
                {
                    Face face = queue.Dequeue();
                    foreach (Edge edge in face.AllEdges)
                    {
                        if (edge.IsSeam()) continue;
                        Face other = edge.OtherFace(face);
                        if (other == null || ready.Contains(other)) continue;
                        if (edge.Forward(face) == edge.Forward(other)) other.MakeInverseOrientation();
                        ready.Add(other);
                        queue.Enqueue(other);
                    }
                }
            }
        }
        /// <summary>
        /// Sews the faces to a closed shell, turned so that its faces point outward, and makes the solid.
        /// </summary>
        private static Solid SolidFromFaces(List<Face> faces)
        {
            Shell[] shells = SewFaces(faces.ToArray(), Precision.eps, false);
            if (shells.Length == 0 || shells.Any(s => s.HasOpenEdgesExceptPoles())) return null;
            if (shells.Length == 1) return Solid.MakeSolid(shells[0]);
            // more closed shells (e.g. a profile with a hole revolved): the greatest is the outer shell, the others
            // are voids, turned inward
            Shell outer = shells.OrderByDescending(s => s.Volume(0.0)).First();
            Shell[] voids = shells.Where(s => s != outer).ToArray();
            foreach (Shell v in voids)
            {
                foreach (Face face in v.Faces) face.MakeInverseOrientation();
            }
            return Solid.MakeSolid(outer, voids);
        }
        /// <summary>
        /// Sews the faces and the faces of the shells of the list: closed results become solids, the others shells.
        /// </summary>
        public static List<IGeoObject> SewFacesAndShells(GeoObjectList toSew)
        {
            List<Face> faces = new List<Face>();
            foreach (IGeoObject go in toSew)
            {
                if (go is Face face) faces.Add((Face)face.Clone());
                else if (go is Shell shell) faces.AddRange(((Shell)shell.Clone()).Faces);
                else if (go is Solid solid) faces.AddRange(((Solid)solid.Clone()).Faces);
            }
            List<IGeoObject> res = new List<IGeoObject>();
            foreach (Shell shell in SewFaces(faces.ToArray(), Precision.eps, true))
            {
                if (shell.HasOpenEdgesExceptPoles()) res.Add(shell);
                else res.Add(Solid.MakeSolid(shell));
            }
            return res;
        }
    }
}
