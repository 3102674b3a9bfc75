using RalveLin.Curve2D;
using RalveLin.GeoObject;
using System;
using System.Collections.Generic;

namespace RalveLin.Actions
{
    internal static class CalculationGeometry
    {
        /// <summary>
        /// Five-point Gauss-Legendre rule on [-1, 1]. The nodes are symmetric and the weights sum
        /// to 2, so each segment is integrated exactly for polynomials up to degree nine.
        /// </summary>
        private static readonly double[] GaussNodes = [-0.9061798459386640, -0.5384693101056831, 0.0,
            0.5384693101056831, 0.9061798459386640 ];
        private static readonly double[] GaussWeights = [0.2369268850561891, 0.4786286704993665, 0.5688888888888889,
            0.4786286704993665, 0.2369268850561891 ];

        /// <summary>
        /// Running line integrals over a closed outline, by Green's theorem. A counter-clockwise
        /// outline gives a positive area; a clockwise one gives every term with the opposite sign.
        /// </summary>
        private struct SectionAccumulator
        {
            internal double Area;
            internal double FirstMomentX;
            internal double FirstMomentY;
            internal double InertiaXOrigin;
            internal double InertiaYOrigin;

            /// <summary>
            /// All five sums flip sign together when the traversal direction is reversed, so
            /// negating them all maps a clockwise result onto the counter-clockwise one.
            /// </summary>
            internal void Reverse()
            {
                Area = -Area;
                FirstMomentX = -FirstMomentX;
                FirstMomentY = -FirstMomentY;
                InertiaXOrigin = -InertiaXOrigin;
                InertiaYOrigin = -InertiaYOrigin;
            }
        }

        /// <summary>
        /// Returns false for a null curve or for an enclosed area of 1e-12 or less. That covers
        /// open or degenerate outlines and outlines whose loops cancel each other out.
        /// </summary>
        internal static bool TryGetSectionProperties(ICurve2D curve, out SectionProperties2D properties)
        {
            properties = default;

            if (curve is null)
                return false;

            SectionAccumulator accumulator = new();
            IntegrateCurve(curve, ref accumulator);

            if (Math.Abs(accumulator.Area) <= 1e-12)
                return false;

            // Normalises orientation so a clockwise outline reports the same positive properties
            // as a counter-clockwise one.
            if (accumulator.Area < 0.0)
                accumulator.Reverse();

            double area = accumulator.Area;
            double centroidX = accumulator.FirstMomentX / area;
            double centroidY = accumulator.FirstMomentY / area;
            // Parallel-axis theorem: the inertia about the centroid axis is the inertia about the
            // origin axis minus area times the squared offset. Example: a 2 x 2 square at
            // (1,1)-(3,3) has Ix about the origin 4*4 + 4/3 = 17.33; subtracting 4*2*2 leaves
            // 1.33.
            double inertiaX = accumulator.InertiaXOrigin - area * centroidY * centroidY;
            double inertiaY = accumulator.InertiaYOrigin - area * centroidX * centroidX;
            // Cancellation in the subtraction can leave a tiny negative value for near-degenerate
            // shapes, so the inertias are clamped at zero.
            properties = new SectionProperties2D(
                area,
                new GeoPoint2D(centroidX, centroidY),
                Math.Max(0.0, inertiaX),
                Math.Max(0.0, inertiaY));
            return true;
        }

