using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin
{
    /// <summary>
    /// The core of the Boolean operation of two shells: the face/face intersection curves are clipped to both faces,
    /// each face is split along the intersection curves in its uv system, the pieces are classified against the other
    /// shell and the kept pieces are sewn into the resulting shells.
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        // the clipped intersection curves of each face pair (shell1 face, shell2 face), made into edges by createNewEdges
        private Dictionary<DoubleFaceKey, List<ICurve>> faceIntersectionCurves;
        private double booleanPrecision;
        private const int intersectionCurveSamples = 128;

        private double BooleanPrecision
        {
            get
            {
                if (booleanPrecision <= 0.0)
                {
                    BoundingCube ext = shell1.GetExtent(0.0);
                    ext.MinMax(shell2.GetExtent(0.0));
                    booleanPrecision = Math.Max(Precision.eps, ext.Size * 1e-8);
                }
                return booleanPrecision;
            }
        }

        /// <summary>
        /// The uv position of the point on the face, periodic parameters brought into the face's domain.
        /// </summary>
        private static GeoPoint2D PositionOnFace(Face face, GeoPoint p)
        {
            GeoPoint2D uv = face.Surface.PositionOf(p);
            BoundingRect domain = face.Domain;
            if (face.Surface.IsUPeriodic && face.Surface.UPeriod > 0.0) uv.x += Math.Round(((domain.Left + domain.Right) / 2.0 - uv.x) / face.Surface.UPeriod) * face.Surface.UPeriod;
            if (face.Surface.IsVPeriodic && face.Surface.VPeriod > 0.0) uv.y += Math.Round(((domain.Bottom + domain.Top) / 2.0 - uv.y) / face.Surface.VPeriod) * face.Surface.VPeriod;
            return uv;
        }

        private static double UvPrecision(Face face)
        {
            BoundingRect domain = face.Domain;
            return Math.Max(domain.Width, domain.Height) * 1e-7;
        }

        /// <summary>
        /// Whether the point (which lies on the face's surface) lies on the face: inside its area or on its border.
        /// </summary>
        private static bool IsOnFace(Face face, GeoPoint p)
        {
            return face.Area.GetPosition(PositionOnFace(face, p), UvPrecision(face)) != Border.Position.Outside;
        }

        /// <summary>
        /// The parameter where the predicate changes between a and b (it has different values there).
        /// </summary>
        private static double Bisect(Func<double, bool> predicate, double a, double b)
        {
            bool atA = predicate(a);
            for (int i = 0; i < 50; i++)
            {
                double m = (a + b) / 2.0;
                if (predicate(m) == atA) a = m;
                else b = m;
            }
            return (a + b) / 2.0;
        }

        private static ICurve TrimmedCurve(ICurve curve, double start, double end)
        {
            if (start <= 0.0 && end >= 1.0) return curve.Clone();
            ICurve res = curve.Clone();
            res.Trim(start, end);
            return res;
        }

        /// <summary>
        /// The parts of the surface/surface intersection curve that lie on both faces, split where they cross the seam of
        /// a periodic surface (so that each part has one continuous curve in the uv system of both faces).
        /// </summary>
        private List<ICurve> ClipToFaces(ICurve curve, Face face1, Face face2)
        {
            List<ICurve> res = new List<ICurve>();
            if (curve == null || curve.Length <= BooleanPrecision) return res;
            Func<double, bool> inside = t =>
            {
                GeoPoint p = curve.PointAt(t);
                return IsOnFace(face1, p) && IsOnFace(face2, p);
            };
            List<double> splits = new List<double>();
            bool last = inside(0.0);
            double start = last ? 0.0 : double.NaN;
            for (int i = 1; i <= intersectionCurveSamples; i++)
            {
                double t = (double)i / intersectionCurveSamples;
                bool now = inside(t);
                if (now && !last) start = Bisect(inside, t - 1.0 / intersectionCurveSamples, t);
                else if (!now && last)
                {
                    double end = Bisect(inside, t - 1.0 / intersectionCurveSamples, t);
                    if ((end - start) * curve.Length > BooleanPrecision) splits.AddRange(new[] { start, end });
                    start = double.NaN;
                }
                last = now;
            }
            if (last && (1.0 - start) * curve.Length > BooleanPrecision) splits.AddRange(new[] { start, 1.0 });
            for (int i = 0; i < splits.Count; i += 2)
            {
                List<double> pars = new List<double> { splits[i], splits[i + 1] };
                SeamCrossings(curve, face1.Surface, splits[i], splits[i + 1], pars);
                SeamCrossings(curve, face2.Surface, splits[i], splits[i + 1], pars);
                pars.Sort();
                for (int j = 1; j < pars.Count; j++)
                {
                    if ((pars[j] - pars[j - 1]) * curve.Length > BooleanPrecision) res.Add(TrimmedCurve(curve, pars[j - 1], pars[j]));
                }
            }
            return res;
        }

        /// <summary>
        /// Adds the parameters between start and end where the curve crosses the seam of the periodic surface.
        /// </summary>
        private static void SeamCrossings(ICurve curve, ISurface surface, double start, double end, List<double> pars)
        {
            for (int dir = 0; dir < 2; dir++)
            {
                bool periodic = dir == 0 ? surface.IsUPeriodic : surface.IsVPeriodic;
                if (!periodic) continue;
                double period = dir == 0 ? surface.UPeriod : surface.VPeriod;
                Func<double, double> raw = t =>
                {
                    GeoPoint2D uv = surface.PositionOf(curve.PointAt(t));
                    return dir == 0 ? uv.x : uv.y;
                };
                double step = (end - start) / intersectionCurveSamples;
                double prev = raw(start);
                for (int i = 1; i <= intersectionCurveSamples; i++)
                {
                    double t = start + i * step;
                    double now = raw(t);
                    if (Math.Abs(now - prev) > period / 2.0)
                    {
                        double reference = prev;
                        pars.Add(Bisect(s => Math.Abs(raw(s) - reference) < period / 2.0, t - step, t));
                    }
                    prev = now;
                }
            }
        }

        /// <summary>
        /// The 2d curve of the 3d curve (lying on the face's surface) in the uv system of the face, periodic parameters
        /// moved into the face's domain.
        /// </summary>
        private static ICurve2D CurveOnFace(Face face, ICurve curve, double precision)
        {
            ICurve2D res = face.Surface.GetProjectedCurve(curve, precision);
            if (res == null) return null;
            GeoPoint2D have = res.PointAt(0.5);
            GeoPoint2D want = PositionOnFace(face, face.Surface.PointAt(have));
            double du = want.x - have.x, dv = want.y - have.y;
            if (Math.Abs(du) > 1e-9 || Math.Abs(dv) > 1e-9) res.Move(du, dv);
            return res;
        }

        /// <summary>
        /// The area of the face split along its intersection edges.
        /// </summary>
        private List<SimpleShape> SplitFaceArea(Face face, IEnumerable<Edge> cuts)
        {
            List<ICurve2D> cutCurves = new List<ICurve2D>();
            foreach (Edge edge in cuts)
            {
                ICurve2D c2d = CurveOnFace(face, edge.Curve3D, BooleanPrecision);
                if (c2d != null) cutCurves.Add(c2d);
            }
            if (cutCurves.Count == 0) return new List<SimpleShape> { face.Area };
            CompoundShape parts = CompoundShape.Split(face.Area, new Border(cutCurves.ToArray()), UvPrecision(face) * 10.0);
            return parts.SimpleShapes.ToList();
        }

        /// <summary>
        /// A new face on (a copy of) the surface of the source face with the given area, with the opposite orientation if
        /// requested.
        /// </summary>
        private static Face MakeResultFace(Face source, SimpleShape shape, bool reverse)
        {
            ISurface surface = source.Surface.Clone();
            if (reverse)
            {
                ModOp2D m = surface.ReverseOrientation();
                SimpleShape modified = shape.GetModified(m);
                shape = new SimpleShape(modified.Outline, modified.Holes, true);
            }
            Face res = Face.MakeFace(surface, shape);
            if (res != null) res.CopyAttributes(source);
            return res;
        }

        /// <summary>
        /// Whether a piece of a face of one operand is kept: it lies inside or outside of the other operand.
        /// </summary>
        private bool KeepPiece(bool ofShell1, bool insideOther, out bool reverse)
        {
            reverse = false;
            switch (operation)
            {
                case Operation.union: return !insideOther;
                case Operation.intersection: return insideOther;
                case Operation.difference:
                    if (ofShell1) return !insideOther;
                    reverse = true;
                    return insideOther;
            }
            return false;
        }

        /// <summary>
        /// The faces are connected along their common edges and grouped into shells (one for each connected set of faces).
        /// </summary>
        private Shell[] SewResultFaces(List<Face> faces)
        {
            if (faces.Count == 0) return new Shell[0];
            Face[] all = faces.ToArray();
            Shell.ConnectFaces(all, shell1 == null ? Precision.eps : BooleanPrecision * 100.0, 0.0);
            List<Shell> res = new List<Shell>();
            HashSet<Face> done = new HashSet<Face>();
            foreach (Face start in all)
            {
                if (!done.Add(start)) continue;
                List<Face> component = new List<Face>();
                Queue<Face> todo = new Queue<Face>();
                todo.Enqueue(start);
                while (todo.Count > 0)
                {
                    Face face = todo.Dequeue();
                    component.Add(face);
                    foreach (Edge edge in face.AllEdges)
                    {
                        Face other = edge.OtherFace(face);
                        if (other != null && all.Contains(other) && done.Add(other)) todo.Enqueue(other);
                    }
                }
                Shell shell = Shell.MakeShell(component.ToArray());
                if (allowOpenEdges || shell.OpenEdges.Length == 0) res.Add(shell);
            }
            return res.ToArray();
        }

        /// <summary>
        /// Whether the point of the face lies on a face of the other operand with the same surface: 1 for the same
        /// orientation, -1 for the opposite orientation, 0 if not.
        /// </summary>
        private int CommonFaceSide(Face face, GeoPoint p)
        {
            Set<Face> partners;
            if (faceToOverlappingFaces == null || !faceToOverlappingFaces.TryGetValue(face, out partners)) return 0;
            foreach (Face other in partners)
            {
                if (!IsOnFace(other, p)) continue;
                bool same = overlappingFaces.ContainsKey(new DoubleFaceKey(face, other)) || overlappingFaces.ContainsKey(new DoubleFaceKey(other, face));
                return same ? 1 : -1;
            }
            return 0;
        }

        private static void AddToSet<T, U>(Dictionary<T, Set<U>> dict, T key, U value)
        {
            Set<U> set;
            if (!dict.TryGetValue(key, out set)) dict[key] = set = new Set<U>();
            set.Add(value);
        }

        /// <summary>
        /// Whether the two curves are the same segment (in either direction).
        /// </summary>
        private static bool SameCurveSegment(ICurve c1, ICurve c2, double precision)
        {
            bool forward = (c1.StartPoint | c2.StartPoint) < precision && (c1.EndPoint | c2.EndPoint) < precision;
            bool backward = (c1.StartPoint | c2.EndPoint) < precision && (c1.EndPoint | c2.StartPoint) < precision;
            if (!forward && !backward) return false;
            GeoPoint m = c1.PointAt(0.5);
            return (c2.PointAt(c2.PositionOf(m)) | m) < precision;
        }

        private static GeoPoint SomePointOf(Shell shell)
        {
            Face face = shell.Faces[0];
            return face.Surface.PointAt(face.Area.GetSomeInnerPoint());
        }

        /// <summary>
        /// The result when no face of one shell intersects a face of the other: the shells are disjoint or one contains
        /// the other.
        /// </summary>
        private Shell[] UnchangedResult()
        {
            shellsAreUnchanged = true;
            bool twoInOne = shell1.GetExtent(0.0).Interferes(shell2.GetExtent(0.0)) && shell1.Contains(SomePointOf(shell2));
            bool oneInTwo = !twoInOne && shell1.GetExtent(0.0).Interferes(shell2.GetExtent(0.0)) && shell2.Contains(SomePointOf(shell1));
            Shell copy1 = shell1.Clone() as Shell, copy2 = shell2.Clone() as Shell;
            switch (operation)
            {
                case Operation.union:
                    if (twoInOne) return new Shell[] { copy1 };
                    if (oneInTwo) return new Shell[] { copy2 };
                    return new Shell[] { copy1, copy2 };
                case Operation.intersection:
                    if (twoInOne) return new Shell[] { copy2 };
                    if (oneInTwo) return new Shell[] { copy1 };
                    return new Shell[0];
                case Operation.difference:
                    if (oneInTwo) return new Shell[0];
                    if (twoInOne)
                    {
                        copy2.ReverseOrientation();
                        return new Shell[] { copy1, copy2 };
                    }
                    return new Shell[] { copy1 };
            }
            return null;
        }

        /// <summary>
        /// Splits the faces of both shells along their intersection edges, keeps the pieces that the operation asks for
        /// and sews them into shells.
        /// </summary>
        private Shell[] BooleanResult()
        {
            bool anyIntersection = faceToIntersectionEdges.Values.Any(s => s.Count > 0);
            if (!anyIntersection && overlappingFaces.Count == 0 && oppositeFaces.Count == 0) return UnchangedResult();
            List<Face> kept = new List<Face>();
            for (int i = 0; i < 2; i++)
            {
                Shell shell = i == 0 ? shell1 : shell2;
                Shell other = i == 0 ? shell2 : shell1;
                foreach (Face face in shell.Faces)
                {
                    if (cancelledfaces.Contains(face)) continue;
                    Set<Edge> cuts;
                    faceToIntersectionEdges.TryGetValue(face, out cuts);
                    foreach (SimpleShape piece in SplitFaceArea(face, cuts ?? new Set<Edge>()))
                    {
                        GeoPoint2D inner = piece.GetSomeInnerPoint();
                        GeoPoint p = face.Surface.PointAt(inner);
                        int common = CommonFaceSide(face, p);
                        if (common != 0)
                        {
                            // a piece on a face of the other operand: faces to the same side are kept once (from the
                            // first shell) for union and intersection, faces to opposite sides only for the difference
                            bool keepCommon = i == 0 && (common > 0 ? operation != Operation.difference : operation == Operation.difference);
                            if (keepCommon) kept.Add(MakeResultFace(face, piece, false));
                            continue;
                        }
                        bool insideOther = other.Contains(p);
                        if (KeepPiece(i == 0, insideOther, out bool reverse))
                        {
                            Face made = MakeResultFace(face, piece, reverse);
                            if (made != null) kept.Add(made);
                        }
                    }
                }
            }
            return SewResultFaces(kept);
        }
    }
}
