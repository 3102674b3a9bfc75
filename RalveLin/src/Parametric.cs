using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Parametric modification of a shell: faces are moved, rotated or offset, radii of cylindrical faces
    /// and fillets are changed, and the neighbouring faces are adapted so that the shell stays closed.
    /// The shell is copied; <see cref="Result"/> gives the modified copy and <see cref="GetDictionaries"/>
    /// relates the faces, edges and vertices of the original to those of the copy.
    /// </summary>
    public class Parametric
    {
        private readonly Shell original;
        private readonly Dictionary<Face, Face> faceDict = new Dictionary<Face, Face>();
        private readonly Dictionary<Edge, Edge> edgeDict = new Dictionary<Edge, Edge>();
        private readonly Dictionary<Vertex, Vertex> vertexDict = new Dictionary<Vertex, Vertex>();
        private Shell result;
        // the modification of each face to be changed: a movement of the face, or an offset surface
        private readonly Dictionary<Face, ModOp> faceMovements = new Dictionary<Face, ModOp>();
        private readonly Dictionary<Face, ISurface> offsetSurfaces = new Dictionary<Face, ISurface>();

        public Parametric(Shell shell)
        {
            original = shell;
        }
        /// <summary>
        /// The faces of a periodic surface that belong together (e.g. the halves of a cylinder) are added to
        /// the faces to be offset.
        /// </summary>
        public static List<Face> ExpandPeriodicOffsetFaces(IEnumerable<Face> faces)
        {
            List<Face> res = new List<Face>();
            foreach (Face face in faces)
            {
                if (face == null || res.Contains(face)) continue;
                res.Add(face);
                if (!(face.Surface.IsUPeriodic || face.Surface.IsVPeriodic) || !(face.Owner is Shell shell)) continue;
                foreach (Face other in shell.Faces)
                {
                    if (!res.Contains(other) && other.Surface.SameGeometry(other.Domain, face.Surface, face.Domain, Precision.eps, out _)) res.Add(other);
                }
            }
            return res;
        }
        /// <summary>
        /// Moves the faces by their vectors; <paramref name="moveConnected"/> also moves connected faces
        /// that cannot be adapted.
        /// </summary>
        public void MoveFaces(Dictionary<Face, GeoVector> faces, GeoVector mainMovement, bool moveConnected = false)
        {
            foreach (KeyValuePair<Face, GeoVector> move in faces) faceMovements[move.Key] = ModOp.Translate(move.Value);
        }
        /// <summary>
        /// Rotates the faces by their transformations about the axis.
        /// </summary>
        public void RotateFaces(Dictionary<Face, ModOp> faces, Axis axis, bool moveConnected = false)
        {
            foreach (KeyValuePair<Face, ModOp> rotation in faces) faceMovements[rotation.Key] = rotation.Value;
        }
        /// <summary>
        /// Offsets the faces by <paramref name="offset"/> along their outward normals.
        /// </summary>
        public bool OffsetFacesOriented(IEnumerable<Face> faces, double offset)
        {
            bool any = false;
            foreach (Face face in faces)
            {
                if (face?.Surface == null || !ReferenceEquals(face.Owner, original)) return false;
                // a plane is moved along its (outward) normal, other surfaces get their offset surface
                if (face.Surface is PlaneSurface plane) faceMovements[face] = ModOp.Translate(offset * plane.Normal.Normalized);
                else
                {
                    ISurface offsetSurface = face.Surface.GetOffsetSurface(offset);
                    if (offsetSurface == null) return false;
                    offsetSurfaces[face] = offsetSurface;
                }
                any = true;
            }
            return any;
        }
        /// <summary>
        /// Sets the radius of the cylindrical, conical or spherical faces.
        /// </summary>
        public bool ModifyRadius(IEnumerable<Face> faces, double newRadius)
        {
            // the scaling by k across the axis a through c: p -> c + k (p - c) + (1 - k) ((p - c) * a) a
            ModOp ScaleAcrossAxis(GeoPoint c, GeoVector a, double k) => ModOp.Translate(c - GeoPoint.Origin) * new ModOp(k + (1 - k) * a.x * a.x, (1 - k) * a.x * a.y, (1 - k) * a.x * a.z, 0.0,
                (1 - k) * a.y * a.x, k + (1 - k) * a.y * a.y, (1 - k) * a.y * a.z, 0.0, (1 - k) * a.z * a.x, (1 - k) * a.z * a.y, k + (1 - k) * a.z * a.z, 0.0) * ModOp.Translate(GeoPoint.Origin - c);
            bool any = false;
            foreach (Face face in faces)
            {
                if (newRadius <= Precision.eps || face?.Surface == null || !ReferenceEquals(face.Owner, original)) return false;
                // a cylinder is scaled across its axis, a sphere about its centre (the neighbouring planes across the axis keep the rims)
                if (face.Surface is CylindricalSurface cylinder && cylinder.IsRealCylinder) faceMovements[face] = ScaleAcrossAxis(cylinder.Location, cylinder.Axis.Normalized, newRadius / cylinder.Radius);
                else if (face.Surface is SphericalSurface sphere && Math.Abs(sphere.RadiusX - sphere.RadiusY) < Precision.eps && Math.Abs(sphere.RadiusX - sphere.RadiusZ) < Precision.eps)
                    faceMovements[face] = ModOp.Scale(sphere.Location, newRadius / sphere.RadiusX);
                else return false;
                any = true;
            }
            return any;
        }
        /// <summary>
        /// Sets the radius of the rounded edges.
        /// </summary>
        public bool ModifyEdgeRadius(IEnumerable<Edge> edges, double newRadius)
        {
            // each circular edge gets the new radius: the plane it lies in is scaled across the circle's axis,
            // the cylinder along it becomes the cone through its other rim and the new circle
            List<Face> cones = new List<Face>();
            // the scaling by k across the axis a through c: p -> c + k (p - c) + (1 - k) ((p - c) * a) a
            ModOp ScaleAcrossAxis(GeoPoint c, GeoVector a, double k) => ModOp.Translate(c - GeoPoint.Origin) * new ModOp(k + (1 - k) * a.x * a.x, (1 - k) * a.x * a.y, (1 - k) * a.x * a.z, 0.0,
                (1 - k) * a.y * a.x, k + (1 - k) * a.y * a.y, (1 - k) * a.y * a.z, 0.0, (1 - k) * a.z * a.x, (1 - k) * a.z * a.y, k + (1 - k) * a.z * a.z, 0.0) * ModOp.Translate(GeoPoint.Origin - c);
            foreach (Edge edge in edges)
            {
                if (newRadius <= Precision.eps || !(edge?.Curve3D is Ellipse circle) || !circle.IsCircle || edge.PrimaryFace == null || edge.SecondaryFace == null) return false;
                Face cap = new[] { edge.PrimaryFace, edge.SecondaryFace }.FirstOrDefault(f => f.Surface is PlaneSurface plane && Precision.SameDirection(plane.Normal, circle.Normal, false));
                Face side = edge.OtherFace(cap);
                if (cap == null || !(side?.Surface is CylindricalSurface cylinder) || !cylinder.IsRealCylinder || !ReferenceEquals(cap.Owner, original)) return false;
                GeoVector axis = cylinder.Axis.Normalized;
                if (Geometry.DistPL(circle.Center, cylinder.Location, axis) > Precision.eps * 100.0 || Math.Abs(circle.Radius - cylinder.Radius) > Precision.eps * 100.0) return false;
                faceMovements[cap] = ScaleAcrossAxis(circle.Center, axis, newRadius / circle.Radius);
                if (cones.Contains(side)) continue;
                // the other rim: the end of the face farthest along the axis from the new circle
                double h1 = axis * (circle.Center - cylinder.Location);
                double h0 = side.Vertices.Select(v => axis * (v.Position - cylinder.Location)).OrderByDescending(h => Math.Abs(h - h1)).First();
                double slope = (newRadius - cylinder.Radius) / (h1 - h0);
                if (Math.Abs(h1 - h0) < Precision.eps || Math.Abs(slope) < 1e-12) return false;
                GeoVector z = slope > 0 ? axis : -axis;
                GeoPoint apex = cylinder.Location + (h0 - cylinder.Radius / slope) * axis;
                ConicalSurface cone = new ConicalSurface(apex, cylinder.XAxis, cylinder.YAxis, z, Math.Atan(Math.Abs(slope)), 0.0);
                // the cone keeps the side of the cylinder's normal
                GeoPoint p = cylinder.Location + h0 * axis + cylinder.XAxis;
                if (cone.GetNormal(cone.PositionOf(p)) * cylinder.GetNormal(cylinder.PositionOf(p)) < 0.0) cone.ReverseOrientation();
                offsetSurfaces[side] = cone;
                cones.Add(side);
            }
            // the other neighbours of the cones stay where they are and keep the fixed rims
            foreach (Face neighbour in cones.SelectMany(f => f.AllEdges.Select(e => e.OtherFace(f))).ToArray())
            {
                if (neighbour != null && !faceMovements.ContainsKey(neighbour) && !offsetSurfaces.ContainsKey(neighbour)) faceMovements[neighbour] = ModOp.Identity;
            }
            return cones.Count > 0;
        }
        /// <summary>
        /// Sets the radius of the fillet faces.
        /// </summary>
        public bool ModifyFilletRadius(IEnumerable<Face> faces, double newRadius)
        {
            bool any = false;
            foreach (Face face in faces)
            {
                // a rounded edge between two planes: a cylinder touching both planes along lines parallel to its axis
                if (newRadius <= Precision.eps || !(face?.Surface is CylindricalSurface cylinder) || !cylinder.IsRealCylinder || !ReferenceEquals(face.Owner, original)) return false;
                GeoVector axis = cylinder.Axis.Normalized;
                PlaneSurface[] supports = face.AllEdges.Where(e => e.Curve3D is Line && Precision.SameDirection(e.Curve3D.StartDirection, axis, false))
                    .Select(e => e.OtherFace(face)?.Surface as PlaneSurface).ToArray();
                if (supports.Length != 2 || supports.Any(p => p == null)) return false;
                double radius = cylinder.Radius;
                // the new axis keeps the side of both planes at the new distance, in the same cross section
                List<(GeoVector normal, double distance)> planes = new List<(GeoVector normal, double distance)>();
                foreach (PlaneSurface support in supports)
                {
                    GeoVector n = support.Normal.Normalized;
                    double side = Math.Sign(n * (cylinder.Location - support.Location));
                    planes.Add((n, n * (support.Location - GeoPoint.Origin) + side * newRadius));
                }
                planes.Add((axis, axis * (cylinder.Location - GeoPoint.Origin)));
                if (!Solve(planes, out GeoPoint newCenter)) return false;
                // the fillet and its edges are scaled about the axis across it and moved to the new axis
                double k = newRadius / radius;
                double[,] s = new double[3, 3];
                double[] a = { axis.x, axis.y, axis.z };
                for (int i = 0; i < 3; i++)
                {
                    for (int j = 0; j < 3; j++) s[i, j] = (i == j ? k : 0.0) + (1.0 - k) * a[i] * a[j];
                }
                double[] c = { cylinder.Location.x, cylinder.Location.y, cylinder.Location.z }, t = { newCenter.x, newCenter.y, newCenter.z };
                for (int i = 0; i < 3; i++)
                {
                    for (int j = 0; j < 3; j++) t[i] -= s[i, j] * c[j];
                }
                faceMovements[face] = new ModOp(s[0, 0], s[0, 1], s[0, 2], t[0], s[1, 0], s[1, 1], s[1, 2], t[1], s[2, 0], s[2, 1], s[2, 2], t[2]);
                any = true;
            }
            return any;
        }
        /// <summary>
        /// Applies the collected modifications; false if the shell could not be closed again.
        /// </summary>
        public bool Apply()
        {
            result = null;
            faceDict.Clear();
            edgeDict.Clear();
            vertexDict.Clear();
            if (original == null || faceMovements.Count + offsetSurfaces.Count == 0) return false;
            double precision = Math.Max(Precision.eps, original.GetExtent(0.0).Size * 1e-8);
            // the new surfaces
            Dictionary<Face, ISurface> surfaces = new Dictionary<Face, ISurface>();
            foreach (Face face in original.Faces)
            {
                if (faceMovements.TryGetValue(face, out ModOp m)) surfaces[face] = face.Surface.GetModified(m);
                else if (offsetSurfaces.TryGetValue(face, out ISurface offset)) surfaces[face] = offset;
                else surfaces[face] = face.Surface;
            }
            bool Changed(Face face) => faceMovements.ContainsKey(face) || offsetSurfaces.ContainsKey(face);
            // the vertices: where the (new) surfaces of their faces meet
            Dictionary<Vertex, GeoPoint> positions = new Dictionary<Vertex, GeoPoint>();
            foreach (Vertex vertex in original.Vertices)
            {
                Face[] around = vertex.InvolvedFaces.Where(f => surfaces.ContainsKey(f)).ToArray();
                if (!around.Any(Changed)) positions[vertex] = vertex.Position;
                else if (SameMovement(around, out ModOp common)) positions[vertex] = common * vertex.Position;
                else if (MovedWithOneFace(around, surfaces, vertex.Position, precision * 100.0, out GeoPoint q)) positions[vertex] = q;
                else if (IntersectPlanes(around.Select(f => surfaces[f]).ToArray(), vertex.Position, out GeoPoint p)) positions[vertex] = p;
                else if (CutOfSphere(around, surfaces, out ModOp cut)) positions[vertex] = cut * vertex.Position;
                else return false;
            }
            // the edges: moved with their faces, or the straight line between the new vertices
            Dictionary<Edge, ICurve> curves = new Dictionary<Edge, ICurve>();
            foreach (Edge edge in original.Edges)
            {
                ICurve curve = edge.Curve3D;
                if (curve == null) return false;
                Face[] faces = new[] { edge.PrimaryFace, edge.SecondaryFace }.Where(f => f != null && surfaces.ContainsKey(f)).ToArray();
                bool startIsVertex1 = (curve.StartPoint | edge.Vertex1.Position) <= (curve.StartPoint | edge.Vertex2.Position);
                GeoPoint start = positions[startIsVertex1 ? edge.Vertex1 : edge.Vertex2], end = positions[startIsVertex1 ? edge.Vertex2 : edge.Vertex1];
                ICurve moved = null;
                bool verticesMoved = (start | curve.StartPoint) > precision || (end | curve.EndPoint) > precision;
                if (!faces.Any(Changed) && !verticesMoved) moved = curve.Clone();
                else if (SameMovement(faces, out ModOp common)) moved = curve.CloneModified(common);
                else if (curve is Line || (curve is SurfaceCurve surfaceCurve && surfaceCurve.TryGetCenterLineLine(out _)))
                {   // also a straight curve on a surface, as a split leaves it
                    if ((end - start).Length < precision || (end - start) * (curve.EndPoint - curve.StartPoint) <= 0.0) return false; // the edge collapses or turns over
                    moved = Line.TwoPoints(start, end);
                }
                else
                {   // a curve moved with one of its faces which still lies on the other (e.g. a circle of a hole in a moved plane)
                    foreach (Face face in faces.Where(f => faceMovements.ContainsKey(f)))
                    {
                        ICurve candidate = curve.CloneModified(faceMovements[face]);
                        if (faces.All(f => OnSurface(candidate, surfaces[f], precision * 100.0))) moved = candidate;
                    }
                    if (moved == null && CutOfSphere(faces, surfaces, out ModOp cut))
                    {   // the circle where a moved plane cuts an unchanged sphere: the moved plane's cut
                        ICurve candidate = curve.CloneModified(cut);
                        if (faces.All(f => OnSurface(candidate, surfaces[f], precision * 100.0))) moved = candidate;
                        // where it would leave or cross another plane, the faces there are cut anew: the shell is cut by the moved plane
                        foreach (Face other in original.Faces.Where(f => !faces.Contains(f) && f.Surface is PlaneSurface))
                        {
                            Plane before = ((PlaneSurface)other.Surface).Plane, after = ((PlaneSurface)surfaces[other]).Plane;
                            double side = before.Distance(curve.PointAt(0.5));
                            if (Math.Abs(side) > precision && (after.Distance(candidate.PointAt(0.5)) * side <= 0.0 ||
                                candidate.GetPlaneIntersection(after).Any(t => t > 1e-6 && t < 1.0 - 1e-6 && Math.Abs(after.Distance(candidate.PointAt(t))) < precision * 100.0))) return CutByMovedPlane(faces.First(faceMovements.ContainsKey), surfaces);
                        }
                    }
                    else if (moved == null && faces.Length == 2 && !faces.Any(Changed) && SameSphere(faces[0].Surface, faces[1].Surface) && edge.Curve2D(faces[0]) is Line2D seam
                        && !faces[0].Surface.GetVSingularities().Any(v => Math.Abs(seam.StartPoint.y - v) < 1e-6 || Math.Abs(seam.EndPoint.y - v) < 1e-6))
                    {   // a seam between two faces of an unchanged sphere whose ends move: the line in (u,v) between the new ends
                        // (not from a pole: the faces' edge there is a point in 3d, which their (u,v) can't be made anew from)
                        ISurface sphere = faces[0].Surface;
                        GeoPoint2D s = seam.StartPoint, e = seam.EndPoint;
                        if ((sphere.PointAt(s) | curve.StartPoint) > (sphere.PointAt(e) | curve.StartPoint)) (s, e) = (e, s);
                        GeoPoint2D newStart = sphere.PositionOf(start), newEnd = sphere.PositionOf(end);
                        SurfaceHelper.AdjustPeriodicStartPoint(sphere, s, ref newStart);
                        SurfaceHelper.AdjustPeriodicStartPoint(sphere, e, ref newEnd);
                        moved = sphere.Make3dCurve(new Line2D(newStart, newEnd));
                    }
                    if (moved == null) return false;
                }
                if ((moved.StartPoint | start) > precision * 1000.0 || (moved.EndPoint | end) > precision * 1000.0) return false;
                curves[edge] = moved;
            }
            // the faces are made anew from their surfaces and edges and sewn together
            List<Face> newFaces = new List<Face>();
            foreach (Face face in original.Faces)
            {
                List<ICurve[]> loops = new List<ICurve[]> { Loop(face, face.OutlineEdges, curves) };
                for (int i = 0; i < face.HoleCount; i++) loops.Add(Loop(face, face.HoleEdges(i), curves));
                Face made = Face.FromEdges(surfaces[face].Clone(), loops.ToArray());
                // a face whose loop does not close in (u,v) is not made: a solid of it would be wrong
                if (made == null || !BRepFaceLoopValidator.ValidateFace(made, precision, out _)) return false;
                made.CopyAttributes(face);
                faceDict[face] = made;
                newFaces.Add(made);
            }
            Shell.ConnectFaces(newFaces.ToArray(), precision * 100.0, 0.0);
            Shell shell = Shell.MakeShell(newFaces.ToArray());
            if (shell == null || (original.OpenEdges.Length == 0 && shell.OpenEdges.Length != 0)) return false;
            foreach (Edge edge in original.Edges)
            {
                if (edge.PrimaryFace == null || !faceDict.TryGetValue(edge.PrimaryFace, out Face newPrimary)) continue;
                ICurve curve = curves[edge];
                Edge found = newPrimary.AllEdges.FirstOrDefault(e => e.Curve3D != null && (((e.Curve3D.StartPoint | curve.StartPoint) < precision * 1000.0 && (e.Curve3D.EndPoint | curve.EndPoint) < precision * 1000.0) ||
                    ((e.Curve3D.StartPoint | curve.EndPoint) < precision * 1000.0 && (e.Curve3D.EndPoint | curve.StartPoint) < precision * 1000.0)) && (e.Curve3D.PointAt(0.5) | curve.PointAt(0.5)) < precision * 1000.0);
                if (found == null) continue;
                if (found.Curve3D.StartDirection * curve.StartDirection < 0.0 && found.Vertex1 != found.Vertex2)
                {   // the edge keeps the direction of the original edge
                    found.Curve3D.Reverse();
                    found.SetVertices(found.Vertex2, found.Vertex1);
                    found.Orient();
                }
                edgeDict[edge] = found;
            }
            foreach (Vertex vertex in original.Vertices)
            {
                Vertex found = shell.Vertices.FirstOrDefault(v => (v.Position | positions[vertex]) < precision * 1000.0);
                if (found != null) vertexDict[vertex] = found;
            }
            result = shell;
            return true;
        }

        /// <summary>The 3d curves of the loop in the direction of the loop on the face.</summary>
        private static ICurve[] Loop(Face face, Edge[] edges, Dictionary<Edge, ICurve> curves)
        {
            ICurve[] loop = new ICurve[edges.Length];
            for (int i = 0; i < edges.Length; i++)
            {
                loop[i] = curves[edges[i]].Clone();
                if (!edges[i].Forward(face)) loop[i].Reverse();
            }
            return loop;
        }

        /// <summary>Whether all faces are moved by the same transformation (which is returned).</summary>
        private bool SameMovement(Face[] faces, out ModOp common)
        {
            common = ModOp.Identity;
            if (faces.Length == 0 || !faceMovements.TryGetValue(faces[0], out common)) return false;
            foreach (Face face in faces)
            {
                if (!faceMovements.TryGetValue(face, out ModOp m)) return false;
                for (int i = 0; i < 3; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        if (Math.Abs(m[i, j] - common[i, j]) > 1e-12) return false;
                    }
                }
            }
            return true;
        }

        /// <summary>The position of the point moved with one of the moved faces, if it then lies on all the (new) surfaces.</summary>
        private bool MovedWithOneFace(Face[] around, Dictionary<Face, ISurface> surfaces, GeoPoint position, double precision, out GeoPoint point)
        {
            foreach (Face face in around)
            {
                if (!faceMovements.TryGetValue(face, out ModOp m)) continue;
                point = m * position;
                GeoPoint candidate = point;
                if (around.All(f => (surfaces[f].PointAt(surfaces[f].PositionOf(candidate)) | candidate) < precision)) return true;
            }
            point = position;
            return false;
        }

        /// <summary>
        /// For faces of which one plane is moved (along its normal) and the others lie on one unchanged sphere: the scaling
        /// that takes the circle where the plane cuts the sphere to the circle where the moved plane cuts it.
        /// </summary>
        private bool CutOfSphere(Face[] faces, Dictionary<Face, ISurface> surfaces, out ModOp cut)
        {
            cut = ModOp.Identity;
            Face[] moved = faces.Where(f => faceMovements.ContainsKey(f)).ToArray();
            if (moved.Length != 1 || faces.Length < 2 || offsetSurfaces.Keys.Any(faces.Contains) || !(moved[0].Surface is PlaneSurface plane) || !(surfaces[moved[0]] is PlaneSurface newPlane)) return false;
            if (!(faces.First(f => f != moved[0]).Surface is SphericalSurface sphere) || !sphere.IsRealSphere || !faces.All(f => f == moved[0] || SameSphere(f.Surface, sphere))) return false;
            GeoVector n = plane.Normal.Normalized;
            if (!Precision.SameDirection(n, newPlane.Normal, false)) return false;
            double d = (sphere.Location - plane.Location) * n, newD = (sphere.Location - newPlane.Location) * n, r = sphere.RadiusX;
            // a plane that no longer cuts the sphere leaves no circle
            if (r * r - d * d <= Precision.eps * r || r * r - newD * newD <= Precision.eps * r) return false;
            GeoPoint center = sphere.Location - d * n, newCenter = sphere.Location - newD * n;
            cut = ModOp.Translate(newCenter - center) * ModOp.Scale(center, Math.Sqrt((r * r - newD * newD) / (r * r - d * d)));
            return true;
        }

        /// <summary>
        /// The shell cut by the moved plane of the only changed face, keeping the side the face moved to: the face moved inward
        /// and cuts the faces there anew (moved outward, nothing lies on that side and it is refused).
        /// </summary>
        private bool CutByMovedPlane(Face face, Dictionary<Face, ISurface> surfaces)
        {
            if (faceMovements.Count + offsetSurfaces.Count != 1) return false;
            Plane moved = ((PlaneSurface)surfaces[face]).Plane;
            (Shell[] positive, Shell[] negative) = BRepOperation.SplitByPlane(original, moved);
            Shell[] kept = moved.Distance(face.Vertices[0].Position) > 0.0 ? negative : positive;
            if (kept == null || kept.Length != 1) return false;
            result = kept[0];
            return true;
        }

        private static bool SameSphere(ISurface a, ISurface b)
        {
            return a is SphericalSurface s && b is SphericalSurface t && (s.Location | t.Location) < Precision.eps && Math.Abs(s.RadiusX - t.RadiusX) < Precision.eps;
        }

        /// <summary>The point common to the planes (least squares, if there are more than three).</summary>
        private static bool IntersectPlanes(ISurface[] surfaces, GeoPoint oldPosition, out GeoPoint point)
        {
            point = oldPosition;
            if (surfaces.Length < 3 || surfaces.Any(s => !(s is PlaneSurface))) return false;
            return Solve(surfaces.Cast<PlaneSurface>().Select(p => (p.Normal.Normalized, p.Normal.Normalized * (p.Location - GeoPoint.Origin))).ToList(), out point);
        }

        /// <summary>The point x with normal * x = distance for all planes (least squares: (sum n n^T) x = sum n distance).</summary>
        private static bool Solve(List<(GeoVector normal, double distance)> planes, out GeoPoint point)
        {
            point = GeoPoint.Origin;
            double[,] a = new double[3, 3];
            double[] b = new double[3];
            foreach ((GeoVector n, double d) in planes)
            {
                double[] nv = { n.x, n.y, n.z };
                for (int i = 0; i < 3; i++)
                {
                    for (int j = 0; j < 3; j++) a[i, j] += nv[i] * nv[j];
                    b[i] += nv[i] * d;
                }
            }
            double det = Det(a);
            if (Math.Abs(det) < 1e-10) return false;
            double[] x = new double[3];
            for (int k = 0; k < 3; k++)
            {
                double[,] ak = (double[,])a.Clone();
                for (int i = 0; i < 3; i++) ak[i, k] = b[i];
                x[k] = Det(ak) / det;
            }
            point = new GeoPoint(x[0], x[1], x[2]);
            return true;
        }

        private static double Det(double[,] a)
        {
            return a[0, 0] * (a[1, 1] * a[2, 2] - a[1, 2] * a[2, 1]) - a[0, 1] * (a[1, 0] * a[2, 2] - a[1, 2] * a[2, 0]) + a[0, 2] * (a[1, 0] * a[2, 1] - a[1, 1] * a[2, 0]);
        }

        private static bool OnSurface(ICurve curve, ISurface surface, double precision)
        {
            for (int i = 0; i <= 4; i++)
            {
                GeoPoint p = curve.PointAt(i / 4.0);
                if ((surface.PointAt(surface.PositionOf(p)) | p) > precision) return false;
            }
            return true;
        }
        /// <summary>
        /// The modified shell, null before a successful <see cref="Apply"/>.
        /// </summary>
        public Shell Result()
        {
            return result;
        }
        /// <summary>
        /// The maps from the faces, edges and vertices of the original shell to those of the result.
        /// </summary>
        public void GetDictionaries(out Dictionary<Face, Face> faces, out Dictionary<Edge, Edge> edges, out Dictionary<Vertex, Vertex> vertices)
        {
            faces = faceDict;
            edges = edgeDict;
            vertices = vertexDict;
        }
    }
}
