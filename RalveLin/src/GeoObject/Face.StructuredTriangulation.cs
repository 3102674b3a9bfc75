/*
 * Builds a structured rectangular-grid triangulation of a face over its parameter extent, welds
 * mesh border vertices onto the face's 3D edge curves, and prepares, captures and restores the
 * face's shaded display data. TryBuildStructuredTriangulation samples the surface on a u/v grid
 * taken from a single boundary polyline and refines it by midpoint insertion until edge deflection
 * and normal agreement pass. It asks TryGetTriangulationBoundaryPoint for every grid perimeter
 * node, and that method uses TryLocateTriangulationSplinePoint and the cached curve extents to map
 * a (u,v) point onto the nearest boundary edge. WeldTriangulationBoundaryPoints reuses the same
 * lookup for any triangle mesh, finding its border vertices from edges used by only one triangle.
 * The display methods work on the triangulation arrays under lockTriangulationData.
 */
namespace RalveLin.GeoObject {
    public partial class Face : IGeoObjectImpl, System.Runtime.Serialization.ISerializable, RalveLin.Attribute.IColorDef, RalveLin.Attribute.ITransparency, IGetSubShapes, System.Runtime.Serialization.IDeserializationCallback, IJsonSerialize, IJsonSerializeDone, IExportStep {
        /// <summary>
        /// Returns true only with a complete grid mesh; false means the caller needs another
        /// meshing path, and the reason can be traced. Grid points are stored row by row, with
        /// index = vi * uCount + ui. Each refinement pass rebuilds all points and triangles from
        /// the current coordinate lists.
        /// </summary>
        private static bool TryBuildStructuredTriangulation(
            System.Collections.Generic.List<GeoPoint2D[]> polylines,
            RalveLin.Shapes.SimpleShape area,
            BoundingRect extent,
            ISurface surface,
            Face face,
            Edge[] boundaryEdges,
            RalveLin.Curve2D.ICurve2D[] boundaryCurves,
            double precision,
            out GeoPoint2D[] uvPoints,
            out GeoPoint[] points,
            out int[] indices) {
            // Cleared first so that early failures return nulls. A failure during a refinement
            // pass leaves uvPoints and points holding that pass's grid, while indices stays null.
            uvPoints = null;
            points = null;
            indices = null;
            // The grid is only possible for a face bounded by one closed loop, so more than one
            // polyline (for example a face with holes) is rejected at once.
            if (polylines == null || polylines.Count != 1 || polylines[0].Length < 4 || area == null || surface == null || extent.IsEmpty()) {
                return TraceStructuredTriangulationFailure("invalid input");
            }
            if (!(surface is IStructuredTriangulationSurface structuredSurface)) {
                return TraceStructuredTriangulationFailure("surface has no structured evaluator");
            }
            // All point, normal and deflection queries in the refinement loop go through this one
            // evaluator.
            IStructuredTriangulationEvaluator evaluator = structuredSurface.CreateStructuredTriangulationEvaluator();
            if (evaluator == null) {
                return TraceStructuredTriangulationFailure("structured evaluator creation failed");
            }
            // The floor keeps the tolerance above the numeric noise level when the extent is tiny.
            double sampleTolerance = System.Math.Max(
                System.Math.Max(extent.Width, extent.Height) * 1e-10,
                Precision.eps * 100.0);
            // For an extent of 10 by 2, max(10, 2) * 1e-5 gives 1e-4, so polyline points within
            // 1e-4 of an extent side count as lying on it, and coordinates closer than 1e-4 are
            // merged.
            double boundaryTolerance = System.Math.Max(
                sampleTolerance,
            System.Math.Max(extent.Width, extent.Height) * 1e-5);
            BoundingRect[] boundaryCurveExtents = GetTriangulationBoundaryCurveExtents(boundaryCurves);
            System.Collections.Generic.List<double> uValues = new System.Collections.Generic.List<double>();
            System.Collections.Generic.List<double> vValues = new System.Collections.Generic.List<double>();
            // Every polyline point must lie on the extent rectangle, which means the face is
            // exactly its parameter rectangle. Points on the bottom or top side give u grid lines,
            // and points on the left or right side give v grid lines. A corner point gives both.
            foreach (GeoPoint2D uv in polylines[0]) {
                bool onHorizontalBoundary =
                    System.Math.Abs(uv.y - extent.Bottom) <= boundaryTolerance
                    || System.Math.Abs(uv.y - extent.Top) <= boundaryTolerance;
                bool onVerticalBoundary =
                    System.Math.Abs(uv.x - extent.Left) <= boundaryTolerance
                    || System.Math.Abs(uv.x - extent.Right) <= boundaryTolerance;
                // A point inside the rectangle means the outline is not the rectangle, and the
                // grid would not match the face.
                if (!onHorizontalBoundary && !onVerticalBoundary) {
                    return TraceStructuredTriangulationFailure("boundary point is not on extent");
                }
                if (onHorizontalBoundary) {
                    uValues.Add(uv.x);
                }
                if (onVerticalBoundary) {
                    vValues.Add(uv.y);
                }
            }
            // Polyline points on opposite sides usually repeat the same coordinate, so merging
            // within boundaryTolerance leaves one grid line per distinct value.
            double[] uCoordinates = UniqueSortedCoordinates(uValues, boundaryTolerance);
            double[] vCoordinates = UniqueSortedCoordinates(vValues, boundaryTolerance);
            // Three values give at least two intervals in each direction. The four-point polyline
            // minimum above is not enough on its own, because a bare rectangle yields only two
            // values per direction.
            if (uCoordinates.Length < 3 || vCoordinates.Length < 3) {
                return TraceStructuredTriangulationFailure("insufficient samples u=" + uCoordinates.Length.ToString() + " v=" + vCoordinates.Length.ToString());
            }
            // The smallest and largest samples must reach the extent sides, or the grid would not
            // cover the whole face.
            if (System.Math.Abs(uCoordinates[0] - extent.Left) > boundaryTolerance
                || System.Math.Abs(uCoordinates[uCoordinates.Length - 1] - extent.Right) > boundaryTolerance
                || System.Math.Abs(vCoordinates[0] - extent.Bottom) > boundaryTolerance
                || System.Math.Abs(vCoordinates[vCoordinates.Length - 1] - extent.Top) > boundaryTolerance) {
                return TraceStructuredTriangulationFailure("sample extent mismatch");
            }
            // Snapping the end lines to the exact extent values keeps corner and perimeter nodes
            // exactly on the face border.
            uCoordinates[0] = extent.Left;
            uCoordinates[uCoordinates.Length - 1] = extent.Right;
            vCoordinates[0] = extent.Bottom;
            vCoordinates[vCoordinates.Length - 1] = extent.Top;
            // The tiny relative and absolute slack lets a deflection that equals precision, up to
            // rounding, still pass.
            double positionTolerance = precision * 1.0000000001 + Precision.eps * 10.0;
            // Counts consecutive passes on a RollingBallFilletSurface where refinement was asked
            // for only by normal agreement, with every deflection already within tolerance.
            int rollingNormalRefinementPasses = 0;
            // At most 12 passes. Each pass can at most double the number of intervals in each
            // direction.
            for (int refinementPass = 0; refinementPass < 12; refinementPass++) {
                int uCount = uCoordinates.Length;
                int vCount = vCoordinates.Length;
                // Checked in long before the arrays are allocated, so a large grid fails cleanly
                // instead of overflowing the int product.
                if ((long)uCount * (long)vCount > 500000L) {
                    return TraceStructuredTriangulationFailure("structured grid exceeds 500000 points");
                }

                uvPoints = new GeoPoint2D[uCount * vCount];
                points = new GeoPoint[uvPoints.Length];
                for (int vi = 0; vi < vCount; vi++) {
                    for (int ui = 0; ui < uCount; ui++) {
                        int index = vi * uCount + ui;
                        uvPoints[index] = new GeoPoint2D(uCoordinates[ui], vCoordinates[vi]);
                        points[index] = evaluator.PointAt(uvPoints[index]);
                        // Perimeter nodes take their 3D position from the face's edge curves when
                        // one is found. This keeps the mesh border on the edges shared with
                        // neighbouring faces instead of on the evaluated surface point.
                        if (ui == 0 || ui == uCount - 1 || vi == 0 || vi == vCount - 1) {
                            if (TryGetTriangulationBoundaryPoint(
                                face,
                                boundaryEdges,
                                boundaryCurves,
                                boundaryCurveExtents,
                                uvPoints[index],
                                boundaryTolerance,
                                out GeoPoint boundaryPoint)) {
                                points[index] = boundaryPoint;
                            }
                        }
                    }
                }

                // The split flags belong to intervals of the coordinate lists, not to single
                // cells. A flagged interval gets a midpoint across the whole grid in the next
                // pass.
                bool[] splitU = new bool[uCount - 1];
                bool[] splitV = new bool[vCount - 1];
                bool needsRefinement = false;
                double maxDeflection = 0.0;
                // Only interior rows are checked here. Bottom and top rows lie on the face border,
                // where the nodes are snapped to edge curves.
                for (int vi = 1; vi < vCount - 1; vi++) {
                    for (int ui = 0; ui < uCount - 1; ui++) {
                        int left = vi * uCount + ui;
                        int right = left + 1;
                        double deflection = evaluator.MaxDist(
                            uvPoints[vi * uCount + ui],
                            points[left],
                            uvPoints[vi * uCount + ui + 1],
                            points[right],
                            out _);
                        if (!double.IsFinite(deflection)) {
                            return TraceStructuredTriangulationFailure("non-finite horizontal edge deflection");
                        }
                        maxDeflection = System.Math.Max(maxDeflection, deflection);
                        // A segment whose deflection from the surface exceeds the tolerance flags
                        // its u interval for splitting.
                        if (deflection > positionTolerance) {
                            splitU[ui] = true;
                            needsRefinement = true;
                        }
                    }
                }

                // Same check for vertical segments of the interior columns, flagging v intervals.
                for (int ui = 1; ui < uCount - 1; ui++) {
                    for (int vi = 0; vi < vCount - 1; vi++) {
                        int bottom = vi * uCount + ui;
                        int top = (vi + 1) * uCount + ui;
                        double deflection = evaluator.MaxDist(
                            uvPoints[vi * uCount + ui],
                            points[bottom],
                            uvPoints[(vi + 1) * uCount + ui],
                            points[top],
                            out _);
                        if (!double.IsFinite(deflection)) {
                            return TraceStructuredTriangulationFailure("non-finite vertical edge deflection");
                        }
                        maxDeflection = System.Math.Max(maxDeflection, deflection);
                        if (deflection > positionTolerance) {
                            splitV[vi] = true;
                            needsRefinement = true;
                        }
                    }
                }

                // Rebuilt on every pass. The indices of a pass that still needs refinement are
                // thrown away.
                System.Collections.Generic.List<int> triangleIndices =
                    new System.Collections.Generic.List<int>((uCount - 1) * (vCount - 1) * 6);
                for (int vi = 0; vi < vCount - 1; vi++) {
                    for (int ui = 0; ui < uCount - 1; ui++) {
                        GeoPoint2D cellCenter = new GeoPoint2D(
                            (uCoordinates[ui] + uCoordinates[ui + 1]) * 0.5,
                            (vCoordinates[vi] + vCoordinates[vi + 1]) * 0.5);
                        // The whole rectangle must belong to the face. A cell centre outside the
                        // area aborts, because the grid cannot cut out parts of the face.
                        if (!area.Contains(cellCenter, withBorder: true)) {
                            return TraceStructuredTriangulationFailure("cell center outside area: " + cellCenter.ToString());
                        }
                        int vertex00 = vi * uCount + ui;
                        int vertex10 = vertex00 + 1;
                        int vertex01 = vertex00 + uCount;
                        int vertex11 = vertex01 + 1;
                        // Both diagonals are measured up front. The degenerate branch and the
                        // general branch both use them.
                        double diag00_11 = evaluator.MaxDist(
                            uvPoints[vertex00], points[vertex00], uvPoints[vertex11], points[vertex11], out _);
                        double diag10_01 = evaluator.MaxDist(
                            uvPoints[vertex10], points[vertex10], uvPoints[vertex01], points[vertex01], out _);
                        if (!double.IsFinite(diag00_11) || !double.IsFinite(diag10_01)) {
                            return TraceStructuredTriangulationFailure("non-finite diagonal edge deflection");
                        }

                        // The longest 3D side of the cell sets the scale for deciding that a side
                        // has collapsed to a point.
                        double cellScale = System.Math.Max(
                            System.Math.Max(points[vertex00] | points[vertex10], points[vertex01] | points[vertex11]),
                            System.Math.Max(points[vertex00] | points[vertex01], points[vertex10] | points[vertex11]));
                        // The absolute floor of 1e-10 applies when all sides are very short.
                        double degenerateDistance = System.Math.Max(1e-10, cellScale * 1e-10);
                        // Flags mark which side collapsed in 3D: z00Null the bottom (00-10),
                        // z11Null the top (01-11), z10Null the left (00-01) and z01Null the right
                        // (10-11). A collapsed side happens, for example, where a surface pinches
                        // to a pole.
                        bool z00Null = (points[vertex00] | points[vertex10]) <= degenerateDistance;
                        bool z11Null = (points[vertex01] | points[vertex11]) <= degenerateDistance;
                        bool z10Null = (points[vertex00] | points[vertex01]) <= degenerateDistance;
                        bool z01Null = (points[vertex10] | points[vertex11]) <= degenerateDistance;
                        int nullVertexPairs = (z00Null ? 1 : 0) + (z11Null ? 1 : 0) + (z10Null ? 1 : 0) + (z01Null ? 1 : 0);
                        // With exactly one collapsed side, the cell is really a triangle and gets
                        // one triangle made of three distinct vertices. With none or several
                        // collapsed sides, the general two-triangle choice below handles it.
                        if (nullVertexPairs == 1) {
                            int previous, diagonalTop, diagonalRight;
                            GeoPoint2D referenceA;
                            GeoPoint2D referenceB;
                            // Bottom collapsed (00 equals 10): emit 00, 11, 01 and skip vertex 10.
                            // Each branch samples normals at the centroids of the cell's two
                            // triangles for the matching diagonal.
                            if (z00Null) {
                                previous = vertex00;
                                diagonalTop = vertex11;
                                diagonalRight = vertex01;
                                referenceA = StructuredTriangleCenter(uvPoints[vertex00], uvPoints[vertex10], uvPoints[vertex11]);
                                referenceB = StructuredTriangleCenter(uvPoints[vertex00], uvPoints[vertex11], uvPoints[vertex01]);
                            } else if (z11Null) {
                                previous = vertex00;
                                diagonalTop = vertex10;
                                diagonalRight = vertex11;
                                referenceA = StructuredTriangleCenter(uvPoints[vertex00], uvPoints[vertex10], uvPoints[vertex11]);
                                referenceB = StructuredTriangleCenter(uvPoints[vertex00], uvPoints[vertex11], uvPoints[vertex01]);
                            } else if (z10Null) {
                                previous = vertex00;
                                diagonalTop = vertex10;
                                diagonalRight = vertex11;
                                referenceA = StructuredTriangleCenter(uvPoints[vertex00], uvPoints[vertex10], uvPoints[vertex11]);
                                referenceB = StructuredTriangleCenter(uvPoints[vertex00], uvPoints[vertex11], uvPoints[vertex01]);
                            } else {
                                previous = vertex00;
                                diagonalTop = vertex10;
                                diagonalRight = vertex01;
                                referenceA = StructuredTriangleCenter(uvPoints[vertex00], uvPoints[vertex10], uvPoints[vertex01]);
                                referenceB = StructuredTriangleCenter(uvPoints[vertex10], uvPoints[vertex11], uvPoints[vertex01]);
                            }

                            // The single triangle is tested against the surface normal at two
                            // places in the cell, and the worse result counts.
                            double agreement =
                                System.Math.Min(
                                    StructuredTriangleNormalAgreementAt(evaluator, points[previous], points[diagonalTop], points[diagonalRight], referenceA),
                                    StructuredTriangleNormalAgreementAt(evaluator, points[previous], points[diagonalTop], points[diagonalRight], referenceB));
                            double pairDeflection = System.Math.Max(diag00_11, diag10_01);
                            maxDeflection = System.Math.Max(maxDeflection, pairDeflection);
                            // An agreement below 0.1 means the triangle is nearly perpendicular to
                            // the surface, or flipped against the surface normal. Like excess
                            // deflection, this splits the cell in both directions.
                            if (pairDeflection > positionTolerance || agreement < 0.1) {
                                splitU[ui] = true;
                                splitV[vi] = true;
                                needsRefinement = true;
                            } else {
                                triangleIndices.Add(previous);
                                triangleIndices.Add(diagonalTop);
                                triangleIndices.Add(diagonalRight);
                            }
                            continue;
                        }

                        // Agreement for splitting along the 00-11 diagonal: the smaller of the
                        // cosines for triangles 00-10-11 and 00-11-01.
                        double agreement00_11 = System.Math.Min(
                            StructuredTriangleNormalAgreement(
                                evaluator,
                                uvPoints[vertex00], points[vertex00],
                                uvPoints[vertex10], points[vertex10],
                                uvPoints[vertex11], points[vertex11]),
                            StructuredTriangleNormalAgreement(
                                evaluator,
                                uvPoints[vertex00], points[vertex00],
                                uvPoints[vertex11], points[vertex11],
                                uvPoints[vertex01], points[vertex01]));
                        // Agreement for the other split, triangles 00-10-01 and 10-11-01. Both
                        // splits keep the counter-clockwise order in (u,v).
                        double agreement10_01 = System.Math.Min(
                            StructuredTriangleNormalAgreement(
                                evaluator,
                                uvPoints[vertex00], points[vertex00],
                                uvPoints[vertex10], points[vertex10],
                                uvPoints[vertex01], points[vertex01]),
                            StructuredTriangleNormalAgreement(
                                evaluator,
                                uvPoints[vertex10], points[vertex10],
                                uvPoints[vertex11], points[vertex11],
                                uvPoints[vertex01], points[vertex01]));
                        // A diagonal can be used only if it stays within tolerance and both of its
                        // triangles agree with the surface normal by at least 0.1.
                        bool use00_11 = diag00_11 <= positionTolerance && agreement00_11 >= 0.1;
                        bool use10_01 = diag10_01 <= positionTolerance && agreement10_01 >= 0.1;
                        // 00-11 wins if it alone is usable, or has clearly better agreement. When
                        // agreement ties within 1e-12, the smaller deflection decides. Example:
                        // agreements 0.9 and 0.9 with deflections 1e-4 and 2e-4 pick 00-11.
                        bool use00To11 = use00_11 && (
                            !use10_01
                            || agreement00_11 > agreement10_01 + 1e-12
                            || (System.Math.Abs(agreement00_11 - agreement10_01) <= 1e-12 && diag00_11 <= diag10_01));
                        // When neither diagonal is usable, the 10-01 deflection is the value
                        // recorded in maxDeflection.
                        double chosenDeflection = use00To11 ? diag00_11 : diag10_01;
                        maxDeflection = System.Math.Max(maxDeflection, chosenDeflection);
                        // No acceptable split exists, so the cell is split in both u and v.
                        if (!use00_11 && !use10_01) {
                            splitU[ui] = true;
                            splitV[vi] = true;
                            needsRefinement = true;
                        } else if (use00To11) {
                            triangleIndices.Add(vertex00); triangleIndices.Add(vertex10); triangleIndices.Add(vertex11);
                            triangleIndices.Add(vertex00); triangleIndices.Add(vertex11); triangleIndices.Add(vertex01);
                        } else {
                            triangleIndices.Add(vertex00); triangleIndices.Add(vertex10); triangleIndices.Add(vertex01);
                            triangleIndices.Add(vertex10); triangleIndices.Add(vertex11); triangleIndices.Add(vertex01);
                        }
                    }
                }

                // Only a pass without any split request reaches the result below.
                if (needsRefinement) {
                    // On a RollingBallFilletSurface, two passes in a row that refine only for
                    // normal agreement end the build. Denser grids would not fix the normals
                    // there.
                    if (surface is RollingBallFilletSurface && maxDeflection <= positionTolerance) {
                        rollingNormalRefinementPasses++;
                        if (rollingNormalRefinementPasses >= 2) {
                            return TraceStructuredTriangulationFailure("persistent rolling patch normal refinement; use adaptive mesh");
                        }
                    } else {
                        rollingNormalRefinementPasses = 0;
                    }
                    // The 12th pass may not refine further, so it fails instead of inserting
                    // midpoints.
                    if (refinementPass == 11) {
                        return TraceStructuredTriangulationFailure("structured grid did not meet precision after " + 12.ToString() + " passes");
                    }
                    // Flagged intervals get midpoints. The next pass evaluates the enlarged grid
                    // from scratch.
                    uCoordinates = InsertStructuredMidpoints(uCoordinates, splitU);
                    vCoordinates = InsertStructuredMidpoints(vCoordinates, splitV);
                    TraceStructuredTriangulationRefinement(
                        refinementPass + 1, uCoordinates.Length, vCoordinates.Length, maxDeflection, precision);
                    continue;
                }

                // Reached only when every cell got triangles within tolerance on this pass.
                indices = triangleIndices.ToArray();
                TraceStructuredTriangulationResult(
                    uCount, vCount, uvPoints.Length, indices.Length / 3, maxDeflection, precision);
                return true;
            }
            // Every pass either returns or continues, and pass 11 never continues, so the loop
            // cannot run out with the current bounds.
            return TraceStructuredTriangulationFailure("unexpected refinement exit");
        }