        /// <summary>
        /// Adds the boundary integrals of one curve to the accumulator. Paths and polylines recurse
        /// into their pieces, so every edge is integrated on its own.
        /// </summary>
        private static void IntegrateCurve(ICurve2D curve, ref SectionAccumulator accumulator)
        {
            if (curve is Path2D path)
            {
                foreach (ICurve2D subCurve in path.SubCurves)
                    IntegrateCurve(subCurve, ref accumulator);
                return;
            }

            if (curve is Polyline2D polyline)
            {
                foreach (ICurve2D subCurve in polyline.GetSubCurves())
                    IntegrateCurve(subCurve, ref accumulator);
                return;
            }

            // Each curve is integrated over the parameter range [0, 1], split into 32 equal spans
            // with 5 Gauss points each, which gives 160 samples per curve.
            const int segmentCount = 32;

            for (int segment = 0; segment < segmentCount; ++segment)
            {
                double segmentStart = segment / (double)segmentCount;
                double segmentEnd = (segment + 1) / (double)segmentCount;
                double middle = (segmentStart + segmentEnd) * 0.5;
                double halfLength = (segmentEnd - segmentStart) * 0.5;

                for (int sample = 0; sample < GaussNodes.Length; ++sample)
                {
                    // Maps a node from [-1, 1] onto the current span. For segment 0, middle is
                    // 1/64 and halfLength is 1/64.
                    double parameter = middle + halfLength * GaussNodes[sample];
                    if (!curve.TryPointDeriv2At(parameter, out GeoPoint2D point, out GeoVector2D derivative,
                            out _))
                    {
                        // Fallback for curves that cannot supply an analytic derivative. The slope
                        // is then estimated from two nearby points.
                        point = curve.PointAt(parameter);
                        derivative = EstimateDerivative(curve, parameter);
                    }

                    // The span's half-length is the Jacobian of the change of variable from [-1,
                    // 1] to the span.
                    double weight = halfLength * GaussWeights[sample];
                    double dx = derivative.x;
                    double dy = derivative.y;
                    double x = point.x;
                    double y = point.y;

                    // Area is 1/2 of the integral of (x dy - y dx). The moment and inertia lines
                    // use the matching one-sided forms: Sx from x^2/2 dy, Sy from -y^2/2 dx, Ix
                    // from -y^3/3 dx and Iy from x^3/3 dy.
                    accumulator.Area += 0.5 * (x * dy - y * dx) * weight;
                    accumulator.FirstMomentX += 0.5 * x * x * dy * weight;
                    accumulator.FirstMomentY += -0.5 * y * y * dx * weight;
                    accumulator.InertiaXOrigin += -(y * y * y / 3.0) * dx * weight;
                    accumulator.InertiaYOrigin += (x * x * x / 3.0) * dy * weight;
                }
            }
        }

        /// <summary>
        /// Central difference that is clamped to [0, 1], so it becomes one-sided at the ends. It
        /// returns a null vector only when the clamped interval collapses.
        /// </summary>
        private static GeoVector2D EstimateDerivative(ICurve2D curve, double parameter)
        {
            const double delta = 1e-6;
            double start = Math.Max(0.0, parameter - delta);
            double end = Math.Min(1.0, parameter + delta);

            if (end <= start)
                return GeoVector2D.NullVector;

            return (1.0 / (end - start)) * (curve.PointAt(end) - curve.PointAt(start));
        }

