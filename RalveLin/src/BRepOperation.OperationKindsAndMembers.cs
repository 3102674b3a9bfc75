using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin
{
    using Path = RalveLin.GeoObject.Path;

    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// The kind of Boolean operation (the constructors with two shells take it).
        /// </summary>
        public enum Operation
        {
            union,
            intersection,
            difference,
            testonly
        }

        /// <summary>
        /// What the two operands promise: closed volumes, or one of them may be an open auxiliary shell.
        /// </summary>
        [Flags]
        public enum OperandContract
        {
            ClosedVolume = 0,
            Shell1MayBeOpenAuxiliary = 1,
            Shell2MayBeOpenAuxiliary = 2
        }

        /// <summary>
        /// Where a face lies relative to the other operand.
        /// </summary>
        internal enum IxviToBRepFaceSide
        {
            Unknown,
            Inside,
            Outside,
            Boundary
        }

        internal static class BRepRoundEdges
        {
            internal static ISurface ExtrudeArc(ICurve locus, GeoVector startDirection, GeoVector endDirection, double radius)
            {
                // the arc (radius, from the start to the end direction) moved along the locus of its center:
                // a cylinder along a line, a torus along a circle
                if (startDirection.IsNullVector() || radius <= 0.0) return null;
                GeoVector x = startDirection.Normalized;
                if (locus is Line line)
                {
                    GeoVector z = (line.EndPoint - line.StartPoint).Normalized;
                    if ((x ^ endDirection) * z < 0.0) z = -z;
                    return new CylindricalSurface(line.StartPoint, radius * x, radius * (z ^ x).Normalized, z);
                }
                if (locus is Ellipse circle && circle.IsCircle)
                {
                    GeoVector z = circle.Normal;
                    GeoVector radial = (circle.StartPoint - circle.Center).Normalized;
                    return new ToroidalSurface(circle.Center, radial, z ^ radial, z, circle.Radius, radius);
                }
                return null;
            }
        }

        internal static class BoxedSurfaceEx
        {
            internal static bool NewtonCurveIntersection(ICurve curve, ISurface surface, BoundingRect uvExtent, ref GeoPoint startPoint, out GeoPoint2D uv, out double curveParameter)
            {
                // Newton steps on curve(u) = surface(uv), starting at the point nearest to startPoint
                curveParameter = curve.PositionOf(startPoint);
                uv = surface.PositionOf(startPoint);
                for (int i = 0; i < 32; i++)
                {
                    GeoPoint c = curve.PointAt(curveParameter), s = surface.PointAt(uv);
                    GeoVector d = s - c;
                    if (d.Length < Precision.eps)
                    {
                        startPoint = new GeoPoint(c, s);
                        return uvExtent.IsEmpty() || uvExtent.ContainsEps(uv, uvExtent.Size * 1e-6);
                    }
                    // c + c'·du = s + su·dU + sv·dV, solved for (du, dU, dV) by Cramer's rule
                    GeoVector ct = curve.DirectionAt(curveParameter), su = surface.UDirection(uv), sv = surface.VDirection(uv);
                    double det = ct * (su ^ sv);
                    if (Math.Abs(det) < 1e-20) return false;
                    double du = d * (su ^ sv) / det;
                    double dU = -(ct * (d ^ sv)) / det;
                    double dV = -(ct * (su ^ d)) / det;
                    curveParameter += du;
                    uv = new GeoPoint2D(uv.x + dU, uv.y + dV);
                }
                return false;
            }
        }

        /// <summary>
        /// Connects the faces to shells: the faces are sewn along common edges (no second operand).
        /// </summary>
        public BRepOperation(IEnumerable<Face> faces)
        {
            multipleFaces = new List<Face>(faces);
            operation = Operation.union;
        }

        /// <summary>
        /// Clips a face by a shell: the result keeps the parts of the face inside the shell.
        /// </summary>
        public BRepOperation(Face toClip, Shell clipBy)
            : this(Shell.FromFaces(toClip), clipBy, Operation.intersection)
        {
            operandContract = OperandContract.Shell1MayBeOpenAuxiliary;
        }

        public BRepOperation(Shell s1, Shell s2, Operation operation, bool dontCombineConnectedFaces = false)
        {
            shell1 = s1;
            shell2 = s2;
            this.operation = operation;
            this.dontCombineConnectedFaces = dontCombineConnectedFaces;
            operandContract = OperandContract.ClosedVolume;
        }

        public BRepOperation(Shell s1, Shell s2, Dictionary<Edge, Tuple<Face, Face>> knownIntersections, Operation operation, OperandContract operandContract)
            : this(s1, s2, operation)
        {
            this.knownIntersections = knownIntersections;
            this.operandContract = operandContract;
        }

        internal Shell AcceptCandidate(Shell p0, string p1, ref GeoPoint p02, ref GeoPoint p12, ref Face primaryFace, ref Face secondaryFace, ref double localPrecision, ref double sourceVolume, ref double volumeTolerance)
        {
            // a closed shell whose volume is less than the source's (the fillet removes material) but not empty
            if (p0 == null || p0.HasOpenEdgesExceptPoles())
            {
                IxviToTraceFillet("rebuild candidate " + p1 + " is not closed");
                return null;
            }
            double volume = p0.Volume(localPrecision);
            if (!double.IsFinite(volume) || volume <= volumeTolerance || volume >= sourceVolume - volumeTolerance)
            {
                IxviToTraceFillet("rebuild candidate " + p1 + " has the wrong volume " + volume.ToString("G17") + " source=" + sourceVolume.ToString("G17"));
                return null;
            }
            return p0;
        }

        internal static Shell AcceptOrientedClosedShell(IEnumerable<Shell> sewn, out double volume)
        {
            // exactly one shell of the sewn faces, closed (poles aside) and oriented outward (positive volume)
            volume = 0.0;
            Shell[] shells = sewn?.Where(s => s != null).ToArray() ?? new Shell[0];
            if (shells.Length != 1 || shells[0].HasOpenEdgesExceptPoles()) return null;
            double precision = Math.Max(Precision.eps, shells[0].GetExtent(0.0).Size * 1e-6);
            volume = shells[0].Volume(precision);
            return volume > 0.0 ? shells[0] : null;
        }

        private void AddFacesToIntersectionVertices(Face face1, Face face2, IntersectionVertex iv)
        {
            // the vertex belongs to the intersection of this face pair
            DoubleFaceKey key = new DoubleFaceKey(face1, face2);
            List<IntersectionVertex> ivs;
            if (!facesToIntersectionVertices.TryGetValue(key, out ivs)) facesToIntersectionVertices[key] = ivs = new List<IntersectionVertex>();
            ivs.Add(iv);
        }

        private static bool ApplyExistingOverrunEndpointCut(IxviToAdaptiveFilletSection startSection, ICurve startCapCurve, string p2)
        {
            // the end face at the chain's end loses the corner region that the fillet removes: bounded by the
            // corner, the two tangent points and the cap curve between them
            if (startSection?.Edge == null || startCapCurve == null || endpointCuts == null) return false;
            Edge edge = startSection.Edge;
            Vertex vertex = (edge.Vertex1.Position | startSection.Corner) <= (edge.Vertex2.Position | startSection.Corner) ? edge.Vertex1 : edge.Vertex2;
            double tolerance = Math.Max(Precision.eps * 1000.0, startCapCurve.Length * 1e-6);
            Face endFace = vertex.Faces.FirstOrDefault(f => f != edge.PrimaryFace && f != edge.SecondaryFace && CurveSurfaceResidual(startCapCurve, f.Surface) <= tolerance);
            if (endFace == null)
            {
                IxviToTraceFillet("existing overrun " + p2 + " end face not found");
                return false;
            }
            ICurve cap = startCapCurve.Clone();
            if ((cap.StartPoint | startSection.CommonTangent) > (cap.EndPoint | startSection.CommonTangent)) cap.Reverse();
            ICurve[] loop = new ICurve[] { Line.TwoPoints(vertex.Position, cap.StartPoint), cap, Line.TwoPoints(cap.EndPoint, vertex.Position) };
            ICurve2D[] loop2d = loop.Select(c => endFace.Surface.GetProjectedCurve(c, 0.0)).ToArray();
            if (loop2d.Any(c => c == null)) return false;
            Border border = new Border(loop2d, true, true);
            if (!border.IsClosed || border.Area < Precision.eps) return false;
            List<SimpleShape> cuts;
            if (!endpointCuts.TryGetValue(endFace, out cuts)) endpointCuts[endFace] = cuts = new List<SimpleShape>();
            cuts.Add(new SimpleShape(border));
            return true;
        }

        private static Face BuildCut(double trimParameter, ref RailTrimContext context)
        {
            // the part of the current replacement bounded by the rail and the outline part (between the rail's ends)
            // that passes the trim parameter
            ICurve2D[] segments = context.outline.Segments;
            int count = segments.Length;
            if (count == 0 || context.railCurve == null) return null;
            Func<GeoPoint2D, double> outlinePosition = uv =>
            {
                double best = double.MaxValue, res = 0.0;
                for (int k = 0; k < count; k++)
                {
                    double u = Math.Max(0.0, Math.Min(1.0, segments[k].PositionOf(uv)));
                    if (!double.IsFinite(u)) continue;
                    double d = segments[k].PointAt(u) | uv;
                    if (d < best)
                    {
                        best = d;
                        res = k + u;
                    }
                }
                return res >= count ? res - count : res;
            };
            double railStart = outlinePosition(context.railCurve.StartPoint), railEnd = outlinePosition(context.railCurve.EndPoint);
            Func<double, double, double> forward = (from, to) => to - from < 0.0 ? to - from + count : to - from;
            // the outline runs from a to b, the rail closes the loop from b back to a
            bool fromRailStart = forward(railStart, trimParameter) < forward(railStart, railEnd);
            double a = fromRailStart ? railStart : railEnd, b = fromRailStart ? railEnd : railStart;
            List<ICurve2D> loop = new List<ICurve2D>();
            double length = forward(a, b), position = a;
            while (length > 1e-10)
            {
                int k = Math.Min(count - 1, (int)Math.Floor(position));
                double local = position - k, step = Math.Min(1.0 - local, length);
                if (step > 1e-10) loop.Add(segments[k].Trim(local, local + step));
                length -= step;
                position = k + 1 >= count ? 0.0 : k + 1;
            }
            loop.Add(context.railCurve.CloneReverse(fromRailStart));
            Border border = new Border(loop.ToArray(), true, true);
            if (!border.IsClosed || border.Area < Precision.eps) return null;
            Face res = Face.MakeFace(context.currentReplacement.Surface.Clone(), new SimpleShape(border));
            res?.CopyAttributes(context.currentReplacement);
            return res;
        }

        private static double BuildTrimParameter(double outlineStart, double outlineEnd, ref RailTrimContext context)
        {
            // an outline position (segment index plus local parameter) in the middle of the outline part that runs
            // forward from outlineStart to outlineEnd: it tells which side of the rail a cut keeps
            int count = context.outline.Segments.Length;
            double span = outlineEnd - outlineStart;
            if (span <= 0.0) span += count;
            double res = outlineStart + span / 2.0;
            return res >= count ? res - count : res;
        }

        internal static bool BuildVariablePathFilletSectionArc(ICurve curve, double sectionT, double radius, GeoVector floorOutwardDirection, GeoVector bossDirection, GeoVector floorNormal, double orientationSign, out Ellipse p7)
        {
            // the section of the fillet at the path point: in the plane across the path, the arc of the radius
            // touching the floor (along the outward direction) and the boss wall (along the boss direction)
            p7 = null;
            GeoPoint p = curve.PointAt(sectionT);
            GeoVector t = curve.DirectionAt(sectionT);
            if (t.IsNullVector()) return false;
            t.Norm();
            GeoVector r = orientationSign * (floorNormal ^ t);
            GeoVector b = bossDirection - (bossDirection * t) * t;
            if (r.IsNullVector() || b.IsNullVector() || b * floorNormal <= 0.0) return false;
            r.Norm();
            b.Norm();
            double halfAngle = Math.Acos(Math.Max(-1.0, Math.Min(1.0, r * b))) / 2.0;
            if (halfAngle <= 1e-6 || halfAngle >= Math.PI / 2.0 - 1e-6) return false;
            double contactDistance = radius / Math.Tan(halfAngle);
            GeoPoint center = p + (radius / Math.Sin(halfAngle)) * (r + b).Normalized;
            GeoVector toFloor = (p + contactDistance * r) - center, toWall = (p + contactDistance * b) - center;
            GeoVector minor = toWall - (toWall * toFloor.Normalized) * toFloor.Normalized;
            if (minor.IsNullVector()) return false;
            p7 = Ellipse.Construct();
            p7.SetEllipseArcCenterAxis(center, toFloor, radius * minor.Normalized, 0.0, Math.PI - 2.0 * halfAngle);
            return true;
        }

        internal static GeoPoint CenterOfFaceVertices(Face floorFace)
        {
            Vertex[] vertices = floorFace.Vertices;
            if (vertices.Length == 0) return floorFace.Surface.PointAt(floorFace.Area.GetSomeInnerPoint());
            double x = 0.0, y = 0.0, z = 0.0;
            foreach (Vertex v in vertices)
            {
                x += v.Position.x;
                y += v.Position.y;
                z += v.Position.z;
            }
            return new GeoPoint(x / vertices.Length, y / vertices.Length, z / vertices.Length);
        }

        internal static double FaceArea(Face face)
        {
            // the area of the face: exact for planes, else summed over a grid of the uv domain
            if (face == null) return 0.0;
            BoundingRect domain = face.Domain;
            if (face.Surface is PlaneSurface) return face.Area.Area * (face.Surface.UDirection(domain.GetCenter()) ^ face.Surface.VDirection(domain.GetCenter())).Length;
            const int n = 64;
            double du = domain.Width / n, dv = domain.Height / n, sum = 0.0;
            for (int i = 0; i < n; i++)
            {
                for (int j = 0; j < n; j++)
                {
                    GeoPoint2D uv = new GeoPoint2D(domain.Left + (i + 0.5) * du, domain.Bottom + (j + 0.5) * dv);
                    if (face.Area.Contains(uv, true)) sum += (face.Surface.UDirection(uv) ^ face.Surface.VDirection(uv)).Length * du * dv;
                }
            }
            return sum;
        }

        private static void SearchBoundaryPath(GeoPoint firstContact, double p1, bool p2, ref BoundaryPathSearch a)
        {
            // depth first search for the shortest chain of boundary edges from the contact to the second contact;
            // p1 is the length so far, p2 whether the chain already runs along the source rail
            if (a.bestPath != null && p1 >= a.bestLength) return;
            if (a.used == null) a.used = new HashSet<Edge>();
            if (a.currentPath == null) a.currentPath = new List<Tuple<Edge, bool>>();
            if (a.currentPath.Count > 0 && p2 && (firstContact | a.secondContact) <= a.connectionTolerance)
            {
                a.bestLength = p1;
                a.bestPath = new List<Tuple<Edge, bool>>(a.currentPath);
                return;
            }
            foreach (Edge edge in a.boundaryEdges)
            {
                if (a.used.Contains(edge)) continue;
                bool fromVertex1 = (edge.Vertex1.Position | firstContact) <= a.connectionTolerance;
                if (!fromVertex1 && (edge.Vertex2.Position | firstContact) > a.connectionTolerance) continue;
                GeoPoint middle = edge.Curve3D.PointAt(0.5);
                double t = Math.Max(0.0, Math.Min(1.0, a.sourceRail.Curve3D.PositionOf(middle)));
                bool onSource = (a.sourceRail.Curve3D.PointAt(t) | middle) <= Math.Max(a.sourceMatchTolerance, a.connectionTolerance);
                a.used.Add(edge);
                a.currentPath.Add(new Tuple<Edge, bool>(edge, fromVertex1));
                SearchBoundaryPath(fromVertex1 ? edge.Vertex2.Position : edge.Vertex1.Position, p1 + edge.Curve3D.Length, p2 || onSource, ref a);
                a.currentPath.RemoveAt(a.currentPath.Count - 1);
                a.used.Remove(edge);
            }
        }

        private static bool IsLoopSpur(Edge p0, Edge p1, ref abe a)
        {
            // two different edges along the same curve cancel each other (a spur of the loop)
            if (p0 == null || p1 == null || ReferenceEquals(p0, p1) || p0.Curve3D == null || p1.Curve3D == null) return false;
            return SameCurveSegment(p0.Curve3D, p1.Curve3D, Math.Max(Precision.eps * 100.0, p0.Curve3D.Length * 1e-8));
        }

        internal static bool IsInOneStoredLoop(Face owner, IEnumerable<Edge> component)
        {
            // all edges of the component belong to one stored loop of the face (outline or a hole)
            Edge[] edges = component.ToArray();
            if (edges.Length == 0) return false;
            if (edges.All(e => owner.OutlineEdges.Contains(e))) return true;
            for (int i = 0; i < owner.HoleCount; i++)
            {
                Edge[] hole = owner.GetHoleEdgesReference(i);
                if (edges.All(e => hole.Contains(e))) return true;
            }
            return false;
        }

        private static void PlaceCrossingVertexOnFaces(Edge p0, double firstCurveParameter, double firstParameter, ref CylinderCrossingSplit split)
        {
            // the crossing vertex gets its parameter position on the faces of the edge that is split there
            foreach (Face face in new[] { p0.PrimaryFace, p0.SecondaryFace })
            {
                if (face == null) continue;
                split.crossingVertex.AddPositionOnFace(face, face == split.cylinderFace ? split.crossingUv : face.Surface.PositionOf(split.surfacePoint));
            }
        }

        private static double PCurveDeviation(ICurve2D oldCurve, ref CurveRepairFace faceScope, ref CurveRepairEdge edgeScope, ref CurveRepairDirection directionScope)
        {
            // the greatest distance of the pcurve (on the face's surface) from the edge's 3D curve, the ends in the edge's direction
            ISurface surface = faceScope.repairFace.Surface;
            ICurve curve = edgeScope.repairEdge.Curve3D;
            GeoPoint start = directionScope.forward ? curve.StartPoint : curve.EndPoint, end = directionScope.forward ? curve.EndPoint : curve.StartPoint;
            double res = Math.Max(surface.PointAt(oldCurve.StartPoint) | start, surface.PointAt(oldCurve.EndPoint) | end);
            for (int i = 1; i < 16; i++)
            {
                GeoPoint p = surface.PointAt(oldCurve.PointAt(i / 16.0));
                double t = Math.Max(0.0, Math.Min(1.0, curve.PositionOf(p)));
                res = Math.Max(res, curve.PointAt(t) | p);
            }
            return res;
        }

        internal void combineEdges()
        {
            // intersection edges of different face pairs which are the same curve on a face are used only once
            foreach (Face face in faceToIntersectionEdges.Keys.ToArray())
            {
                List<Edge> unique = new List<Edge>();
                foreach (Edge edge in faceToIntersectionEdges[face])
                {
                    if (unique.Any(u => SameCurveSegment(u.Curve3D, edge.Curve3D, BooleanPrecision * 100.0))) continue;
                    unique.Add(edge);
                }
                faceToIntersectionEdges[face] = new Set<Edge>(unique);
            }
        }

        internal void combineVertices()
        {
            List<Vertex> found = new List<Vertex>();
            foreach (IntersectionVertex iv in intersectionVertices)
            {
                Vertex same = found.FirstOrDefault(v => (v.Position | iv.v.Position) < BooleanPrecision * 100.0);
                if (same != null) iv.v = same;
                else found.Add(iv.v);
            }
        }

        internal Dictionary<Face, Wintellect.PowerCollections.Set<Edge>> Common(Face face1, Face face2, ModOp2D inverse)
        {
            // the common parts of two faces on the same surface, as faces on the surface of face1
            // (inverse maps the parameter space of face2 into that of face1), each with its edges
            Dictionary<Face, Set<Edge>> res = new Dictionary<Face, Set<Edge>>();
            double precision = UvPrecision(face1);
            CompoundShape common = CompoundShape.Intersection(new CompoundShape(face1.Area.Clone()), new CompoundShape(face2.Area.GetModified(inverse)), precision);
            if (common == null) return res;
            foreach (SimpleShape shape in common.SimpleShapes)
            {
                if (Math.Abs(shape.Area) <= precision * precision) continue;
                Face face = Face.MakeFace(face1.Surface.Clone(), shape);
                if (face == null) continue;
                face.CopyAttributes(face1);
                res[face] = new Set<Edge>(face.AllEdges);
            }
            return res;
        }

        internal static Face CommonFace(Edge s, Face a)
        {
            // the face on the other side of the edge
            return s?.OtherFace(a);
        }

        private static int CountSelectedRailSamples(Face firstCandidate, ref RailTrimContext context)
        {
            // how many sample points of the rails which must remain lie on the candidate face
            int count = 0;
            if (firstCandidate == null || context.railsWhichMustRemain == null) return 0;
            foreach (Edge rail in context.railsWhichMustRemain)
            {
                if (rail?.Curve3D == null) continue;
                for (int i = 0; i <= 8; i++)
                {
                    if (IsPointInFace(firstCandidate, rail.Curve3D.PointAt(i / 8.0))) ++count;
                }
            }
            return count;
        }

        internal static double MaxCurveDeviation(ICurve curve3D, ICurve curve3D2)
        {
            // the greatest distance of sample points of either curve from the other curve
            double res = 0.0;
            for (int i = 0; i <= 16; i++)
            {
                GeoPoint p = curve3D2.PointAt(i / 16.0), q = curve3D.PointAt(i / 16.0);
                res = Math.Max(res, curve3D.PointAt(Math.Max(0.0, Math.Min(1.0, curve3D.PositionOf(p)))) | p);
                res = Math.Max(res, curve3D2.PointAt(Math.Max(0.0, Math.Min(1.0, curve3D2.PositionOf(q)))) | q);
            }
            return res;
        }

        private static void MergeReplacementVertex(Vertex replacementStart, Vertex sharedStart, ref BestBoundaryMatch best)
        {
            // the replacement boundary's vertex is merged onto the shared boundary's vertex
            if (replacementStart != null && sharedStart != null && !ReferenceEquals(replacementStart, sharedStart)) sharedStart.MergeWith(replacementStart);
        }

        internal static bool EdgeTouchesVertex(Edge edge, Vertex topVertex)
        {
            return edge.Vertex1 == topVertex || edge.Vertex2 == topVertex;
        }

        internal static ICurve CreateAdaptiveCutCurveFromEndFace(Face commonFace, Face endFace0, GeoPoint position, GeoPoint common0, string p4)
        {
            // the intersection of the face with the end face, from the edge's end point to the new contact point
            ICurve[] curves = commonFace.Surface.Intersect(commonFace.Domain, endFace0.Surface, endFace0.Domain);
            if (curves == null) return null;
            double tolerance = Math.Max(Precision.eps * 100.0, (position | common0) * 1e-6);
            foreach (ICurve curve in curves)
            {
                double u1 = curve.PositionOf(position), u2 = curve.PositionOf(common0);
                if (!double.IsFinite(u1) || !double.IsFinite(u2) || (curve.PointAt(u1) | position) > tolerance || (curve.PointAt(u2) | common0) > tolerance) continue;
                ICurve res = TrimmedCurveBetween(curve, position, common0);
                if (res != null) return res;
            }
            IxviToTraceFillet("adaptive cut curve " + p4 + " not found");
            return null;
        }

        internal void createEdgeFaceIntersections()
        {
            // known intersections (edges of one operand lying on faces of the other, e.g. where they touch tangentially)
            // are taken as they are, the surfaces of these face pairs are not intersected
            HashSet<DoubleFaceKey> knownPairs = new HashSet<DoubleFaceKey>();
            if (knownIntersections != null)
            {
                double tolerance = BooleanPrecision * 1000.0;
                foreach (KeyValuePair<Edge, Tuple<Face, Face>> known in knownIntersections)
                {
                    ICurve curve = known.Key.Curve3D;
                    if (curve == null) continue;
                    Func<Face, bool> liesOn = f => Math.Abs(f.Surface.GetDistance(curve.StartPoint)) <= tolerance && Math.Abs(f.Surface.GetDistance(curve.PointAt(0.5))) <= tolerance && Math.Abs(f.Surface.GetDistance(curve.EndPoint)) <= tolerance;
                    foreach (Face face1 in shell1.Faces.Where(liesOn))
                    {
                        foreach (Face face2 in shell2.Faces.Where(liesOn))
                        {
                            DoubleFaceKey key = new DoubleFaceKey(face1, face2);
                            knownPairs.Add(key);
                            AddIntersectionCurves(key, ClipToFaces(curve, face1, face2));
                        }
                    }
                }
            }
            // faces on the same surface cut each other along their borders
            foreach (DoubleFaceKey key in overlappingFaces.Keys.Concat(oppositeFaces.Keys))
            {
                List<ICurve> pieces = new List<ICurve>();
                foreach (Edge edge in key.face1.AllEdges.Concat(key.face2.AllEdges))
                {
                    if (edge.Curve3D != null) pieces.AddRange(ClipToFaces(edge.Curve3D, key.face1, key.face2));
                }
                AddIntersectionCurves(key, pieces);
            }
            foreach (Face face1 in shell1.Faces)
            {
                BoundingCube ext1 = face1.GetExtent(0.0);
                ext1.Expand(BooleanPrecision);
                foreach (Face face2 in shell2.Faces)
                {
                    DoubleFaceKey key = new DoubleFaceKey(face1, face2);
                    if (knownPairs.Contains(key) || overlappingFaces.ContainsKey(key) || oppositeFaces.ContainsKey(key)) continue;
                    if (!ext1.Interferes(face2.GetExtent(0.0))) continue;
                    ICurve[] curves = face1.Surface.Intersect(face1.Domain, face2.Surface, face2.Domain);
                    if (curves == null) continue;
                    List<ICurve> pieces = new List<ICurve>();
                    foreach (ICurve curve in curves) pieces.AddRange(ClipToFaces(curve, face1, face2));
                    // a traced curve ending where the surfaces touch (rounds meeting on their tangent lines) ends there only within
                    // the tracing's accuracy: an end beside the border of either face is moved onto it
                    foreach (ICurve piece in pieces)
                    {
                        foreach (Face face in new[] { face1, face2, face1 })
                        {
                            GeoPoint start = OntoBorder(face, piece.StartPoint), end = OntoBorder(face, piece.EndPoint);
                            if ((start | piece.StartPoint) > 0.0) piece.StartPoint = start;
                            if ((end | piece.EndPoint) > 0.0) piece.EndPoint = end;
                        }
                    }
                    AddIntersectionCurves(key, pieces);
                }
            }
        }

        /// <summary>
        /// The nearest point of the face's edges if the point lies beside them within the tolerance of the vertices, else the point.
        /// </summary>
        private GeoPoint OntoBorder(Face face, GeoPoint p)
        {
            GeoPoint nearest = p;
            double distance = double.MaxValue;
            foreach (Edge edge in face.AllEdges.Where(e => e.Curve3D != null))
            {
                GeoPoint q = edge.Curve3D.PointAt(Math.Max(0.0, Math.Min(1.0, edge.Curve3D.PositionOf(p))));
                if ((q | p) < distance) { distance = q | p; nearest = q; }
            }
            return distance > BooleanPrecision && distance < BooleanPrecision * 100.0 ? nearest : p;
        }

        /// <summary>
        /// Keeps the intersection curves of the face pair and the vertices at their ends.
        /// </summary>
        private void AddIntersectionCurves(DoubleFaceKey key, List<ICurve> pieces)
        {
            if (pieces.Count == 0) return;
            List<ICurve> curves;
            if (!faceIntersectionCurves.TryGetValue(key, out curves)) faceIntersectionCurves[key] = curves = new List<ICurve>();
            curves.AddRange(pieces);
            List<IntersectionVertex> ivs;
            if (!facesToIntersectionVertices.TryGetValue(key, out ivs)) facesToIntersectionVertices[key] = ivs = new List<IntersectionVertex>();
            foreach (ICurve piece in pieces)
            {
                foreach (GeoPoint p in new GeoPoint[] { piece.StartPoint, piece.EndPoint })
                {
                    // the end of an intersection curve lies on the border of one of the faces
                    bool onBorder1 = key.face1.Area.GetPosition(PositionOnFace(key.face1, p), UvPrecision(key.face1) * 10.0) == Border.Position.OnCurve;
                    IntersectionVertex iv = new IntersectionVertex { v = new Vertex(p), face = onBorder1 ? key.face2 : key.face1, edgeIsOn1 = onBorder1, isOnFaceBorder = true };
                    ivs.Add(iv);
                    intersectionVertices.Add(iv);
                }
            }
        }

        internal void createInnerFaceIntersections()
        {
            // face pairs without intersection curves so far: closed intersection curves lying inside both faces
            foreach (Face face1 in shell1.Faces)
            {
                BoundingCube ext1 = face1.GetExtent(0.0);
                ext1.Expand(BooleanPrecision);
                foreach (Face face2 in shell2.Faces)
                {
                    DoubleFaceKey key = new DoubleFaceKey(face1, face2);
                    if (faceIntersectionCurves.ContainsKey(key) || overlappingFaces.ContainsKey(key) || oppositeFaces.ContainsKey(key)) continue;
                    if (!ext1.Interferes(face2.GetExtent(0.0))) continue;
                    ICurve[] curves = face1.Surface.Intersect(face1.Domain, face2.Surface, face2.Domain);
                    if (curves == null) continue;
                    List<ICurve> pieces = new List<ICurve>();
                    foreach (ICurve curve in curves.Where(c => c.IsClosed)) pieces.AddRange(ClipToFaces(curve, face1, face2).Where(c => c.IsClosed));
                    if (pieces.Count == 0) continue;
                    AddIntersectionCurves(key, pieces);
                    foreach (ICurve piece in pieces)
                    {
                        Edge edge = new Edge(null, piece);
                        Vertex v = new Vertex(piece.StartPoint);
                        edge.SetVertices(v, v);
                        AddToSet(faceToIntersectionEdges, face1, edge);
                        AddToSet(faceToIntersectionEdges, face2, edge);
                    }
                }
            }
        }

        internal void createNewEdges()
        {
            foreach (KeyValuePair<DoubleFaceKey, List<ICurve>> item in faceIntersectionCurves)
            {
                List<IntersectionVertex> ivs;
                facesToIntersectionVertices.TryGetValue(item.Key, out ivs);
                foreach (ICurve curve in item.Value)
                {
                    Edge edge = new Edge(null, curve);
                    Vertex v1 = ivs?.FirstOrDefault(iv => (iv.v.Position | curve.StartPoint) < BooleanPrecision * 100.0)?.v;
                    Vertex v2 = ivs?.FirstOrDefault(iv => (iv.v.Position | curve.EndPoint) < BooleanPrecision * 100.0)?.v;
                    if (v1 != null && v2 != null) edge.SetVertices(v1, v2);
                    AddToSet(faceToIntersectionEdges, item.Key.face1, edge);
                    AddToSet(faceToIntersectionEdges, item.Key.face2, edge);
                }
            }
        }

        internal static bool CreateSupportFaceBetweenBoundaries(Face commonFace, IEnumerable<Edge> closedLoopRails, out SimpleShape directShape, out Face directExactBoundaryFace)
        {
            // the part of the common face inside the closed loop of the rails
            directShape = null;
            directExactBoundaryFace = null;
            List<ICurve> rails = closedLoopRails.Where(r => r?.Curve3D != null).Select(r => r.Curve3D.Clone()).ToList();
            if (rails.Count == 0) return false;
            double tolerance = Math.Max(Precision.eps * 1000.0, commonFace.GetExtent(0.0).Size * 1e-7);
            // the rails in the order of the loop, each in the direction of the loop
            List<ICurve> loop = new List<ICurve> { rails[0] };
            rails.RemoveAt(0);
            while (rails.Count > 0)
            {
                GeoPoint end = loop[loop.Count - 1].EndPoint;
                int next = rails.FindIndex(c => (c.StartPoint | end) <= tolerance || (c.EndPoint | end) <= tolerance);
                if (next < 0) return false;
                if ((rails[next].StartPoint | end) > tolerance) rails[next].Reverse();
                loop.Add(rails[next]);
                rails.RemoveAt(next);
            }
            if ((loop[loop.Count - 1].EndPoint | loop[0].StartPoint) > tolerance) return false;
            ICurve2D[] curves2d = loop.Select(c => commonFace.Surface.GetProjectedCurve(c, 0.0)).ToArray();
            if (curves2d.Any(c => c == null)) return false;
            SurfaceHelper.AdjustPeriodic(commonFace.Surface, commonFace.Domain, curves2d[0]);
            Border border = new Border(curves2d, true, true);
            if (!border.IsClosed) return false;
            double precision = UvPrecision(commonFace);
            CompoundShape inside = CompoundShape.Intersection(new CompoundShape(new SimpleShape(border)), new CompoundShape(commonFace.Area.Clone()), precision);
            if (inside == null || inside.SimpleShapes.Length != 1) return false;
            directShape = inside.SimpleShapes[0];
            directExactBoundaryFace = Face.MakeFace(commonFace.Surface.Clone(), directShape);
            directExactBoundaryFace?.CopyAttributes(commonFace);
            return true;
        }

        internal static ICurve CurveCopy(ICurve curve, bool reverse)
        {
            // a copy of the curve, reversed if requested
            ICurve res = curve.Clone();
            if (reverse) res.Reverse();
            return res;
        }

        internal static double ClampFilletParameter(double seed)
        {
            // the fillet parameter v runs in [0, 1]
            return Math.Max(0.0, Math.Min(1.0, seed));
        }

        internal static double CurveSurfaceResidual(ICurve curve, ISurface surface)
        {
            double res = 0.0;
            for (int i = 0; i <= 16; i++) res = Math.Max(res, Math.Abs(surface.GetDistance(curve.PointAt(i / 16.0))));
            return res;
        }

        private static bool IsChainEndVertex(Vertex vertex1, Vertex endVertex, ref LocalRebuildCheckState state)
        {
            // the vertex is the chain end, or lies on it within the local precision
            if (vertex1 == null || endVertex == null) return false;
            return ReferenceEquals(vertex1, endVertex) || (vertex1.Position | endVertex.Position) <= state.localPrecision;
        }

        internal static double SurfaceDeviation(Face face, GeoPoint point)
        {
            // how far the point deviates from the surface of the face
            return Math.Abs(face.Surface.GetDistance(point));
        }

        internal static ICylinder CylinderOf(Face cylinderFace)
        {
            return cylinderFace?.Surface as ICylinder;
        }

        internal static bool cxm(ISurface offsetSurface1, ISurface offsetSurface2, ISurface nextOffset, ref GeoPoint pointRef, ref GeoPoint2D wallRef, ref GeoPoint2D nextRef, ref GeoPoint2D otherRef)
        {
            return TryProjectToThreeSurfaces(offsetSurface1, offsetSurface2, nextOffset, ref pointRef, ref wallRef, ref nextRef, ref otherRef);
        }

        internal static ICurve2D cxo(Edge oldRail, Face support)
        {
            return RailPCurveOnSupport(oldRail, support);
        }

        private static bool EndsAtJointVertex(Edge edge, ref JointVertexIncidence incidence)
        {
            // the edge ends at the joint vertex
            if (incidence.jointVertex == null) return false;
            if (edge.Vertex1 == incidence.jointVertex || edge.Vertex2 == incidence.jointVertex) return true;
            return (edge.Vertex1.Position | incidence.jointVertex.Position) <= incidence.vertexTolerance || (edge.Vertex2.Position | incidence.jointVertex.Position) <= incidence.vertexTolerance;
        }

        internal static bool IsEdgeOfFace(Face face2, Edge edge)
        {
            // the edge is shared with (bounds) the face
            return edge.PrimaryFace == face2 || edge.SecondaryFace == face2;
        }

        private static double ExpectedSectionDeviation(Edge sectionEdge1, ref ExpectedSectionLookup lookup)
        {
            // how far the section edge deviates from the expected section
            if (sectionEdge1?.Curve3D == null || lookup.expectedSection == null) return double.MaxValue;
            return MaxCurveDeviation(sectionEdge1.Curve3D, lookup.expectedSection);
        }

        private static void ReplaceSectionInStripe(IxviToFilletStripeData firstStripe, Edge firstJoint, Edge exactFirstSection)
        {
            // the stripe record takes the new section edge in place of the old one
            if (firstStripe.SectionEdge1 == firstJoint)
            {
                firstStripe.SectionEdge1 = exactFirstSection;
                firstStripe.SectionPCurve1 = exactFirstSection.Curve2D(firstStripe.StripeFace) ?? firstStripe.SectionPCurve1;
            }
            else if (firstStripe.SectionEdge2 == firstJoint)
            {
                firstStripe.SectionEdge2 = exactFirstSection;
                firstStripe.SectionPCurve2 = exactFirstSection.Curve2D(firstStripe.StripeFace) ?? firstStripe.SectionPCurve2;
            }
        }

        internal static ICurve TrimmedCurveBetween(ICurve firstSectionCurve, GeoPoint p1, GeoPoint p2)
        {
            // the part of the curve between the two points, running from p1 to p2
            if (firstSectionCurve == null) return null;
            double u1 = firstSectionCurve.PositionOf(p1), u2 = firstSectionCurve.PositionOf(p2);
            if (!double.IsFinite(u1) || !double.IsFinite(u2) || Math.Abs(u2 - u1) < 1e-10) return null;
            ICurve res = firstSectionCurve.Clone();
            res.Trim(Math.Min(u1, u2), Math.Max(u1, u2));
            if (u1 > u2) res.Reverse();
            return res;
        }

        private static bool TryMakeSupportConnector(Face p0, GeoPoint p1, GeoPoint p2, out ICurve2D p3, out ICurve firstSegment, ref CornerPatchContext corner)
        {
            // the connector on the support from p1 to p2: a straight line in the support's parameter space
            p3 = null;
            firstSegment = null;
            if (p0?.Surface == null) return false;
            GeoPoint2D uv1 = p0.Surface.PositionOf(p1), uv2 = p0.Surface.PositionOf(p2);
            SurfaceHelper.AdjustPeriodic(p0.Surface, p0.Domain, ref uv1);
            SurfaceHelper.AdjustPeriodic(p0.Surface, p0.Domain, ref uv2);
            if ((uv1 | uv2) < Precision.eps) return false;
            p3 = new Line2D(uv1, uv2);
            firstSegment = p0.Surface.Make3dCurve(p3);
            double tolerance = Math.Max(corner.endpointTolerance, Precision.eps * 100.0);
            return firstSegment != null && (firstSegment.StartPoint | p1) <= tolerance && (firstSegment.EndPoint | p2) <= tolerance;
        }

        private static Edge EdgeBetweenPoints(Face firstPatch1, GeoPoint p1, GeoPoint p2, ref CornerPatchContext corner)
        {
            // the edge of the patch running between the two points (in either direction)
            double tolerance = Math.Max(corner.endpointTolerance, Precision.eps);
            foreach (Edge edge in firstPatch1.AllEdges)
            {
                if (edge.Curve3D == null) continue;
                GeoPoint s = edge.Curve3D.StartPoint, e = edge.Curve3D.EndPoint;
                if (((s | p1) <= tolerance && (e | p2) <= tolerance) || ((s | p2) <= tolerance && (e | p1) <= tolerance)) return edge;
            }
            return null;
        }

        private static bool ReplaceStripeSectionEdge(Face stripeFace, Edge firstJoint, Edge exactFirstSection, ref CornerPatchContext corner)
        {
            // the section edge of the stripe face is replaced by the edge of the corner patch
            if (stripeFace == null || firstJoint == null || exactFirstSection == null) return false;
            if (ReferenceEquals(firstJoint, exactFirstSection)) return true;
            return stripeFace.ReplaceEdge(firstJoint, exactFirstSection, Math.Max(corner.endpointTolerance, Precision.eps));
        }

        private static Edge EdgeOfBorderSegment(ICurve2D u0Left, ref CompositePatchState composite)
        {
            // the edge of the completed patch that was made from the 2D border segment
            Face patch = composite.completedPatch;
            if (patch == null || u0Left == null) return null;
            foreach (Edge edge in patch.AllEdges)
            {
                if (ReferenceEquals(edge.Curve2D(patch), u0Left)) return edge;
            }
            double tolerance = Math.Max(Precision.eps, patch.Domain.Size * 1e-8);
            foreach (Edge edge in patch.AllEdges)
            {
                ICurve2D c = edge.Curve2D(patch);
                if (c == null) continue;
                if (((c.StartPoint | u0Left.StartPoint) <= tolerance && (c.EndPoint | u0Left.EndPoint) <= tolerance) || ((c.StartPoint | u0Left.EndPoint) <= tolerance && (c.EndPoint | u0Left.StartPoint) <= tolerance)) return edge;
            }
            return null;
        }

        private static Edge TangentRailOnPlane(IxviToFilletStripeData firstStripe, Face commonPlane)
        {
            // the tangent rail of the stripe on the common plane
            return firstStripe.Support2 == commonPlane ? firstStripe.TangentRailOnSupport2 : firstStripe.Support1 == commonPlane ? firstStripe.TangentRailOnSupport1
                : CurveSurfaceResidual(firstStripe.TangentRailOnSupport2.Curve3D, commonPlane.Surface) < CurveSurfaceResidual(firstStripe.TangentRailOnSupport1.Curve3D, commonPlane.Surface) ? firstStripe.TangentRailOnSupport2 : firstStripe.TangentRailOnSupport1;
        }

        private static Edge OtherTangentRail(IxviToFilletStripeData firstStripe, Face commonPlane)
        {
            // the tangent rail of the stripe on the other support
            return TangentRailOnPlane(firstStripe, commonPlane) == firstStripe.TangentRailOnSupport1 ? firstStripe.TangentRailOnSupport2 : firstStripe.TangentRailOnSupport1;
        }

        private static Edge SectionEdgeAtVertex(IxviToFilletStripeData firstStripe, Vertex firstVertex)
        {
            // the section edge of the stripe at the vertex of its source edge
            if (firstStripe.SourceEdge != null && firstStripe.SourceEdge.Vertex1 == firstVertex) return firstStripe.SectionEdge1;
            if (firstStripe.SourceEdge != null && firstStripe.SourceEdge.Vertex2 == firstVertex) return firstStripe.SectionEdge2;
            if (firstStripe.SectionEdge1?.Curve3D == null || firstStripe.SectionEdge2?.Curve3D == null) return firstStripe.SectionEdge1 ?? firstStripe.SectionEdge2;
            return (firstStripe.SectionEdge1.Curve3D.PointAt(0.5) | firstVertex.Position) <= (firstStripe.SectionEdge2.Curve3D.PointAt(0.5) | firstVertex.Position) ? firstStripe.SectionEdge1 : firstStripe.SectionEdge2;
        }

        internal static GeoPoint ContactPointOnPlane(Edge firstSection, Face commonPlane)
        {
            // the end of the section that lies on the plane: the contact point
            GeoPoint s = firstSection.Curve3D.StartPoint, e = firstSection.Curve3D.EndPoint;
            return Math.Abs(commonPlane.Surface.GetDistance(s)) <= Math.Abs(commonPlane.Surface.GetDistance(e)) ? s : e;
        }

        internal static ICurve ExtendedRailCurve(Edge firstRail, GeoPoint firstContact, double p2, Face commonPlane)
        {
            // the rail continued beyond its ends: a line by p2 both ways, a circular arc to the full circle
            ICurve curve = firstRail?.Curve3D;
            if (curve is Line line)
            {
                GeoVector direction = (line.EndPoint - line.StartPoint).Normalized;
                return Line.TwoPoints(line.StartPoint - p2 * direction, line.EndPoint + p2 * direction);
            }
            if (curve is Ellipse arc && arc.IsCircle)
            {
                Ellipse full = (Ellipse)arc.Clone();
                full.SetEllipseArcCenterAxis(arc.Center, arc.MajorAxis, arc.MinorAxis, 0.0, 2.0 * Math.PI);
                return full;
            }
            return curve?.Clone();
        }

        private static void KeepNearestPole(GeoPoint point, ref OverrunToleranceScope tolerances, ref CommonRailPair rails, ref PoleSearchState search)
        {
            // a candidate pole: the one nearest to both contacts is kept
            double score = (point | rails.firstContact) + (point | rails.secondContact);
            if (!double.IsFinite(score) || score >= search.bestScore) return;
            search.bestScore = score;
            search.bestPole = point;
            search.found = true;
        }

        private static GeoPoint FirstStripeEndOnSupport(Face support1, ref PoleJunctionScope junction)
        {
            // where the first stripe ends on the support: at the pole on the common plane, else at its other contact
            return support1 == junction.commonPlane ? junction.pole : junction.firstOtherContact;
        }

        private static GeoPoint SecondStripeEndOnSupport(Face support1, ref PoleJunctionScope junction)
        {
            return support1 == junction.commonPlane ? junction.pole : junction.secondOtherContact;
        }

        private static bool TryShareSectionEdge(IxviToFilletStripeData firstStripe, Edge firstSection, Face transitionFace, ICurve firstBoundary, out Edge sharedEdge, out string firstShareReason, ref OverrunToleranceScope tolerances)
        {
            // the stripe's section edge becomes the common edge of the stripe and the transition face: it takes the
            // place of the transition face's boundary along the section, which must run the other way round
            sharedEdge = null;
            firstShareReason = null;
            if (firstSection?.Curve3D == null || firstStripe?.StripeFace == null || transitionFace == null || firstBoundary == null || (firstSection.PrimaryFace != firstStripe.StripeFace && firstSection.SecondaryFace != firstStripe.StripeFace))
            {
                firstShareReason = "share data missing";
                return false;
            }
            double tolerance = Math.Max(tolerances.overrunTolerance * 20.0, Precision.eps * 100.0);
            Edge boundary = transitionFace.AllEdges.FirstOrDefault(e => e.Curve3D != null && SameCurveSegment(e.Curve3D, firstBoundary, tolerance));
            if (boundary == null)
            {
                firstShareReason = "transition boundary along the section not found";
                return false;
            }
            if (ReferenceEquals(boundary, firstSection))
            {
                sharedEdge = firstSection;
                return true;
            }
            GeoPoint onTransition = boundary.StartVertex(transitionFace).Position;
            GeoPoint onStripe = firstSection.StartVertex(firstStripe.StripeFace).Position;
            if ((onTransition | onStripe) <= tolerance)
            {
                firstShareReason = "same wire orientation of stripe and transition face";
                return false;
            }
            bool forward = (firstSection.Curve3D.StartPoint | onTransition) <= tolerance;
            if (!transitionFace.ReplaceEdgeKnownDirection(boundary, firstSection, forward, true, tolerance))
            {
                firstShareReason = "transition boundary replacement failed";
                return false;
            }
            sharedEdge = firstSection;
            return true;
        }

        private static ICurve StripeSectionCurve(IxviToFilletStripeData firstStripe, Edge firstSection)
        {
            // the 3D curve of the stripe's section edge
            return firstSection?.Curve3D?.Clone();
        }

        internal static string DescribePoint(GeoPoint point)
        {
            return FormatPoint(point);
        }

        internal List<Face> Difference(Face sourceFace, Face toolFace, ModOp2D toolToSource, bool toolIsOpposite)
        {
            // what remains of the source face when the tool face (on the same surface, toolToSource maps its
            // parameter space into that of the source) is taken away
            List<Face> res = new List<Face>();
            double precision = UvPrecision(sourceFace);
            CompoundShape remainder = CompoundShape.Difference(new CompoundShape(sourceFace.Area.Clone()), new CompoundShape(toolFace.Area.GetModified(toolToSource)), precision);
            if (remainder == null) return res;
            foreach (SimpleShape shape in remainder.SimpleShapes)
            {
                if (Math.Abs(shape.Area) <= precision * precision) continue;
                Face face = Face.MakeFace(sourceFace.Surface.Clone(), shape);
                if (face == null) continue;
                face.CopyAttributes(sourceFace);
                res.Add(face);
            }
            return res;
        }

        internal static bool DoesCollapseDuplicateGeneratedBoundary(Face fillet)
        {
            // two different edges of the face run along the same curve: the face has no extent between them
            Edge[] edges = fillet.AllEdges.Where(e => e.Curve3D != null).ToArray();
            double precision = Math.Max(Precision.eps * 100.0, fillet.GetExtent(0.0).Size * 1e-7);
            for (int i = 0; i < edges.Length; i++)
            {
                for (int j = i + 1; j < edges.Length; j++)
                {
                    if (SameCurveSegment(edges[i].Curve3D, edges[j].Curve3D, precision)) return true;
                }
            }
            return false;
        }

        internal static double Dot(GeoVector first, GeoVector second)
        {
            return first.x * second.x + first.y * second.y + first.z * second.z;
        }

        public static List<Face> endpointCapFaces;

        public static Dictionary<Face, List<SimpleShape>> endpointCuts;

        internal static ICurve ExactBoundaryCurve(Edge provisionalEdge, ICurve authoritativeCurve3D, double pairTolerance, ref string curveIntervalFailure)
        {
            // the part of the authoritative curve between the ends of the provisional edge, in the edge's direction
            ICurve provisional = provisionalEdge?.Curve3D;
            if (provisional == null || authoritativeCurve3D == null)
            {
                curveIntervalFailure = "exact boundary data missing";
                return null;
            }
            double u1 = authoritativeCurve3D.PositionOf(provisional.StartPoint), u2 = authoritativeCurve3D.PositionOf(provisional.EndPoint);
            if (!double.IsFinite(u1) || !double.IsFinite(u2) || (authoritativeCurve3D.PointAt(u1) | provisional.StartPoint) > pairTolerance || (authoritativeCurve3D.PointAt(u2) | provisional.EndPoint) > pairTolerance)
            {
                curveIntervalFailure = "provisional edge ends are not on the exact curve";
                return null;
            }
            ICurve res = TrimmedCurveBetween(authoritativeCurve3D, provisional.StartPoint, provisional.EndPoint);
            if (res == null) curveIntervalFailure = "exact curve interval is empty";
            return res;
        }

        internal static Shell ExistingChainTrace(string reason, bool traceExistingChain)
        {
            if (traceExistingChain) Console.Error.WriteLine("[RoundEdges existing chain] " + reason);
            return null;
        }

        public static HashSet<Face> facesToReplace;

        internal static Shell Fail(string message)
        {
            IxviToTraceFillet(message);
            return null;
        }

        internal static Shell Fail(Action<string> trace, string message)
        {
            trace?.Invoke(message);
            return null;
        }

        internal static Shell FailExistingOverrun(string reason)
        {
            IxviToTraceFillet("existing overrun failed: " + reason);
            return null;
        }

        internal static Shell FailFilletTrace(bool trace, string reason)
        {
            if (trace) Console.Error.WriteLine("[RoundEdges] " + reason);
            return null;
        }

        internal Face FindEndFace(GeoPoint p0, Shell sourceShell, Edge edgeToRound)
        {
            // the face at the end of the edge near p0 which is neither of the edge's faces
            Vertex vertex = (edgeToRound.Vertex1.Position | p0) <= (edgeToRound.Vertex2.Position | p0) ? edgeToRound.Vertex1 : edgeToRound.Vertex2;
            return vertex.Faces.FirstOrDefault(f => f != edgeToRound.PrimaryFace && f != edgeToRound.SecondaryFace && sourceShell.Faces.Contains(f));
        }

        internal static ICurve FindExactCurveOnFaceBetweenBoundaryEndpoints(Face stripeCommonReplacement, Edge stripeRail, GeoPoint p2, GeoPoint p3)
        {
            // the rail's exact curve between the two boundary points, which must lie on the rail and on the face
            ICurve rail = stripeRail?.Curve3D;
            if (rail == null || stripeCommonReplacement?.Surface == null) return null;
            double tolerance = Math.Max(Precision.eps * 100.0, rail.Length * 1e-7);
            foreach (GeoPoint p in new[] { p2, p3 })
            {
                double u = rail.PositionOf(p);
                if (!double.IsFinite(u) || (rail.PointAt(u) | p) > tolerance || Math.Abs(stripeCommonReplacement.Surface.GetDistance(p)) > tolerance) return null;
            }
            return TrimmedCurveBetween(rail, p2, p3);
        }

        internal static void FindExactRailParameterOnSupport(Edge stripeRail, GeoPoint junctionEnd, out double junctionAttachmentParameter, out double junctionAttachmentResidual)
        {
            // the parameter of the rail nearest to the point and how far the point is from the rail there
            junctionAttachmentParameter = Math.Max(0.0, Math.Min(1.0, stripeRail.Curve3D.PositionOf(junctionEnd)));
            junctionAttachmentResidual = stripeRail.Curve3D.PointAt(junctionAttachmentParameter) | junctionEnd;
        }

        internal static Face FindFilletSurface(Face face)
        {
            // the face itself when it is a fillet face
            return face != null && face.IsFillet() ? face : null;
        }

        internal static Face FindOpenEndFace(Edge selected, Vertex endpoint)
        {
            // the planar face at the end vertex that is neither of the faces of the selected edge
            return endpoint.Faces.FirstOrDefault(f => f != selected.PrimaryFace && f != selected.SecondaryFace && f.Surface is PlaneSurface);
        }

        internal void findOverlappingFaces()
        {
            overlappingFaces = new Dictionary<DoubleFaceKey, ModOp2D>();
            oppositeFaces = new Dictionary<DoubleFaceKey, ModOp2D>();
            overlappingEdges = new Dictionary<DoubleFaceKey, Set<Edge>>();
            faceToOverlappingFaces = new Dictionary<Face, Set<Face>>();
            faceToIntersectionEdges = new Dictionary<Face, Set<Edge>>();
            faceToCommonFaces = new Dictionary<Face, Set<Face>>();
            cancelledfaces = new Set<Face>();
            edgesNotToUse = new Set<Edge>();
            faceIntersectionCurves = new Dictionary<DoubleFaceKey, List<ICurve>>();
            foreach (Face face1 in shell1.Faces)
            {
                BoundingCube ext1 = face1.GetExtent(0.0);
                ext1.Expand(BooleanPrecision);
                foreach (Face face2 in shell2.Faces)
                {
                    if (!ext1.Interferes(face2.GetExtent(0.0))) continue;
                    ModOp2D firstToSecond;
                    if (!face1.Surface.SameGeometry(face1.Domain, face2.Surface, face2.Domain, BooleanPrecision * 100.0, out firstToSecond))
                    {
                        // the same surface with the opposite orientation
                        ISurface reversed = face2.Surface.Clone();
                        ModOp2D reverse = reversed.ReverseOrientation();
                        ModOp2D firstToReversed;
                        if (!face1.Surface.SameGeometry(face1.Domain, reversed, face2.Domain.GetModified(reverse), BooleanPrecision * 100.0, out firstToReversed)) continue;
                        firstToSecond = reverse.GetInverse() * firstToReversed;
                    }
                    // same surface: the normals at a common point tell whether the faces point to the same side
                    GeoPoint2D uv1 = face1.Area.GetSomeInnerPoint();
                    GeoPoint2D uv2 = PositionOnFace(face2, face1.Surface.PointAt(uv1));
                    DoubleFaceKey key = new DoubleFaceKey(face1, face2);
                    if (face1.Surface.GetNormal(uv1) * face2.Surface.GetNormal(uv2) > 0.0) overlappingFaces[key] = firstToSecond;
                    else oppositeFaces[key] = firstToSecond;
                    AddToSet(faceToOverlappingFaces, face1, face2);
                    AddToSet(faceToOverlappingFaces, face2, face1);
                }
            }
        }

        private static Face FindRectangularNeighbourFace(Edge edge, Face face)
        {
            return edge?.OtherFace(face);
        }

        internal static bool FindSupportContact(Face primaryFace, GeoPoint center, double sectionRadius, out GeoPoint centerOnPrimary)
        {
            // the foot of the section center on the face's surface, at the section radius from the center
            centerOnPrimary = GeoPoint.Origin;
            double tolerance = Math.Max(Precision.eps * 100.0, sectionRadius * 1e-4);
            foreach (GeoPoint2D uv in primaryFace.Surface.PerpendicularFoot(center))
            {
                GeoPoint foot = primaryFace.Surface.PointAt(uv);
                if (Math.Abs((foot | center) - sectionRadius) > tolerance) continue;
                centerOnPrimary = foot;
                return true;
            }
            return false;
        }

        internal static bool FindTangentContactWithExactSupport(Edge selected, Face fillet, Face primaryFace, out GeoPoint contactPrimary)
        {
            // a point of a fillet boundary that lies on the support's surface (where the fillet touches the support)
            contactPrimary = GeoPoint.Origin;
            if (fillet == null || primaryFace?.Surface == null) return false;
            double tolerance = Math.Max(Precision.eps * 1000.0, fillet.GetExtent(0.0).Size * 1e-7);
            foreach (Edge edge in fillet.AllEdges)
            {
                if (edge.Curve3D == null || CurveSurfaceResidual(edge.Curve3D, primaryFace.Surface) > tolerance) continue;
                contactPrimary = edge.Curve3D.PointAt(0.5);
                return true;
            }
            return false;
        }

        internal static Edge FindTangentRailCrossingUniquePoint(Edge mixedEdge, Face mixedFillet, Face primaryFace)
        {
            // the one edge the fillet shares with the support face
            if (mixedFillet == null || primaryFace == null) return null;
            Edge[] rails = mixedFillet.AllEdges.Where(e => e.OtherFace(mixedFillet) == primaryFace).Distinct().ToArray();
            return rails.Length == 1 ? rails[0] : null;
        }

        internal static string Format(GeoPoint point)
        {
            return FormatPoint(point);
        }

        internal static string FormatPoint2DForIxviTo(GeoPoint2D point)
        {
            return point.x.ToString("G17") + "," + point.y.ToString("G17");
        }

        internal static string FormatUV(GeoPoint2D uv)
        {
            return uv.x.ToString("G17") + "," + uv.y.ToString("G17");
        }

        private static bool gav(Face commonPlane, Edge firstNeighbour, IxviToFilletStripeData firstStripe, ICurve curve3D, GeoPoint firstContact, GeoPoint pole, Edge firstCommonRail, out IxviToFilletStripeData firstTrimmed, out ICurve trimmedCurve, out GeoPoint trimmedPoint, out string firstTrimReason, GeoPoint? p11, GeoPoint? p12, object p13)
        {
            // the stripe with the section at one end replaced by the boundary from p11 (on Support1, else the pole) to
            // p12 (on Support2, else the other end of the old section): in the parameter space of the stripe surface
            // the far section is kept and the new boundary closes the face; it is returned with the center of its arc
            firstTrimmed = null;
            trimmedCurve = null;
            trimmedPoint = pole;
            firstTrimReason = null;
            Face stripeFace = firstStripe?.StripeFace;
            if (stripeFace?.Surface == null || curve3D == null)
            {
                firstTrimReason = "stripe data missing";
                return false;
            }
            ISurface surface = stripeFace.Surface;
            BoundingRect domain = stripeFace.Domain;
            GeoPoint2D sectionStart = surface.PositionOf(curve3D.StartPoint), sectionEnd = surface.PositionOf(curve3D.EndPoint);
            // a section that runs in u lies at a fixed v, and the other way round
            bool fixedV = Math.Abs(sectionEnd.x - sectionStart.x) >= Math.Abs(sectionEnd.y - sectionStart.y);
            GeoPoint farContact = (curve3D.StartPoint | firstContact) <= (curve3D.EndPoint | firstContact) ? curve3D.EndPoint : curve3D.StartPoint;
            GeoPoint2D uvA = surface.PositionOf(p11 ?? pole), uvB = surface.PositionOf(p12 ?? farContact);
            SurfaceHelper.AdjustPeriodic(surface, domain, ref uvA);
            SurfaceHelper.AdjustPeriodic(surface, domain, ref uvB);
            // the far section is the side of the parameter rectangle opposite to the old section
            double oldStation = fixedV ? (sectionStart.y + sectionEnd.y) / 2.0 : (sectionStart.x + sectionEnd.x) / 2.0;
            double farStation = fixedV ? (Math.Abs(oldStation - domain.Bottom) <= Math.Abs(oldStation - domain.Top) ? domain.Top : domain.Bottom)
                : (Math.Abs(oldStation - domain.Left) <= Math.Abs(oldStation - domain.Right) ? domain.Right : domain.Left);
            Func<GeoPoint2D, double> across = uv => fixedV ? uv.x : uv.y;
            Func<double, GeoPoint2D> far = value => fixedV ? new GeoPoint2D(value, farStation) : new GeoPoint2D(farStation, value);
            GeoPoint2D farA = far(Math.Abs(across(uvA) - (fixedV ? domain.Left : domain.Bottom)) <= Math.Abs(across(uvA) - (fixedV ? domain.Right : domain.Top)) ? (fixedV ? domain.Left : domain.Bottom) : (fixedV ? domain.Right : domain.Top));
            GeoPoint2D farB = far(across(farA) == (fixedV ? domain.Left : domain.Bottom) ? (fixedV ? domain.Right : domain.Top) : (fixedV ? domain.Left : domain.Bottom));
            Border outline = Border.MakePolygon(farA, farB, uvB, uvA, farA);
            if (outline.Area <= Precision.eps * Precision.eps)
            {
                firstTrimReason = "trimmed stripe is empty";
                return false;
            }
            Face face = Face.MakeFace(surface.Clone(), new SimpleShape(outline, new Border[0], true));
            if (face == null)
            {
                firstTrimReason = "trimmed stripe face failed";
                return false;
            }
            face.CopyAttributes(stripeFace);
            CornerPatchContext corner = new CornerPatchContext { endpointTolerance = Math.Max(Precision.eps * 1000.0, face.GetExtent(0.0).Size * 1e-7) };
            GeoPoint a = surface.PointAt(uvA), b = surface.PointAt(uvB);
            Edge newSection = EdgeBetweenPoints(face, a, b, ref corner), otherSection = EdgeBetweenPoints(face, surface.PointAt(farA), surface.PointAt(farB), ref corner);
            Edge railA = EdgeBetweenPoints(face, surface.PointAt(farA), a, ref corner), railB = EdgeBetweenPoints(face, surface.PointAt(farB), b, ref corner);
            if (newSection == null || otherSection == null || railA == null || railB == null)
            {
                firstTrimReason = "trimmed stripe boundary not found";
                return false;
            }
            bool newIsFirst = firstStripe.SectionEdge1?.Curve3D != null && (firstStripe.SectionEdge1.Curve3D.PointAt(0.5) | curve3D.PointAt(0.5)) <= (firstStripe.SectionEdge2?.Curve3D == null ? double.MaxValue : firstStripe.SectionEdge2.Curve3D.PointAt(0.5) | curve3D.PointAt(0.5));
            firstTrimmed = new IxviToFilletStripeData
            {
                AxisCurve = firstStripe.AxisCurve,
                SourceAxisStart = firstStripe.SourceAxisStart,
                SourceAxisEnd = firstStripe.SourceAxisEnd,
                SourceAxisStartParameter = firstStripe.SourceAxisStartParameter,
                SourceAxisEndParameter = firstStripe.SourceAxisEndParameter,
                SourceEdge = firstStripe.SourceEdge ?? firstNeighbour,
                StripeFace = face,
                Support1 = firstStripe.Support1,
                Support2 = firstStripe.Support2,
                SectionEdge1 = newIsFirst ? newSection : otherSection,
                SectionEdge2 = newIsFirst ? otherSection : newSection,
                SectionPCurve1 = (newIsFirst ? newSection : otherSection).Curve2D(face),
                SectionPCurve2 = (newIsFirst ? otherSection : newSection).Curve2D(face),
                TangentRailOnSupport1 = p11.HasValue || firstStripe.Support1 == commonPlane ? railA : railB,
                TangentRailOnSupport2 = p11.HasValue || firstStripe.Support1 == commonPlane ? railB : railA
            };
            trimmedCurve = newSection.Curve3D;
            trimmedPoint = trimmedCurve is Ellipse arc ? arc.Center : trimmedCurve.PointAt(0.5);
            return true;
        }

        internal static List<List<Edge>> generateCycles(Wintellect.PowerCollections.Set<Edge> representativeEdgesForGraph, Face faceToSplit, double eps)
        {
            // closed loops of the edges, each edge in its direction on the face; where a loop may go on with
            // several edges, the one turning most to the left is taken, so the loops enclose the smallest areas
            double uvEps = Math.Max(eps, faceToSplit.Domain.Size * 1e-6);
            List<Edge> edges = representativeEdgesForGraph.Where(e => e.Curve2D(faceToSplit) != null).ToList();
            HashSet<Edge> unused = new HashSet<Edge>(edges);
            Func<Edge, Edge, bool> follows = (before, after) =>
            {
                if (ReferenceEquals(before.EndVertex(faceToSplit), after.StartVertex(faceToSplit))) return true;
                return (before.Curve2D(faceToSplit).EndPoint | after.Curve2D(faceToSplit).StartPoint) <= uvEps;
            };
            List<List<Edge>> res = new List<List<Edge>>();
            foreach (Edge first in edges)
            {
                if (!unused.Contains(first)) continue;
                unused.Remove(first);
                List<Edge> cycle = new List<Edge> { first };
                Edge current = first;
                while (!follows(current, first))
                {
                    GeoVector2D dirIn = current.Curve2D(faceToSplit).EndDirection;
                    Edge next = null;
                    double bestTurn = double.MinValue;
                    foreach (Edge candidate in unused)
                    {
                        if (!follows(current, candidate)) continue;
                        GeoVector2D dirOut = candidate.Curve2D(faceToSplit).StartDirection;
                        double turn = Math.Atan2(dirIn.x * dirOut.y - dirIn.y * dirOut.x, dirIn.x * dirOut.x + dirIn.y * dirOut.y);
                        if (turn > bestTurn)
                        {
                            bestTurn = turn;
                            next = candidate;
                        }
                    }
                    if (next == null)
                    {
                        cycle = null;
                        break;
                    }
                    unused.Remove(next);
                    cycle.Add(next);
                    current = next;
                }
                if (cycle != null) res.Add(cycle);
            }
            return res;
        }

        internal static Face GetOtherFace(Edge edge, Face commonFace)
        {
            return edge?.OtherFace(commonFace);
        }

        internal static bool IsBoundaryDesignatedConvexFillet(Face primaryFace, Edge edge)
        {
            // the face is a fillet face rounding a convex edge (a cylinder with the material inside)
            return primaryFace != null && primaryFace.IsFillet() && primaryFace.Surface is ICylinder cylinder && cylinder.OutwardOriented;
        }

        internal static string IsCalculationHelperRail(Edge calculationRail)
        {
            return (calculationRail?.Curve3D != null && IxviToIsCalculationRail(calculationRail.Curve3D)).ToString();
        }

        internal static bool IsCalculationOnlyFilletRail(Edge physicalReplacement)
        {
            // a rail marked for the calculation only, not a physical boundary
            ICurve curve = physicalReplacement?.Curve3D;
            return curve != null && !IxviToIsPhysicalCurvedJunctionRail(curve) && (IxviToIsCalculationRail(curve) || IxviToIsConstructionOnlyRail(curve));
        }

        private static bool IsCombinableEndpointPlanarFace(Face face)
        {
            return face.Surface is PlaneSurface;
        }

        internal static string IsConstructionOnlyRail(Edge rail)
        {
            return (rail?.Curve3D != null && IxviToIsConstructionOnlyRail(rail.Curve3D)).ToString();
        }

        internal static bool IsExactConvexFilletCylinder(Face face, double radius, double tolerance)
        {
            // an analytic cylinder of the radius with the material inside
            return face.Surface is ICylinder cylinder && Math.Abs(cylinder.Radius - Math.Abs(radius)) <= tolerance && cylinder.OutwardOriented;
        }

        internal static bool IsPointInFace(Face f, GeoPoint far)
        {
            // the point lies on the surface of the face and inside (or on the border of) its area
            double tolerance = Math.Max(Precision.eps * 100.0, f.GetExtent(0.0).Size * 1e-6);
            return Math.Abs(f.Surface.GetDistance(far)) <= tolerance && IsOnFace(f, far, UvPrecision(f) * 10.0);
        }

        internal static bool IsTangentAtEdgeVertex(Face p0, Vertex edgeVertex)
        {
            // another edge of the face at the vertex joins a face that continues the face tangentially
            foreach (Edge edge in p0.AllEdges)
            {
                if (edge.Vertex1 != edgeVertex && edge.Vertex2 != edgeVertex) continue;
                Face other = edge.OtherFace(p0);
                if (other == null || other == p0) continue;
                GeoVector n1 = p0.Surface.GetNormal(p0.Surface.PositionOf(edgeVertex.Position));
                GeoVector n2 = other.Surface.GetNormal(other.Surface.PositionOf(edgeVertex.Position));
                if (n1.IsNullVector() || n2.IsNullVector()) continue;
                if (n1.Normalized * n2.Normalized > 1.0 - 1e-9) return true;
            }
            return false;
        }

        internal static bool IsToroidalWrapperEdge(Edge key)
        {
            // an edge on the toroidal face that wraps a junction of fillets
            return key != null && (key.PrimaryFace?.Surface is ToroidalSurface || key.SecondaryFace?.Surface is ToroidalSurface);
        }

        internal void IxviToAddEdgeToSplit(Edge bestEdge, Vertex vertex, double bestParameter)
        {
            // the vertex is queued as a split point of the edge, at the edge parameter found for it
            List<Vertex> splitVertices;
            if (!edgesToSplit.TryGetValue(bestEdge, out splitVertices)) edgesToSplit[bestEdge] = splitVertices = new List<Vertex>();
            splitVertices.Add(vertex);
            if (edgeSplitParameters == null) edgeSplitParameters = new Dictionary<Edge, Dictionary<Vertex, double>>();
            Dictionary<Vertex, double> parameters;
            if (!edgeSplitParameters.TryGetValue(bestEdge, out parameters)) edgeSplitParameters[bestEdge] = parameters = new Dictionary<Vertex, double>();
            parameters[vertex] = bestParameter;
        }

        private static void IxviToAppendSweptCylinderClipInterval(GeneralSweptCurve swept, Face sweptFace, ICylinder cylinder, Face cylinderFace, IxviToSweptCylinderTrack track, List<RalveLin.GeoPoint> points, IList<RalveLin.Vertex> originalVertices, int originalPointCount, IxviToSweptCylinderSample first, bool firstInside, IxviToSweptCylinderSample middle, bool middleInside, List<IxviToSweptCylinderSegment> segments, double precision, ref List<IxviToSweptCylinderSample> currentSegment)
        {
            // one interval of the track: inside samples extend the current segment, where the track leaves the
            // faces the segment is ended at the crossing (found by bisection), where it enters a new segment starts
            if (firstInside && middleInside)
            {
                if (currentSegment == null) currentSegment = new List<IxviToSweptCylinderSample> { first };
                currentSegment.Add(middle);
                return;
            }
            if (!firstInside && !middleInside) return;
            IxviToSweptCylinderSample inside = firstInside ? first : middle, outside = firstInside ? middle : first;
            for (int i = 0; i < 30; ++i)
            {
                IxviToSweptCylinderSample half = IxviToInterpolateSweptCylinderSample(swept, sweptFace, cylinder, inside, outside, 0.5, precision);
                if (IxviToSweptCylinderSampleInside(sweptFace, cylinderFace, half, precision)) inside = half;
                else outside = half;
                if ((inside.Point | outside.Point) <= precision) break;
            }
            if (firstInside)
            {
                if (currentSegment == null) currentSegment = new List<IxviToSweptCylinderSample> { first };
                currentSegment.Add(inside);
                IxviToAppendSweptCylinderTrackSegment(swept, sweptFace, cylinder, cylinderFace, track, points, originalVertices, originalPointCount, currentSegment, segments, precision);
                currentSegment = null;
            }
            else currentSegment = new List<IxviToSweptCylinderSample> { inside, middle };
        }

        internal bool IxviToBooleanResultVolumeFeasible(Shell shell, string stage)
        {
            // the volume of the result must lie in the range the operation allows for the operands' volumes
            Shell first = ixvitoReferenceShell1 ?? shell1, second = ixvitoReferenceShell2 ?? shell2;
            if (shell == null || first == null || second == null) return false;
            double precision = Math.Max(Precision.eps, shell.GetExtent(0.0).Size * 1e-6);
            double volume = shell.Volume(precision), v1 = first.Volume(precision), v2 = second.Volume(precision);
            double tolerance = Math.Max(Math.Max(v1, v2) * 1e-5, precision * precision * precision);
            bool feasible;
            switch (operation)
            {
                case Operation.union: feasible = volume >= Math.Max(v1, v2) - tolerance && volume <= v1 + v2 + tolerance; break;
                case Operation.intersection: feasible = volume > tolerance && volume <= Math.Min(v1, v2) + tolerance; break;
                case Operation.difference: feasible = volume > tolerance && volume >= v1 - v2 - tolerance && volume <= v1 + tolerance; break;
                default: feasible = volume > 0.0; break;
            }
            if (!feasible) IxviToTraceBRepRepair(stage + " rejected volume=" + volume.ToString("G17") + " operands=" + v1.ToString("G17") + "," + v2.ToString("G17"));
            return feasible;
        }

        internal bool IxviToBoundaryEndsInsidePlanarUnion(Face source, Face otherFace, Edge boundary, Edge edge)
        {
            // an end of the foreign boundary lies inside the source face (not on its border)
            if (source?.Surface == null || boundary?.Curve3D == null) return false;
            double precision = Math.Max(BooleanPrecision * 100.0, Precision.eps * 100.0);
            foreach (GeoPoint p in new[] { boundary.Curve3D.StartPoint, boundary.Curve3D.EndPoint })
            {
                if (Math.Abs(source.Surface.GetDistance(p)) > precision) continue;
                if (source.Area.GetPosition(PositionOnFace(source, p), UvPrecision(source) * 10.0) == Border.Position.Inside) return true;
            }
            return false;
        }

        internal static ICurve IxviToBuildChangedStripeBoundaryLine(ISurface p0, GeoPoint polePoint, GeoPoint previousWall, string p3)
        {
            // the straight boundary from the pole to the wall point, which must be a line on the stripe surface
            if (p0 == null || (polePoint | previousWall) < Precision.eps) return null;
            Line line = Line.TwoPoints(polePoint, previousWall);
            double tolerance = Math.Max(Precision.eps * 100.0, (polePoint | previousWall) * 1e-6);
            if (CurveSurfaceResidual(line, p0) > tolerance)
            {
                IxviToTraceFillet("changed stripe boundary is not a line of the stripe " + p3);
                return null;
            }
            return line;
        }

        internal static NurbsSurface IxviToBuildExistingCylinderPiecewiseTransition(int intervals, Face existingCylinderFace, Face firstSupport, Face secondSupport, ICurve sourceUpper, ICurve2D upperPCurve, IEnumerable<GeoVector> endpointTangents, GeoVector outward, double transitionLength, double tolerance, Action<string> trace)
        {
            // the support data of the transition from the upper boundary on the existing cylinder down to the fillet
            VertexChamferSupport_d a = new VertexChamferSupport_d
            {
                existingCylinderFace = existingCylinderFace, firstSupport = firstSupport, secondSupport = secondSupport, sourceUpper = sourceUpper,
                upperPCurve = upperPCurve, endpointTangents = endpointTangents?.ToArray(), outward = outward, transitionLength = transitionLength,
                tolerance = tolerance, trace = trace
            };
            return IxviToPiecewiseTransition(intervals, ref a);
        }

        internal static NurbsSurface IxviToBuildExistingCylinderSmoothTransition(int samples, Face existingCylinderFace, Face firstSupport, Face secondSupport, ICurve sourceUpper, ICurve2D upperPCurve, IEnumerable<GeoVector> endpointTangents, GeoVector outward, double transitionLength, double tolerance, Action<string> trace)
        {
            // the support data of the transition from the upper boundary on the existing cylinder down to the fillet
            VertexChamferSupport_d a = new VertexChamferSupport_d
            {
                existingCylinderFace = existingCylinderFace, firstSupport = firstSupport, secondSupport = secondSupport, sourceUpper = sourceUpper,
                upperPCurve = upperPCurve, endpointTangents = endpointTangents?.ToArray(), outward = outward, transitionLength = transitionLength,
                tolerance = tolerance, trace = trace
            };
            return IxviToSmoothTransition(samples, ref a);
        }

        public static string IxviToCalculationOnlyRailOrigin;

        internal static double IxviToClampFilletParameter(double candidate, double p1, double p2)
        {
            return Math.Max(p1, Math.Min(p2, candidate));
        }

        internal string IxviToConnectivityInfo(Wintellect.PowerCollections.Set<Face> candidateFaces, int p1)
        {
            // faces, edges and the open edges (at most p1 of them listed) of the candidate faces
            HashSet<Edge> edges = new HashSet<Edge>(candidateFaces.SelectMany(f => f.AllEdges));
            Edge[] open = edges.Where(e => e.SecondaryFace == null || !candidateFaces.Contains(e.PrimaryFace) || !candidateFaces.Contains(e.SecondaryFace)).ToArray();
            return "faces=" + candidateFaces.Count + " edges=" + edges.Count + " open=" + open.Length
                + (open.Length > 0 ? " [" + string.Join(",", open.Take(p1).Select(e => e.GetHashCode().ToString())) + "]" : "");
        }

        internal static void IxviToConsoleWriteLine(string message)
        {
            Console.Error.WriteLine(message);
        }

        internal static int IxviToCountBadOrientedConnections(IEnumerable<Face> allFaces)
        {
            // edges between two faces of the set that both faces run in the same direction
            HashSet<Face> faces = new HashSet<Face>(allFaces);
            HashSet<Edge> edges = new HashSet<Edge>(faces.SelectMany(f => f.AllEdges));
            return edges.Count(e => e.PrimaryFace != null && e.SecondaryFace != null && faces.Contains(e.PrimaryFace) && faces.Contains(e.SecondaryFace) && !e.IsOrientedConnection);
        }

        internal static List<Face> IxviToDirectFailure(string p0)
        {
            IxviToTraceFillet("direct exact fillet failed: " + p0);
            return null;
        }

        internal static void IxviToDumpOperationFaces(IEnumerable<Face> faces, string stage)
        {
            if (!IxviToTraceBRepOperationEnabled) return;
            foreach (Face face in faces) IxviToTraceBRepOperation(stage + " face=" + IxviToDescribeBRepFace(face) + " edges=" + face.AllEdges.Length + " open=" + face.AllEdges.Count(e => e.SecondaryFace == null));
        }

        internal bool IxviToEdgeExistsInShell(Edge firstEdge, Shell referenceShell1, double tolerance)
        {
            // the reference shell has an edge with the same end points and the same middle point
            if (firstEdge?.Curve3D == null || referenceShell1 == null) return false;
            GeoPoint s = firstEdge.Curve3D.StartPoint, e = firstEdge.Curve3D.EndPoint, m = firstEdge.Curve3D.PointAt(0.5);
            foreach (Edge edge in referenceShell1.Edges)
            {
                if (edge.Curve3D == null) continue;
                GeoPoint rs = edge.Curve3D.StartPoint, re = edge.Curve3D.EndPoint;
                if (!(((rs | s) <= tolerance && (re | e) <= tolerance) || ((rs | e) <= tolerance && (re | s) <= tolerance))) continue;
                if ((edge.Curve3D.PointAt(0.5) | m) <= tolerance) return true;
            }
            return false;
        }

        private bool IxviToEdgesMatch(Edge p0, Edge openEdge, ref SewValues sewValues)
        {
            // the same end points (in either direction) and the same middle point
            if (p0?.Curve3D == null || openEdge?.Curve3D == null) return false;
            double tolerance = sewValues.tolerance;
            GeoPoint s = p0.Curve3D.StartPoint, e = p0.Curve3D.EndPoint, os = openEdge.Curve3D.StartPoint, oe = openEdge.Curve3D.EndPoint;
            if (!(((os | s) <= tolerance && (oe | e) <= tolerance) || ((os | e) <= tolerance && (oe | s) <= tolerance))) return false;
            return (openEdge.Curve3D.PointAt(0.5) | p0.Curve3D.PointAt(0.5)) <= tolerance;
        }

        internal static GeoVector IxviToExistingCylinderEndTangent(Face p0, GeoPoint p1, GeoVector cylinderNormal, GeoVector outward, double tolerance)
        {
            // the direction along both the support and the cylinder at the point, pointing outward
            GeoVector supportNormal = p0.Surface.GetNormal(p0.Surface.PositionOf(p1));
            if (supportNormal.IsNullVector()) return GeoVector.NullVector;
            GeoVector tangent = supportNormal.Normalized ^ cylinderNormal;
            if (tangent.Length <= tolerance) return GeoVector.NullVector;
            tangent.Norm();
            return tangent * outward < 0.0 ? -tangent : tangent;
        }

        internal string IxviToFaceAuditSuffix(Face face, Shell shell1, Shell shell2)
        {
            return " origin=" + IxviToFaceOrigin(face, shell1, shell2) + " source=" + IxviToBRepSourceFaceId(face);
        }

        internal string IxviToFaceOrigin(Face face, Shell shell1, Shell shell2)
        {
            // which operand the face is, or is a split image of
            if (shell1 != null && shell1.Faces.Contains(face)) return "shell1";
            if (shell2 != null && shell2.Faces.Contains(face)) return "shell2";
            if (IxviToFaceIsPartOfShell(face, shell1)) return "shell1(image)";
            if (IxviToFaceIsPartOfShell(face, shell2)) return "shell2(image)";
            return "unknown";
        }

        internal string IxviToFaceSetInfo(IEnumerable<Face> faces)
        {
            Face[] set = faces?.ToArray() ?? new Face[0];
            return set.Length + "[" + string.Join(",", set.Select(IxviToFaceBrief)) + "]";
        }

        internal bool IxviToFindSmoothCylindricalEndpointChain(Edge firstEdge, Edge secondEdge, out GeoPoint cylinderBoundaryEnd1, out GeoPoint cylinderBoundaryEnd2, double tolerance)
        {
            // the two edges meet in a point where they continue each other tangentially, and their far ends
            // lie on cylinder faces
            cylinderBoundaryEnd1 = GeoPoint.Origin;
            cylinderBoundaryEnd2 = GeoPoint.Origin;
            if (firstEdge?.Curve3D == null || secondEdge?.Curve3D == null) return false;
            Vertex common = firstEdge.Vertex1 == secondEdge.Vertex1 || firstEdge.Vertex1 == secondEdge.Vertex2 ? firstEdge.Vertex1
                : firstEdge.Vertex2 == secondEdge.Vertex1 || firstEdge.Vertex2 == secondEdge.Vertex2 ? firstEdge.Vertex2 : null;
            if (common == null) return false;
            Vertex far1 = firstEdge.OtherVertex(common), far2 = secondEdge.OtherVertex(common);
            GeoVector d1 = firstEdge.Curve3D.DirectionAt(firstEdge.Curve3D.PositionOf(common.Position));
            GeoVector d2 = secondEdge.Curve3D.DirectionAt(secondEdge.Curve3D.PositionOf(common.Position));
            if (d1.IsNullVector() || d2.IsNullVector() || (d1.Normalized ^ d2.Normalized).Length > Math.Max(tolerance, 1e-6)) return false;
            if (!far1.Faces.Any(f => f.Surface is ICylinder) || !far2.Faces.Any(f => f.Surface is ICylinder)) return false;
            cylinderBoundaryEnd1 = far1.Position;
            cylinderBoundaryEnd2 = far2.Position;
            return true;
        }

        internal static bool IxviToFitFaceBoundaryToCurveSupport(Edge edge, bool fixedU, int fixedIndex, Face opposite, out double supportResidual, ref double targetTolerance, ref double maximumRepairTolerance, ref GeoPoint[,] repairedPoles, ref double[,] repairedWeights)
        {
            // the side of the Bezier patch (the pole row at fixedIndex) is fitted onto the opposite face's surface:
            // its end poles stay, the inner poles are moved (Newton steps) until the side's points at the inner
            // stations lie on the surface; the result is the greatest distance of the side from the surface
            supportResidual = double.MaxValue;
            if (opposite?.Surface == null || repairedPoles == null) return false;
            GeoPoint[,] poles = repairedPoles;
            double[,] weights = repairedWeights;
            int n = fixedU ? poles.GetLength(1) : poles.GetLength(0);
            if (n < 3) return false;
            Func<int, GeoPoint> pole = i => fixedU ? poles[fixedIndex, i] : poles[i, fixedIndex];
            Func<int, double> weight = i => weights == null ? 1.0 : fixedU ? weights[fixedIndex, i] : weights[i, fixedIndex];
            Func<int, double, double> bernstein = (i, t) =>
            {
                double c = 1.0;
                for (int k = 1; k <= i; k++) c = c * (n - k) / k;
                return c * Math.Pow(t, i) * Math.Pow(1.0 - t, n - 1 - i);
            };
            Func<double, GeoPoint> pointAt = t =>
            {
                double x = 0.0, y = 0.0, z = 0.0, w = 0.0;
                for (int i = 0; i < n; i++)
                {
                    double b = weight(i) * bernstein(i, t);
                    GeoPoint p = pole(i);
                    x += b * p.x;
                    y += b * p.y;
                    z += b * p.z;
                    w += b;
                }
                return new GeoPoint(x / w, y / w, z / w);
            };
            Func<GeoPoint, GeoPoint> foot = p => opposite.Surface.PointAt(opposite.Surface.PositionOf(p));
            int inner = n - 2;
            for (int iteration = 0; iteration < 30; iteration++)
            {
                // the linear system: the moves of the inner poles times their rational basis give the distances to the feet
                double[,] a = new double[inner, inner];
                GeoVector[] d = new GeoVector[inner];
                double worst = 0.0;
                for (int r = 0; r < inner; r++)
                {
                    double t = (r + 1.0) / (inner + 1.0), sum = 0.0;
                    for (int i = 0; i < n; i++) sum += weight(i) * bernstein(i, t);
                    for (int c = 0; c < inner; c++) a[r, c] = weight(c + 1) * bernstein(c + 1, t) / sum;
                    GeoPoint p = pointAt(t);
                    d[r] = foot(p) - p;
                    worst = Math.Max(worst, d[r].Length);
                }
                if (worst <= targetTolerance * 0.01) break;
                // Gauss elimination (the matrix of the Bernstein values at distinct stations is regular)
                for (int k = 0; k < inner; k++)
                {
                    if (Math.Abs(a[k, k]) < 1e-14) return false;
                    for (int r = k + 1; r < inner; r++)
                    {
                        double f = a[r, k] / a[k, k];
                        for (int c = k; c < inner; c++) a[r, c] -= f * a[k, c];
                        d[r] = d[r] - f * d[k];
                    }
                }
                GeoVector[] move = new GeoVector[inner];
                for (int r = inner - 1; r >= 0; r--)
                {
                    GeoVector v = d[r];
                    for (int c = r + 1; c < inner; c++) v = v - a[r, c] * move[c];
                    move[r] = (1.0 / a[r, r]) * v;
                }
                for (int i = 0; i < inner; i++)
                {
                    if (fixedU) poles[fixedIndex, i + 1] = poles[fixedIndex, i + 1] + move[i];
                    else poles[i + 1, fixedIndex] = poles[i + 1, fixedIndex] + move[i];
                }
            }
            supportResidual = 0.0;
            for (int i = 0; i <= 32; i++)
            {
                GeoPoint p = pointAt(i / 32.0);
                supportResidual = Math.Max(supportResidual, p | foot(p));
            }
            return supportResidual <= maximumRepairTolerance;
        }

        internal bool IxviToForeignFaceEndsInsidePlanarUnion(Face source, Face otherFace)
        {
            // a vertex of the foreign face lies on the source's plane inside the source face
            if (source?.Surface == null || otherFace == null) return false;
            double precision = Math.Max(BooleanPrecision * 100.0, Precision.eps * 100.0);
            foreach (Vertex v in otherFace.Vertices)
            {
                if (Math.Abs(source.Surface.GetDistance(v.Position)) > precision) continue;
                if (source.Area.GetPosition(PositionOnFace(source, v.Position), UvPrecision(source) * 10.0) == Border.Position.Inside) return true;
            }
            return false;
        }

        internal bool IxviToHasSameIntersectionEdge(Face face1, Face face2, GeoPoint position, GeoPoint position2)
        {
            // an intersection edge of this face pair with the same end points (in either direction) exists already
            Set<Edge> edges;
            if (faceToIntersectionEdges == null || !faceToIntersectionEdges.TryGetValue(face1, out edges)) return false;
            double tolerance = Math.Max(BooleanPrecision * 100.0, Precision.eps * 100.0);
            foreach (Edge edge in edges)
            {
                if (edge.Curve3D == null || edge.OtherFace(face1) != face2 && !(edge.PrimaryFace == face2 || edge.SecondaryFace == face2)) continue;
                GeoPoint s = edge.Curve3D.StartPoint, e = edge.Curve3D.EndPoint;
                if (((s | position) <= tolerance && (e | position2) <= tolerance) || ((s | position2) <= tolerance && (e | position) <= tolerance)) return true;
            }
            return false;
        }

        internal bool IxviToLoopIsInsideOrientedLoop(IEnumerable<ICurve2D> sourceCurves, double p1, IEnumerable<ICurve2D> second)
        {
            // every curve of the second loop lies inside (or on) the outline and the loop is not larger than the outline
            ICurve2D[] outlineCurves = sourceCurves.ToArray(), loop = second.ToArray();
            if (outlineCurves.Length == 0 || loop.Length == 0) return false;
            Border outline = new Border(outlineCurves);
            double precision = Math.Max(Precision.eps, outline.Extent.Size * 1e-8);
            if (new Border(loop).Area > p1 + precision) return false;
            return loop.All(c => outline.GetPosition(c.PointAt(0.5), precision) != Border.Position.Outside && outline.GetPosition(c.StartPoint, precision) != Border.Position.Outside);
        }

        internal static bool IxviToOldPlaneHasCylinderEndpoint(Face planeFace, Edge edge)
        {
            // at one of the edge's vertices the face has another edge whose neighbour is a cylinder
            foreach (Edge other in planeFace.AllEdges)
            {
                if (other == edge) continue;
                if (!(other.Vertex1 == edge.Vertex1 || other.Vertex1 == edge.Vertex2 || other.Vertex2 == edge.Vertex1 || other.Vertex2 == edge.Vertex2)) continue;
                if (other.OtherFace(planeFace)?.Surface is ICylinder) return true;
            }
            return false;
        }

        internal static bool IxviToParameterInsideCurveOrWithinPrecision(ICurve2D commonCurve, double commonParameter, double tolerance)
        {
            // inside [0, 1], or beyond an end by no more than the tolerance along the curve
            if (commonParameter >= 0.0 && commonParameter <= 1.0) return true;
            double over = commonParameter < 0.0 ? -commonParameter : commonParameter - 1.0;
            return over * commonCurve.Length <= tolerance;
        }

    }
}