        /// <summary>
        /// Moves the 3D positions of the mesh's border vertices onto the face's edge curves and
        /// leaves interior vertices alone. points is changed in place, and a vertex whose boundary
        /// lookup fails keeps its old position.
        /// </summary>
        private static void WeldTriangulationBoundaryPoints(
            Face face,
            Edge[] outlineEdges,
            RalveLin.Curve2D.ICurve2D[] outlineCurves,
            Edge[][] holeEdges,
            System.Collections.Generic.IEnumerable<GeoPoint2D[]> boundaryPolylines,
            GeoPoint2D[] uvPoints,
            GeoPoint[] points,
            int[] triangleIndices,
            BoundingRect extent) {
            // uvPoints and points must be parallel arrays, because a vertex's uv entry is used to
            // find its 3D replacement.
            if (face == null || uvPoints == null || points == null || uvPoints.Length != points.Length || extent.IsEmpty()) {
                return;
            }

            // A coarser tolerance than the structured build's sample tolerance. It serves both the
            // uv coincidence test and the edge lookup.
            double parameterTolerance = System.Math.Max(
                System.Math.Max(extent.Width, extent.Height) * 1e-8,
                Precision.eps * 1000.0);
            System.Collections.Generic.List<Edge> boundaryEdgeList = new();
            System.Collections.Generic.List<RalveLin.Curve2D.ICurve2D> boundaryCurveList = new();
            // Outline curves are used only if they pair one-to-one with the outline edges.
            // Otherwise the outline is left out of the first lookup set.
            if (outlineEdges != null && outlineCurves != null && outlineEdges.Length == outlineCurves.Length) {
                boundaryEdgeList.AddRange(outlineEdges);
                boundaryCurveList.AddRange(outlineCurves);
            }
            if (holeEdges != null) {
                foreach (Edge[] hole in holeEdges) {
                    if (hole == null || hole.Length == 0) {
                        continue;
                    }
                    RalveLin.Curve2D.ICurve2D[] holeCurves = new RalveLin.Curve2D.ICurve2D[hole.Length];
                    for (int i = 0; i < hole.Length; i++) {
                        // Hole curves are computed here, and edgeList and curveList stay parallel,
                        // with null curves where an edge is null.
                        RalveLin.Curve2D.ICurve2D curve = hole[i]?.Curve2D(face, holeCurves);
                        holeCurves[i] = curve;
                        boundaryEdgeList.Add(hole[i]);
                        boundaryCurveList.Add(curve);
                    }
                }
            }
            Edge[] allEdges = boundaryEdgeList.ToArray();
            RalveLin.Curve2D.ICurve2D[] allCurves = boundaryCurveList.ToArray();
            BoundingRect[] allCurveExtents = GetTriangulationBoundaryCurveExtents(allCurves);
            RalveLin.Curve2D.ICurve2D[] directCurves = new RalveLin.Curve2D.ICurve2D[allEdges.Length];
            for (int i = 0; i < allEdges.Length; i++) {
                try {
                    directCurves[i] = allEdges[i]?.Curve2D(face);
                }
                catch {
                    directCurves[i] = null;
                }
            }
            BoundingRect[] directCurveExtents = GetTriangulationBoundaryCurveExtents(directCurves);
            // The face's full edge list is the second lookup set, used when the outline and hole
            // lists find no edge. Curves that throw become null and are skipped.
            Edge[] topologyEdges = face.AllEdges;
            RalveLin.Curve2D.ICurve2D[] topologyCurves = new RalveLin.Curve2D.ICurve2D[topologyEdges.Length];
            for (int i = 0; i < topologyEdges.Length; i++) {
                try {
                    topologyCurves[i] = topologyEdges[i]?.Curve2D(face);
                }
                catch {
                    topologyCurves[i] = null;
                }
            }
            BoundingRect[] topologyCurveExtents = GetTriangulationBoundaryCurveExtents(topologyCurves);
            // Shared by every lookup in this call, so each 3D curve's length estimate is computed
            // at most once per call, apart from the upgrade to the true length.
            System.Collections.Generic.Dictionary<ICurve, double> boundaryLengthCache = new();

            // Two vertices coincide if they are within parameterTolerance in (u,v) or within a
            // much smaller distance in 3D.
            bool SamePoint(int a, int b) {
                return a >= 0
                    && b >= 0
                    && a < uvPoints.Length
                    && b < uvPoints.Length
                    && ((uvPoints[a] | uvPoints[b]) <= parameterTolerance
                        || ((points[a] | points[b]) <= System.Math.Max(Precision.eps * 100.0, parameterTolerance * 0.001)));
            }

            if (triangleIndices == null || triangleIndices.Length < 3) {
                return;
            }
            System.Collections.Generic.Dictionary<long, int> meshEdgeUse = new();
            // Builds an order-independent key with the lower index in the high 32 bits. For
            // example, (5, 2) and (2, 5) both give (2 << 32) | 5.
            long EdgeKey(int a, int b) {
                int low = System.Math.Min(a, b);
                int high = System.Math.Max(a, b);
                return ((long)low << 32) | (uint)high;
            }
            // An edge between coincident points is not counted, so a collapsed side never makes
            // its ends look like border points.
            void CountMeshEdge(int a, int b) {
                if (a < 0 || b < 0 || a >= uvPoints.Length || b >= uvPoints.Length || SamePoint(a, b)) {
                    return;
                }
                long key = EdgeKey(a, b);
                meshEdgeUse.TryGetValue(key, out int oldCount);
                meshEdgeUse[key] = oldCount + 1;
            }
            // Any incomplete triple at the end of the index array is ignored.
            for (int tri = 0; tri + 2 < triangleIndices.Length; tri += 3) {
                int a = triangleIndices[tri];
                int b = triangleIndices[tri + 1];
                int c = triangleIndices[tri + 2];
                CountMeshEdge(a, b);
                CountMeshEdge(b, c);
                CountMeshEdge(c, a);
            }
            System.Collections.Generic.HashSet<int> boundaryPointIndices = new();
            // An edge used by exactly one triangle lies on the mesh border, so both of its end
            // points are border vertices. Edges shared by two triangles are interior.
            foreach (var pair in meshEdgeUse) {
                if (pair.Value == 1) {
                    boundaryPointIndices.Add((int)(pair.Key >> 32));
                    boundaryPointIndices.Add((int)(pair.Key & 0xffffffffu));
                }
            }

            // Tries the outline and hole edges first, then all edges of the face. Both attempts
            // share the length cache.
            bool TryGetActualSharedBoundaryPoint(int pointIndex, out GeoPoint actualPoint) {
                actualPoint = GeoPoint.Origin;
                if (pointIndex < 0 || pointIndex >= uvPoints.Length) {
                    return false;
                }
                if (TryGetTriangulationBoundaryPoint(
                    face,
                    allEdges,
                    allCurves,
                    allCurveExtents,
                    uvPoints[pointIndex],
                    parameterTolerance,
                    out actualPoint,
                    boundaryLengthCache)) {
                    return true;
                }
                return TryGetTriangulationBoundaryPoint(
                    face,
                    topologyEdges,
                    topologyCurves,
                    topologyCurveExtents,
                    uvPoints[pointIndex],
                    parameterTolerance,
                    out actualPoint,
                    boundaryLengthCache);
            }

            foreach (int pointIndex in boundaryPointIndices) {
                if (TryGetActualSharedBoundaryPoint(pointIndex, out GeoPoint actualPoint)) {
                    points[pointIndex] = actualPoint;
                }
            }
        }