        /// <summary>
        /// Branch-and-bound search over two triangle bounding-volume trees. Node pairs are visited
        /// in order of their bounding-box lower bound. Throws if either face yields no triangles.
        /// </summary>
        internal static ClosestPointResult GetFaceDistance(Face firstFace, Face secondFace, double precision)
        {
            Triangle[] firstTriangles = GetTriangles(firstFace, precision);
            Triangle[] secondTriangles = GetTriangles(secondFace, precision);

            if (firstTriangles.Length == 0 || secondTriangles.Length == 0)
                throw new InvalidOperationException("No face triangulation is available.");

            double bestDistanceSquared = double.MaxValue;
            Vec3 bestFirst = default;
            Vec3 bestSecond = default;
            TriangleNode firstTree = BuildTriangleTree(firstTriangles, 0, firstTriangles.Length);
            TriangleNode secondTree = BuildTriangleTree(secondTriangles, 0, secondTriangles.Length);
            PriorityQueue<TriangleNodePair, double> pending = new();
            EnqueueNodePair(firstTree, secondTree, bestDistanceSquared, pending);

            while (pending.TryDequeue(out TriangleNodePair pair, out double lowerBoundSquared))
            {
                // The queue is ordered by lower bound, so once the smallest remaining bound is no
                // better than the best distance found, no later pair can improve it.
                if (lowerBoundSquared >= bestDistanceSquared)
                    break;

                if (pair.First.IsLeaf && pair.Second.IsLeaf)
                {
                    foreach (Triangle firstTriangle in pair.First.Triangles)
                    {
                        foreach (Triangle secondTriangle in pair.Second.Triangles)
                        {
                            if (firstTriangle.Bounds.DistanceSquared(secondTriangle.Bounds) >=
                                bestDistanceSquared)
                            {
                                continue;
                            }

                            TriangleDistance(firstTriangle, secondTriangle, ref bestDistanceSquared,
                                ref bestFirst, ref bestSecond);
                            // Contact or intersection has been found and nothing can be closer, so
                            // the search stops early.
                            if (bestDistanceSquared <= 1e-20)
                                return new ClosestPointResult(0.0, bestFirst.ToGeoPoint(), bestSecond.ToGeoPoint());
                        }
                    }

                    continue;
                }

                // A leaf cannot be split, so only the other node is descended into.
                if (pair.First.IsLeaf)
                {
                    EnqueueNodePair(pair.First, pair.Second.Left, bestDistanceSquared, pending);
                    EnqueueNodePair(pair.First, pair.Second.Right, bestDistanceSquared, pending);
                }
                else if (pair.Second.IsLeaf)
                {
                    EnqueueNodePair(pair.First.Left, pair.Second, bestDistanceSquared, pending);
                    EnqueueNodePair(pair.First.Right, pair.Second, bestDistanceSquared, pending);
                }
                else
                {
                    EnqueueNodePair(pair.First.Left, pair.Second.Left, bestDistanceSquared, pending);
                    EnqueueNodePair(pair.First.Left, pair.Second.Right, bestDistanceSquared, pending);
                    EnqueueNodePair(pair.First.Right, pair.Second.Left, bestDistanceSquared, pending);
                    EnqueueNodePair(pair.First.Right, pair.Second.Right, bestDistanceSquared, pending);
                }
            }

            return new ClosestPointResult(
                Math.Sqrt(bestDistanceSquared), bestFirst.ToGeoPoint(), bestSecond.ToGeoPoint());
        }

        /// <summary>
        /// Volume-weighted mean of the per-solid centroids. Null solids, solids of near-zero volume
        /// and solids without a usable centroid are skipped and do not contribute volume.
        /// </summary>
        internal static bool TryGetSolidMassProperties(IEnumerable<Solid> solids, double precision,
            out SolidMassProperties properties)
        {
            properties = default;
            if (solids is null)
                return false;

            double totalVolume = 0.0;
            Vec3 weightedCentroid = default;

            foreach (Solid solid in solids)
            {
                if (solid is null)
                    continue;

                // The absolute value keeps a solid with reversed orientation from subtracting from
                // the total.
                double volume = Math.Abs(solid.Volume(precision));
                if (volume <= 1e-12)
                    continue;

                if (!TryGetTriangulatedCentroid(solid, precision, out GeoPoint centroid))
                    continue;

                totalVolume += volume;
                weightedCentroid += Vec3.From(centroid) * volume;
            }

            if (totalVolume <= 1e-12)
                return false;

            properties = new SolidMassProperties(totalVolume, (weightedCentroid / totalVolume).ToGeoPoint());
            return true;
        }

