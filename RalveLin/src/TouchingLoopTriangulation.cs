/*
 * Triangulates a planar face whose single hole touches its outer boundary, which pinches the face
 * into separate pieces without holes. TryCreate finds outline and hole vertices that coincide
 * within a size-relative tolerance. It relinks the two rings at those contacts into closed cycles,
 * checks their areas, and triangulates each cycle as a polygon with no hole, merging the results.
 * TryCreateWithBoundaryContacts first tries the given loops. If that fails, it finds vertices of
 * one loop lying inside an edge of the other, inserts them into edge polylines sampled ever more
 * finely, retries, and writes the loops that worked back into the caller's list.
 */
namespace RalveLin {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using RalveLin.Curve2D;
    using RalveLin.GeoObject;

    internal static class TouchingLoopTriangulation {
        /// <summary>
        /// Quad-tree entry for one curve start point. Loop is 0 for the outline and 1 for the hole,
        /// so a query can skip vertices on the curve's own loop; the extent is the rectangle around
        /// the single point.
        /// </summary>
        private sealed class BoundaryVertex : IQuadTreeInsertable {
            internal GeoPoint2D Point;
            internal int Loop;
            public BoundingRect GetExtent() => new BoundingRect(new[] { Point });
            public bool HitTest(ref BoundingRect rect, bool includeControlPoints) => rect.Contains(Point);
            public object ReferencedObject => null;
        }