        /// <summary>
        /// Finds the curve parameter in 0..1 of a point lying on a BSpline2D or plane-projected
        /// curve by Newton iteration. It returns false so that the caller falls back to PositionOf
        /// whenever the iteration is not clearly convergent.
        /// </summary>
        private static bool TryLocateTriangulationSplinePoint(
            RalveLin.Curve2D.ICurve2D curve,
            GeoPoint2D point,
            out double parameter) {
            parameter = double.NaN;
            if (curve is not RalveLin.Curve2D.BSpline2D && !GeneralCurve.IsPlaneProjectedCurve(curve)) {
                return false;
            }

            GeoPoint2D start = curve.StartPoint;
            GeoPoint2D end = curve.EndPoint;
            GeoVector2D span = end - start;
            double spanLength2 = span * span;
            // A closed or nearly degenerate curve has no usable chord for the starting guess.
            if (!double.IsFinite(spanLength2) || spanLength2 <= 1e-24) {
                return false;
            }

            // The starting guess projects the point onto the start-to-end chord. For a chord from
            // (0,0) to (4,0) and the point (1,0.5), the guess is (1*4)/16 = 0.25.
            double candidate = System.Math.Clamp((point - start) * span / spanLength2, 0.0, 1.0);
            // The residual tolerance scales with chord length when the chord is longer than 1. For
            // the chord of length 4 above, it is 4e-11.
            double tolerance = 1e-11 * System.Math.Max(1.0, System.Math.Sqrt(spanLength2));
            for (int iteration = 0; iteration < 12; iteration++) {
                GeoVector2D residual = curve.PointAt(candidate) - point;
                if (residual.Length <= tolerance) {
                    parameter = candidate;
                    return true;
                }
                GeoVector2D derivative = curve.DirectionAt(candidate);
                double derivative2 = derivative * derivative;
                if (!double.IsFinite(derivative2) || derivative2 <= 1e-24) {
                    return false;
                }
                // A Newton step on the squared distance: move against the residual's component
                // along the tangent, divided by the tangent's squared length.
                double next = candidate - (residual * derivative / derivative2);
                // A step that leaves the curve's parameter range, beyond a 1e-10 slack, counts as
                // failure instead of being clamped and continued.
                if (!double.IsFinite(next) || next < -1e-10 || next > 1.0 + 1e-10) {
                    return false;
                }
                next = System.Math.Clamp(next, 0.0, 1.0);
                // If clamping pins the parameter where it already was, the iteration has stalled,
                // for example at a curve end with the residual still too large.
                if (next == candidate) {
                    return false;
                }
                candidate = next;
            }
            return false;
        }

