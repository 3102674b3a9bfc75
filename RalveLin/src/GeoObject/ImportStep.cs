/*
 * Turns the B-rep entities of a STEP file into kernel shells and solids. Read parses the file and
 * sets the unit factors and tolerance once. It then walks the instances twice: breps first, then
 * shells that no brep used. Each shell is built face by face: MakeFace reads the surface and fixes
 * its orientation, Loop and BuildLoop turn the oriented edges into parameter curves on that
 * surface and add pole edges, and the faces are then connected by tolerance. Vertices and edge
 * curves are cached by instance id, so a STEP edge used twice gives one curve object, which
 * SeparateSeams relies on to find seams.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Reads the B-rep solids and shells of a STEP file (AP203/AP214: MANIFOLD_SOLID_BREP, CLOSED_SHELL, OPEN_SHELL with
    /// ADVANCED_FACE or FACE_SURFACE on planes, cylinders, cones, spheres, tori and B-spline surfaces; lines, circles,
    /// ellipses, polylines and B-spline curves as edges). Closed shells become solids.
    /// </summary>
    public class ImportStep
    {
        private StepParser parser;
        /// <summary>
        /// The factors convert lengths to millimetres (a MILLI prefix gives 1) and angles to
        /// radians; precision is the model tolerance read from the file.
        /// </summary>
        private double lengthFactor = 1.0, angleFactor = 1.0, precision = 1e-6;
        /// <summary>
        /// Caches keyed by STEP instance id: a vertex or edge met again returns the same object.
        /// </summary>
        private readonly Dictionary<int, Vertex> vertices = new Dictionary<int, Vertex>();
        private readonly Dictionary<int, ICurve> edgeCurves = new Dictionary<int, ICurve>();

        public GeoObjectList Read(string fileName)
        {
            // ReadUnits must run before any geometry is read, because Point and the radii apply
            // lengthFactor at read time.
            parser = StepParser.ReadFile(fileName);
            ReadUnits();
            GeoObjectList res = new GeoObjectList();
            HashSet<int> used = new HashSet<int>();
            foreach (KeyValuePair<int, List<StepParser.Entity>> instance in parser.Instances)
            {
                StepParser.Entity e = instance.Value[0];
                // Only simple (single-part) instances are taken; Args[1] is the outer shell, and
                // only that shell is read.
                if (instance.Value.Count != 1 || e.Name != "MANIFOLD_SOLID_BREP" && e.Name != "BREP_WITH_VOIDS") continue;
                int shellId = RefId(e.Args[1], instance.Key);
                // Shells taken here are skipped in the second pass, which would otherwise add them
                // again.
                used.Add(shellId);
                Shell outer = MakeShell(shellId);
                // A shell that does not close stays a shell rather than a solid.
                res.Add(outer.IsClosed ? (IGeoObject)Solid.MakeSolid(outer) : outer);
            }
            foreach (KeyValuePair<int, List<StepParser.Entity>> instance in parser.Instances)
            {
                string name = instance.Value[0].Name;
                if (instance.Value.Count != 1 || (name != "CLOSED_SHELL" && name != "OPEN_SHELL") || used.Contains(instance.Key)) continue;
                Shell shell = MakeShell(instance.Key);
                // An OPEN_SHELL stays a shell even if it happens to close.
                res.Add(name == "CLOSED_SHELL" && shell.IsClosed ? (IGeoObject)Solid.MakeSolid(shell) : shell);
            }
            if (res.Count == 0) throw new InvalidDataException("The STEP file contains no solids, shells or faces that can be read.");
            return res;
        }

        /// <summary>
        /// Errors name the instance id, e.g. "STEP #12: a reference expected".
        /// </summary>
        private static InvalidDataException Error(int id, string message) => new InvalidDataException("STEP #" + id + ": " + message);

        private StepParser.Entity Simple(int id)
        {
            // Complex instances have several parts; only the first is returned here.
            if (!parser.Instances.TryGetValue(id, out List<StepParser.Entity> list)) throw Error(id, "the instance is missing");
            return list[0];
        }
        private static int RefId(object arg, int from)
        {
            if (arg is StepParser.Ref r) return r.Id;
            throw Error(from, "a reference expected");
        }
        private static double Number(object arg, int from)
        {
            if (arg is double d) return d;
            // Also accepts a typed value that wraps a single number.
            if (arg is StepParser.Entity typed && typed.Args.Count == 1 && typed.Args[0] is double t) return t;
            throw Error(from, "a number expected");
        }
        private static List<object> List(object arg, int from) => arg as List<object> ?? throw Error(from, "a list expected");

        /// <summary>Length unit (millimetres, metres, inches...) and plane angle unit (radians or degrees).</summary>
        private void ReadUnits()
        {
            // Units appear as complex instances combining LENGTH_UNIT or PLANE_ANGLE_UNIT with
            // SI_UNIT or CONVERSION_BASED_UNIT, so all parts of an instance are searched; a later
            // matching instance overwrites an earlier one.
            foreach (KeyValuePair<int, List<StepParser.Entity>> instance in parser.Instances)
            {
                List<StepParser.Entity> parts = instance.Value;
                bool length = parts.Any(p => p.Name == "LENGTH_UNIT"), angle = parts.Any(p => p.Name == "PLANE_ANGLE_UNIT");
                if (!length && !angle) continue;
                StepParser.Entity si = parts.FirstOrDefault(p => p.Name == "SI_UNIT");
                StepParser.Entity conversion = parts.FirstOrDefault(p => p.Name == "CONVERSION_BASED_UNIT");
                if (length && si != null && si.Args.Count == 2)
                {
                    string prefix = (si.Args[0] as StepParser.Enum)?.Value;
                    // SI_UNIT's first argument is the prefix, and the factors give millimetres: no
                    // prefix (metre) 1000, CENTI 10, MICRO 0.001, KILO 1e6; any other prefix also
                    // gives 1000.
                    lengthFactor = prefix == "MILLI" ? 1.0 : prefix == "CENTI" ? 10.0 : prefix == "MICRO" ? 1e-3 : prefix == "KILO" ? 1e6 : 1000.0;
                }
                else if (length && conversion != null)
                {
                    string name = (conversion.Args[0] as string ?? "").ToUpperInvariant();
                    // Only inch (25.4) and foot (304.8) are recognized by name; any other
                    // conversion-based length keeps factor 1.
                    lengthFactor = name.Contains("INCH") ? 25.4 : name.Contains("FOOT") ? 304.8 : 1.0;
                }
                // Any conversion-based angle unit is taken as degrees; otherwise angles stay in
                // radians (factor 1).
                if (angle && conversion != null) angleFactor = Math.PI / 180.0;
            }
            foreach (List<StepParser.Entity> parts in parser.Instances.Values)
            {
                // Runs after the unit loop so the tolerance uses the final lengthFactor: 0.001
                // with metres gives 1 mm. Non-positive values are ignored, and the result is at
                // least 1e-9.
                if (parts[0].Name == "UNCERTAINTY_MEASURE_WITH_UNIT" && parts[0].Args.Count > 0 && parts[0].Args[0] is StepParser.Entity m && m.Args.Count == 1 && m.Args[0] is double u && u > 0)
                    precision = Math.Max(u * lengthFactor, 1e-9);
            }
        }

        private GeoPoint Point(int id)
        {
            StepParser.Entity e = Simple(id);
            // A VERTEX_POINT is followed to its point, so vertex ids can be passed in directly.
            if (e.Name == "VERTEX_POINT") return Point(RefId(e.Args[1], id));
            if (e.Name != "CARTESIAN_POINT") throw Error(id, "CARTESIAN_POINT expected, found " + e.Name);
            List<object> c = List(e.Args[1], id);
            // Two-coordinate points get z = 0; coordinates are scaled to millimetres.
            return new GeoPoint(lengthFactor * Number(c[0], id), lengthFactor * Number(c[1], id), c.Count > 2 ? lengthFactor * Number(c[2], id) : 0.0);
        }
        private GeoVector Direction(int id)
        {
            StepParser.Entity e = Simple(id);
            // A VECTOR contributes only its direction; the normalization drops its magnitude.
            if (e.Name == "VECTOR") return Direction(RefId(e.Args[1], id));
            if (e.Name != "DIRECTION") throw Error(id, "DIRECTION expected, found " + e.Name);
            List<object> c = List(e.Args[1], id);
            return new GeoVector(Number(c[0], id), Number(c[1], id), c.Count > 2 ? Number(c[2], id) : 0.0).Normalized;
        }
        /// <summary>AXIS2_PLACEMENT_3D: location and the unit axes x, y, z.</summary>
        private void Placement(int id, out GeoPoint location, out GeoVector x, out GeoVector y, out GeoVector z)
        {
            StepParser.Entity e = Simple(id);
            if (e.Name != "AXIS2_PLACEMENT_3D") throw Error(id, "AXIS2_PLACEMENT_3D expected, found " + e.Name);
            location = Point(RefId(e.Args[1], id));
            // A missing (non-reference) axis defaults to +z, and a missing reference direction to
            // +x, or to +y when z is close to the x axis (|z.x| ≥ 0.9), so x never starts nearly
            // parallel to z.
            z = e.Args[2] is StepParser.Ref ? Direction(RefId(e.Args[2], id)) : GeoVector.ZAxis;
            x = e.Args[3] is StepParser.Ref ? Direction(RefId(e.Args[3], id)) : (Math.Abs(z.x) < 0.9 ? GeoVector.XAxis : GeoVector.YAxis);
            // Gram-Schmidt: the part of x along z is removed and y = z × x completes a
            // right-handed frame; e.g. z = (0,0,1), x = (1,0,1) gives x = (1,0,0), y = (0,1,0).
            x = (x - (x * z) * z).Normalized;
            y = z ^ x;
        }

        private Vertex Vertex(int id)
        {
            // One Vertex object per STEP id, shared by every edge that uses it; EdgeCurve compares
            // vertices by reference.
            if (!vertices.TryGetValue(id, out Vertex v)) vertices[id] = v = new Vertex(Point(id));
            return v;
        }

        private Shell MakeShell(int id)
        {
            StepParser.Entity e = Simple(id);
            if (e.Name != "CLOSED_SHELL" && e.Name != "OPEN_SHELL") throw Error(id, "a shell expected, found " + e.Name);
            List<Face> faces = new List<Face>();
            foreach (object f in List(e.Args[1], id)) faces.Add(MakeFace(RefId(f, id)));
            Face[] all = faces.ToArray();
            // Faces are connected with a tolerance of ten times the model precision before the
            // shell is formed.
            Shell.ConnectFaces(all, precision * 10, 0.0);
            Shell res = Shell.MakeShell(all, false);
            if (e.Args[0] is string name && name.Length > 0) res.Name = name;
            return res;
        }

        private Face MakeFace(int id)
        {
            StepParser.Entity e = Simple(id);
            if (e.Name != "ADVANCED_FACE" && e.Name != "FACE_SURFACE") throw Error(id, "a face expected, found " + e.Name);
            // ADVANCED_FACE arguments: name, bounds, surface, same_sense; a missing or non-boolean
            // same_sense counts as true.
            ISurface surface = Surface(RefId(e.Args[2], id), out Func<GeoPoint, GeoVector> stepNormal);
            bool sameSense = !(e.Args[3] is bool b) || b;
            // the face's normal is the STEP surface normal (turned over without same sense); the kernel's surface normal must point that way
            GeoPoint2D test = new GeoPoint2D(0.3, 0.3);
            // A NURBS surface's parameters need not start at 0, so its test point is placed at 37%
            // and 41% of its natural range; analytic surfaces use (0.3, 0.3).
            if (surface is NurbsSurface) { surface.GetNaturalBounds(out double u0, out double u1, out double v0, out double v1); test = new GeoPoint2D(u0 + 0.37 * (u1 - u0), v0 + 0.41 * (v1 - v0)); }
            GeoPoint p = surface.PointAt(test);
            // The surface is reversed when kernel and STEP normals agree but same_sense is false,
            // or disagree while it is true; e.g. sameSense = true and a negative dot product give
            // (false != true), so a reversed clone is used.
            if ((surface.GetNormal(test) * stepNormal(p) > 0) != sameSense)
            {
                surface = surface.Clone();
                surface.ReverseOrientation();
            }
            Face face = Face.Construct();
            Edge[] outline = null;
            List<Edge[]> loops = new List<Edge[]>();
            BoundingRect reference = BoundingRect.EmptyBoundingRect;
            foreach (object boundRef in List(e.Args[1], id))
            {
                int boundId = RefId(boundRef, id);
                StepParser.Entity bound = Simple(boundId);
                if (bound.Name != "FACE_BOUND" && bound.Name != "FACE_OUTER_BOUND") throw Error(boundId, "a face bound expected, found " + bound.Name);
                // FACE_BOUND arguments: name, loop, orientation (missing means true). A bound
                // counts as outer if declared so or if it is the face's only bound; reference
                // carries the first loop's extent to later loops for periodic alignment.
                Edge[] loop = Loop(face, surface, RefId(bound.Args[1], boundId), !(bound.Args[2] is bool o) || o, bound.Name == "FACE_OUTER_BOUND" || List(e.Args[1], id).Count == 1, ref reference);
                // A VERTEX_LOOP yields null and is skipped.
                if (loop == null) continue;
                // Only the first FACE_OUTER_BOUND becomes the outline; any further ones are kept
                // with the holes.
                if (bound.Name == "FACE_OUTER_BOUND" && outline == null) outline = loop;
                else loops.Add(loop);
            }
            if (outline == null && loops.Count == 0) throw Error(id, "the face has no bounds");
            // Without a declared outline, a single loop serves as the outline and several loops go
            // to the Set form that takes them all.
            if (outline != null) face.Set(surface, outline, loops.ToArray(), false, true);
            else if (loops.Count == 1) face.Set(surface, loops[0], new Edge[0][], false, true);
            else face.Set(surface, loops.ToArray(), true);
            if (e.Args[0] is string name && name.Length > 0) face.Name = name;
            return face;
        }

        /// <summary>
        /// The edges of an EDGE_LOOP with their 2d curves following one another in the loop's direction (shifted by the
        /// period on periodic surfaces, so both uses of a seam lie on the two sides of the face).
        /// </summary>
        private Edge[] Loop(Face face, ISurface surface, int id, bool orientation, bool outer, ref BoundingRect reference)
        {
            StepParser.Entity e = Simple(id);
            // A VERTEX_LOOP is a degenerate bound without edges.
            if (e.Name == "VERTEX_LOOP") return null;
            if (e.Name != "EDGE_LOOP") throw Error(id, "EDGE_LOOP expected, found " + e.Name);
            List<(ICurve curve, bool forward)> uses = new List<(ICurve, bool)>();
            foreach (object oe in List(e.Args[1], id))
            {
                int oeId = RefId(oe, id);
                StepParser.Entity oriented = Simple(oeId);
                if (oriented.Name != "ORIENTED_EDGE") throw Error(oeId, "ORIENTED_EDGE expected, found " + oriented.Name);
                // ORIENTED_EDGE arguments: name, start, end, edge element, orientation; only the
                // edge element and the orientation are read.
                uses.Add((EdgeCurve(RefId(oriented.Args[3], oeId)), !(oriented.Args[4] is bool f) || f));
            }
            // A bound with orientation false is walked backwards: the order is reversed and every
            // edge use flipped.
            if (!orientation)
            {
                uses.Reverse();
                for (int i = 0; i < uses.Count; i++) uses[i] = (uses[i].curve, !uses[i].forward);
            }
            return BuildLoop(face, surface, uses, outer, ref reference, id);
        }

        private Edge[] BuildLoop(Face face, ISurface surface, List<(ICurve curve, bool forward)> uses, bool outer, ref BoundingRect reference, int id)
        {
            ICurve2D[] uv = new ICurve2D[uses.Count];
            ICurve2D previous = null;
            for (int i = 0; i < uses.Count; i++)
            {
                // The 2D curve follows the 3D curve's own direction; it is reversed for backward
                // uses so that consecutive curves meet end to start.
                ICurve2D c2d = UvCurve(surface, uses[i].curve);
                if (c2d == null) throw Error(id, "an edge does not lie on the face's surface");
                if (!uses[i].forward) c2d.Reverse();
                if (surface.IsUPeriodic || surface.IsVPeriodic)
                {
                    // On periodic surfaces each curve is shifted by whole periods to start where
                    // the previous one ended; the first one is shifted into the reference extent
                    // of an earlier loop, if there is one.
                    if (previous != null) SurfaceHelper.AdjustPeriodicStartPoint(surface, previous.EndPoint, c2d);
                    else if (!reference.IsEmpty()) SurfaceHelper.AdjustPeriodic(surface, reference, c2d);
                }
                uv[i] = previous = c2d;
            }
            // Seams are handled after all curves are placed, because both uses of the same curve
            // within this loop are compared.
            SeparateSeams(surface, uses.Select(u => u.curve).ToArray(), uv, outer);
            List<Edge> res = new List<Edge>();
            for (int i = 0; i < uses.Count; i++)
            {
                // A gap between one curve's end and the next curve's start may be a pole; Pole
                // adds a degenerate edge there, and also between the last and the first curve.
                if (i > 0) Pole(face, surface, res, uv[i - 1].EndPoint, uv[i].StartPoint);
                // Each edge gets its own copy of the shared 3D curve.
                res.Add(new Edge(face, uses[i].curve.Clone(), face, uv[i], uses[i].forward));
            }
            if (uses.Count > 0) Pole(face, surface, res, uv[uses.Count - 1].EndPoint, uv[0].StartPoint);
            // Only the first loop built for a face sets the reference, from the extent of its last
            // 2D curve.
            if (reference.IsEmpty() && previous != null) reference = previous.GetExtent();
            return res.ToArray();
        }

        /// <summary>
        /// The 2d curve of a 3d curve on the surface: planes project it; on other surfaces points along the curve are taken
        /// into the parameter plane (kept continuous over the period; points at poles take the u of their neighbour) and
        /// give a line when they lie on one, otherwise a polyline.
        /// </summary>
        private ICurve2D UvCurve(ISurface surface, ICurve curve)
        {
            if (surface is PlaneSurface) return surface.GetProjectedCurve(curve, precision);
            // Sampling in t over 0..1: a line needs only its two end points, other curves get 33
            // points.
            int n = curve is Line ? 1 : 32;
            GeoPoint2D[] uv = new GeoPoint2D[n + 1];
            for (int i = 0; i <= n; i++)
            {
                uv[i] = surface.PositionOf(curve.PointAt(i / (double)n));
                if (i > 0)
                {
                    // Unwrap by the period so the samples stay continuous: with UPeriod 2π,
                    // previous u = 6.2 and new u = 0.1, round(6.1/6.283) = 1, so u becomes 6.383.
                    if (surface.IsUPeriodic) uv[i].x += Math.Round((uv[i - 1].x - uv[i].x) / surface.UPeriod) * surface.UPeriod;
                    if (surface.IsVPeriodic) uv[i].y += Math.Round((uv[i - 1].y - uv[i].y) / surface.VPeriod) * surface.VPeriod;
                }
            }
            // A sample is treated as a pole when the u-derivative there is shorter than 1e-7 times
            // the curve length (at least precision). Its u means nothing there, so it is copied
            // from the previous sample, or from the second one for the first point.
            double scale = Math.Max(curve.Length, precision);
            for (int i = 0; i <= n; i++)
            {
                if (surface.UDirection(uv[i]).Length > 1e-7 * scale) continue;
                int neighbour = i == 0 ? 1 : i - 1;
                if (n > 1 || surface.UDirection(uv[neighbour]).Length > 1e-7 * scale) uv[i].x = uv[neighbour].x;
                else if (n == 1) uv[i].x = uv[neighbour].x;
            }
            GeoVector2D d = uv[n] - uv[0];
            double length = d.Length;
            bool straight = length > 1e-12;
            // Every interior sample's distance from the chord must stay below 1e-7·(1 + chord
            // length) for a Line2D; a chord of zero length, as on a closed curve, gives a
            // polyline.
            for (int i = 1; i < n && straight; i++) straight = Math.Abs((uv[i] - uv[0]).x * d.y - (uv[i] - uv[0]).y * d.x) / length < 1e-7 * (1 + length);
            if (straight) return new Line2D(uv[0], uv[n]);
            return new Polyline2D(uv);
        }

        /// <summary>
        /// The face of a STEP ADVANCED_FACE (or SAT face) from its surface and bounds given as edge descriptors (3d
        /// curve from vertex1 to vertex2, used forward or backward); the edges made are added to the descriptors'
        /// createdEdges. Without same sense the face's normal is opposite to the surface's.
        /// </summary>
        internal static Face[] MakeFace(ISurface surface, List<List<StepEdgeDescriptor>> loops, bool sameSense, double precision)
        {
            // A fresh importer carries only the precision, so BuildLoop, UvCurve and Pole work
            // without a parsed file; its unit factors stay 1.
            ImportStep importer = new ImportStep { precision = precision };
            // Here same sense alone decides: no STEP normal is compared against the surface's own.
            if (!sameSense)
            {
                surface = surface.Clone();
                surface.ReverseOrientation();
            }
            Face face = Face.Construct();
            BoundingRect reference = BoundingRect.EmptyBoundingRect;
            Edge[] outline = null;
            List<Edge[]> holes = new List<Edge[]>();
            foreach (List<StepEdgeDescriptor> loop in loops)
            {
                // Descriptors without a 3D curve are dropped, and a loop left empty is skipped.
                List<StepEdgeDescriptor> used = loop.Where(d => d.curve != null).ToList();
                if (used.Count == 0) continue;
                // The declared outer flag of the loop's first descriptor wins; without one, a
                // single loop counts as outer.
                bool outer = used[0].declaredOuterBound ?? loops.Count == 1;
                Edge[] edges = importer.BuildLoop(face, surface, used.Select(d => (d.curve, d.forward)).ToList(), outer, ref reference, 0);
                foreach (Edge edge in edges)
                {
                    // Each created edge goes to the descriptor with the same curve object, or else
                    // to the first one with equal end points that does not list that edge yet.
                    StepEdgeDescriptor d = used.FirstOrDefault(u => ReferenceEquals(u.curve, edge.Curve3D) || edge.Curve3D != null && u.curve.StartPoint == edge.Curve3D.StartPoint && u.curve.EndPoint == edge.Curve3D.EndPoint && !u.createdEdges.Contains(edge));
                    d?.createdEdges.Add(edge);
                }
                // Only an explicitly declared outer bound becomes the outline; a loop that is
                // merely assumed outer is passed on with the holes.
                if (outer && outline == null && used[0].declaredOuterBound == true) outline = edges;
                else holes.Add(edges);
            }
            // No usable loop gives an empty array rather than an exception.
            if (outline == null && holes.Count == 0) return new Face[0];
            if (outline != null) face.Set(surface, outline, holes.ToArray(), false, true);
            else if (holes.Count == 1) face.Set(surface, holes[0], new Edge[0][], false, true);
            else face.Set(surface, holes.ToArray(), true);
            return new[] { face };
        }

        /// <summary>
        /// Both uses of a seam lie on the same line of the parameter plane when only poles lie between them; the second
        /// one goes one period aside, to the side that makes an outer loop counterclockwise (a hole clockwise).
        /// </summary>
        private static void SeparateSeams(ISurface surface, ICurve[] curves, ICurve2D[] uv, bool outer)
        {
            for (int i = 0; i < curves.Length; i++)
            {
                // Array.IndexOf compares the curve objects, so a seam is found because EdgeCurve
                // returns one cached object for both uses; the two 2D uses must also run onto each
                // other in reverse, within 1e-6.
                int j = Array.IndexOf(curves, curves[i], i + 1);
                if (j < 0 || (uv[i].StartPoint | uv[j].EndPoint) > 1e-6 || (uv[i].EndPoint | uv[j].StartPoint) > 1e-6) continue;
                // A seam with constant u is shifted by UPeriod and any other by VPeriod, and only
                // when the surface is periodic in that direction.
                bool alongV = Math.Abs(uv[j].EndPoint.x - uv[j].StartPoint.x) < 1e-9;
                if (alongV ? !surface.IsUPeriodic : !surface.IsVPeriodic) continue;
                GeoVector2D shift = alongV ? new GeoVector2D(surface.UPeriod, 0) : new GeoVector2D(0, surface.VPeriod);
                uv[j].Move(shift.x, shift.y);
                // Try one period to the positive side; if the loop's signed area then has the
                // wrong sign (positive, i.e. counterclockwise, for an outer loop), move two
                // periods back to the negative side.
                if ((SignedArea(uv) > 0) != outer) uv[j].Move(-2 * shift.x, -2 * shift.y);
            }
        }

        private static double SignedArea(ICurve2D[] loop)
        {
            List<GeoPoint2D> points = new List<GeoPoint2D>();
            // Shoelace formula over eight samples per curve at 0, 1/8, …, 7/8; each end point is
            // left out because the next curve starts there.
            foreach (ICurve2D c in loop) for (int k = 0; k < 8; k++) points.Add(c.PointAt(k / 8.0));
            double a = 0;
            for (int k = 0; k < points.Count; k++) { GeoPoint2D p = points[k], q = points[(k + 1) % points.Count]; a += p.x * q.y - q.x * p.y; }
            return a / 2;
        }

        /// <summary>
        /// STEP leaves out the edges at the poles of a surface (where a whole side of the parameter square is one point);
        /// the face needs them to close its 2d outline.
        /// </summary>
        private void Pole(Face face, ISurface surface, List<Edge> loop, GeoPoint2D from, GeoPoint2D to)
        {
            // Curves already meeting in parameter space need nothing.
            if ((from | to) < 1e-9) return;
            GeoPoint p = surface.PointAt(from);
            // A gap whose two ends are apart in 3D is not a pole and is left as it is.
            if ((p | surface.PointAt(to)) > precision * 10) return;
            // The pole edge is a zero-length 3D line at the pole point with a real 2D line across
            // the gap.
            loop.Add(new Edge(face, Line.TwoPoints(p, p), face, new Line2D(from, to), true));
        }

        /// <summary>The 3d curve of an EDGE_CURVE running from its first to its second vertex.</summary>
        private ICurve EdgeCurve(int id)
        {
            // Cached per EDGE_CURVE id, so the two faces sharing an edge, and both uses of a seam,
            // get one curve object.
            if (edgeCurves.TryGetValue(id, out ICurve cached)) return cached;
            StepParser.Entity e = Simple(id);
            if (e.Name != "EDGE_CURVE") throw Error(id, "EDGE_CURVE expected, found " + e.Name);
            Vertex v1 = Vertex(RefId(e.Args[1], id)), v2 = Vertex(RefId(e.Args[2], id));
            bool sameSense = !(e.Args[4] is bool b) || b;
            // EDGE_CURVE arguments: name, start vertex, end vertex, geometry, same_sense. The edge
            // counts as closed when both vertices are one object or lie within precision.
            ICurve res = Curve(RefId(e.Args[3], id), v1.Position, v2.Position, v1 == v2 || (v1.Position | v2.Position) < precision, sameSense);
            edgeCurves[id] = res;
            return res;
        }

        private ICurve Curve(int id, GeoPoint p1, GeoPoint p2, bool closed, bool sameSense)
        {
            List<StepParser.Entity> parts = parser.Instances.TryGetValue(id, out var l) ? l : throw Error(id, "the instance is missing");
            StepParser.Entity e = parts[0];
            // Complex instances are read as B-splines, since rational ones come in several parts.
            if (parts.Count > 1 || e.Name == "B_SPLINE_CURVE_WITH_KNOTS")
            {
                BSpline bs = BSplineCurve(id, parts);
                if (!closed)
                {
                    // The vertices give the trim range; for an opposite sense they are swapped
                    // before trimming and the curve is reversed afterwards, so the result runs
                    // from p1 to p2. A range already covering about 0..1 is not trimmed.
                    double t1 = bs.PositionOf(p1), t2 = bs.PositionOf(p2);
                    if (!sameSense) { double t = t1; t1 = t2; t2 = t; }
                    if (t1 > 1e-9 || t2 < 1 - 1e-9) bs.Trim(t1, t2);
                }
                if (!sameSense) bs.Reverse();
                return bs;
            }
            switch (e.Name)
            {
                case "LINE":
                    // Only the vertex points are used; the LINE entity's own point and vector are
                    // not read.
                    return Line.TwoPoints(p1, p2);
                case "POLYLINE":
                    {
                        GeoPoint[] points = List(e.Args[1], id).Select(r => Point(RefId(r, id))).ToArray();
                        if (!sameSense) Array.Reverse(points);
                        Polyline pl = Polyline.Construct();
                        pl.SetPoints(points, false);
                        return pl;
                    }
                case "SURFACE_CURVE":
                case "SEAM_CURVE":
                case "TRIMMED_CURVE":
                    // These wrap another curve in Args[1], which is read with the same vertices
                    // and sense.
                    return Curve(RefId(e.Args[1], id), p1, p2, closed, sameSense);
                case "CIRCLE":
                case "ELLIPSE":
                    {
                        Placement(RefId(e.Args[1], id), out GeoPoint c, out GeoVector x, out GeoVector y, out GeoVector z);
                        double r1 = lengthFactor * Number(e.Args[2], id), r2 = e.Name == "CIRCLE" ? r1 : lengthFactor * Number(e.Args[3], id);
                        // The vertices' angles in the ellipse frame: the coordinates along x and y
                        // are divided by the radii before atan2.
                        double a1 = Math.Atan2((p1 - c) * y / r2, (p1 - c) * x / r1), a2 = Math.Atan2((p2 - c) * y / r2, (p2 - c) * x / r1);
                        double sweep;
                        // The sweep is a full turn when closed; otherwise it is the
                        // counterclockwise angle from a1 to a2 in (0, 2π], or for an opposite
                        // sense the clockwise one, negated. E.g. a1 = 0, a2 = π/2: sense true
                        // gives π/2, false gives −3π/2.
                        if (closed) sweep = sameSense ? 2 * Math.PI : -2 * Math.PI;
                        else if (sameSense) sweep = Positive(a2 - a1);
                        else sweep = -Positive(a1 - a2);
                        Ellipse el = Ellipse.Construct();
                        el.SetEllipseArcCenterAxis(c, r1 * x, r2 * y, a1, sweep);
                        return el;
                    }
                default:
                    throw Error(id, "the curve " + e.Name + " is not supported");
            }
        }

        /// <summary>
        /// Maps an angle into (1e-12, 2π + 1e-12]: −π/2 becomes 3π/2, and 0 becomes 2π, so a zero
        /// difference means a full turn.
        /// </summary>
        private static double Positive(double a)
        {
            while (a <= 1e-12) a += 2 * Math.PI;
            while (a > 2 * Math.PI + 1e-12) a -= 2 * Math.PI;
            return a;
        }

        private BSpline BSplineCurve(int id, List<StepParser.Entity> parts)
        {
            List<object> basic, knotArgs;
            double[] weights = null;
            if (parts.Count == 1)
            {
                // Simple form arguments: name, degree, control points, curve form, closed,
                // self-intersect, then multiplicities, knots and knot type; the five after the
                // name are the basic data.
                basic = parts[0].Args.Skip(1).Take(5).ToList();
                knotArgs = parts[0].Args.Skip(6).ToList();
            }
            else
            {
                basic = parts.FirstOrDefault(p => p.Name == "B_SPLINE_CURVE")?.Args ?? throw Error(id, "B_SPLINE_CURVE expected");
                knotArgs = parts.FirstOrDefault(p => p.Name == "B_SPLINE_CURVE_WITH_KNOTS")?.Args ?? throw Error(id, "B_SPLINE_CURVE_WITH_KNOTS expected");
                StepParser.Entity rational = parts.FirstOrDefault(p => p.Name == "RATIONAL_B_SPLINE_CURVE");
                // Weights come only from the rational part of a complex instance; otherwise the
                // curve is not rational.
                if (rational != null) weights = List(rational.Args[0], id).Select(w => Number(w, id)).ToArray();
            }
            int degree = (int)Number(basic[0], id);
            GeoPoint[] poles = List(basic[1], id).Select(r => Point(RefId(r, id))).ToArray();
            int[] mults = List(knotArgs[0], id).Select(m => (int)Number(m, id)).ToArray();
            double[] knots = List(knotArgs[1], id).Select(k => Number(k, id)).ToArray();
            BSpline res = BSpline.Construct();
            // SetData rejects degree, poles, knots and multiplicities that do not fit, which
            // becomes an error.
            if (!res.SetData(degree, poles, weights, knots, mults, false)) throw Error(id, "the B-spline curve data do not fit together");
            return res;
        }

        /// <summary>The surface and the function giving the STEP surface normal at a point of it.</summary>
        private ISurface Surface(int id, out Func<GeoPoint, GeoVector> stepNormal)
        {
            List<StepParser.Entity> parts = parser.Instances.TryGetValue(id, out var l) ? l : throw Error(id, "the instance is missing");
            StepParser.Entity e = parts[0];
            if (parts.Count > 1 || e.Name == "B_SPLINE_SURFACE_WITH_KNOTS")
            {
                NurbsSurface nurbs = BSplineSurface(id, parts);
                // For B-splines the STEP normal is the surface's own du × dv, so only same_sense
                // decides whether MakeFace reverses it.
                stepNormal = p => { GeoPoint2D uv = nurbs.PositionOf(p); return nurbs.UDirection(uv) ^ nurbs.VDirection(uv); };
                return nurbs;
            }
            // The analytic surfaces take their placement from Args[1].
            Placement(RefId(e.Args[1], id), out GeoPoint c, out GeoVector x, out GeoVector y, out GeoVector z);
            switch (e.Name)
            {
                case "PLANE":
                    stepNormal = p => z;
                    return new PlaneSurface(c, x, y, z);
                case "CYLINDRICAL_SURFACE":
                    {
                        double r = lengthFactor * Number(e.Args[2], id);
                        // Cylinder: the radial part of p − c, pointing outward from the axis.
                        stepNormal = p => (p - c) - ((p - c) * z) * z;
                        return new CylindricalSurface(c, r * x, r * y, z);
                    }
                case "SPHERICAL_SURFACE":
                    {
                        double r = lengthFactor * Number(e.Args[2], id);
                        stepNormal = p => p - c;
                        return new SphericalSurface(c, r * x, r * y, r * z);
                    }
                case "TOROIDAL_SURFACE":
                    {
                        double major = lengthFactor * Number(e.Args[2], id), minor = lengthFactor * Number(e.Args[3], id);
                        // Torus: from the nearest point of the core circle (radius major around
                        // the axis) to p.
                        stepNormal = p => { GeoVector radial = (p - c) - ((p - c) * z) * z; return p - (c + major * radial.Normalized); };
                        return new ToroidalSurface(c, x, y, z, major, minor);
                    }
                case "CONICAL_SURFACE":
                    {
                        double r = lengthFactor * Number(e.Args[2], id), a = angleFactor * Number(e.Args[3], id);
                        // STEP gives the radius at the placement and the semi-angle; the apex lies
                        // r/tan(a) back along the axis, so r = 10, a = 45° puts it 10 below c.
                        GeoPoint apex = c - (r / Math.Tan(a)) * z;
                        // Outward cone normal: the radial unit vector tilted by the semi-angle
                        // against the axis.
                        stepNormal = p => { GeoVector radial = (p - apex) - ((p - apex) * z) * z; return Math.Cos(a) * radial.Normalized - Math.Sin(a) * z; };
                        return new ConicalSurface(apex, x, y, z, a, 0.0);
                    }
                default:
                    throw Error(id, "the surface " + e.Name + " is not supported");
            }
        }

        private NurbsSurface BSplineSurface(int id, List<StepParser.Entity> parts)
        {
            List<object> basic, knotArgs;
            List<object> weightRows = null;
            if (parts.Count == 1)
            {
                // Simple form arguments: name, u and v degree, control point rows, form, u closed,
                // v closed, self-intersect, then u and v multiplicities, u and v knots and knot
                // type.
                basic = parts[0].Args.Skip(1).Take(7).ToList();
                knotArgs = parts[0].Args.Skip(8).ToList();
            }
            else
            {
                basic = parts.FirstOrDefault(p => p.Name == "B_SPLINE_SURFACE")?.Args ?? throw Error(id, "B_SPLINE_SURFACE expected");
                knotArgs = parts.FirstOrDefault(p => p.Name == "B_SPLINE_SURFACE_WITH_KNOTS")?.Args ?? throw Error(id, "B_SPLINE_SURFACE_WITH_KNOTS expected");
                weightRows = parts.FirstOrDefault(p => p.Name == "RATIONAL_B_SPLINE_SURFACE")?.Args[0] as List<object>;
            }
            int uDegree = (int)Number(basic[0], id), vDegree = (int)Number(basic[1], id);
            List<object> rows = List(basic[2], id);
            // Rows run in u and the entries of a row in v; the v count is taken from the first
            // row.
            int nu = rows.Count, nv = List(rows[0], id).Count;
            GeoPoint[,] poles = new GeoPoint[nu, nv];
            double[,] weights = weightRows == null ? null : new double[nu, nv];
            for (int i = 0; i < nu; i++)
            {
                List<object> row = List(rows[i], id);
                for (int j = 0; j < nv; j++)
                {
                    poles[i, j] = Point(RefId(row[j], id));
                    if (weights != null) weights[i, j] = Number(List(weightRows[i], id)[j], id);
                }
            }
            int[] uMults = List(knotArgs[0], id).Select(m => (int)Number(m, id)).ToArray();
            int[] vMults = List(knotArgs[1], id).Select(m => (int)Number(m, id)).ToArray();
            double[] uKnots = List(knotArgs[2], id).Select(k => Number(k, id)).ToArray();
            double[] vKnots = List(knotArgs[3], id).Select(k => Number(k, id)).ToArray();
            // In each direction the multiplicities must sum to poles + degree + 1, e.g. 4 poles of
            // degree 3 with end multiplicities 4 and 4.
            if (uMults.Sum() != nu + uDegree + 1 || vMults.Sum() != nv + vDegree + 1) throw Error(id, "the B-spline surface data do not fit together");
            return new NurbsSurface(poles, weights, uKnots, vKnots, uMults, vMults, uDegree, vDegree, false, false);
        }
    }
}