        /// <summary>
        /// Returns true with the triangles in uv, points and indices. On the fallback path it also
        /// replaces the contents of loops with the polylines that succeeded; any exception there
        /// ends in false with null outputs.
        /// </summary>
        internal static bool TryCreateWithBoundaryContacts(Face face, List<GeoPoint2D[]> loops, double precision,
            out GeoPoint2D[] uv, out GeoPoint[] points, out int[] indices) {
            if (TryCreate(loops, face.Surface, precision, out uv, out points, out indices)) {
                return true;
            }
            // The fallback covers only what TryCreateCore accepts, a plane with exactly one hole.
            // Precision must be positive because every refinement level derives its sampling
            // accuracy from it.
            if (!(face.Surface is PlaneSurface) || face.HoleCount != 1 || !(precision > 0d)) {
                return false;
            }

            try {
                // Index 0 is the outline and 1 the hole; edgeLoops and curveLoops stay parallel,
                // so [l][i] names the same edge in both.
                Edge[][] edgeLoops = new[] { face.OutlineEdges, face.HoleEdges(0) };
                ICurve2D[][] curveLoops = edgeLoops.Select(w => w.Select(e => e.Curve2D(face)).ToArray()).ToArray();
                BoundingRect rect = face.Area.GetExtent();
                // The contact tolerance scales with face size: a 1000-unit face gives 1e-8, while
                // anything under 0.1 units falls to the 1e-12 floor.
                double tolerance = Math.Max(1e-12, Math.Max(rect.Width, rect.Height) * 1e-11);
                // The start points of all curves stand in for the vertices of both loops.
                QuadTree<BoundaryVertex> points2D = new QuadTree<BoundaryVertex>(rect);
                for (int l = 0; l < curveLoops.Length; l++) {
                    foreach (ICurve2D curve in curveLoops[l]) {
                        points2D.AddObject(new BoundaryVertex { Point = curve.StartPoint, Loop = l });
                    }
                }
                // For each edge, collects the points where a vertex of the other loop touches the
                // edge's interior, keeping the curve parameter for later ordering.
                var splitsByEdge = new Dictionary<Edge, List<(double Parameter, GeoPoint2D Point)>>();
                for (int l = 0; l < curveLoops.Length; l++) {
                    for (int i = 0; i < curveLoops[l].Length; i++) {
                        ICurve2D curve = curveLoops[l][i];
                        BoundingRect query = curve.GetExtent();
                        query.Inflate(tolerance);
                        BoundaryVertex[] candidates = points2D.GetObjectsFromRect(query);
                        for (int c = 0; c < candidates.Length; c++) {
                            BoundaryVertex vertex = candidates[c];
                            if (vertex.Loop == l) {
                                continue;
                            }
                            double pos = curve.PositionOf(vertex.Point);
                            // Parameters within 1e-12 of 0 or 1 are the curve's own ends, which
                            // TryCreateCore already matches as vertex contacts. The distance check
                            // rejects vertices that merely fall inside the inflated extent.
                            if (pos <= 1e-12 || pos >= (1.0 - 1e-12) ||
                                (curve.PointAt(pos) | vertex.Point) > tolerance) {
                                continue;
                            }
                            Edge edge = edgeLoops[l][i];
                            if (!splitsByEdge.TryGetValue(edge, out var splits)) {
                                splitsByEdge[edge] = splits = new List<(double, GeoPoint2D)>();
                            }
                            // The same contact can be found again, so a point within tolerance of
                            // one already recorded is skipped.
                            if (!splits.Any(p => (p.Point | vertex.Point) <= tolerance)) {
                                splits.Add((pos, vertex.Point));
                            }
                        }
                    }
                }
                // Without an interior contact the rebuilt loops would meet only where TryCreate
                // already failed, so there is nothing to retry.
                if (splitsByEdge.Count == 0) {
                    return false;
                }
                // Each of the eight attempts halves the sampling accuracy: with precision 0.01,
                // level 0 samples at 0.01 and level 7 at 0.000078125.
                for (int level = 0; level < 8; level++) {
                    double sampleAccuracy = precision / (1 << level);
                    List<GeoPoint2D[]> chainedLoops = new List<GeoPoint2D[]>();
                    for (int l = 0; l < curveLoops.Length; l++) {
                        List<GeoPoint2D> chained = new List<GeoPoint2D>();
                        for (int i = 0; i < curveLoops[l].Length; i++) {
                            ICurve2D curve = curveLoops[l][i];
                            Edge edge = edgeLoops[l][i];
                            List<GeoPoint2D> basis = edge.GetTriangulationBasis(face, sampleAccuracy, curve).ToList();
                            if (splitsByEdge.TryGetValue(edge, out var splits)) {
                                foreach ((double Parameter, GeoPoint2D Point) in splits.OrderBy(p => p.Parameter)) {
                                    // Binary search for the first basis point whose curve
                                    // parameter is not below the split parameter, which relies on
                                    // the basis being ordered along the curve. For basis
                                    // parameters 0, 0.5 and 1 and a split at 0.3, insert ends at
                                    // 1.
                                    int insert = 0;
                                    int upper = basis.Count;
                                    while (insert < upper) {
                                        int middle = (insert + upper) / 2;
                                        if (curve.PositionOf(basis[middle]) < Parameter) {
                                            insert = middle + 1;
                                        } else {
                                            upper = middle;
                                        }
                                    }
                                    // A basis point already within tolerance of the contact is
                                    // replaced by it rather than getting a near-duplicate. The
                                    // contact then becomes an exact shared vertex for
                                    // TryCreateCore's matching.
                                    if (insert < basis.Count && (basis[insert] | Point) <= tolerance) {
                                        basis[insert] = Point;
                                    } else if (insert > 0 && (basis[insert - 1] | Point) <= tolerance) {
                                        basis[insert - 1] = Point;
                                    } else {
                                        basis.Insert(insert, Point);
                                    }
                                }
                            }
                            // Adjacent edges repeat their shared endpoint, so a point within
                            // tolerance of the previous one is skipped.
                            foreach (GeoPoint2D point in basis) {
                                if (chained.Count == 0 || (chained[^1] | point) > tolerance) {
                                    chained.Add(point);
                                }
                            }
                        }
                        // The closing point repeats the first; dropping it leaves the open ring
                        // TryCreateCore expects.
                        if (chained.Count > 1 && (chained[0] | chained[^1]) <= tolerance) {
                            chained.RemoveAt(chained.Count - 1);
                        }
                        GeoPoint2D[] array = chained.ToArray();
                        // TryCreateCore needs the outline counterclockwise (positive area) and the
                        // hole clockwise, so a loop with the other orientation is reversed.
                        if ((GeoPoint2D.Area(array) > 0d) != (l == 0)) {
                            Array.Reverse(array);
                        }
                        chainedLoops.Add(array);
                    }
                    // The polylines that succeeded replace the caller's loops, so the loops match
                    // the returned triangles.
                    if (TryCreate(chainedLoops, face.Surface, sampleAccuracy, out uv, out points, out indices)) {
                        loops.Clear();
                        loops.AddRange(chainedLoops);
                        return true;
                    }
                }
            } catch {
            }
            // Reached when all eight levels fail or something throws.
            uv = null;
            points = null;
            indices = null;
            return false;
        }