        /// <summary>
        /// Maps a (u,v) point to a 3D point on the boundary edge whose 2D curve passes closest to
        /// it, within 4 * tolerance. It returns false if no edge qualifies. The three arrays must
        /// be parallel. A curve that throws at any step only drops that edge from consideration.
        /// </summary>
        private static bool TryGetTriangulationBoundaryPoint(
            Face face,
            Edge[] boundaryEdges,
            RalveLin.Curve2D.ICurve2D[] boundaryCurves,
            BoundingRect[] boundaryCurveExtents,
            GeoPoint2D uv,
            double tolerance,
            out GeoPoint point,
            System.Collections.Generic.Dictionary<ICurve, double> boundaryLengthCache = null) {
            point = GeoPoint.Origin;
            if (face == null
                || boundaryEdges == null
                || boundaryCurves == null
                || boundaryCurveExtents == null
                || boundaryEdges.Length != boundaryCurves.Length
                || boundaryEdges.Length != boundaryCurveExtents.Length) {
                return false;
            }
            double bestDistance = double.MaxValue;
            GeoPoint bestPoint = GeoPoint.Origin;
            // The uv search tolerance is four times the caller's tolerance, with an absolute
            // floor.
            double uvTolerance = System.Math.Max(tolerance * 4.0, Precision.eps * 1000.0);
            for (int i = 0; i < boundaryEdges.Length; i++) {
                Edge edge = boundaryEdges[i];
                RalveLin.Curve2D.ICurve2D curve2d = boundaryCurves[i];
                if (edge == null || curve2d == null) {
                    continue;
                }
                BoundingRect curveExtent = boundaryCurveExtents[i];
                // An empty extent, for example from a curve whose extent could not be computed,
                // disables this quick reject instead of excluding the curve.
                if (!curveExtent.IsEmpty()
                    && (uv.x < curveExtent.Left - uvTolerance
                        || uv.x > curveExtent.Right + uvTolerance
                        || uv.y < curveExtent.Bottom - uvTolerance
                        || uv.y > curveExtent.Top + uvTolerance)) {
                    continue;
                }
                double parameter;
                bool locatedSplinePoint = false;
                // The spline Newton search comes first. If it fails or throws, PositionOf is used.
                try {
                    locatedSplinePoint = TryLocateTriangulationSplinePoint(curve2d, uv, out parameter);
                }
                catch {
                    parameter = double.NaN;
                }
                try {
                    if (!locatedSplinePoint) {
                        parameter = curve2d.PositionOf(uv);
                    }
                }
                catch {
                    continue;
                }
                // The parameter must be inside 0..1 within 1e-8, and is then clamped. A point
                // beyond an edge's ends belongs to a neighbouring edge.
                if (!double.IsFinite(parameter) || parameter < -1e-8 || parameter > 1.0 + 1e-8) {
                    continue;
                }
                parameter = System.Math.Max(0.0, System.Math.Min(1.0, parameter));
                GeoPoint2D selectedUv;
                double uvError;
                try {
                    selectedUv = curve2d.PointAt(parameter);
                    uvError = selectedUv | uv;
                }
                catch {
                    continue;
                }
                // Each accepted edge must beat the best uv distance so far, so the edge passing
                // nearest the point wins.
                if (uvError > uvTolerance || uvError >= bestDistance) {
                    continue;
                }
                GeoPoint candidate;
                // The 3D point is taken from the edge's 3D curve, so the result matches the edge
                // and not just the surface. The surface point at the same uv is used only to check
                // that the two parametrisations agree.
                if (edge.Curve3D != null) {
                    double curveLength = 1.0;
                    double distanceTolerance;
                    GeoPoint surfacePoint;
                    try {
                        GeoPoint2D selected2D = curve2d.PointAt(parameter);
                        surfacePoint = face.Surface.PointAt(selected2D);
                        candidate = edge.Curve3D.PointAt(parameter);
                        distanceTolerance = System.Math.Max(Precision.eps * 1000.0, 1e-7);
                        // The 3D curve at the 2D parameter is accepted directly if it lands on the
                        // surface point. Otherwise the reversed parameter is tried, for an edge
                        // whose 3D curve runs opposite to its 2D curve.
                        bool needsParameter = (candidate | surfacePoint) > distanceTolerance;
                        if (needsParameter) {
                            GeoPoint reversedCandidate = edge.Curve3D.PointAt(1.0 - parameter);
                            if ((reversedCandidate | surfacePoint) <= distanceTolerance) {
                                candidate = reversedCandidate;
                                needsParameter = false;
                            }
                        }
                        // For a SurfaceCurve, the point is projected from the nearer of parameter
                        // or 1 - parameter using TryPositionOfNear. The result is kept only if it
                        // is within the tolerance.
                        if (needsParameter && edge.Curve3D is RalveLin.GeoObject.SurfaceCurve surfaceCurve) {
                            double roughParameter = parameter;
                            if ((surfaceCurve.PointAt(1.0 - roughParameter) | surfacePoint)
                                < (candidate | surfacePoint)) {
                                roughParameter = 1.0 - roughParameter;
                            }
                            if (surfaceCurve.TryPositionOfNear(surfacePoint, roughParameter, distanceTolerance, out double exactParameter)
                                && exactParameter >= 0.0
                                && exactParameter <= 1.0) {
                                GeoPoint exactCandidate = surfaceCurve.PointAt(exactParameter);
                                if ((exactCandidate | surfacePoint) <= distanceTolerance) {
                                    candidate = exactCandidate;
                                    needsParameter = false;
                                }
                            }
                        }
                        // A chord-length estimate of the curve, read from the cache or stored in
                        // it, scales the looser tolerances below. A closed curve has a zero chord,
                        // so the estimate falls to Precision.eps.
                        if (needsParameter) {
                            if (!(boundaryLengthCache != null
                                && boundaryLengthCache.TryGetValue(edge.Curve3D, out curveLength))) {
                                curveLength = System.Math.Max(
                                    edge.Curve3D.StartPoint | edge.Curve3D.EndPoint,
                                    Precision.eps);
                                if (boundaryLengthCache != null) {
                                    boundaryLengthCache[edge.Curve3D] = curveLength;
                                }
                            }
                        }
                    }
                    catch {
                        continue;
                    }
                    // curveLength stays 1.0 when no estimate was needed, which gives max(eps*1000,
                    // 1e-7). For a chord of 100, the tolerance is 1e-5.
                    distanceTolerance = System.Math.Max(Precision.eps * 1000.0, System.Math.Max(1e-7, curveLength * 1e-7));
                    if ((candidate | surfacePoint) > distanceTolerance) {
                        try {
                            GeoPoint reversedCandidate = edge.Curve3D.PointAt(1.0 - parameter);
                            if ((reversedCandidate | surfacePoint) <= distanceTolerance) {
                                candidate = reversedCandidate;
                            }
                        }
                        catch {
                        }
                    }
                    // If the point is still off the surface point, the curve is projected onto it.
                    // A SurfaceCurve starts near the better end and falls back to PositionOf with
                    // that start; other curves use plain PositionOf.
                    if ((candidate | surfacePoint) > distanceTolerance) {
                        double exactParameter;
                        try {
                            double roughParameter = parameter;
                            if (edge.Curve3D is RalveLin.GeoObject.SurfaceCurve surfaceCurve) {
                                if ((surfaceCurve.PointAt(1.0 - roughParameter) | surfacePoint)
                                    < (surfaceCurve.PointAt(roughParameter) | surfacePoint)) {
                                    roughParameter = 1.0 - roughParameter;
                                }
                                if (!surfaceCurve.TryPositionOfNear(
                                    surfacePoint,
                                    roughParameter,
                                    distanceTolerance,
                                    out exactParameter)) {
                                    exactParameter = surfaceCurve.PositionOf(surfacePoint, roughParameter);
                                }
                            }
                            else {
                                exactParameter = edge.Curve3D.PositionOf(surfacePoint);
                            }
                        }
                        catch {
                            continue;
                        }
                        // A wider parameter slack of 1e-6 is allowed here than for the 2D
                        // parameter before clamping.
                        if (!double.IsFinite(exactParameter) || exactParameter < -1e-6 || exactParameter > 1.000001) {
                            continue;
                        }
                        exactParameter = System.Math.Max(0.0, System.Math.Min(1.0, exactParameter));
                        try {
                            candidate = edge.Curve3D.PointAt(exactParameter);
                        }
                        catch {
                            continue;
                        }
                        // The final acceptance bound is ten times the tolerance, and at least 1e-6
                        // or curveLength * 1e-6.
                        double roughDistanceTolerance = System.Math.Max(distanceTolerance * 10.0, System.Math.Max(1e-6, curveLength * 1e-6));
                        // If the chord underestimated the length, for example for a closed circle
                        // whose chord is zero, the true length is computed, cached, and the bound
                        // widened. For a circle of radius 10, the length is about 62.83, so the
                        // bound becomes about 6.3e-5. Only after that is the edge rejected.
                        if ((candidate | surfacePoint) > roughDistanceTolerance) {
                            try {
                                curveLength = System.Math.Max(edge.Curve3D.Length, Precision.eps);
                            }
                            catch {
                                continue;
                            }
                            if (boundaryLengthCache != null) {
                                boundaryLengthCache[edge.Curve3D] = curveLength;
                            }
                            distanceTolerance = System.Math.Max(Precision.eps * 1000.0, System.Math.Max(1e-7, curveLength * 1e-7));
                            roughDistanceTolerance = System.Math.Max(distanceTolerance * 10.0, System.Math.Max(1e-6, curveLength * 1e-6));
                            if ((candidate | surfacePoint) > roughDistanceTolerance) {
                                continue;
                            }
                        }
                    }
                }
                else {
                    // An edge without a 3D curve maps every point to its start vertex as seen from
                    // this face.
                    Vertex boundaryVertex = edge.StartVertex(face);
                    if (boundaryVertex == null) {
                        continue;
                    }
                    candidate = boundaryVertex.Position;
                }
                // The uv error alone ranks candidates. The 3D checks only decide whether an edge
                // may compete.
                bestDistance = uvError;
                bestPoint = candidate;
            }
            if (bestDistance == double.MaxValue) {
                return false;
            }
            point = bestPoint;
            return true;
        }