        private static bool TryGetTriangulatedCentroid(Solid solid, double precision, out GeoPoint centroid)
        {
            centroid = GeoPoint.Origin;
            double volume = 0.0;
            Vec3 firstMoment = default;

            foreach (Shell shell in solid.Shells)
            {
                foreach (Face face in shell.Faces)
                {
                    Triangle[] triangles = GetTriangles(face, precision);
                    foreach (Triangle triangle in triangles)
                    {
                        // Each triangle forms a signed tetrahedron with the origin, with volume
                        // a·(b×c)/6. Summed over a closed, consistently oriented shell, the parts
                        // outside the solid cancel. The centroid of that tetrahedron is
                        // (a+b+c+0)/4.
                        double signedVolume = Vec3.Dot(
                            triangle.A, Vec3.Cross(triangle.B, triangle.C)) / 6.0;
                        Vec3 tetrahedronCentroid = (triangle.A + triangle.B + triangle.C) / 4.0;
                        volume += signedVolume;
                        firstMoment += tetrahedronCentroid * signedVolume;
                    }
                }
            }

            if (Math.Abs(volume) <= 1e-12)
                return false;

            // Dividing by the signed volume makes the result independent of the sign of the shell
            // orientation.
            centroid = (firstMoment / volume).ToGeoPoint();
            return true;
        }

        /// <summary>
        /// Flattens a face triangulation into triangles. Any index triple with an out-of-range
        /// entry is skipped, and a trailing incomplete triple is ignored.
        /// </summary>
        private static Triangle[] GetTriangles(Face face, double precision)
        {
            face.GetTriangulation(precision, out GeoPoint[]? coordinates, out GeoPoint2D[]? _,
                out int[]? indices, out BoundingCube _);

            if (coordinates is null || indices is null || indices.Length < 3)
                return Array.Empty<Triangle>();

            List<Triangle> triangles = new(indices.Length / 3);
            for (int index = 0; index + 2 < indices.Length; index += 3)
            {
                int firstIndex = indices[index];
                int secondIndex = indices[index + 1];
                int thirdIndex = indices[index + 2];
                if (firstIndex < 0 || secondIndex < 0 || thirdIndex < 0 ||
                    firstIndex >= coordinates.Length || secondIndex >= coordinates.Length ||
                    thirdIndex >= coordinates.Length)
                    continue;

                triangles.Add(new Triangle(
                    Vec3.From(coordinates[firstIndex]),
                    Vec3.From(coordinates[secondIndex]),
                    Vec3.From(coordinates[thirdIndex])));
            }

            return triangles.ToArray();
        }

        /// <summary>
        /// Builds a median-split tree over triangles[start .. start+length). This reorders the
        /// caller's array in place, and it needs a length of at least 1.
        /// </summary>
        private static TriangleNode BuildTriangleTree(Triangle[] triangles, int start, int length)
        {
            Bounds3 bounds = triangles[start].Bounds;
            for (int index = start + 1; index < start + length; ++index)
                bounds = Bounds3.Union(bounds, triangles[index].Bounds);

            const int leafCapacity = 8;
            if (length <= leafCapacity)
            {
                Triangle[] copy = new Triangle[length];
                Array.Copy(triangles, start, copy, 0, length);
                return new TriangleNode(bounds, copy);
            }

            int axis = bounds.LongestAxis;
            // Sorting by centroid along the longest box axis and then halving gives balanced
            // children whose boxes overlap little.
            Array.Sort(triangles, start, length, new TriangleCenterComparer(axis));
            int leftLength = length / 2;
            TriangleNode left = BuildTriangleTree(triangles, start, leftLength);
            TriangleNode right = BuildTriangleTree(triangles, start + leftLength, length - leftLength);
            return new TriangleNode(bounds, left, right);
        }

        private static void EnqueueNodePair(TriangleNode first, TriangleNode second, double bestDistanceSquared,
            PriorityQueue<TriangleNodePair, double> pending)
        {
            if (first is null || second is null)
                return;

            // The gap between the two boxes is a lower bound for any pair of triangles inside
            // them. This prunes pairs before they are enqueued, using the best distance known at
            // that moment.
            double lowerBoundSquared = first.Bounds.DistanceSquared(second.Bounds);
            if (lowerBoundSquared >= bestDistanceSquared)
                return;

            pending.Enqueue(new TriangleNodePair(first, second), lowerBoundSquared);
        }

