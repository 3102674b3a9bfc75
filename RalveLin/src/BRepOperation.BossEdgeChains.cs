/*
 * Fillets closed edge loops on boss and bore features by rebuilding the faces around the loop. It
 * also has two helpers: one tests whether two trimmed edges follow the same curve, and one merges
 * coincident vertices of a face set. The three chain methods check the selection step by step
 * (path, planar face, adjoining side faces, heights) and return null at the first rejection. Each
 * then builds its result from cloned faces. The extruded root and cap variants build candidates
 * for both fillet directions on a copy of the shell and return the first or best one. The methods
 * are static and share no state other than the trace switches.
 */
using System;
using System.Linq;
using System.Collections;
using System.Collections.Generic;
using MathNet.Numerics.LinearAlgebra;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.Curve2D;
using System.Globalization;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Accepts two edges as one trimmed curve when their vertices coincide in either order, the
        /// curves' own end points agree, and three interior samples agree, all within tolerance.
        /// sameDirection reports the vertex pairing (Vertex1 with Vertex1), not the curve-based
        /// order used for sampling. Example: first runs A to B and second runs B to A, so
        /// reversedOrder holds and sameDirection is false.
        /// </summary>
        private static bool IxviToCanReconnectTrimmedEdges(Edge first, Edge second, double tolerance, out bool sameDirection)
        {
            sameDirection = false;
            // Math.Max means a caller's tolerance can loosen the test, but never tighten it
            // below Precision.eps.
            tolerance = Math.Max(tolerance, Precision.eps);
            // Missing edges, vertices or curves reject before any tracing, and sameDirection stays
            // false.
            if (first == null || second == null ||
                first.Vertex1 == null || first.Vertex2 == null ||
                second.Vertex1 == null || second.Vertex2 == null ||
                first.Curve3D == null || second.Curve3D == null)
            {
                return false;
            }

            // If both pairings hold, as for edges whose two ends coincide, sameOrder wins when
            // sameDirection is set below.
            bool sameOrder = (first.Vertex1.Position | second.Vertex1.Position) <= tolerance
                && (first.Vertex2.Position | second.Vertex2.Position) <= tolerance;
            bool reversedOrder = (first.Vertex1.Position | second.Vertex2.Position) <= tolerance
                && (first.Vertex2.Position | second.Vertex1.Position) <= tolerance;
            if (!sameOrder && !reversedOrder)
            {
                if (IxviToTraceBRepOperationEnabled && IxviToTraceBRepEdgesEnabled)
                {
                    IxviToTraceBRepOperation($"reconnect reject endpoints tol={tolerance.ToString("G9")} first={IxviToDescribeBRepEdge(first, first.PrimaryFace)} second={IxviToDescribeBRepEdge(second, second.PrimaryFace)}");
                }
                return false;
            }

            sameDirection = sameOrder;
            // Starts from the vertex order and is then refined from the curves, because a curve
            // can run opposite to its edge's vertex order.
            bool orderedSameDirection = sameDirection;
            try
            {
                // The bound is two tolerances because each sum adds two end gaps. Example: with
                // tolerance 0.001, gaps of 0.0008 and 0.0009 sum to 0.0017 and pass.
                double deviation = 2.0 * tolerance;
                double sameDeviation = (first.Curve3D.StartPoint | second.Curve3D.StartPoint)
                    + (first.Curve3D.EndPoint | second.Curve3D.EndPoint);
                double reversedDeviation = (first.Curve3D.StartPoint | second.Curve3D.EndPoint)
                    + (first.Curve3D.EndPoint | second.Curve3D.StartPoint);
                if (sameDeviation <= deviation || reversedDeviation <= deviation)
                {
                    // When both pairings pass, the smaller summed gap picks the order, and a tie
                    // picks the same direction.
                    orderedSameDirection = sameDeviation <= reversedDeviation;
                }
                else
                {
                    // Matching vertices are not enough: curves whose ends match in neither order
                    // reject here.
                    return false;
                }
            }
            catch
            {
                // If evaluating the curve end points throws, the vertex-based order stands and the
                // samples alone decide.
                orderedSameDirection = sameDirection;
            }

            // Only the quarter points are sampled, because the ends were compared above.
            double[] samples = new double[] { 0.25, 0.50, 0.75 };
            foreach (double parameter in samples)
            {
                // For opposite traversal the parameter is mirrored: 0.25 on the first curve is
                // compared with 0.75 on the second, and 0.5 maps to itself.
                double other = orderedSameDirection ? parameter : 1.0 - parameter;
                try
                {
                    GeoPoint firstPoint = first.Curve3D.PointAt(parameter);
                    GeoPoint secondPoint = second.Curve3D.PointAt(other);
                    double distance = firstPoint | secondPoint;
                    // A single sample farther apart than tolerance rejects the pair.
                    if (distance > tolerance)
                    {
                        if (IxviToTraceBRepOperationEnabled)
                        {
                            IxviToTraceBRepOperation($"reconnect reject sample tol={tolerance.ToString("G9")} sample={parameter.ToString("G9")} other={other.ToString("G9")} dist={distance.ToString("G17", CultureInfo.InvariantCulture)} firstPoint=({firstPoint.x.ToString("R",CultureInfo.InvariantCulture)},{firstPoint.y.ToString("R",CultureInfo.InvariantCulture)},{firstPoint.z.ToString("R",CultureInfo.InvariantCulture)}) secondPoint=({secondPoint.x.ToString("R",CultureInfo.InvariantCulture)},{secondPoint.y.ToString("R",CultureInfo.InvariantCulture)},{secondPoint.z.ToString("R",CultureInfo.InvariantCulture)}) first={IxviToDescribeBRepEdge(first, first.PrimaryFace)} second={IxviToDescribeBRepEdge(second, second.PrimaryFace)}");
                        }
                        return false;
                    }
                }
                catch
                {
                    // A throwing PointAt on either curve also rejects the pair.
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation($"reconnect reject sample exception first={IxviToDescribeBRepEdge(first, first.PrimaryFace)} second={IxviToDescribeBRepEdge(second, second.PrimaryFace)}");
                    }
                    return false;
                }
            }
            if (IxviToTraceBRepOperationEnabled)
            {
                IxviToTraceBRepOperation($"reconnect accept tol={tolerance.ToString("G9")} sameDirection={sameDirection.ToString()} first={IxviToDescribeBRepEdge(first, first.PrimaryFace)} second={IxviToDescribeBRepEdge(second, second.PrimaryFace)}");
            }
            return true;
        }

        /// <summary>
        /// Makes the edges of the given faces share one Vertex object per position. Positions are
        /// bucketed into grid cells, and the first vertex seen in a cell becomes that cell's
        /// representative. Later edges whose end lies in the cell are rewired to it with
        /// SetVerticesFast. A null collection, null faces and null edges are skipped.
        /// </summary>
        private static void NormalizeFaceVerticesByPosition(IEnumerable<Face> faces, double tolerance)
        {
            if (faces == null)
            {
                return;
            }

            // Keeps the cell size at least Precision.eps * 1000, even when tolerance is zero or
            // negative.
            double keyTolerance = Math.Max(tolerance, Precision.eps * 1000.0);
            string PointKey(GeoPoint point)
            {
                // Each coordinate is rounded to a cell index. Example with keyTolerance 0.01: x =
                // 1.004 gives 100 and x = 1.006 gives 101. Points in one cell share a key, but two
                // close points on either side of a cell boundary get different keys.
                long x = (long)Math.Round(point.x / keyTolerance);
                long y = (long)Math.Round(point.y / keyTolerance);
                long z = (long)Math.Round(point.z / keyTolerance);
                return x.ToString() + "," + y.ToString() + "," + z.ToString();
            }

            // An edge shared by two faces is collected once by the set.
            HashSet<Edge> allEdges = new HashSet<Edge>();
            foreach (Face face in faces)
            {
                if (face == null)
                {
                    continue;
                }

                foreach (Edge edge in face.AllEdges)
                {
                    if (edge != null)
                    {
                        allEdges.Add(edge);
                    }
                }
            }

            Dictionary<string, Vertex> representative = new Dictionary<string, Vertex>();
            // Iterates a snapshot array of the set, not the set itself, while edges are rewired.
            foreach (Edge edge in allEdges.ToArray())
            {
                if (edge == null)
                {
                    continue;
                }

                Vertex start = edge.Vertex1;
                Vertex end = edge.Vertex2;
                if (start == null || end == null)
                {
                    // An edge missing either vertex keeps its vertices.
                    continue;
                }

                string startKey = PointKey(start.Position);
                if (!representative.TryGetValue(startKey, out Vertex representativeStart))
                {
                    representativeStart = start;
                    representative[startKey] = representativeStart;
                }

                string endKey = PointKey(end.Position);
                if (!representative.TryGetValue(endKey, out Vertex representativeEnd))
                {
                    representativeEnd = end;
                    representative[endKey] = representativeEnd;
                }

                // Only edges with at least one vertex differing from its representative are
                // rewired. Start and end keep their order, so the edge's direction is unchanged.
                if (!ReferenceEquals(representativeStart, start) || !ReferenceEquals(representativeEnd, end))
                {
                    edge.SetVerticesFast(representativeStart, representativeEnd);
                }
            }
        }

        /// <summary>
        /// Fillets the closed edge loop where a raised extruded boss meets its planar support face.
        /// The support face carries the loop as one of its holes. Returns null on every rejection,
        /// and the reason is written to stderr only when IXVITO_TRACE_ROUND_EDGES is "1".
        /// </summary>
        private static Shell TryRoundBossConcaveExtrudedEdgeChain(Shell toRound, Edge[] edges, double radius)
        {
            // Every rejection returns null through this function. The environment variable is read
            // each time a rejection happens.
            Shell Fail(string reason)
            {
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                {
                    Console.Error.WriteLine("[RoundEdges concave-boss] rejected: " + reason);
                }
                return null;
            }

            // The loop needs at least two edges and a radius larger than Precision.eps.
            if (toRound == null || edges == null || edges.Length < 2 || radius <= Precision.eps)
            {
                return Fail("invalid input");
            }

            // Passes reverseFaceNormal false, where the cap variant passes true. The ordered path
            // supplies the start point, extent, length and curves used below.
            if (!TryOrderClosedSmoothCurvePathByGeometry(edges, out Path path, reverseFaceNormal: false))
            {
                return Fail("selected edges are not one closed smooth path");
            }

            if (!TryGetCommonPlanarFace(edges, out Face planeFace, out PlaneSurface planeSurface))
            {
                return Fail("missing common planar support face");
            }

            // planeNormal is normalized so the 0.99999 comparisons below compare cosines.
            Plane basePlane = planeSurface.Plane;
            GeoVector planeNormal = basePlane.Normal;
            planeNormal.Norm();

            HashSet<Face> sideFaces = new HashSet<Face>();
            GeoVector wallDirection = GeoVector.NullVector;
            bool haveWallDirection = false;
            // Every edge must have a face on the far side from the support face.
            // TryMergeSideFaceDirection combines their wall directions into wallDirection and sets
            // haveWallDirection when a face supplies one. A conflict rejects the loop.
            for (int i = 0; i < edges.Length; i++)
            {
                Face sideFace = edges[i].OtherFace(planeFace);
                if (sideFace == null)
                {
                    return Fail("missing extruded side face");
                }

                if (!TryMergeSideFaceDirection(sideFace, ref wallDirection, ref haveWallDirection, edges[i]))
                {
                    return Fail("side face directions differ");
                }

                sideFaces.Add(sideFace);
            }

            // If no side face contributed a direction, the walls are taken to run along the
            // support plane's normal.
            if (!haveWallDirection)
            {
                wallDirection = planeNormal;
            }

            if (wallDirection.IsNullVector())
            {
                return Fail("invalid extrusion direction");
            }

            wallDirection.Norm();

            // Collects the lowest and highest side-face vertex heights along wallDirection,
            // measured from the path start on the support plane.
            double planeHeight = double.MaxValue;
            double wallHeight = double.MinValue;
            foreach (Face sideFace in sideFaces)
            {
                foreach (Vertex vertex in sideFace.Vertices)
                {
                    double height = (vertex.Position - path.StartPoint) * wallDirection;
                    planeHeight = Math.Min(planeHeight, height);
                    wallHeight = Math.Max(wallHeight, height);
                }
            }

            GeoVector bossDirection;
            double bossHeight;
            // The larger extent picks the boss side. Example: heights 0 to 8 keep wallDirection
            // with bossHeight 8. Heights -8 to 0 have a maximum of 0, which is less than 8, so the
            // direction flips and bossHeight is 8. A tie keeps wallDirection.
            if (wallHeight >= -planeHeight)
            {
                bossDirection = wallDirection;
                bossHeight = wallHeight;
            }
            else
            {
                bossDirection = -wallDirection;
                bossHeight = -planeHeight;
            }

            // The fillet must fit below the boss top. Example: a height of 5 with radius 5
            // rejects, while radius 4.9 continues.
            if (bossHeight <= radius + Precision.eps)
            {
                return Fail("radius exceeds boss height");
            }

            // Both vectors are unit length, so 0.99999 is a cosine: within about 0.26 degrees of
            // the normal, in either sense.
            bool parallelToSupport = Math.Abs(bossDirection * planeNormal) > 0.99999;
            GeoVector supportOutward = planeFace.OrientedOutward ? planeNormal : -planeNormal;
            // The boss must rise toward the support face's outward side within the same cosine. A
            // boss pointing into the material side of the support face rejects here.
            bool additiveBossRoot = bossDirection * supportOutward > 0.99999;
            if (!additiveBossRoot)
            {
                return Fail("selected hole rim is not an additive boss root");
            }
            // Variable sections are needed when any face of the shell is ruled or generally swept,
            // or when the boss is slanted to the support plane.
            bool needsVariableBossSections = ContainsRuledOrGeneralSweptFaceForIxviTo(toRound) || !parallelToSupport;

            // Example: a path extent of 50 and a length of 157 give 157 * 0.000001 = 0.000157.
            // Small parts fall back to Precision.eps * 1000.
            double geometryTolerance = Math.Max(Math.Max(path.GetExtent(0.0).Size, path.Length) * 0.000001, Precision.eps * 1000.0);
            // Example: geometryTolerance 0.000157 and radius 2 give max(0.0157, 0.0002) = 0.0157.
            double bossEndTolerance = Math.Max(geometryTolerance * 100.0, radius * 0.0001);
            List<Tuple<ICurve, ICurve>> bossEndCurves = new List<Tuple<ICurve, ICurve>>();
            HashSet<Face> bossEndFaces = new HashSet<Face>();
            // Edges without a wall end curve opposite the support face are skipped, so
            // bossEndCurves can be shorter than edges or empty. Each entry pairs a clone of the
            // root curve with its end curve.
            for (int i = 0; i < edges.Length; i++)
            {
                if (!TryGetWallEndCurveOppositeCap(
                        edges[i],
                        planeFace,
                        bossDirection,
                        bossHeight,
                        bossEndTolerance,
                        out ICurve edgeEnd,
                        out Face bossEndFace))
                {
                    continue;
                }

                bossEndCurves.Add(new Tuple<ICurve, ICurve>(edges[i].Curve3D.Clone(), edgeEnd));
                if (bossEndFace != null)
                {
                    bossEndFaces.Add(bossEndFace);
                }
            }

            // The probe step from the loop into the floor is a tenth of the radius, but at least
            // ten geometry tolerances. Example: radius 2 gives 0.2.
            double probeDistance = Math.Max(radius * 0.1, geometryTolerance * 10.0);
            GeoVector floorDirection = GeoVector.NullVector;
            // The first path curve with a decisive probe sets the floor direction. If no curve
            // gives one, the loop rejects.
            foreach (ICurve curve in path.Curves)
            {
                if (TryGetBossFloorDirection(curve, out floorDirection))
                {
                    break;
                }
            }

            if (floorDirection.IsNullVector())
            {
                return Fail("cannot determine outward floor direction");
            }

            // Identifies the loop as a hole of the support face. The path start is mapped into the
            // plane's 2D coordinates, and the first hole border it lies on is used.
            Border[] originalHoles = planeFace.Area.Holes;
            int bossHoleIndex = -1;
            GeoPoint2D midpoint2D = planeSurface.PositionOf(path.StartPoint);
            for (int i = 0; i < originalHoles.Length; i++)
            {
                if (originalHoles[i].GetPosition(midpoint2D) == RalveLin.Shapes.Border.Position.OnCurve)
                {
                    bossHoleIndex = i;
                    break;
                }
            }
            if (bossHoleIndex < 0)
            {
                return Fail("matching support-face hole not found");
            }

            // Retained-section candidates are tried only when variable sections are not needed:
            // first toward the floor direction, then its opposite. The first non-null shell is
            // returned.
            if (!needsVariableBossSections)
            {
                Shell retained = TryRoundBossConcaveRetainedDirection(floorDirection);
                if (retained != null)
                {
                    return retained;
                }

                retained = TryRoundBossConcaveRetainedDirection(-floorDirection);
                if (retained != null)
                {
                    return retained;
                }
            }

            // Variable-section candidates always follow if nothing was returned yet, again floor
            // direction first. Only whether the shell is null decides; the error value is not
            // compared.
            Shell variable = TryRoundBossConcaveVariableSectionDirection(floorDirection, out double variableError);
            if (variable != null)
            {
                return variable;
            }

            Shell variableFallback = TryRoundBossConcaveVariableSectionDirection(-floorDirection, out double variableFallbackError);
            if (variableFallback != null)
            {
                return variableFallback;
            }

            return Fail("no outward fillet candidate");

            // The floor direction at the start of a curve: across the curve in the support plane,
            // turned so that a point one probe distance along it lies on the support face, not in
            // the boss. Both or neither side on the face (a thin floor) gives no direction.
            bool TryGetBossFloorDirection(ICurve curve, out GeoVector direction)
            {
                direction = GeoVector.NullVector;
                GeoVector tangent = curve.StartDirection;
                if (tangent.IsNullVector()) return false;
                GeoVector across = planeNormal ^ tangent;
                if (across.IsNullVector()) return false;
                across.Norm();
                bool positiveOnFloor = planeFace.Area.Contains(planeSurface.PositionOf(curve.StartPoint + probeDistance * across), false);
                bool negativeOnFloor = planeFace.Area.Contains(planeSurface.PositionOf(curve.StartPoint - probeDistance * across), false);
                if (positiveOnFloor == negativeOnFloor) return false;
                direction = positiveOnFloor ? across : -across;
                return true;
            }

            // One candidate with the boss walls kept as straight sections: the support face and the
            // side walls rebuilt with the fillet rolling toward candidateFloorOutward. As in the
            // convex sibling, the builder works on a copy of the shell without the faces it rebuilds.
            Shell TryRoundBossConcaveRetainedDirection(GeoVector candidateFloorOutward)
            {
                return TryRoundBossConcaveDirection(candidateFloorOutward, false).shell;
            }

            // One candidate with variable sections: the boss end is rebuilt too when there is one.
            // The error is 0 for a closed result and infinite when no shell could be built.
            Shell TryRoundBossConcaveVariableSectionDirection(GeoVector candidateFloorOutward, out double error)
            {
                Shell shell = TryRoundBossConcaveDirection(candidateFloorOutward, true).shell;
                error = shell != null ? 0.0 : double.PositiveInfinity;
                return shell;
            }

            (Shell shell, double area) TryRoundBossConcaveDirection(GeoVector candidateFloorOutward, bool variableSections)
            {
                // Rebuilt faces are the side faces and the support face, plus the boss end face,
                // but only for variable sections and only when exactly one end face was found.
                List<Face> rebuilt = sideFaces.Concat(new Face[] { planeFace }).ToList();
                if (variableSections && bossEndFaces.Count == 1) rebuilt.AddRange(bossEndFaces);
                Dictionary<Face, Face> faceMap = new Dictionary<Face, Face>();
                // Cloning fills faceMap from each original face to its copy, so the original faces
                // index the copies and only the copy loses faces.
                Shell remaining = toRound.Clone(new Dictionary<Edge, Edge>(), new Dictionary<Vertex, Vertex>(), faceMap);
                foreach (Face replaced in rebuilt)
                {
                    // Edges are disconnected before removal so that the neighbours of each removed
                    // copy keep open edges for the new faces to join.
                    faceMap[replaced].DisconnectAllEdges();
                    remaining.RemoveFace(faceMap[replaced]);
                }
                // The context bundles all geometry measured above and is passed by ref to the
                // builder, which returns both the shell and an area.
                PendingCylindricalBossFilletContext pending = new PendingCylindricalBossFilletContext
                {
                    toRound = remaining, planeFace = planeFace, planeSurface = planeSurface, basePlane = basePlane, path = path,
                    sideFaces = sideFaces.ToArray(), bossDirection = bossDirection, bossHeight = bossHeight, bossEndCurves = bossEndCurves,
                    bossEndFaces = bossEndFaces.ToList(), bossEndTolerance = bossEndTolerance, bossHoleIndex = bossHoleIndex,
                    originalHoles = originalHoles, needsVariableBossSections = variableSections, radius = radius, geometryTolerance = geometryTolerance
                };
                (Shell shell, double area) candidate = TryMakeConcaveCylindricalFilletBossShell(candidateFloorOutward, ref pending);
                // the faces swept along lines and along arcs come with different orientations: turned to agree, outward
                return (TryReverseFacesForSharedOrientation(candidate.shell, true), candidate.area);
            }
        }

        /// <summary>
        /// Fillets the loop forming the outer outline of a planar cap, where the cap meets side
        /// walls swept along its normal. After checks that mirror the root case, the side of the
        /// loop inside the cap is found by probing. Candidates are built rolling inward and
        /// outward, and if both succeed the one with the smaller new cap area wins.
        /// </summary>
        private static Shell TryRoundBossConvexExtrudedEdgeChain(Shell toRound, Edge[] edges, double radius)
        {
            // Same rejection path as the root variant, with its own trace tag.
            Shell Fail(string reason)
            {
                if (Environment.GetEnvironmentVariable("IXVITO_TRACE_ROUND_EDGES") == "1")
                {
                    Console.Error.WriteLine("[RoundEdges top-boss] rejected: " + reason);
                }
                return null;
            }

            if (toRound == null || edges == null || edges.Length < 2 || radius <= Precision.eps)
            {
                return Fail("invalid input");
            }

            // Passes reverseFaceNormal true for the cap, where the root variant passes false.
            if (!TryOrderClosedSmoothCurvePathByGeometry(edges, out Path path, reverseFaceNormal: true))
            {
                return Fail("selected edges are not one closed smooth path");
            }

            if (!TryGetCommonPlanarFace(edges, out Face planeFace, out PlaneSurface planeSurface))
            {
                return Fail("missing common planar cap face");
            }

            GeoPoint2D midpoint2D = planeSurface.PositionOf(path.StartPoint);
            // The loop must be the cap's outer border; a loop lying on a hole of the cap rejects.
            if (planeFace.Area.Outline.GetPosition(midpoint2D) != RalveLin.Shapes.Border.Position.OnCurve)
            {
                return Fail("selected path is not the cap outline");
            }

            Plane capPlane = planeSurface.Plane;
            GeoVector capNormal = capPlane.Normal;
            capNormal.Norm();

            HashSet<Face> sideFaces = new HashSet<Face>();
            // Starts as the cap normal and is overwritten by each side face's sweep direction, so
            // the last edge's direction is kept.
            GeoVector wallDirection = capNormal;
            double pathScale = Math.Max(path.GetExtent(0.0).Size, path.Length);
            // Same scale rule as the root variant: a millionth of the path size, at least
            // Precision.eps * 1000.
            double geometryTolerance = Math.Max(pathScale * 0.000001, Precision.eps * 1000.0);
            for (int i = 0; i < edges.Length; i++)
            {
                Face sideFace = edges[i].OtherFace(planeFace);
                if (sideFace == null)
                {
                    return Fail("missing extruded side face");
                }

                // Every side face must be a linear sweep. The rejection message names the edge
                // index and the surface type.
                if (!TryGetTopBossSideFaceLinearDirection(edges[i], sideFace, out GeoVector sideDirection))
                {
                    return Fail("side face is not a linear sweep index=" + i.ToString() + " surface=" + (sideFace.Surface?.GetType().Name ?? "null"));
                }

                // A cosine of 0.999999 allows about 0.08 degrees between the sweep and the cap
                // normal, in either sense.
                if (Math.Abs(capNormal * sideDirection) < 0.999999)
                {
                    return Fail("extrusion is not normal to cap plane");
                }

                wallDirection = sideDirection;
                sideFaces.Add(sideFace);
            }

            if (Math.Abs(capNormal * wallDirection) < 0.999999)
            {
                return Fail("extrusion is not normal to cap plane");
            }

            double minHeight = double.MaxValue;
            double maxHeight = double.MinValue;
            foreach (Face sideFace in sideFaces)
            {
                foreach (Vertex vertex in sideFace.Vertices)
                {
                    // Heights of the side-face vertices along the sweep, measured from the path
                    // start on the cap plane.
                    double height = (vertex.Position - path.StartPoint) * wallDirection;
                    minHeight = Math.Min(minHeight, height);
                    maxHeight = Math.Max(maxHeight, height);
                }
            }

            double wallHeight;
            // Same sign rule as for the boss root, but here wallDirection itself flips. Example:
            // heights -6 to 0 flip it, giving wallHeight 6.
            if (maxHeight >= -minHeight)
            {
                wallHeight = maxHeight;
            }
            else
            {
                wallDirection = -wallDirection;
                wallHeight = -minHeight;
            }

            // Example: a wall height of 6 with radius 6 rejects.
            if (wallHeight <= radius + Precision.eps)
            {
                return Fail("radius exceeds boss height");
            }

            // Example: geometryTolerance 0.0001 and radius 3 give max(0.01, 0.0003) = 0.01.
            double wallEndTolerance = Math.Max(geometryTolerance * 100.0, radius * 0.0001);
            List<Tuple<ICurve, ICurve>> wallEndCurves = new List<Tuple<ICurve, ICurve>>();
            for (int i = 0; i < edges.Length; i++)
            {
                // Edges with no end curve at wallHeight are skipped, so wallEndCurves can be
                // shorter than edges.
                if (TryGetWallEndCurveOppositeCap(edges[i], planeFace, wallDirection, wallHeight, wallEndTolerance, out ICurve edgeEnd))
                {
                    wallEndCurves.Add(new Tuple<ICurve, ICurve>(edges[i].Curve3D.Clone(), edgeEnd));
                }
            }

            GeoVector pathDirection = path.StartDirection;
            if (pathDirection.IsNullVector())
            {
                return Fail("invalid path tangent");
            }

            pathDirection.Norm();
            // The ^ product of wall direction and tangent gives the across direction. The cap
            // normal is used instead when that product is null.
            GeoVector inward = wallDirection ^ pathDirection;
            if (inward.IsNullVector())
            {
                inward = capNormal ^ pathDirection;
            }

            if (inward.IsNullVector())
            {
                return Fail("invalid cap inward direction");
            }

            inward.Norm();
            {
                // Probes a step either side of the path start and turns inward toward the side
                // inside the cap area. Example: radius 3 gives a step of 0.3. Both points inside
                // or both outside rejects.
                double probeDistance = Math.Max(radius * 0.1, geometryTolerance * 10.0);
                GeoPoint2D positive = planeSurface.PositionOf(path.StartPoint + probeDistance * inward);
                GeoPoint2D negative = planeSurface.PositionOf(path.StartPoint - probeDistance * inward);
                bool positiveInside = planeFace.Area.Contains(positive, false);
                bool negativeInside = planeFace.Area.Contains(negative, false);
                if (!positiveInside && negativeInside)
                {
                    inward = -inward;
                }
                else if (positiveInside == negativeInside)
                {
                    return Fail("cannot determine cap inward direction");
                }
            }

            // The absolute cap area is handed to each candidate build.
            double originalCapArea = Math.Abs(planeFace.Area.Area);
            // Both directions are always built. The score is the new cap area; the smaller wins
            // and a tie goes to the forward candidate. Example: 78.5 against 91.0 picks forward.
            Shell forwardCandidate = TryRoundBossConvexRidgeWallDirection(inward, out double forwardScore);
            Shell backwardCandidate = TryRoundBossConvexRidgeWallDirection(-inward, out double backwardScore);
            if (forwardCandidate != null && backwardCandidate != null)
            {
                return forwardScore <= backwardScore ? forwardCandidate : backwardCandidate;
            }

            if (forwardCandidate != null)
            {
                return forwardCandidate;
            }

            if (backwardCandidate != null)
            {
                return backwardCandidate;
            }

            return Fail("no top fillet candidate");

            // One candidate: the cap and the side walls rebuilt with the fillet rolling toward
            // candidateInward; its score is the area of the new cap. Each candidate works on a
            // copy of the shell without the cap and the side walls, so the edges they leave on
            // the remaining faces are open for the rebuilt faces and toRound stays unchanged.
            Shell TryRoundBossConvexRidgeWallDirection(GeoVector candidateInward, out double score)
            {
                Dictionary<Face, Face> faceMap = new Dictionary<Face, Face>();
                Shell remaining = toRound.Clone(new Dictionary<Edge, Edge>(), new Dictionary<Vertex, Vertex>(), faceMap);
                foreach (Face replaced in sideFaces.Concat(new Face[] { planeFace }))
                {
                    faceMap[replaced].DisconnectAllEdges();
                    remaining.RemoveFace(faceMap[replaced]);
                }
                PendingCapFilletContext pending = new PendingCapFilletContext
                {
                    toRound = remaining, planeFace = planeFace, planeSurface = planeSurface, capPlane = capPlane, path = path,
                    sideFaces = sideFaces.ToArray(), wallDirection = wallDirection, wallHeight = wallHeight, wallEndCurves = wallEndCurves,
                    wallEndTolerance = wallEndTolerance, radius = radius, geometryTolerance = geometryTolerance, originalCapArea = originalCapArea
                };
                (Shell shell, double area) candidate = TryMakeCylindricalFilletCapShell(candidateInward, ref pending);
                // The score is the area the builder reports for its new cap.
                score = candidate.area;
                return candidate.shell;
            }
        }

        /// <summary>
        /// Fillets the rim where a cylindrical bore meets a planar face. The plane's hole is
        /// enlarged by the radius, fillet faces are added along the circle, and each bore wall is
        /// replaced by a ruled face starting one radius along the wall direction. A shell is then
        /// sewn from clones of the remaining faces. Unlike the extruded variants, rejections return
        /// null without tracing.
        /// </summary>
        private static Shell TryRoundBossConcaveCircularEdgeChain(Shell toRound, Edge[] edges, double radius)
        {
            Shell Fail(string reason) => null;
            // Accepts a sewn shell whose only open edges are degenerate. An exception while
            // reading OpenEdges counts as not accepted.
            bool HasOnlyCollapsedPoleEdges(Shell shell)
            {
                if (shell == null)
                {
                    return false;
                }

                Edge[] open;
                try
                {
                    open = shell.OpenEdges;
                }
                catch
                {
                    return false;
                }

                // Example: radius 2 gives max(Precision.eps * 100, 2e-9).
                double pointTolerance = Math.Max(Precision.eps * 100.0, radius * 1e-9);
                for (int i = 0; i < open.Length; i++)
                {
                    Edge edge = open[i];
                    // An edge with the same Vertex object at both ends counts as collapsed.
                    if (edge == null || ReferenceEquals(edge.Vertex1, edge.Vertex2))
                    {
                        continue;
                    }

                    // An open edge that has a curve, or whose two vertices are farther apart than
                    // pointTolerance, means the shell has a real gap.
                    if (edge.Curve3D != null || !((edge.Vertex1.Position | edge.Vertex2.Position) <= pointTolerance))
                    {
                        return false;
                    }
                }

                return true;
            }

            if (toRound == null || edges == null || edges.Length < 2 || radius <= Precision.eps)
            {
                return Fail("invalid input");
            }

            // The ordered chain must close on itself.
            if (!TryOrderSmoothEdgeChain(edges, out List<Edge> orderedEdges, out Path path) || !path.IsClosed)
            {
                return Fail("path is not a complete smooth circle");
            }

            Face planeFace = null;
            // Each edge's planar face is its primary face when planar, else its secondary face.
            // Every edge must name the same plane Face object.
            foreach (Edge edge in orderedEdges)
            {
                Face edgePlaneFace;
                if (edge.PrimaryFace?.Surface is PlaneSurface)
                {
                    edgePlaneFace = edge.PrimaryFace;
                }
                else if (edge.SecondaryFace?.Surface is PlaneSurface)
                {
                    edgePlaneFace = edge.SecondaryFace;
                }
                else
                {
                    return Fail("edge is not plane-cylinder");
                }

                if (planeFace == null)
                {
                    planeFace = edgePlaneFace;
                }
                else if (!ReferenceEquals(planeFace, edgePlaneFace))
                {
                    return Fail("different plane faces");
                }
            }

            PlaneSurface planeSurface = planeFace?.Surface as PlaneSurface;
            if (planeSurface == null)
            {
                return Fail("missing plane face");
            }

            HashSet<Face> cylinderFaces = new HashSet<Face>();
            ICylinder boreCylinder = null;
            GeoVector boreAxisDirection = GeoVector.NullVector;
            double boreRadius = 0.0;
            foreach (Edge edge in orderedEdges)
            {
                // The face across from the plane must be cylindrical. The first one fixes the bore
                // radius and axis direction; later ones must match the radius within a millionth
                // of it (radius 5 allows 0.000005) and the direction.
                Face cylinderFace = edge.OtherFace(planeFace);
                if (!(cylinderFace?.Surface is ICylinder cylinder))
                {
                    return Fail("missing cylindrical face");
                }

                Axis axis = cylinder.Axis;
                GeoVector direction = axis.Direction;
                if (direction.IsNullVector())
                {
                    return Fail("null cylinder axis");
                }

                direction.Norm();
                if (boreCylinder == null)
                {
                    boreCylinder = cylinder;
                    boreAxisDirection = direction;
                    boreRadius = cylinder.Radius;
                }
                else
                {
                    double sameFitTolerance = Math.Max(boreRadius * 0.000001, Precision.eps * 1000.0);
                    if (Math.Abs(cylinder.Radius - boreRadius) > sameFitTolerance ||
                        !Precision.SameDirection(boreAxisDirection, direction, false))
                    {
                        return Fail("different cylindrical surfaces");
                    }
                }

                cylinderFaces.Add(cylinderFace);
            }

            if (boreCylinder == null || boreRadius <= Precision.eps)
            {
                return Fail("invalid cylinder");
            }

            Plane plane = planeSurface.Plane;
            GeoVector planeNormal = plane.Normal;
            planeNormal.Norm();
            // The axis must lie within about 0.08 degrees of the plane normal, in either sense.
            if (Math.Abs(planeNormal * boreAxisDirection) < 0.999999)
            {
                return Fail("cylinder not perpendicular to plane");
            }

            GeoPoint boreCenter;
            try
            {
                // The bore center is where the axis line meets the plane. A throwing intersection
                // rejects.
                boreCenter = plane.Intersect(boreCylinder.Axis.Location, boreCylinder.Axis.Direction);
            }
            catch
            {
                return Fail("axis-plane intersection");
            }

            double minHeight = double.MaxValue;
            double maxHeight = double.MinValue;
            foreach (Face cylinderFace in cylinderFaces)
            {
                foreach (Vertex vertex in cylinderFace.Vertices)
                {
                    // Heights of the bore-wall vertices along the axis from the bore center. The
                    // larger extent picks the wall side. Example: heights -12 to 0 flip the
                    // direction, giving wallHeight 12.
                    double height = (vertex.Position - boreCenter) * boreAxisDirection;
                    minHeight = Math.Min(minHeight, height);
                    maxHeight = Math.Max(maxHeight, height);
                }
            }

            GeoVector wallDirection;
            double wallHeight;
            if (maxHeight >= -minHeight)
            {
                wallDirection = boreAxisDirection;
                wallHeight = maxHeight;
            }
            else
            {
                wallDirection = -boreAxisDirection;
                wallHeight = -minHeight;
            }

            if (wallHeight <= radius + Precision.eps)
            {
                return Fail("radius exceeds boss height");
            }

            foreach (Edge edge in orderedEdges)
            {
                // Every edge must be a circle with the bore radius and centered on the bore
                // center, within a millionth of the radius.
                if (!(edge.Curve3D is Ellipse ellipse) || !ellipse.IsCircle)
                {
                    return Fail("path contains a non-circular edge");
                }

                double circleTolerance = Math.Max(boreRadius * 0.000001, Precision.eps * 1000.0);
                if (Math.Abs(ellipse.Radius - boreRadius) > circleTolerance || (ellipse.Center | boreCenter) > circleTolerance)
                {
                    return Fail("path circle differs from cylinder");
                }
            }

            ICurve[] pathCurves = path.Curves;
            // The unit radial vector from the center to the path start is handed to the fillet
            // builder as its start direction.
            GeoVector pathStart = path.StartPoint - boreCenter;
            if (pathStart.IsNullVector())
            {
                return Fail("null radial direction");
            }

            pathStart.Norm();

            SimpleShape oldShape = planeFace.Area;
            // The bore's hole is the first hole whose border contains or passes through the
            // projected center.
            GeoPoint2D boreCenter2D = planeSurface.PositionOf(boreCenter);
            Border[] holes = oldShape.Holes;
            int boreHoleIndex = -1;
            for (int i = 0; i < holes.Length; i++)
            {
                RalveLin.Shapes.Border.Position position = holes[i].GetPosition(boreCenter2D);
                if (position == RalveLin.Shapes.Border.Position.OnCurve || position == RalveLin.Shapes.Border.Position.Inside)
                {
                    boreHoleIndex = i;
                    break;
                }
            }

            if (boreHoleIndex < 0)
            {
                return Fail("matching plane hole not found");
            }

            // The fillet's footprint on the plane (the enlarged hole) must stay within the plane face: a radius that
            // runs past the face's outline or into another of its holes is rejected.
            double fitTolerance = Math.Max(boreRadius * 0.000001, Precision.eps * 1000.0);
            // Example: bore radius 5 and fillet radius 1 reject when the outline or any other hole
            // comes closer than about 6 to the center.
            if (holes.Where((hole, i) => i != boreHoleIndex).Prepend(oldShape.Outline).Any(border => border.GetMinDistance(boreCenter2D) < boreRadius + radius - fitTolerance))
            {
                return Fail("fillet runs past the plane face");
            }

            Border[] newHoles = new Border[holes.Length];
            for (int i = 0; i < holes.Length; i++)
            {
                if (i == boreHoleIndex)
                {
                    // The enlarged hole is a circle of radius boreRadius + radius. A circle made
                    // of one segment is split at parameter 0.5 into two halves before the border
                    // is built.
                    Border circle = RalveLin.Shapes.Border.MakeCircle(boreCenter2D, boreRadius + radius);
                    ICurve2D[] segments = circle.GetClonedSegments();
                    if (segments.Length == 1)
                    {
                        segments = segments[0].Split(0.5);
                    }

                    newHoles[i] = Border.FromOrientedList(segments);
                }
                else
                {
                    newHoles[i] = holes[i].Clone();
                }
            }

            // The plane is rebuilt on a new PlaneSurface of the same plane, with the outline
            // cloned and the new holes, and keeps the old face's attributes.
            Face newPlaneFace = Face.MakeFace(new PlaneSurface(plane), new SimpleShape(oldShape.Outline.Clone(), newHoles));
            if (newPlaneFace == null)
            {
                return Fail("plane face rebuild");
            }

            newPlaneFace.CopyAttributes(planeFace);

            List<Face> newFaces = new List<Face>();
            // Every face except the plane face and the bore walls is cloned. Bore walls include
            // coaxial cylinder faces not on the selected loop: same radius, same direction, and an
            // axis whose foot point from the bore center lies within tolerance.
            foreach (Face face in toRound.Faces)
            {
                bool isBoreWall = cylinderFaces.Contains(face);
                if (!isBoreWall && face.Surface is ICylinder otherCylinder)
                {
                    GeoVector otherDirection = otherCylinder.Axis.Direction;
                    if (!otherDirection.IsNullVector())
                    {
                        otherDirection.Norm();
                        double sameFitTolerance = Math.Max(boreRadius * 0.000001, Precision.eps * 1000.0);
                        GeoPoint drop = Geometry.DropPL(boreCenter, otherCylinder.Axis.Location, otherDirection);
                        isBoreWall = Math.Abs(otherCylinder.Radius - boreRadius) <= sameFitTolerance &&
                                     Precision.SameDirection(otherDirection, boreAxisDirection, false) &&
                                     (drop | boreCenter) <= sameFitTolerance;
                    }
                }

                if (!ReferenceEquals(face, planeFace) && !isBoreWall)
                {
                    newFaces.Add((Face)face.Clone());
                }
            }

            newFaces.Add(newPlaneFace);

            // Adds the fillet faces along the path, starting at the radial direction pathStart.
            if (!AddPocketFilletFacesAlongPath(newFaces, path, pathStart, wallDirection, radius))
            {
                return Fail("toroidal fillet faces");
            }

            // Each wall becomes a ruled face between the path curve shifted by the radius and
            // shifted by wallHeight. Example: radius 1 and height 12 give a wall spanning 1 to 12.
            ModOp filletOffset = ModOp.Translate(radius * wallDirection);
            ModOp wallOffset = ModOp.Translate(wallHeight * wallDirection);
            for (int i = 0; i < pathCurves.Length; i++)
            {
                ICurve filletStart = pathCurves[i].CloneModified(filletOffset);
                ICurve wallEnd = pathCurves[i].CloneModified(wallOffset);
                int beforeCount = newFaces.Count;
                if (!AddRuledFaceBetweenCurvesForIxviTo(newFaces, filletStart, wallEnd))
                {
                    return Fail("cylinder wall rebuild");
                }

                // Attributes come from the side face of orderedEdges[i], which assumes path curve
                // i belongs to ordered edge i.
                Face sideFace = orderedEdges[i].OtherFace(planeFace);
                for (int k = beforeCount; k < newFaces.Count; k++)
                {
                    newFaces[k].CopyAttributes(sideFace);
                }
            }

            // Example: a shell extent of 200 gives max(Precision.eps * 100, 0.000002).
            double finalTolerance = Math.Max(Precision.eps * 100.0, toRound.GetExtent(0.0).Size * 0.00000001);
            TryConnectAnalyticSharedEdges(newFaces.ToArray(), finalTolerance, null);
            Shell concaveCircleResult = null;
            try
            {
                // Picks the first sewn shell whose open edges are all collapsed poles. An
                // exception while sewing rejects.
                Shell[] shells = RalveLin.GeoObject.Make3D.SewFaces(newFaces.ToArray(), false);
                for (int i = 0; i < shells.Length; i++)
                {
                    if (shells[i] != null && HasOnlyCollapsedPoleEdges(shells[i]))
                    {
                        concaveCircleResult = shells[i];
                        break;
                    }
                }
            }
            catch
            {
                return Fail("shell sewing exception");
            }

            // The chosen shell must also pass CheckConsistency.
            if (concaveCircleResult == null || !concaveCircleResult.CheckConsistency())
            {
                return Fail("shell sewing or consistency");
            }
            try
            {
                // Exceptions from RecalcVertices and AssertOutwardOrientation are swallowed, and
                // the shell is returned either way.
                concaveCircleResult.RecalcVertices();
            }
            catch
            {
            }

            try
            {
                concaveCircleResult.AssertOutwardOrientation();
            }
            catch
            {
            }

            return concaveCircleResult;
        }
    }
}