        /// <summary>
        /// Turns any exception from the geometry or triangulation into false with null outputs.
        /// </summary>
        internal static bool TryCreate(List<GeoPoint2D[]> loops, ISurface surface, double precision,
            out GeoPoint2D[] uv, out GeoPoint[] points, out int[] indices) {
            try {
                return TryCreateCore(loops, surface, precision, out uv, out points, out indices);
            } catch {
                uv = null;
                points = null;
                indices = null;
                return false;
            }
        }

        /// <summary>
        /// Expects loops[0] as the counterclockwise outline and loops[1] as a clockwise hole
        /// sharing vertices with it at two or more places.
        /// </summary>
        private static bool TryCreateCore(List<GeoPoint2D[]> loops, ISurface surface, double precision,
            out GeoPoint2D[] uv, out GeoPoint[] points, out int[] indices) {
            uv = null;
            points = null;
            indices = null;
            if (!(surface is PlaneSurface) || loops.Count != 2 || loops.Any(l => l.Length < 3)) {
                return false;
            }

            GeoPoint2D[] outer = loops[0];
            GeoPoint2D[] hole = loops[1];
            double outerArea = GeoPoint2D.Area(outer);
            double holeArea = GeoPoint2D.Area(hole);
            // The signed areas confirm both orientations. Their sum, the face area, must be
            // positive and is compared later with the cycle and triangle areas.
            if (outerArea <= 0d || holeArea >= 0d || outerArea + holeArea <= 0d) {
                return false;
            }

            BoundingRect bounds = new BoundingRect(outer);
            double tolerance = Math.Max(1e-12, Math.Max(bounds.Width, bounds.Height) * 1e-11);
            (long, long) Cell(GeoPoint2D p) => (
                (long)Math.Floor((p.x - bounds.Left) / tolerance),
                (long)Math.Floor((p.y - bounds.Bottom) / tolerance));

            // Cell hashes points into squares one tolerance wide. Points within tolerance differ
            // by at most one cell per axis, which is why the lookup below scans the 3x3
            // neighbourhood.
            var outerVertices = new Dictionary<(long, long), List<int>>();
            for (int i = 0; i < outer.Length; i++) {
                (long, long) cell = Cell(outer[i]);
                if (!outerVertices.TryGetValue(cell, out var vertexIndices)) {
                    outerVertices[cell] = vertexIndices = new List<int>();
                }
                vertexIndices.Add(i);
            }

            var joins = new List<(int Outer, int Hole)>();
            var joinedOuter = new HashSet<int>();
            for (int h = 0; h < hole.Length; h++) {
                (long, long) cell = Cell(hole[h]);
                int join = -1;
                for (long dx = -1; dx <= 1; dx++) {
                    for (long dy = -1; dy <= 1; dy++) {
                        if (!outerVertices.TryGetValue((cell.Item1 + dx, cell.Item2 + dy), out var candidates)) {
                            continue;
                        }
                        foreach (int oi in candidates) {
                            if ((outer[oi] | hole[h]) <= tolerance) {
                                // A hole vertex near two distinct outline vertices is ambiguous,
                                // so the whole attempt fails.
                                if (join >= 0 && join != oi) {
                                    return false;
                                }
                                join = oi;
                            }
                        }
                    }
                }
                if (join >= 0) {
                    // An outline vertex touched by two hole vertices would get two incoming links,
                    // so it fails too.
                    if (!joinedOuter.Add(join)) {
                        return false;
                    }
                    joins.Add((join, h));
                }
            }
            // One contact pinches the ring without separating it, leaving one cycle that passes
            // through the contact twice. At least two contacts are needed to get separate simple
            // pieces.
            if (joins.Count < 2) {
                return false;
            }

            GeoPoint2D[] vertices = outer.Concat(hole).ToArray();
            int outerCount = outer.Length;
            int vertexCount = vertices.Length;
            // next holds each vertex's successor: outline indices first, then hole indices, with
            // each ring initially closed on itself.
            int[] next = new int[vertexCount];
            for (int i = 0; i < outerCount; i++) {
                next[i] = (i + 1) % outerCount;
            }
            for (int i = 0; i < hole.Length; i++) {
                next[outerCount + i] = outerCount + (i + 1) % hole.Length;
            }
            // At a contact the two copies of the point swap their incoming links. With a
            // four-vertex outline and outline 2 joined to hole 0 (index 4 of three hole vertices),
            // next[1] becomes 4 and next[6] becomes 2. The walk then leaves the outline before
            // vertex 2 and returns there after circling the hole.
            foreach (var (Outer, Hole) in joins) {
                next[(Outer + outerCount - 1) % outerCount] = outerCount + Hole;
                next[outerCount + (Hole + hole.Length - 1) % hole.Length] = Outer;
            }

            bool[] visited = new bool[vertexCount];
            var outers = new List<GeoPoint2D[]>();
            double totalArea = 0d;
            for (int start = 0; start < vertexCount; start++) {
                if (visited[start]) {
                    continue;
                }
                var cycle = new List<GeoPoint2D>();
                int current = start;
                do {
                    // Reaching a visited vertex that is not the start means the links do not form
                    // disjoint cycles.
                    if (visited[current]) {
                        return false;
                    }
                    visited[current] = true;
                    cycle.Add(vertices[current]);
                    current = next[current];
                } while (current != start);
                if (cycle.Count < 3) {
                    return false;
                }
                GeoPoint2D[] mergedOuter = cycle.ToArray();
                double area = GeoPoint2D.Area(mergedOuter);
                // A cycle with area at most tolerance squared is a sliver or runs clockwise, and
                // neither can serve as an outline.
                if (area <= tolerance * tolerance) {
                    return false;
                }
                totalArea += area;
                outers.Add(mergedOuter);
            }

            double expectedArea = outerArea + holeArea;
            // The allowed error is relative to the area, but never less than moving every vertex
            // by tolerance along a span of the bounds' width plus height.
            double areaTolerance = Math.Max(expectedArea * 1e-9, tolerance * (bounds.Width + bounds.Height) * vertexCount);
            // k contacts must split the face into k pieces, and the pieces must sum to the outline
            // area minus the hole area.
            if (outers.Count != joins.Count || Math.Abs(totalArea - expectedArea) > areaTolerance) {
                return false;
            }

            var uvList = new List<GeoPoint2D>();
            var pointList = new List<GeoPoint>();
            var indexList = new List<int>();
            double triangulatedArea = 0d;
            foreach (GeoPoint2D[] mergedOuter in outers) {
                // Each connected component has no hole, so the existing planar
                // triangulator is valid for it.
                Triangulation triangulation = new Triangulation(new[] { mergedOuter }, surface,
                    precision, (Angle)0.17);
                if (triangulation.innerIntersection) {
                    return false;
                }
                triangulation.GetSimpleTriangles(out GeoPoint2D[] triangulationUv,
                    out GeoPoint[] triangulationPoints, out int[] triangulationIndices, true);
                if (triangulationIndices == null || triangulationIndices.Length == 0) {
                    return false;
                }
                // Signed triangle areas check the result: any clearly clockwise triangle fails,
                // and the total must match the face area below.
                for (int i = 0; i < triangulationIndices.Length; i += 3) {
                    GeoPoint2D a = triangulationUv[triangulationIndices[i]];
                    GeoPoint2D b = triangulationUv[triangulationIndices[i + 1]];
                    GeoPoint2D c = triangulationUv[triangulationIndices[i + 2]];
                    double area = ((b.x - a.x) * (c.y - a.y) - (b.y - a.y) * (c.x - a.x)) * 0.5;
                    if (area < -areaTolerance) {
                        return false;
                    }
                    triangulatedArea += area;
                }
                // The triangle indices are local to one piece, so they are shifted by the number
                // of vertices already collected.
                int offset = uvList.Count;
                indexList.AddRange(triangulationIndices.Select(i => i + offset));
                uvList.AddRange(triangulationUv);
                pointList.AddRange(triangulationPoints);
            }

            // NaN or infinite coordinates make the sum non-finite, which fails here.
            if (!double.IsFinite(triangulatedArea) || Math.Abs(triangulatedArea - expectedArea) > areaTolerance) {
                return false;
            }
            uv = uvList.ToArray();
            points = pointList.ToArray();
            indices = indexList.ToArray();
            return true;
        }
    }
}