        private readonly struct Vec3
        {
            internal Vec3(double x, double y, double z)
            {
                X = x;
                Y = y;
                Z = z;
            }

            internal double X { get; }
            internal double Y { get; }
            internal double Z { get; }
            internal double LengthSquared => X * X + Y * Y + Z * Z;

            internal static Vec3 From(GeoPoint point)
                => new(point.x, point.y, point.z);

            internal GeoPoint ToGeoPoint()
                => new(X, Y, Z);

            internal static double Dot(Vec3 first, Vec3 second)
                => first.X * second.X + first.Y * second.Y + first.Z * second.Z;

            internal static Vec3 Cross(Vec3 first, Vec3 second)
                => new(
                    first.Y * second.Z - first.Z * second.Y,
                    first.Z * second.X - first.X * second.Z,
                    first.X * second.Y - first.Y * second.X);

            public static Vec3 operator +(Vec3 first, Vec3 second)
                => new(first.X + second.X, first.Y + second.Y, first.Z + second.Z);

            public static Vec3 operator -(Vec3 first, Vec3 second)
                => new(first.X - second.X, first.Y - second.Y, first.Z - second.Z);

            public static Vec3 operator *(Vec3 vector, double factor)
                => new(vector.X * factor, vector.Y * factor, vector.Z * factor);

            public static Vec3 operator /(Vec3 vector, double divisor)
                => new(vector.X / divisor, vector.Y / divisor, vector.Z / divisor);
        }

        private readonly struct Triangle
        {
            internal Triangle(Vec3 a, Vec3 b, Vec3 c)
            {
                A = a;
                B = b;
                C = c;
                Bounds = Bounds3.FromTriangle(a, b, c);
            }

            internal Vec3 A { get; }
            internal Vec3 B { get; }
            internal Vec3 C { get; }
            internal Bounds3 Bounds { get; }

            /// <summary>
            /// Any axis value other than 0 or 1 is treated as Z.
            /// </summary>
            internal double CenterCoordinate(int axis)
            {
                return axis switch
                {
                    0 => (A.X + B.X + C.X) / 3.0,
                    1 => (A.Y + B.Y + C.Y) / 3.0,
                    _ => (A.Z + B.Z + C.Z) / 3.0,
                };
            }
        }

        private readonly struct Bounds3
        {
            internal Bounds3(double minX, double maxX, double minY, double maxY, double minZ, double maxZ)
            {
                MinX = minX;
                MaxX = maxX;
                MinY = minY;
                MaxY = maxY;
                MinZ = minZ;
                MaxZ = maxZ;
            }

            internal double MinX { get; }
            internal double MaxX { get; }
            internal double MinY { get; }
            internal double MaxY { get; }
            internal double MinZ { get; }
            internal double MaxZ { get; }

            internal int LongestAxis
            {
                get
                {
                    double xLength = MaxX - MinX;
                    double yLength = MaxY - MinY;
                    double zLength = MaxZ - MinZ;
                    if (xLength >= yLength && xLength >= zLength)
                        return 0;
                    return yLength >= zLength ? 1 : 2;
                }
            }

            internal static Bounds3 FromTriangle(Vec3 first, Vec3 second, Vec3 third)
            {
                return new Bounds3(
                    Math.Min(first.X, Math.Min(second.X, third.X)),
                    Math.Max(first.X, Math.Max(second.X, third.X)),
                    Math.Min(first.Y, Math.Min(second.Y, third.Y)),
                    Math.Max(first.Y, Math.Max(second.Y, third.Y)),
                    Math.Min(first.Z, Math.Min(second.Z, third.Z)),
                    Math.Max(first.Z, Math.Max(second.Z, third.Z)));
            }

            internal static Bounds3 Union(Bounds3 first, Bounds3 second)
            {
                return new Bounds3(
                    Math.Min(first.MinX, second.MinX), Math.Max(first.MaxX, second.MaxX),
                    Math.Min(first.MinY, second.MinY), Math.Max(first.MaxY, second.MaxY),
                    Math.Min(first.MinZ, second.MinZ), Math.Max(first.MaxZ, second.MaxZ));
            }

            /// <summary>
            /// Squared gap between two boxes, measured per axis. Axes that overlap contribute zero,
            /// so boxes that touch or intersect give 0.
            /// </summary>
            internal double DistanceSquared(Bounds3 other)
            {
                double x = AxisDistance(MinX, MaxX, other.MinX, other.MaxX);
                double y = AxisDistance(MinY, MaxY, other.MinY, other.MaxY);
                double z = AxisDistance(MinZ, MaxZ, other.MinZ, other.MaxZ);
                return x * x + y * y + z * z;
            }

            private static double AxisDistance(double firstMin, double firstMax, double secondMin,
                double secondMax)
            {
                if (firstMax < secondMin)
                    return secondMin - firstMax;
                if (secondMax < firstMin)
                    return firstMin - secondMax;
                return 0.0;
            }
        }

