/*
 * Turns the active model of a project into the text of a STEP Part 21 file and returns it as UTF-8
 * bytes. WriteToByteArray resets the shared state, writes the product, unit and context instances,
 * then walks the model through Collect. Collect sends solids, shells and single faces down to
 * ExportFace, which writes each face's edge loops and then its surface. Every instance goes
 * through Write, which appends it to the data buffer and hands back its number, so an instance is
 * always written before any instance that cites it. The vertex and edge dictionaries let a vertex
 * or edge shared by several faces appear once. The helpers use the fields that WriteToByteArray
 * sets up.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Writes the objects of a project as a STEP (ISO 10303-21, AP214) file: solids, shells and faces of the active
    /// model as MANIFOLD_SOLID_BREP / CLOSED_SHELL / OPEN_SHELL with ADVANCED_FACEs on planes, cylinders, cones,
    /// spheres, tori and B-spline surfaces, edges as lines, circles, ellipses and B-spline curves.
    /// </summary>
    public class ExportStep
    {
        /// <summary>
        /// Instance lines of the DATA section, built up by Write; the header is put in front of it
        /// only at the end.
        /// </summary>
        private StringBuilder data;
        /// <summary>
        /// Number the next written instance gets; it starts at 1, so 0 can serve as a "nothing
        /// written" mark.
        /// </summary>
        private int next;
        /// <summary>
        /// VERTEX_POINT number of each vertex already written, so that edges meeting at a vertex
        /// cite the same instance.
        /// </summary>
        private Dictionary<Vertex, int> vertices;
        /// <summary>
        /// EDGE_CURVE number of each edge already written, so that the two faces on either side of
        /// an edge cite one curve.
        /// </summary>
        private Dictionary<Edge, int> edges;

        public ExportStep()
        {
        }

        /// <summary>
        /// Writes the surfaces so that IFC can take them over (no surface kinds IFC lacks).
        /// </summary>
        public bool IfcCompatibleSurfaces { get; set; }

        public void WriteToFile(string fileName, Project project)
        {
            // The whole file is built in memory first, so nothing is written to disk if the export
            // throws.
            System.IO.File.WriteAllBytes(fileName, WriteToByteArray(project));
        }

        public byte[] WriteToByteArray(Project project)
        {
            // All state is reset here, so each export numbers its instances from #1 again and
            // keeps no vertices or edges from an earlier call.
            data = new StringBuilder();
            next = 1;
            vertices = new Dictionary<Vertex, int>();
            edges = new Dictionary<Edge, int>();
            // Text escapes the name, and the same quoted name is used as both the id and the name
            // of the PRODUCT.
            string name = Text(string.IsNullOrEmpty(project.FileName) ? "CyneVia" : System.IO.Path.GetFileNameWithoutExtension(project.FileName));
            int appContext = Write("APPLICATION_CONTEXT('automotive design')");
            Write("APPLICATION_PROTOCOL_DEFINITION('international standard','automotive_design',2000,#" + appContext + ")");
            int productContext = Write("PRODUCT_CONTEXT('',#" + appContext + ",'mechanical')");
            int product = Write("PRODUCT(" + name + "," + name + ",'',(#" + productContext + "))");
            int formation = Write("PRODUCT_DEFINITION_FORMATION('','',#" + product + ")");
            int definitionContext = Write("PRODUCT_DEFINITION_CONTEXT('part definition',#" + appContext + ",'design')");
            int definition = Write("PRODUCT_DEFINITION('design','',#" + formation + ",#" + definitionContext + ")");
            int shape = Write("PRODUCT_DEFINITION_SHAPE('','',#" + definition + ")");
            // Complex instances for the units: lengths in millimetres, plane angles in radians,
            // solid angles in steradians.
            int length = Write("(LENGTH_UNIT()NAMED_UNIT(*)SI_UNIT(.MILLI.,.METRE.))");
            int angle = Write("(NAMED_UNIT(*)PLANE_ANGLE_UNIT()SI_UNIT($,.RADIAN.))");
            int solidAngle = Write("(NAMED_UNIT(*)SI_UNIT($,.STERADIAN.)SOLID_ANGLE_UNIT())");
            // The distance accuracy is 1.E-06 in the length unit given just above, that is, in
            // millimetres.
            int uncertainty = Write("UNCERTAINTY_MEASURE_WITH_UNIT(LENGTH_MEASURE(1.E-06),#" + length + ",'distance_accuracy_value','')");
            int context = Write("(GEOMETRIC_REPRESENTATION_CONTEXT(3)GLOBAL_UNCERTAINTY_ASSIGNED_CONTEXT((#" + uncertainty + "))GLOBAL_UNIT_ASSIGNED_CONTEXT((#" + length + ",#" + angle + ",#" + solidAngle + "))REPRESENTATION_CONTEXT('',''))");
            List<int> items = new List<int>();
            // Starts true and stays true only while every top level item is a solid or a closed
            // shell; an empty model also keeps it true.
            bool onlySolids = true;
            foreach (IGeoObject go in project.GetActiveModel()) Collect(go, items, ref onlySolids);
            // The representation also holds a placement at the origin with the standard axes.
            items.Add(Placement(GeoPoint.Origin, GeoVector.ZAxis, GeoVector.XAxis));
            // A single open shell or face switches the whole model to a manifold surface
            // representation.
            int representation = Write((onlySolids ? "ADVANCED_BREP_SHAPE_REPRESENTATION" : "MANIFOLD_SURFACE_SHAPE_REPRESENTATION") + "('',(" + string.Join(",", items.Select(i => "#" + i)) + "),#" + context + ")");
            Write("SHAPE_DEFINITION_REPRESENTATION(#" + shape + ",#" + representation + ")");
            StringBuilder res = new StringBuilder();
            res.Append("ISO-10303-21;\nHEADER;\nFILE_DESCRIPTION(('CyneVia STEP export'),'2;1');\n");
            // The time stamp is taken in UTC and written with the invariant culture, so the format
            // does not depend on the machine's settings.
            res.Append("FILE_NAME(" + name + ",'" + DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) + "',(''),(''),'RalveLin','CyneVia','');\n");
            res.Append("FILE_SCHEMA(('AUTOMOTIVE_DESIGN { 1 0 10303 214 1 1 1 1 }'));\nENDSEC;\nDATA;\n");
            res.Append(data);
            res.Append("ENDSEC;\nEND-ISO-10303-21;\n");
            // The header goes in front of the data only now, after every instance has been
            // numbered and written.
            return Encoding.UTF8.GetBytes(res.ToString());
        }

        private void Collect(IGeoObject go, List<int> items, ref bool onlySolids)
        {
            // The type tests run in this order, so a solid or shell with children is written as a
            // whole and its children are not visited one by one.
            if (go is Solid solid) items.Add(ExportSolid(solid));
            else if (go is Shell shell)
            {
                // A closed shell keeps the solid representation; an open one turns it into a
                // surface representation.
                onlySolids &= shell.IsClosed;
                items.Add(ExportShell(shell, true));
            }
            else if (go is Face face)
            {
                onlySolids = false;
                items.Add(ExportSingleFace(face));
            }
            else if (go is Block || go is BlockRef || go.HasChildren())
            {
                // Groups are entered recursively; a child that is none of these kinds (a curve,
                // for instance) adds nothing.
                for (int i = 0; i < go.NumChildren; i++) Collect(go.Child(i), items, ref onlySolids);
            }
        }

        /// <summary>Appends the instance "#n=definition;" and returns n.</summary>
        internal int Write(string definition)
        {
            // The number is taken before the append, so the returned id matches the "#n=" written
            // on this line.
            int id = next++;
            data.Append('#').Append(id.ToString(CultureInfo.InvariantCulture)).Append('=').Append(definition).Append(";\n");
            return id;
        }

        /// <summary>
        /// Single quotes are doubled and semicolons become commas, e.g. a'b;c gives 'a''b,c'; null
        /// gives ''.
        /// </summary>
        internal static string Text(string s) => "'" + (s ?? "").Replace("'", "''").Replace(";", ",") + "'";

        internal static string Real(double d)
        {
            // The round-trip format keeps every digit of the double, and the invariant culture
            // keeps '.' as the decimal mark.
            string s = d.ToString("R", CultureInfo.InvariantCulture);
            // STEP reals need a decimal point: 1 becomes "1." and 1E-06 becomes "1.E-06", while
            // 0.5 is left as it is.
            if (s.IndexOf('.') >= 0) return s;
            int e = s.IndexOf('E');
            return e < 0 ? s + "." : s.Substring(0, e) + "." + s.Substring(e);
        }

        private static string Bool(bool b) => b ? ".T." : ".F.";
        private static string Ids(IEnumerable<int> ids) => "(" + string.Join(",", ids.Select(i => "#" + i)) + ")";

        internal int Point(GeoPoint p) => Write("CARTESIAN_POINT('',(" + Real(p.x) + "," + Real(p.y) + "," + Real(p.z) + "))");
        internal int Direction(GeoVector v)
        {
            // STEP directions are written as unit vectors, so the length of the given vector is
            // dropped.
            v = v.Normalized;
            return Write("DIRECTION('',(" + Real(v.x) + "," + Real(v.y) + "," + Real(v.z) + "))");
        }
        internal int Placement(GeoPoint location, GeoVector axis, GeoVector refDirection)
        {
            // the reference direction must be perpendicular to the axis
            GeoVector z = axis.Normalized;
            // Removes the part of the reference direction that lies along the axis.
            GeoVector x = refDirection - (refDirection * z) * z;
            // If the reference is parallel to the axis, another axis is chosen. E.g. axis (1,0,0)
            // with reference (2,0,0) leaves a zero vector, |z.x| = 1 is not below 0.9, so Y is
            // used and x = (0,1,0).
            if (x.Length < 1e-12) x = Math.Abs(z.x) < 0.9 ? GeoVector.XAxis - z.x * z : GeoVector.YAxis - z.y * z;
            // The arguments are built from left to right, so the point and both directions are
            // written before the placement that cites them.
            return Write("AXIS2_PLACEMENT_3D(''," + "#" + Point(location) + ",#" + Direction(z) + ",#" + Direction(x) + ")");
        }

        /// <summary>A solid: MANIFOLD_SOLID_BREP of its outer shell.</summary>
        internal int ExportSolid(Solid solid)
        {
            // Shells[0] is taken as the outer shell; the solid's name goes on the brep.
            int shell = ExportShell(solid.Shells[0], true);
            return Write("MANIFOLD_SOLID_BREP(" + Text(solid.Name) + ",#" + shell + ")");
        }

        /// <summary>A shell: CLOSED_SHELL or OPEN_SHELL of its faces; top level open shells go into a SHELL_BASED_SURFACE_MODEL.</summary>
        internal int ExportShell(Shell shell, bool topLevel)
        {
            List<int> faces = new List<int>();
            // Faces are written first, since the shell line needs their numbers.
            foreach (Face face in shell.Faces) faces.Add(ExportFace(face));
            bool closed = shell.IsClosed;
            int res = Write((closed ? "CLOSED_SHELL" : "OPEN_SHELL") + "(" + Text(shell.Name) + "," + Ids(faces) + ")");
            // The id returned is then that of the surface model, not of the open shell inside it.
            if (topLevel && !closed) res = Write("SHELL_BASED_SURFACE_MODEL(''," + Ids(new[] { res }) + ")");
            return res;
        }

        /// <summary>A single face on the top level is written as an open shell of one face.</summary>
        internal int ExportSingleFace(Face face)
        {
            int f = ExportFace(face);
            // The inner Write runs while the outer line is being built, so the OPEN_SHELL gets its
            // number before the SHELL_BASED_SURFACE_MODEL does.
            return Write("SHELL_BASED_SURFACE_MODEL(''," + Ids(new[] { Write("OPEN_SHELL(''," + Ids(new[] { f }) + ")") }) + ")");
        }

        /// <summary>ADVANCED_FACE with its bounds and surface.</summary>
        internal int ExportFace(Face face)
        {
            List<int> bounds = new List<int>();
            int outline = Loop(face, face.OutlineEdges);
            // Loop returns 0 when every edge was left out; then no outer bound is written.
            if (outline > 0) bounds.Add(Write("FACE_OUTER_BOUND('',#" + outline + ",.T.)"));
            for (int i = 0; i < face.HoleCount; i++)
            {
                int hole = Loop(face, face.HoleEdges(i));
                // Every bound is flagged .T.; the direction of travel is carried by the
                // ORIENTED_EDGEs instead.
                if (hole > 0) bounds.Add(Write("FACE_BOUND('',#" + hole + ",.T.)"));
            }
            // The surface is written after the bounds, and sameSense tells whether the face's
            // normal agrees with the surface's own.
            int surface = Surface(face, out bool sameSense);
            return Write("ADVANCED_FACE(" + Text(face.Name) + "," + Ids(bounds) + ",#" + surface + "," + Bool(sameSense) + ")");
        }

        /// <summary>
        /// EDGE_LOOP of the edges as they follow each other on the face (a seam is used twice, once with each of its
        /// 2d curves and their directions). Edges collapsed to a point (poles) are left out.
        /// </summary>
        private int Loop(Face face, Edge[] loop)
        {
            List<int> oriented = new List<int>();
            List<Curve2D.ICurve2D> used = new List<Curve2D.ICurve2D>();
            foreach (Edge e in loop)
            {
                // The 2d curves already used in this loop are passed along, so a seam met a second
                // time gets its other 2d curve.
                Curve2D.ICurve2D c2d = e.Curve2D(face, used.ToArray());
                bool forward = e.Forward(face, c2d);
                // The curve is recorded before the degenerate test, so leaving out a pole does not
                // upset the seam bookkeeping.
                used.Add(c2d);
                if (e.Curve3D == null || e.Curve3D.Length < Precision.eps) continue;
                // The '*' values take the start and end from the EDGE_CURVE, which is shared and
                // gets its direction from Forward.
                oriented.Add(Write("ORIENTED_EDGE('',*,*,#" + EdgeCurve(e) + "," + Bool(forward) + ")"));
            }
            // 0 can be told apart from a real id, since numbering starts at 1.
            if (oriented.Count == 0) return 0;
            return Write("EDGE_LOOP(''," + Ids(oriented) + ")");
        }

        private int VertexPoint(Vertex v, GeoPoint position)
        {
            // Only real vertices are cached; without a vertex a new point is written at the given
            // position each time.
            if (v != null && vertices.TryGetValue(v, out int id)) return id;
            id = Write("VERTEX_POINT('',#" + Point(v != null ? v.Position : position) + ")");
            if (v != null) vertices[v] = id;
            return id;
        }

        /// <summary>EDGE_CURVE from the start to the end of the edge's 3d curve (written once per edge).</summary>
        private int EdgeCurve(Edge edge)
        {
            // The first face that meets an edge writes it; the second face only cites it with its
            // own orientation.
            if (edges.TryGetValue(edge, out int id)) return id;
            ICurve c = edge.Curve3D;
            Vertex v1 = edge.Vertex1, v2 = edge.Vertex2;
            // The vertices are swapped so that v1 is the one the | measure puts nearer the curve's
            // start, which the EDGE_CURVE requires as its start.
            if (v1 != null && v2 != null && (v1.Position | c.StartPoint) > (v2.Position | c.StartPoint)) { Vertex t = v1; v1 = v2; v2 = t; }
            int start = VertexPoint(v1, c.StartPoint);
            // A closed curve with no second vertex, or with both ends on one vertex, starts and
            // ends at the same VERTEX_POINT.
            int end = c.IsClosed && (v2 == null || v2 == v1) ? start : VertexPoint(v2, c.EndPoint);
            // The 3d curve is written in its own direction, so the edge's sense is always .T.
            id = Write("EDGE_CURVE('',#" + start + ",#" + end + ",#" + Curve(c) + ",.T.)");
            edges[edge] = id;
            return id;
        }

        /// <summary>The unbounded curve that carries the 3d curve, in the direction of the curve.</summary>
        internal int Curve(ICurve c)
        {
            switch (c)
            {
                case Line line:
                    {
                        GeoVector d = line.EndPoint - line.StartPoint;
                        // The vector's magnitude is the segment length, so the line's unit
                        // parameter runs from the start point to the end point.
                        int vector = Write("VECTOR('',#" + Direction(d) + "," + Real(d.Length) + ")");
                        return Write("LINE('',#" + Point(line.StartPoint) + ",#" + vector + ")");
                    }
                // Only ellipses whose axes are perpendicular are written as conics; any other
                // ellipse falls through to the spline case.
                case Ellipse e when Math.Abs(e.MajorAxis * e.MinorAxis) < 1e-9 * e.MajorRadius * e.MinorRadius:
                    {
                        // the STEP conic runs counterclockwise about its axis: a negative sweep turns the axis over
                        GeoVector axis = e.SweepParameter < 0 ? e.MinorAxis ^ e.MajorAxis : e.MajorAxis ^ e.MinorAxis;
                        // The major axis is the reference direction, so the parameter of the conic
                        // is measured from it.
                        int placement = Placement(e.Center, axis, e.MajorAxis);
                        if (e.IsCircle) return Write("CIRCLE('',#" + placement + "," + Real(e.Radius) + ")");
                        return Write("ELLIPSE('',#" + placement + "," + Real(e.MajorRadius) + "," + Real(e.MinorRadius) + ")");
                    }
                case Polyline polyline when !polyline.IsClosed:
                    // An open polyline becomes a POLYLINE of its vertices; a closed one is
                    // approximated as a spline below.
                    return Write("POLYLINE(''," + Ids(polyline.Vertices.Select(Point).ToList()) + ")");
                default:
                    {
                        BSpline bs = c as BSpline;
                        // && binds tighter than ||, so a spline is kept only if it is open, or
                        // closed with equal first and last pole, and both its ends lie within 1e-9
                        // of its end poles; bs == null is tested first, so the later terms never
                        // dereference null.
                        if (bs == null || bs.IsClosed && bs.Degree > 0 && !bs.Poles.First().Equals(bs.Poles.Last()) || (bs.StartPoint | bs.Poles.First()) > 1e-9 || (bs.EndPoint | bs.Poles.Last()) > 1e-9)
                        {
                            // any other curve (or a periodic or trimmed spline) goes as a cubic spline through points on it
                            GeoPoint[] points = new GeoPoint[33];
                            // 33 points: PointAt(0), PointAt(1/32), up to PointAt(1).
                            for (int i = 0; i < points.Length; i++) points[i] = c.PointAt(i / 32.0);
                            bs = BSpline.Construct();
                            bs.ThroughPoints(points, 3, false);
                        }
                        return BSplineCurve(bs);
                    }
            }
        }

        private int BSplineCurve(BSpline bs)
        {
            // The multiplicities and knots are taken as the spline stores them, already in STEP's
            // compressed form.
            string poles = Ids(bs.Poles.Select(Point).ToList());
            string mults = "(" + string.Join(",", bs.Multiplicities.Select(m => m.ToString(CultureInfo.InvariantCulture))) + ")";
            string knots = "(" + string.Join(",", bs.Knots.Select(Real)) + ")";
            if (bs.Weights == null) return Write("B_SPLINE_CURVE_WITH_KNOTS(''," + bs.Degree + "," + poles + ",.UNSPECIFIED.,.F.,.F.," + mults + "," + knots + ",.UNSPECIFIED.)");
            // A rational curve has to be a complex instance, whose parts are listed in
            // alphabetical order; the weights go in RATIONAL_B_SPLINE_CURVE.
            return Write("(BOUNDED_CURVE()B_SPLINE_CURVE(" + bs.Degree + "," + poles + ",.UNSPECIFIED.,.F.,.F.)B_SPLINE_CURVE_WITH_KNOTS(" + mults + "," + knots + ",.UNSPECIFIED.)CURVE()GEOMETRIC_REPRESENTATION_ITEM()RATIONAL_B_SPLINE_CURVE((" + string.Join(",", bs.Weights.Select(Real)) + "))REPRESENTATION_ITEM(''))");
        }

        /// <summary>
        /// The surface of the face. <paramref name="sameSense"/> tells whether the STEP surface normal points the way the
        /// face's normal points (checked at a point inside the face).
        /// </summary>
        private int Surface(Face face, out bool sameSense)
        {
            ISurface s = face.Surface;
            BoundingRect domain = face.Domain;
            // The normals are compared at the centre of the face's parameter domain, or at (0,0)
            // if the domain is empty.
            GeoPoint2D uv = domain.IsEmpty() ? GeoPoint2D.Origin : domain.GetCenter();
            GeoPoint p = s.PointAt(uv);
            GeoVector n = s.GetNormal(uv);
            GeoVector stepNormal;
            int res;
            switch (s)
            {
                case PlaneSurface plane:
                    res = Write("PLANE('',#" + Placement(plane.Location, plane.Normal, plane.DirectionX) + ")");
                    stepNormal = plane.Normal;
                    break;
                case CylindricalSurface cyl when cyl.IsRealCylinder:
                    res = Write("CYLINDRICAL_SURFACE('',#" + Placement(cyl.Location, cyl.ZAxis, cyl.XAxis) + "," + Real(cyl.Radius) + ")");
                    // The STEP normal of a cylinder points away from its axis: p minus the foot of
                    // the perpendicular from p onto the axis.
                    stepNormal = p - (cyl.Location + ((p - cyl.Location) * cyl.ZAxis.Normalized) * cyl.ZAxis.Normalized);
                    break;
                case SphericalSurface sphere when sphere.IsRealSphere:
                    // RadiusX is written as the radius of the sphere.
                    res = Write("SPHERICAL_SURFACE('',#" + Placement(sphere.Location, sphere.ZAxis, sphere.XAxis) + "," + Real(sphere.RadiusX) + ")");
                    stepNormal = p - sphere.Location;
                    break;
                case ToroidalSurface torus:
                    {
                        res = Write("TOROIDAL_SURFACE('',#" + Placement(torus.Location, torus.ZAxis, torus.XAxis) + "," + Real(torus.MajorRadius) + "," + Real(torus.MinorRadius) + ")");
                        GeoVector z = torus.ZAxis.Normalized;
                        GeoVector radial = (p - torus.Location) - ((p - torus.Location) * z) * z;
                        // E.g. a torus at the origin about z with major radius 10 and p =
                        // (12,0,0): radial is (1,0,0), the core circle point is (10,0,0), and
                        // stepNormal (2,0,0) points outwards.
                        stepNormal = p - (torus.Location + torus.MajorRadius * radial.Normalized);
                        break;
                    }
                // With IfcCompatibleSurfaces set, or an opening angle outside (0, π), the cone
                // goes to the spline approximation instead.
                case ConicalSurface cone when !IfcCompatibleSurfaces && cone.OpeningAngle.Radian > 0 && cone.OpeningAngle.Radian < Math.PI:
                    {
                        double semiAngle = cone.OpeningAngle.Radian / 2;
                        // placed at the apex with radius 0; the cone opens towards the positive axis
                        GeoVector z = cone.ZAxis.Normalized;
                        double v = (p - cone.Location) * z;
                        // If p lies behind the apex the axis is turned over, so the part of the
                        // cone holding the face is the one that opens along the placement axis.
                        if (v < 0) z = -z;
                        res = Write("CONICAL_SURFACE('',#" + Placement(cone.Location, z, cone.XAxis) + ",0.," + Real(semiAngle) + ")");
                        GeoVector radial = (p - cone.Location) - ((p - cone.Location) * z) * z;
                        // The outward normal tilts back against the axis: with a 45° half angle
                        // and radial (1,0,0) it is (0.707,0,-0.707), at right angles to the line
                        // (1,0,1) on the cone.
                        stepNormal = Math.Cos(semiAngle) * radial.Normalized - Math.Sin(semiAngle) * z;
                        break;
                    }
                case NurbsSurface nurbs when !nurbs.IsUPeriodic && !nurbs.IsVPeriodic:
                    res = BSplineSurface(nurbs);
                    // The normal of a B-spline surface is the cross product of its u and v
                    // derivatives.
                    stepNormal = nurbs.UDirection(uv) ^ nurbs.VDirection(uv);
                    break;
                default:
                    {
                        // other surfaces go as a cubic B-spline surface through a grid of points over the face's domain
                        NurbsSurface approximation = Approximate(s, domain);
                        res = BSplineSurface(approximation);
                        // The approximation has its own parameters, so the face's point is looked
                        // up on it again before taking the normal.
                        GeoPoint2D a = approximation.PositionOf(p);
                        stepNormal = approximation.UDirection(a) ^ approximation.VDirection(a);
                        break;
                    }
            }
            // A normal exactly at right angles to the face's normal still counts as the same
            // sense.
            sameSense = stepNormal * n >= 0;
            return res;
        }

        private static NurbsSurface Approximate(ISurface s, BoundingRect domain)
        {
            const int n = 16;
            // The grid reaches 2% beyond the domain on every side, so the face's edges lie inside
            // the approximated surface.
            double du = domain.Width * 0.02, dv = domain.Height * 0.02;
            GeoPoint[,] grid = new GeoPoint[n + 1, n + 1];
            for (int i = 0; i <= n; i++)
                for (int j = 0; j <= n; j++)
                    grid[i, j] = s.PointAt(new GeoPoint2D(domain.Left - du + i * (domain.Width + 2 * du) / n, domain.Bottom - dv + j * (domain.Height + 2 * dv) / n));
            return new NurbsSurface(grid, 3, 3, false, false);
        }

        internal int BSplineSurface(NurbsSurface nurbs)
        {
            GeoPoint[,] poles = nurbs.Poles;
            double[,] weights = nurbs.Weights;
            // The surface stores its knots one entry per repetition; STEP wants each distinct
            // value once with its multiplicity.
            Compress(nurbs.UKnots, out double[] uKnots, out int[] uMults);
            Compress(nurbs.VKnots, out double[] vKnots, out int[] vMults);
            StringBuilder grid = new StringBuilder("(");
            for (int i = 0; i < poles.GetLength(0); i++)
            {
                if (i > 0) grid.Append(',');
                List<int> row = new List<int>();
                // Each row of the first pole index becomes one inner list of the control point
                // grid.
                for (int j = 0; j < poles.GetLength(1); j++) row.Add(Point(poles[i, j]));
                grid.Append(Ids(row));
            }
            grid.Append(')');
            // The form is left unspecified, and the surface is written as open in u and v and not
            // self intersecting.
            string common = nurbs.UDegree + "," + nurbs.VDegree + "," + grid + ",.UNSPECIFIED.,.F.,.F.,.F.";
            string knots = "(" + string.Join(",", uMults) + "),(" + string.Join(",", vMults) + "),(" + string.Join(",", uKnots.Select(Real)) + "),(" + string.Join(",", vKnots.Select(Real)) + "),.UNSPECIFIED.";
            if (weights == null) return Write("B_SPLINE_SURFACE_WITH_KNOTS(''," + common + "," + knots + ")");
            StringBuilder w = new StringBuilder("(");
            for (int i = 0; i < weights.GetLength(0); i++)
            {
                if (i > 0) w.Append(',');
                w.Append('(');
                for (int j = 0; j < weights.GetLength(1); j++) w.Append(j > 0 ? "," : "").Append(Real(weights[i, j]));
                w.Append(')');
            }
            w.Append(')');
            // As with rational curves, the parts of the complex instance are given in alphabetical
            // order, with the weights in the same grid shape as the poles.
            return Write("(BOUNDED_SURFACE()B_SPLINE_SURFACE(" + common + ")B_SPLINE_SURFACE_WITH_KNOTS(" + knots + ")GEOMETRIC_REPRESENTATION_ITEM()RATIONAL_B_SPLINE_SURFACE(" + w + ")REPRESENTATION_ITEM('')SURFACE())");
        }

        private static void Compress(double[] flat, out double[] knots, out int[] mults)
        {
            List<double> k = new List<double>();
            List<int> m = new List<int>();
            foreach (double d in flat)
            {
                // Only neighbouring values are compared, so this expects sorted knots:
                // [0,0,0,0,0.5,1,1,1,1] gives knots [0,0.5,1] and multiplicities [4,1,4].
                if (k.Count > 0 && Math.Abs(k[k.Count - 1] - d) < 1e-12) m[m.Count - 1]++;
                else { k.Add(d); m.Add(1); }
            }
            knots = k.ToArray();
            // Empty input gives two empty arrays.
            mults = m.ToArray();
        }
    }
}