        /// <summary>
        /// Computes one extent per curve, parallel to the input. A null curve or one that throws
        /// gets an empty rectangle, which the lookup treats as "no quick reject".
        /// </summary>
        private static BoundingRect[] GetTriangulationBoundaryCurveExtents(RalveLin.Curve2D.ICurve2D[] boundaryCurves) {
            if (boundaryCurves == null) {
                return System.Array.Empty<BoundingRect>();
            }

            BoundingRect[] extents = new BoundingRect[boundaryCurves.Length];
            for (int i = 0; i < boundaryCurves.Length; i++) {
                try {
                    extents[i] = boundaryCurves[i]?.GetExtent() ?? BoundingRect.EmptyBoundingRect;
                }
                catch {
                    extents[i] = BoundingRect.EmptyBoundingRect;
                }
            }
            return extents;
        }

        /// <summary>
        /// Normal agreement of a triangle, sampled at its parameter-space centroid.
        /// </summary>
        private static double StructuredTriangleNormalAgreement(
            IStructuredTriangulationEvaluator evaluator,
            GeoPoint2D uv0,
            GeoPoint point0,
            GeoPoint2D uv1,
            GeoPoint point1,
            GeoPoint2D uv2,
            GeoPoint point2) {
            return StructuredTriangleNormalAgreementAt(
                evaluator, point0, point1, point2, StructuredTriangleCenter(uv0, uv1, uv2));
        }