        private sealed class TriangleNode
        {
            internal TriangleNode(Bounds3 bounds, Triangle[] triangles)
            {
                Bounds = bounds;
                Triangles = triangles;
            }

            internal TriangleNode(Bounds3 bounds, TriangleNode left, TriangleNode right)
            {
                Bounds = bounds;
                Left = left;
                Right = right;
            }

            internal Bounds3 Bounds { get; }
            internal TriangleNode? Left { get; }
            internal TriangleNode? Right { get; }
            internal Triangle[]? Triangles { get; }
            internal bool IsLeaf => Triangles is not null;
        }

        private readonly struct TriangleNodePair
        {
            internal TriangleNodePair(TriangleNode first, TriangleNode second)
            {
                First = first;
                Second = second;
            }

            internal TriangleNode First { get; }
            internal TriangleNode Second { get; }
        }

        private sealed class TriangleCenterComparer(int axis) : IComparer<Triangle>
        {
            public int Compare(Triangle first, Triangle second)
                => first.CenterCoordinate(axis).CompareTo(second.CenterCoordinate(axis));
        }

        /// <summary>
        /// If an edge of either triangle pierces the other, the triangles intersect and the
        /// distance is 0. Otherwise the minimum distance between two triangles is reached either
        /// from a vertex to the other triangle or between two edges, so those 6 vertex tests and 9
        /// edge-pair tests are enough.
        /// </summary>
        private static void TriangleDistance(Triangle first, Triangle second, ref double bestDistanceSquared,
            ref Vec3 bestFirst, ref Vec3 bestSecond)
        {
            if (SegmentIntersectsTriangle(first.A, first.B, second, out Vec3 firstIntersection) ||
                SegmentIntersectsTriangle(first.B, first.C, second, out firstIntersection) ||
                SegmentIntersectsTriangle(first.C, first.A, second, out firstIntersection) ||
                SegmentIntersectsTriangle(second.A, second.B, first, out firstIntersection) ||
                SegmentIntersectsTriangle(second.B, second.C, first, out firstIntersection) ||
                SegmentIntersectsTriangle(second.C, second.A, first, out firstIntersection))
            {
                bestDistanceSquared = 0.0;
                bestFirst = firstIntersection;
                bestSecond = firstIntersection;
                return;
            }

            TestPointTriangle(first.A, second, true, ref bestDistanceSquared, ref bestFirst, ref bestSecond);
            TestPointTriangle(first.B, second, true, ref bestDistanceSquared, ref bestFirst, ref bestSecond);
            TestPointTriangle(first.C, second, true, ref bestDistanceSquared, ref bestFirst, ref bestSecond);
            TestPointTriangle(second.A, first, false, ref bestDistanceSquared, ref bestFirst, ref bestSecond);
            TestPointTriangle(second.B, first, false, ref bestDistanceSquared, ref bestFirst, ref bestSecond);
            TestPointTriangle(second.C, first, false, ref bestDistanceSquared, ref bestFirst, ref bestSecond);

            Vec3[] firstStarts = { first.A, first.B, first.C };
            Vec3[] firstEnds = { first.B, first.C, first.A };
            Vec3[] secondStarts = { second.A, second.B, second.C };
            Vec3[] secondEnds = { second.B, second.C, second.A };
            for (int firstEdge = 0; firstEdge < 3; ++firstEdge)
            {
                for (int secondEdge = 0; secondEdge < 3; ++secondEdge)
                {
                    ClosestSegmentPoints(firstStarts[firstEdge], firstEnds[firstEdge], secondStarts[secondEdge],
                        secondEnds[secondEdge], out Vec3 pointOnFirst, out Vec3 pointOnSecond);
                    UpdateBest(pointOnFirst, pointOnSecond, ref bestDistanceSquared, ref bestFirst,
                        ref bestSecond);
                }
            }
        }

