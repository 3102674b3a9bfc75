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
            return IsOnFace(face, p, UvPrecision(face));
        }

        private static bool IsOnFace(Face face, GeoPoint p, double uvPrecision)
        {
            return face.Area.GetPosition(PositionOnFace(face, p), uvPrecision) != Border.Position.Outside;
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
            // the ends are found with a much smaller tolerance, so that they lie on the border of the face
            Func<double, bool> strictlyInside = t =>
            {
                GeoPoint p = curve.PointAt(t);
                return IsOnFace(face1, p, UvPrecision(face1) * 1e-4) && IsOnFace(face2, p, UvPrecision(face2) * 1e-4);
            };
            Func<double, double, double> transition = (a, b) => strictlyInside(a) != strictlyInside(b) ? Bisect(strictlyInside, a, b) : Bisect(inside, a, b);
            List<double> splits = new List<double>();
            bool last = inside(0.0);
            double start = last ? 0.0 : double.NaN;
            for (int i = 1; i <= intersectionCurveSamples; i++)
            {
                double t = (double)i / intersectionCurveSamples;
                bool now = inside(t);
                if (now && !last) start = transition(t - 1.0 / intersectionCurveSamples, t);
                else if (!now && last)
                {
                    double end = transition(t - 1.0 / intersectionCurveSamples, t);
                    if ((end - start) * curve.Length > BooleanPrecision * 100.0) splits.AddRange(new[] { start, end }); // shorter: a grazing touch (a curve tangent to the face) that the tolerance makes look like a piece
                    start = double.NaN;
                }
                last = now;
            }
            if (last && (1.0 - start) * curve.Length > BooleanPrecision * 100.0) splits.AddRange(new[] { start, 1.0 });
            for (int i = 0; i < splits.Count; i += 2)
            {
                List<double> pars = new List<double> { splits[i], splits[i + 1] };
                SeamCrossings(curve, face1, splits[i], splits[i + 1], pars);
                SeamCrossings(curve, face2, splits[i], splits[i + 1], pars);
                // a closed curve is cut in halves: its ends on a seam could not tell which way round it goes
                if ((curve.PointAt(splits[i]) | curve.PointAt(splits[i + 1])) < BooleanPrecision * 100.0) pars.Add((splits[i] + splits[i + 1]) / 2.0);
                pars.Sort();
                for (int j = 1; j < pars.Count; j++)
                {
                    if ((pars[j] - pars[j - 1]) * curve.Length > BooleanPrecision) res.Add(TrimmedCurve(curve, pars[j - 1], pars[j]));
                }
            }
            return res;
        }

        /// <summary>
        /// Adds the parameters between start and end where the curve crosses the seam of the face on a periodic surface.
        /// </summary>
        private static void SeamCrossings(ICurve curve, Face face, double start, double end, List<double> pars)
        {
            ISurface surface = face.Surface;
            for (int dir = 0; dir < 2; dir++)
            {
                bool periodic = dir == 0 ? surface.IsUPeriodic : surface.IsVPeriodic;
                if (!periodic) continue;
                double period = dir == 0 ? surface.UPeriod : surface.VPeriod;
                Func<double, double> raw = t =>
                {
                    GeoPoint2D uv = PositionOnFace(face, curve.PointAt(t));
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
            ISurface surface = face.Surface;
            if (surface.IsUPeriodic || surface.IsVPeriodic)
            {
                // the curve (which does not cross the face's seam) is projected into one period around its middle
                GeoPoint2D middle = PositionOnFace(face, curve.PointAt(0.5));
                BoundingRect domain = face.Domain;
                double halfWidth = surface.IsUPeriodic ? surface.UPeriod / 2.0 : domain.Width + 1.0;
                double halfHeight = surface.IsVPeriodic ? surface.VPeriod / 2.0 : domain.Height + 1.0;
                BoundingRect period = new BoundingRect(middle, halfWidth, halfHeight);
                ProjectedCurve projected = new ProjectedCurve(curve, surface, true, period, precision);
                ICurve2D exact;
                if (projected.TryGetExactPCurveOnSurface(surface, period, out exact)) return exact;
                return projected;
            }
            ICurve2D res = surface.GetProjectedCurve(curve, precision);
            return res;
        }

        /// <summary>
        /// The area of the face split along its intersection edges.
        /// </summary>
        private List<SimpleShape> SplitFaceArea(Face face, IEnumerable<Edge> cuts)
        {
            double precision = UvPrecision(face) * 10.0;
            List<ICurve2D> cutCurves = new List<ICurve2D>();
            List<GeoPoint2D> borderPoints = new List<GeoPoint2D>();
            foreach (Edge edge in cuts)
            {
                ICurve2D c2d = CurveOnFace(face, edge.Curve3D, BooleanPrecision);
                if (c2d == null) continue;
                // a cut along the border (an edge of the other operand lying on an edge of this face, as the rim of a
                // countersink tool on the entry face) splits nothing, its numeric points would only chop up the border;
                // where it ends inside a border curve, that curve is split. A tiny one is where a curve of the other operand
                // touches the border (a cylinder tangent to a wall of a box): the border is split at the touching point.
                if (Enumerable.Range(0, 5).All(i => face.Area.GetPosition(c2d.PointAt(i / 4.0), precision * 10.0) == Border.Position.OnCurve))
                {
                    if (edge.Curve3D.Length < BooleanPrecision * 1000.0) borderPoints.Add(c2d.PointAt(0.5));
                    else
                    {
                        if (!face.Vertices.Any(v => (v.Position | edge.Curve3D.StartPoint) < BooleanPrecision * 100.0)) borderPoints.Add(c2d.StartPoint);
                        if (!face.Vertices.Any(v => (v.Position | edge.Curve3D.EndPoint) < BooleanPrecision * 100.0)) borderPoints.Add(c2d.EndPoint);
                    }
                }
                else cutCurves.Add(c2d);
            }
            List<SimpleShape> res = new List<SimpleShape> { face.Area };
            // cuts which reach the border of the face split it; loops of cuts inside the face cut out their region
            List<List<ICurve2D>> chains = ConnectedCurves(cutCurves, precision * 10.0);
            List<ICurve2D> splitting = new List<ICurve2D>(), inner = new List<ICurve2D>();
            foreach (List<ICurve2D> chain in chains)
            {
                bool touchesBorder = chain.Any(c => face.Area.GetPosition(c.StartPoint, precision * 10.0) == Border.Position.OnCurve || face.Area.GetPosition(c.EndPoint, precision * 10.0) == Border.Position.OnCurve);
                (touchesBorder ? splitting : inner).AddRange(chain);
            }
            if (splitting.Count > 0 || borderPoints.Count > 0) res = SplitArea(face.Area, splitting, borderPoints, precision);
            if (inner.Count > 0)
            {
                // a loop lying inside another one comes as a hole of it: it cuts out its region too. Its curves are split
                // where another cut ends on them (a hole's wall touching the face along a line ends on its rim), as the
                // edges of the faces beside it are
                List<GeoPoint2D> innerEnds = inner.SelectMany(c => new[] { c.StartPoint, c.EndPoint }).ToList();
                foreach (Border loop in CompoundShape.CreateFromList(inner.ToArray(), precision * 10.0).SimpleShapes.SelectMany(s => s.Holes.Prepend(s.Outline)))
                {
                    CompoundShape region = new CompoundShape(SplitArea(new SimpleShape(loop, new Border[0], true), new List<ICurve2D>(), innerEnds, precision).ToArray());
                    List<SimpleShape> next = new List<SimpleShape>();
                    foreach (SimpleShape piece in res)
                    {
                        next.AddRange(CompoundShape.Intersection(new CompoundShape(piece), region, precision).SimpleShapes);
                        next.AddRange(CompoundShape.Difference(new CompoundShape(piece), region, precision).SimpleShapes);
                    }
                    res = next;
                }
            }
            return res;
        }

        /// <summary>
        /// The region cut into pieces by the curves which run through it from border to border, its border also split at
        /// the given points.
        /// </summary>
        private static List<SimpleShape> SplitArea(SimpleShape shape, List<ICurve2D> cuts, List<GeoPoint2D> borderPoints, double precision)
        {
            SimpleShape oriented = new SimpleShape(shape.Outline.CloneReverse(false), shape.Holes.Select(h => h.CloneReverse(false)).ToArray(), true);
            List<ICurve2D> borders = new List<ICurve2D>(oriented.Outline.GetClonedSegments());
            foreach (Border hole in oriented.Holes) borders.AddRange(hole.GetClonedSegments());
            List<ICurve2D> pieces = CompoundShape.SplitAt(borders, cuts, precision);
            foreach (GeoPoint2D point in borderPoints)
            {
                pieces = pieces.SelectMany(c =>
                {
                    double t = c.PositionOf(point);
                    return t * c.Length > precision && (1.0 - t) * c.Length > precision && (c.PointAt(t) | point) <= precision ? c.Split(t) : new[] { c };
                }).ToList();
            }
            for (int i = 0; i < cuts.Count; i++)
            {
                List<ICurve2D> others = new List<ICurve2D>(borders);
                for (int j = 0; j < cuts.Count; j++) if (j != i) others.Add(cuts[j]);
                foreach (ICurve2D piece in CompoundShape.SplitAt(new List<ICurve2D> { cuts[i] }, others, precision))
                {
                    // a piece of no length (where a cut reaches a hair beyond another, its parameter running slowly there) is no cut
                    if (piece.Length <= precision || shape.GetPosition(piece.PointAt(0.5), precision) != Border.Position.Inside) continue;
                    pieces.Add(piece);
                    pieces.Add(piece.CloneReverse(true));
                }
            }
            // the loops with the region on the left: at each point the sharpest left turn is taken, but never back along
            // the same cut. The directions are taken from short chords, so that of two curves leaving in the same
            // direction (a cut tangential to the border) the one bending to the left is taken.
            List<ICurve2D> rest = new List<ICurve2D>(pieces);
            List<Border> loops = new List<Border>();
            while (rest.Count > 0)
            {
                List<ICurve2D> loop = new List<ICurve2D> { rest[0] };
                rest.RemoveAt(0);
                GeoPoint2D start = loop[0].StartPoint;
                while ((loop[loop.Count - 1].EndPoint | start) > precision)
                {
                    ICurve2D last = loop[loop.Count - 1];
                    GeoVector2D din = last.EndPoint - last.PointAt(0.99);
                    int best = -1;
                    double bestTurn = double.MinValue;
                    for (int i = 0; i < rest.Count; i++)
                    {
                        if ((rest[i].StartPoint | last.EndPoint) > precision) continue;
                        bool back = (rest[i].EndPoint | last.StartPoint) <= precision && (rest[i].PointAt(0.5) | last.PointAt(0.5)) <= precision;
                        GeoVector2D dout = rest[i].PointAt(0.01) - rest[i].StartPoint;
                        double turn = back ? -Math.PI : Math.Atan2(din ^ dout, din * dout);
                        if (turn > bestTurn)
                        {
                            bestTurn = turn;
                            best = i;
                        }
                    }
                    if (best < 0) break;
                    loop.Add(rest[best]);
                    rest.RemoveAt(best);
                }
                if ((loop[loop.Count - 1].EndPoint | start) <= precision && Math.Abs(Border.SignedArea(loop.ToArray())) > precision * precision)
                {
                    loops.Add(new Border(loop.ToArray(), true, false));
                }
            }
            return CompoundShape.FromLoops(loops, precision, false).SimpleShapes.ToList();
        }

        /// <summary>
        /// The curves grouped by common end points.
        /// </summary>
        private static List<List<ICurve2D>> ConnectedCurves(List<ICurve2D> curves, double precision)
        {
            List<List<ICurve2D>> res = new List<List<ICurve2D>>();
            List<ICurve2D> rest = new List<ICurve2D>(curves);
            while (rest.Count > 0)
            {
                List<ICurve2D> group = new List<ICurve2D> { rest[0] };
                rest.RemoveAt(0);
                for (int i = 0; i < group.Count; i++)
                {
                    GeoPoint2D[] ends = { group[i].StartPoint, group[i].EndPoint };
                    for (int j = rest.Count - 1; j >= 0; j--)
                    {
                        if (ends.Any(e => (e | rest[j].StartPoint) < precision || (e | rest[j].EndPoint) < precision))
                        {
                            group.Add(rest[j]);
                            rest.RemoveAt(j);
                        }
                    }
                }
                res.Add(group);
            }
            return res;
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
            // a reversed tool face points out of the result as the source pointed out of its operand
            if (res != null) res.OrientedOutward = source.OrientedOutward;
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
            double precision;
            if (booleanPrecision > 0.0 || shell1 != null) precision = BooleanPrecision * 100.0;
            else
            {
                BoundingCube ext = BoundingCube.EmptyBoundingCube;
                foreach (Face face in all) ext.MinMax(face.GetExtent(0.0));
                precision = Math.Max(Precision.eps, ext.Size * 1e-6);
            }
            Shell.ConnectFaces(all, precision, 0.0);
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
                if (IxviToTraceBRepOperationEnabled) IxviToTraceBRepOperation("sewn shell faces=" + component.Count + " open edges=" + shell.OpenEdges.Length);
                if (allowOpenEdges || (operandContract & OperandContract.Shell1MayBeOpenAuxiliary) != 0 || !shell.HasOpenEdgesExceptPoles()) res.Add(shell);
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
            double t = c2.PositionOf(m);
            return t > -1e-6 && t < 1.0 + 1e-6 && (c2.PointAt(t) | m) < precision;
        }

        /// <summary>
        /// The shell cut by the sheet of faces (which reaches through the shell): the closed pieces on the side the sheet's
        /// normals point to and the pieces on the other side. The parts of the sheet inside the shell close the pieces.
        /// </summary>
        private static (Shell[] positivePieces, Shell[] negativePieces) SplitBySheet(Shell shell, Face[] sheet)
        {
            BRepOperation op = new BRepOperation(new Face[0]);
            op.booleanPrecision = Math.Max(Precision.eps, shell.GetExtent(0.0).Size * 1e-8);
            Dictionary<Face, List<Edge>> cuts = new Dictionary<Face, List<Edge>>();
            foreach (Face face in shell.Faces.Concat(sheet)) cuts[face] = new List<Edge>();
            foreach (Face face in shell.Faces)
            {
                BoundingCube ext = face.GetExtent(0.0);
                ext.Expand(op.booleanPrecision);
                foreach (Face cutter in sheet)
                {
                    if (!ext.Interferes(cutter.GetExtent(0.0))) continue;
                    ICurve[] curves = face.Surface.Intersect(face.Domain, cutter.Surface, cutter.Domain);
                    if (curves == null) continue;
                    foreach (ICurve curve in curves)
                    {
                        foreach (ICurve piece in op.ClipToFaces(curve, face, cutter))
                        {
                            Edge edge = new Edge(null, piece);
                            cuts[face].Add(edge);
                            cuts[cutter].Add(edge);
                        }
                    }
                }
            }
            List<Face> positive = new List<Face>(), negative = new List<Face>();
            foreach (Face face in shell.Faces)
            {
                foreach (SimpleShape piece in op.SplitFaceArea(face, cuts[face]))
                {
                    GeoPoint p = face.Surface.PointAt(piece.GetSomeInnerPoint());
                    Face made = MakeResultFace(face, piece, false);
                    if (made == null) continue;
                    if (SideOfSheet(sheet, p) > 0.0) positive.Add(made);
                    else negative.Add(made);
                }
            }
            // the sheet inside the shell closes the pieces: it points out of the negative pieces
            foreach (Face cutter in sheet)
            {
                foreach (SimpleShape piece in op.SplitFaceArea(cutter, cuts[cutter]))
                {
                    if (!shell.Contains(cutter.Surface.PointAt(piece.GetSomeInnerPoint()))) continue;
                    Face negativeCap = MakeResultFace(cutter, piece, false);
                    Face positiveCap = MakeResultFace(cutter, piece, true);
                    if (negativeCap != null) negative.Add(negativeCap);
                    if (positiveCap != null) positive.Add(positiveCap);
                }
            }
            return (op.SewResultFaces(positive), op.SewResultFaces(negative));
        }

        /// <summary>
        /// The signed distance of the point from the nearest face of the sheet (positive on the side of its normal).
        /// </summary>
        private static double SideOfSheet(Face[] sheet, GeoPoint p)
        {
            double best = double.MaxValue, side = 0.0;
            foreach (Face face in sheet)
            {
                GeoPoint2D uv = PositionOnFace(face, p);
                if (!face.Area.Contains(uv, true)) continue;
                GeoVector offset = p - face.Surface.PointAt(uv);
                if (offset.Length < best)
                {
                    best = offset.Length;
                    side = offset * face.Surface.GetNormal(uv);
                }
            }
            return side;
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
            List<Tuple<Face, SimpleShape, bool>> kept = new List<Tuple<Face, SimpleShape, bool>>();
            for (int i = 0; i < 2; i++)
            {
                Shell shell = i == 0 ? shell1 : shell2;
                Shell other = i == 0 ? shell2 : shell1;
                // an open auxiliary first operand (a face to clip) has no inside: only its own pieces are kept
                if (i == 1 && (operandContract & OperandContract.Shell1MayBeOpenAuxiliary) != 0) continue;
                foreach (Face face in shell.Faces)
                {
                    // faces which cancel each other bound nothing, except that the difference keeps the first one
                    if (cancelledfaces.Contains(face) && (operation != Operation.difference || i == 1)) continue;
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
                            if (keepCommon) kept.Add(Tuple.Create(face, piece, false));
                            continue;
                        }
                        bool insideOther = other.Contains(p);
                        if (KeepPiece(i == 0, insideOther, out bool reverse))
                        {
                            kept.Add(Tuple.Create(face, piece, reverse));
                        }
                    }
                }
            }
            if (!dontCombineConnectedFaces) kept = CombinePieces(kept);
            List<Face> made = new List<Face>();
            foreach (Tuple<Face, SimpleShape, bool> piece in kept)
            {
                Face face = MakeResultFace(piece.Item1, piece.Item2, piece.Item3);
                if (face != null) made.Add(face);
            }
            return SewResultFaces(made);
        }

        /// <summary>
        /// The kept pieces on the same surface (and with the same orientation in the result) are united, so that
        /// connected pieces make one face.
        /// </summary>
        private List<Tuple<Face, SimpleShape, bool>> CombinePieces(List<Tuple<Face, SimpleShape, bool>> pieces)
        {
            List<List<Tuple<Face, SimpleShape, bool>>> groups = new List<List<Tuple<Face, SimpleShape, bool>>>();
            Dictionary<Tuple<Face, SimpleShape, bool>, Tuple<Face, SimpleShape, bool>> original = new Dictionary<Tuple<Face, SimpleShape, bool>, Tuple<Face, SimpleShape, bool>>();
            foreach (Tuple<Face, SimpleShape, bool> piece in pieces)
            {
                Tuple<Face, SimpleShape, bool> moved = null;
                List<Tuple<Face, SimpleShape, bool>> group = null;
                foreach (List<Tuple<Face, SimpleShape, bool>> g in groups)
                {
                    Face first = g[0].Item1;
                    if (g[0].Item3 != piece.Item3) continue;
                    if (first == piece.Item1)
                    {
                        moved = piece;
                    }
                    else
                    {
                        ModOp2D toFirst;
                        if (!piece.Item1.Surface.SameGeometry(piece.Item1.Domain, first.Surface, first.Domain, BooleanPrecision * 100.0, out toFirst)) continue;
                        SimpleShape shape = piece.Item2.GetModified(toFirst);
                        moved = Tuple.Create(first, new SimpleShape(shape.Outline, shape.Holes, true), piece.Item3);
                    }
                    group = g;
                    break;
                }
                if (group == null) groups.Add(new List<Tuple<Face, SimpleShape, bool>> { piece });
                else group.Add(moved);
                if (group != null) original[moved] = piece;
            }
            List<Tuple<Face, SimpleShape, bool>> res = new List<Tuple<Face, SimpleShape, bool>>();
            foreach (List<Tuple<Face, SimpleShape, bool>> g in groups)
            {
                if (g.Count == 1)
                {
                    res.Add(g[0]);
                    continue;
                }
                CompoundShape united = new CompoundShape(g[0].Item2);
                for (int i = 1; i < g.Count; i++) united = CompoundShape.Union(united, new CompoundShape(g[i].Item2), UvPrecision(g[0].Item1) * 10.0);
                // pieces which together go once round a periodic surface stay apart: a face closing on itself has a seam
                if (ClosesOnItself(g[0].Item1.Surface, united))
                {
                    res.AddRange(g.Select(t => original.TryGetValue(t, out Tuple<Face, SimpleShape, bool> o) ? o : t));
                    continue;
                }
                foreach (SimpleShape shape in united.SimpleShapes) res.Add(Tuple.Create(g[0].Item1, shape, g[0].Item3));
            }
            return res;
        }

        private static bool ClosesOnItself(ISurface surface, CompoundShape shape)
        {
            BoundingRect ext = shape.GetExtent();
            return (surface.IsUPeriodic && ext.Width >= surface.UPeriod * (1.0 - 1e-6)) || (surface.IsVPeriodic && ext.Height >= surface.VPeriod * (1.0 - 1e-6));
        }
    }
}