        /// <summary>
        /// The plain average of the three uv points.
        /// </summary>
        private static GeoPoint2D StructuredTriangleCenter(GeoPoint2D uv0, GeoPoint2D uv1, GeoPoint2D uv2) {
            return new GeoPoint2D(
                (uv0.x + uv1.x + uv2.x) / 3.0,
                (uv0.y + uv1.y + uv2.y) / 3.0);
        }

        /// <summary>
        /// Returns the cosine between the triangle's normal and the surface normal at normalSample,
        /// in the range -1 to 1. The triangle's vertex order sets its normal's direction, so a
        /// flipped triangle gives a negative value.
        /// </summary>
        private static double StructuredTriangleNormalAgreementAt(
            IStructuredTriangulationEvaluator evaluator,
            GeoPoint point0,
            GeoPoint point1,
            GeoPoint point2,
            GeoPoint2D normalSample) {
            GeoVector triangleNormal = (point1 - point0) ^ (point2 - point0);
            if (triangleNormal.IsNullVector()) {
                // Negative infinity makes a degenerate triangle or a missing normal fail every 0.1
                // threshold and lose every comparison.
                return double.NegativeInfinity;
            }
            GeoVector surfaceNormal = evaluator.NormalAt(normalSample);
            if (surfaceNormal.IsNullVector()) {
                return double.NegativeInfinity;
            }
            triangleNormal.Norm();
            surfaceNormal.Norm();
            // Both vectors are normalized first, so the dot product is the cosine.
            return triangleNormal * surfaceNormal;
        }