        /// <summary>
        /// The flag keeps the result ordered, so bestFirst always lies on the first face and
        /// bestSecond on the second.
        /// </summary>
        private static void TestPointTriangle(Vec3 point, Triangle triangle, bool pointBelongsToFirst,
            ref double bestDistanceSquared, ref Vec3 bestFirst, ref Vec3 bestSecond)
        {
            Vec3 closest = ClosestPointOnTriangle(point, triangle);
            if (pointBelongsToFirst)
                UpdateBest(point, closest, ref bestDistanceSquared, ref bestFirst, ref bestSecond);
            else
                UpdateBest(closest, point, ref bestDistanceSquared, ref bestFirst, ref bestSecond);
        }

        private static void UpdateBest(Vec3 first, Vec3 second, ref double bestDistanceSquared,
            ref Vec3 bestFirst, ref Vec3 bestSecond)
        {
            double distanceSquared = (first - second).LengthSquared;
            // Ties keep the earlier pair, because only a strictly smaller distance replaces the
            // best.
            if (distanceSquared >= bestDistanceSquared)
                return;

            bestDistanceSquared = distanceSquared;
            bestFirst = first;
            bestSecond = second;
        }

        /// <summary>
        /// Voronoi-region test: the vertex regions A, B and C come first, then the edge regions AB,
        /// AC and BC, and the interior last, projected with barycentric weights.
        /// </summary>
        private static Vec3 ClosestPointOnTriangle(Vec3 point, Triangle triangle)
        {
            Vec3 ab = triangle.B - triangle.A;
            Vec3 ac = triangle.C - triangle.A;
            Vec3 ap = point - triangle.A;

            double d1 = Vec3.Dot(ab, ap);
            double d2 = Vec3.Dot(ac, ap);
            if (d1 <= 0.0 && d2 <= 0.0)
                return triangle.A;

            Vec3 bp = point - triangle.B;
            double d3 = Vec3.Dot(ab, bp);
            double d4 = Vec3.Dot(ac, bp);
            if (d3 >= 0.0 && d4 <= d3)
                return triangle.B;

            double vc = d1 * d4 - d3 * d2;
            if (vc <= 0.0 && d1 >= 0.0 && d3 <= 0.0)
            {
                double v = d1 / (d1 - d3);
                return triangle.A + ab * v;
            }

            Vec3 cp = point - triangle.C;
            double d5 = Vec3.Dot(ab, cp);
            double d6 = Vec3.Dot(ac, cp);
            if (d6 >= 0.0 && d5 <= d6)
                return triangle.C;

            double vb = d5 * d2 - d1 * d6;
            if (vb <= 0.0 && d2 >= 0.0 && d6 <= 0.0)
            {
                double w = d2 / (d2 - d6);
                return triangle.A + ac * w;
            }

            double va = d3 * d6 - d5 * d4;
            if (va <= 0.0 && d4 - d3 >= 0.0 && d5 - d6 >= 0.0)
            {
                Vec3 bc = triangle.C - triangle.B;
                double w = (d4 - d3) / (d4 - d3 + (d5 - d6));
                return triangle.B + bc * w;
            }

            double denominator = 1.0 / (va + vb + vc);
            double v2 = vb * denominator;
            double w2 = vc * denominator;
            return triangle.A + ab * v2 + ac * w2;
        }