        /// <summary>
        /// splitIntervals has one entry per interval, that is values.Length - 1 entries. For
        /// example, [0, 1, 2] with [true, false] gives [0, 0.5, 1, 2]. Order is kept, and the
        /// capacity covers the case where every interval is split.
        /// </summary>
        private static double[] InsertStructuredMidpoints(double[] values, bool[] splitIntervals) {
            System.Collections.Generic.List<double> refined = new System.Collections.Generic.List<double>(values.Length * 2 - 1);
            for (int i = 0; i < values.Length - 1; i++) {
                refined.Add(values[i]);
                if (splitIntervals[i]) {
                    refined.Add((values[i] + values[i + 1]) * 0.5);
                }
            }
            refined.Add(values[values.Length - 1]);
            return refined.ToArray();
        }

        /// <summary>
        /// Diagnostic output for one refinement step. Each trace method writes to standard error
        /// only when the environment variable read here is "1".
        /// </summary>
        private static void TraceStructuredTriangulationRefinement(
            int pass,
            int uCount,
            int vCount,
            double maxDeflection,
            double precision) {
            if (System.Environment.GetEnvironmentVariable("IXVITO_DIAG_FACE_BOUNDARY") != "1") {
                return;
            }
            string message =
                "[StructuredTriangulationRefine] pass=" + pass.ToString()
                + " u=" + uCount.ToString()
                + " v=" + vCount.ToString()
                + " maxDeflection=" + maxDeflection.ToString("G17")
                + " precision=" + precision.ToString("G17");
            // Write errors are swallowed, so diagnostics can never abort the triangulation.
            try {
                System.Console.Error.WriteLine(message);
            }
            catch {
            }
        }

        /// <summary>
        /// Diagnostic summary of a successful structured grid.
        /// </summary>
        private static void TraceStructuredTriangulationResult(
            int uCount,
            int vCount,
            int pointCount,
            int triangleCount,
            double maxDeflection,
            double precision) {
            if (System.Environment.GetEnvironmentVariable("IXVITO_DIAG_FACE_BOUNDARY") != "1") {
                return;
            }
            string message =
                "[StructuredTriangulation] u=" + uCount.ToString()
                + " v=" + vCount.ToString()
                + " points=" + pointCount.ToString()
                + " triangles=" + triangleCount.ToString()
                + " maxDeflection=" + maxDeflection.ToString("G17")
                + " precision=" + precision.ToString("G17");
            try {
                System.Console.Error.WriteLine(message);
            }
            catch {
            }
        }

        /// <summary>
        /// Always returns false, so failure paths can write "return
        /// TraceStructuredTriangulationFailure(...)" in one statement.
        /// </summary>
        private static bool TraceStructuredTriangulationFailure(string reason) {
            if (System.Environment.GetEnvironmentVariable("IXVITO_DIAG_FACE_BOUNDARY") == "1") {
                string message = "[StructuredTriangulationFallback] " + reason;
                try {
                    System.Console.Error.WriteLine(message);
                }
                catch {
                }
            }
            return false;
        }

        /// <summary>
        /// Sorts the caller's list in place. Within a cluster it keeps the first value and compares
        /// each value with the last kept one, not the last seen. Example with tolerance 0.1: [0,
        /// 0.05, 0.12, 1] gives [0, 0.12, 1].
        /// </summary>
        private static double[] UniqueSortedCoordinates(System.Collections.Generic.List<double> values, double tolerance) {
            values.Sort();
            System.Collections.Generic.List<double> unique = new System.Collections.Generic.List<double>(values.Count);
            for (int i = 0; i < values.Count; i++) {
                if (unique.Count == 0 || System.Math.Abs(values[i] - unique[unique.Count - 1]) > tolerance) {
                    unique.Add(values[i]);
                }
            }
            return unique.ToArray();
        }

        /// <summary>
        /// Paints the face with the flag set to true. PaintFaceGeometryTo3D is the same call with
        /// false.
        /// </summary>
        internal void PaintFaceTo3D(IPaintTo3D paintTo3D) {
            PaintFaceTo3D(paintTo3D, true);
        }

        /// <summary>
        /// Label-Positionen auf der Fläche (UV-Parameterwerte). Opt-in per <see cref="Shell.SetFaceSurfaceLabels"/>;
        /// Wert null = keine Labels.
        /// </summary>
        public SurfaceLabelSet SurfaceLabels {
            // Stored in the face's user data. A missing entry reads as null.
            get => UserData["IxviTo.SurfaceLabels"] as SurfaceLabelSet;
            set {
                // A face owned by a Shell lets the shell apply the change. A free face wraps the
                // change in ChangingAttribute, which is disposed after the value is set.
                if (Owner is Shell shell) {
                    shell.SetFaceSurfaceLabels(this, value);
                } else {
                    using var _ = new IGeoObjectImpl.ChangingAttribute(this, "SurfaceLabels", SurfaceLabels);
                    SetSurfaceLabelsCore(value);
                }
            }
        }

        /// <summary>Setzt die Surface-Labels; intern. Raising ist Sache des Aufrufers.</summary>
        internal void SetSurfaceLabelsCore(SurfaceLabelSet value) {
            // An empty label set is removed like null, so the getter returns null for both.
            if (value == null || value.Items.Length == 0) {
                UserData.Remove("IxviTo.SurfaceLabels");
            } else {
                UserData["IxviTo.SurfaceLabels"] = value;
            }
        }

        internal void PaintFaceGeometryTo3D(IPaintTo3D paintTo3D) {
            PaintFaceTo3D(paintTo3D, false);
        }
        /// <summary>
        /// Does nothing without a surface. A registered OnPaintTo3D handler that returns true takes
        /// over painting completely.
        /// </summary>
        public override void PaintTo3D(IPaintTo3D paintTo3D) {
            if (surface == null) {
                return;
            }
            if (OnPaintTo3D != null && OnPaintTo3D(this, paintTo3D)) {
                return;
            }
            if (paintTo3D.PaintSurfaces) { 
                PaintFaceTo3D(paintTo3D);
            }
            // Outline and hole edges are drawn only when both the edge flag and the surface-edge
            // flag are set. The line width is reset first.
            if (paintTo3D.PaintEdges && paintTo3D.PaintSurfaceEdges) {
                paintTo3D.SetLineWidth(null);
                for (int i = 0; i < outline.Length; i++) {
                    outline[i].PaintTo3D(paintTo3D);
                }
                for (int j = 0; j < holes.Length; j++) {
                    for (int i = 0; i < holes[j].Length; i++) {
                        holes[j][i].PaintTo3D(paintTo3D);
                    }
                }
            }
        }

        /// <summary>
        /// A face with any transparency is added to the layer's list with different flags from an
        /// opaque face.
        /// </summary>
        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists) {
            if (GetPaintTransparency() > 0) {
                lists.Add(Layer, false, false, this);
            } else {
                lists.Add(Layer, true, true, this);
            }
        }
        /// <summary>
        /// Triangulates at the display precision derived from the requested precision.
        /// </summary>
        public override void PrepareDisplayList(double precision) {
            TryAssureTriangles(DisplayTriangulationPrecision(precision));
        }

        /// <summary>
        /// Triangulation runs before the lock is taken. Normals and display indices are then built
        /// under the lock, so they match the same triangle arrays.
        /// </summary>
        internal void PrepareShadedDisplay(double precision) {
            PrepareDisplayList(precision);
            lock (lockTriangulationData) {
                if (!HasDrawableTriangulationNoLock()) {
                    return;
                }
                IStructuredTriangulationEvaluator evaluator = CreateDisplayNormalEvaluator();
                AssureDisplayNormalsNoLock(evaluator);
                GetDisplayTriangleIndexNoLock(evaluator);
            }
        }

        /// <summary>
        /// Returns null unless drawable triangles with a positive precision exist. The arrays are
        /// cloned under the lock, so later changes to the face's triangulation do not alter the
        /// captured cache.
        /// </summary>
        internal ShadedDisplayCache CaptureShadedDisplayCache() {
            lock (lockTriangulationData) {
                if (!HasDrawableTriangulationNoLock() || trianglePrecision <= 0.0) {
                    return null;
                }
                return new ShadedDisplayCache {
                    Points = (GeoPoint[])trianglePoint.Clone(),
                    UV = (GeoPoint2D[])triangleUVPoint.Clone(),
                    Indices = (int[])triangleIndex.Clone(),
                    DisplayIndices = triangleDisplayIndex == null ? null : (int[])triangleDisplayIndex.Clone(),
                    Normals = triangleNormal == null ? null : (GeoVector[])triangleNormal.Clone(),
                    Precision = trianglePrecision
                };
            }
        }

        /// <summary>
        /// A null cache leaves the face unchanged. The cache's arrays are assigned by reference, so
        /// the face and the cache object share them afterwards.
        /// </summary>
        internal void ApplyShadedDisplayCache(ShadedDisplayCache cache) {
            if (cache == null) {
                return;
            }
            lock (lockTriangulationData) {
                trianglePoint = cache.Points;
                triangleUVPoint = cache.UV;
                triangleIndex = cache.Indices;
                triangleDisplayIndex = cache.DisplayIndices;
                triangleNormal = cache.Normals;
                trianglePrecision = cache.Precision;
                // The extent is reset to empty, so no extent computed for the old triangles
                // remains.
                triangleExtent = BoundingCube.EmptyBoundingCube;
            }
        }
    }
}