        /// <summary>
        /// Closest points between two segments, with parameters s and t clamped to [0, 1]. Segments
        /// shorter than epsilon are treated as points.
        /// </summary>
        private static void ClosestSegmentPoints(Vec3 firstStart, Vec3 firstEnd, Vec3 secondStart,
            Vec3 secondEnd, out Vec3 pointOnFirst, out Vec3 pointOnSecond)
        {
            const double epsilon = 1e-15;
            Vec3 d1 = firstEnd - firstStart;
            Vec3 d2 = secondEnd - secondStart;
            Vec3 r = firstStart - secondStart;
            double a = Vec3.Dot(d1, d1);
            double e = Vec3.Dot(d2, d2);
            double f = Vec3.Dot(d2, r);

            if (a <= epsilon && e <= epsilon)
            {
                pointOnFirst = firstStart;
                pointOnSecond = secondStart;
                return;
            }

            double s;
            double t;
            if (a <= epsilon)
            {
                s = 0.0;
                t = Math.Clamp(f / e, 0.0, 1.0);
            }
            else
            {
                double c = Vec3.Dot(d1, r);
                if (e <= epsilon)
                {
                    t = 0.0;
                    s = Math.Clamp(-c / a, 0.0, 1.0);
                }
                else
                {
                    double b = Vec3.Dot(d1, d2);
                    double denominator = a * e - b * b;
                    // Parallel segments make the denominator zero. s = 0 is then an arbitrary but
                    // valid choice, and t is fixed up below.
                    s = denominator == 0.0 ? 0.0 : Math.Clamp((b * f - c * e) / denominator, 0.0, 1.0);
                    t = (b * s + f) / e;

                    // When t falls outside [0, 1] it is clamped, and s is recomputed for that
                    // fixed endpoint of the second segment.
                    if (t < 0.0)
                    {
                        t = 0.0;
                        s = Math.Clamp(-c / a, 0.0, 1.0);
                    }
                    else if (t > 1.0)
                    {
                        t = 1.0;
                        s = Math.Clamp((b - c) / a, 0.0, 1.0);
                    }
                }
            }

            pointOnFirst = firstStart + d1 * s;
            pointOnSecond = secondStart + d2 * t;
        }

        /// <summary>
        /// Möller-Trumbore test against the segment from start to end. Segments parallel to the
        /// plane, or lying in it, report no hit, and those cases are left to the distance tests. A
        /// tolerance of 1e-12 accepts hits on edges and endpoints.
        /// </summary>
        private static bool SegmentIntersectsTriangle(Vec3 start, Vec3 end, Triangle triangle,
            out Vec3 intersection)
        {
            intersection = default;
            Vec3 direction = end - start;
            Vec3 edge1 = triangle.B - triangle.A;
            Vec3 edge2 = triangle.C - triangle.A;
            Vec3 h = Vec3.Cross(direction, edge2);
            double denominator = Vec3.Dot(edge1, h);
            if (Math.Abs(denominator) <= 1e-12)
                return false;

            double inverse = 1.0 / denominator;
            Vec3 s = start - triangle.A;
            double u = Vec3.Dot(s, h) * inverse;
            if (u < -1e-12 || u > 1.0 + 1e-12)
                return false;

            Vec3 q = Vec3.Cross(s, edge1);
            double v = Vec3.Dot(direction, q) * inverse;
            if (v < -1e-12 || u + v > 1.0 + 1e-12)
                return false;

            double segmentParameter = Vec3.Dot(edge2, q) * inverse;
            if (segmentParameter < -1e-12 || segmentParameter > 1.0 + 1e-12)
                return false;

            intersection = start + direction * Math.Clamp(segmentParameter, 0.0, 1.0);
            return true;
        }
    }
}
