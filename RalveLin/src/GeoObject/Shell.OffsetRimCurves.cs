/*
 * Computes the curve that a shell edge is expected to follow after an offset by a given distance.
 * It first lifts the edge's 2D parameter curve onto the offset surface of either adjacent face. If
 * that fails, it samples the 3D curve and shifts the samples along the surface normal. As a last
 * resort it clones the curve when the distance is near zero. A separate analytic path offsets a
 * whole shell: it first defers to four specialised offset builders, then handles negative
 * distances for a few recognised plane/cylinder/sphere/cone layouts. That path moves each vertex
 * by solving a normal system, offsets each face against the shared vertex map, merges the two
 * offset copies of each shared edge, and validates the sewn result. Several switches read
 * environment variables on every call, and the trace helpers format surface, curve and edge-pair
 * diagnostics for TraceThick; failures come back as false, an empty string or a sentinel distance
 * rather than as exceptions.
 */
using RalveLin.Attribute;
using RalveLin.Curve2D;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Tries four builders in a fixed order and returns on the first success: pcurve lifting on
        /// the primary face, then on the secondary face, then point sampling on the primary face,
        /// then on the secondary face. If all four fail, the edge's own curve is used, but only
        /// when the offset is effectively zero.
        /// </summary>
        private static bool TryBuildExpectedOffsetRimCurve(Edge sourceEdge, double offsetDistance, out ICurve expectedCurve)
        {
            expectedCurve = null;
            if (sourceEdge == null) return false;
            // Both faces get the pcurve attempt before any sampling, so an exact surface-based
            // curve is preferred over the nine-point polyline from the sampled builder.
            if (TryBuildExpectedOffsetRimCurveOnFace(sourceEdge, sourceEdge.PrimaryFace, offsetDistance, out expectedCurve)) return true;
            if (TryBuildExpectedOffsetRimCurveOnFace(sourceEdge, sourceEdge.SecondaryFace, offsetDistance, out expectedCurve)) return true;
            if (TryBuildSampledExpectedOffsetRimCurve(sourceEdge, sourceEdge.PrimaryFace, offsetDistance, out expectedCurve)) return true;
            if (TryBuildSampledExpectedOffsetRimCurve(sourceEdge, sourceEdge.SecondaryFace, offsetDistance, out expectedCurve)) return true;
            try
            {
                // With a non-zero distance and no usable face, the result is false. With a
                // distance within Precision.eps, the unmoved 3D curve is already the expected rim,
                // and an exception from Clone is swallowed into false.
                if (Math.Abs(offsetDistance) <= Precision.eps && sourceEdge.Curve3D != null)
                {
                    expectedCurve = sourceEdge.Curve3D.Clone();
                    return expectedCurve != null;
                }
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Maps the edge's parameter curve on this face through the face surface, or through its
        /// offset surface, into 3D. The pcurve is used only when its ends reproduce the edge
        /// vertices within tolerance.
        /// </summary>
        private static bool TryBuildExpectedOffsetRimCurveOnFace(Edge sourceEdge, Face face, double offsetDistance, out ICurve expectedCurve)
        {
            expectedCurve = null;
            if (sourceEdge == null || face?.Surface == null) return false;
            try
            {
                ICurve2D pcurve = TryGetCurve2D(sourceEdge, face);
                if (pcurve == null) return false;
                // The tolerance is relative to the face size, with a floor: a face whose extent
                // size is 200 gives 200 * 1e-5 = 0.002, unless Precision.eps * 1000 is larger.
                double tol = Math.Max(Precision.eps * 1000d, face.GetExtent(0d).Size * 1e-5);
                double endpointGap = MaxPcurveEndpointVertexDistance(face, sourceEdge, pcurve);
                // MaxPcurveEndpointVertexDistance returns double.MaxValue when vertices are
                // missing or lookup throws, so those cases are rejected here as well.
                if (endpointGap > tol)
                {
                    TraceThick("rim expected pcurve rejected endpointGap=" + endpointGap.ToString("R") +
                        " tolerance=" + tol.ToString("R") +
                        " curve=" + (sourceEdge.Curve3D?.GetType().Name ?? "null") +
                        " face=" + (face.Surface?.GetType().Name ?? "null"));
                    return false;
                }
                TraceThick("rim expected pcurve authority accepted endpointGap=" + endpointGap.ToString("R") +
                    " face=" + (face.Surface?.GetType().Name ?? "null") +
                    " curve=" + (sourceEdge.Curve3D?.GetType().Name ?? "null"));
                // A near-zero distance reuses the face surface directly instead of asking
                // GetOffsetSurface for a zero offset.
                ISurface surface = Math.Abs(offsetDistance) <= Precision.eps
                    ? face.Surface
                    : face.Surface.GetOffsetSurface(offsetDistance);
                if (surface == null) return false;
                // A clone of the pcurve is passed, so the edge's own 2D curve object is not handed
                // to Make3dCurve.
                expectedCurve = surface.Make3dCurve(pcurve.Clone());
                return expectedCurve != null;
            }
            catch
            {
                expectedCurve = null;
                return false;
            }
        }

        /// <summary>
        /// Fallback for faces without a usable pcurve: the edge's 3D curve is sampled at nine
        /// evenly spaced parameters. Each sample is checked to lie on the face surface and is moved
        /// by offsetDistance along the unit surface normal. The result is an open polyline through
        /// the moved points, so a curved edge is only approximated.
        /// </summary>
        private static bool TryBuildSampledExpectedOffsetRimCurve(Edge sourceEdge, Face face, double offsetDistance, out ICurve expectedCurve)
        {
            expectedCurve = null;
            if (sourceEdge?.Curve3D == null || face?.Surface == null) return false;
            try
            {
                // This tolerance uses 1e-4 of the face size, ten times looser than the 1e-5 used
                // by the pcurve path.
                double tol = Math.Max(Precision.eps * 1000d, face.GetExtent(0d).Size * 1e-4);
                const int sampleCount = 9;
                GeoPoint[] points = new GeoPoint[sampleCount];
                for (int i = 0; i < sampleCount; i++)
                {
                    // With sampleCount 9, t runs 0, 0.125, 0.25 … 1.0, covering both curve ends.
                    double t = (double)i / (double)(sampleCount - 1);
                    GeoPoint p = sourceEdge.Curve3D.PointAt(t);
                    GeoPoint2D uv = face.Surface.PositionOf(p);
                    GeoPoint sp = face.Surface.PointAt(uv);
                    // A sample that does not project back onto the surface means the edge does not
                    // lie on this face's surface. The method then returns false so the other face
                    // or the clone fallback can be tried.
                    if (sp.Distance(p) > tol) return false;
                    GeoVector n = face.Surface.GetNormal(uv);
                    // A zero normal, for example at a degenerate surface point, gives no offset
                    // direction, so the whole sampled build fails rather than producing a partial
                    // polyline.
                    if (n.IsNullVector()) return false;
                    n.Norm();
                    // The sign of offsetDistance picks the side: with p = (0,0,0), a unit normal
                    // (0,0,1) and offset -2, the moved point is (0,0,-2).
                    points[i] = p + offsetDistance * n;
                }
                expectedCurve = Polyline.FromPoints(points, false);
                TraceThick("rim expected sampled curve built source=" + (sourceEdge.Curve3D?.GetType().Name ?? "null") +
                    " face=" + (face.Surface?.GetType().Name ?? "null") +
                    " offset=" + offsetDistance.ToString("R"));
                return expectedCurve != null;
            }
            catch
            {
                expectedCurve = null;
                return false;
            }
        }

        /// <summary>
        /// Measures how far the 3D points at the pcurve's two ends lie from the edge's start and
        /// end vertices, and returns the larger gap. It uses the face-relative
        /// StartVertex/EndVertex so the comparison follows the pcurve's direction on that face.
        /// Missing input, a missing vertex or any exception yields double.MaxValue, which callers
        /// treat as exceeding their tolerance.
        /// </summary>
        private static double MaxPcurveEndpointVertexDistance(Face face, Edge edge, ICurve2D pcurve)
        {
            if (face?.Surface == null || edge == null || pcurve == null) return double.MaxValue;
            try
            {
                Vertex v1 = edge.StartVertex(face);
                Vertex v2 = edge.EndVertex(face);
                if (v1 == null || v2 == null) return double.MaxValue;
                double d1 = face.Surface.PointAt(pcurve.StartPoint).Distance(v1.Position);
                double d2 = face.Surface.PointAt(pcurve.EndPoint).Distance(v2.Position);
                return Math.Max(d1, d2);
            }
            catch
            {
                return double.MaxValue;
            }
        }

        /// <summary>
        /// Samples the pcurve at nine fixed parameters, maps each sample to 3D on the face surface
        /// and projects it onto the curve with PositionOf. It returns the largest point-to-curve
        /// gap. Unlike the other helpers it has no try block, so exceptions from the surface or
        /// curve reach the caller.
        /// </summary>
        private static double MaxPcurveSurfaceDistanceToCurve(Face face, ICurve2D pcurve, ICurve curve)
        {
            if (face?.Surface == null || pcurve == null || curve == null) return double.MaxValue;
            double max = 0d;
            double[] samples = { 0.0, 0.125, 0.25, 0.375, 0.5, 0.625, 0.75, 0.875, 1.0 };
            for (int i = 0; i < samples.Length; i++)
            {
                GeoPoint surfacePoint = face.Surface.PointAt(pcurve.PointAt(samples[i]));
                double pos = curve.PositionOf(surfacePoint);
                GeoPoint curvePoint = curve.PointAt(pos);
                double d = curvePoint.Distance(surfacePoint);
                if (d > max) max = d;
            }
            return max;
        }

        /// <summary>
        /// Sets the two static overrides, intersection edge budget 0 and forced skip of the
        /// expensive build, and passes their previous values into the returned scope object.
        /// Because the fields are static, the settings are seen by all Shell code that reads them
        /// while they are set.
        /// </summary>
        internal static IDisposable IxviToUseUiSafeThickBuild()
        {
            int? oldBudget = thickIntersectionEdgeBudgetOverride;
            bool? oldSkip = thickForceSkipExpensiveBuild;
            thickIntersectionEdgeBudgetOverride = 0;
            thickForceSkipExpensiveBuild = true;
            return new IxviToThickBuildScope(oldBudget, oldSkip);
        }

        /// <summary>
        /// Diagnostic lookup for an edge of the shell that has two faces and lies on top of
        /// openEdge. A candidate matches when the summed endpoint distances, in either orientation,
        /// and the distance from openEdge's midpoint to the candidate are all within tol. It
        /// returns the candidate's face indices as text, or "" when nothing matches or an error
        /// occurs.
        /// </summary>
        private static string TraceMatchingClosedEdge(Shell shell, Edge openEdge, Dictionary<Face, int> faceIndex)
        {
            if (shell == null || openEdge == null || openEdge.Curve3D == null) return "";
            try
            {
                Edge[] edges = shell.Edges;
                // tol scales with the shell's vertex size as reported by
                // IxviToFastShellVertexSize, at 1e-7 of it, and never drops below Precision.eps *
                // 1000.
                double tol = Math.Max(Precision.eps * 1000d, IxviToFastShellVertexSize(shell) * 1e-7);
                for (int i = 0; i < edges.Length; i++)
                {
                    Edge e = edges[i];
                    if (e == null || ReferenceEquals(e, openEdge) || e.Curve3D == null || e.SecondaryFace == null) continue;
                    double direct = e.Curve3D.StartPoint.Distance(openEdge.Curve3D.StartPoint) + e.Curve3D.EndPoint.Distance(openEdge.Curve3D.EndPoint);
                    double swapped = e.Curve3D.StartPoint.Distance(openEdge.Curve3D.EndPoint) + e.Curve3D.EndPoint.Distance(openEdge.Curve3D.StartPoint);
                    if (!(Math.Min(direct, swapped) > tol) &&
                        !(e.Curve3D.DistanceTo(openEdge.Curve3D.PointAt(0.5)) > tol))
                    {
                        // Faces absent from faceIndex are printed as "?" rather than causing a
                        // lookup failure.
                        string f1 = e.PrimaryFace != null && faceIndex.TryGetValue(e.PrimaryFace, out int a) ? a.ToString() : "?";
                        string f2 = e.SecondaryFace != null && faceIndex.TryGetValue(e.SecondaryFace, out int b) ? b.ToString() : "?";
                        return " matchedClosed=" + f1 + "/" + f2;
                    }
                }
            }
            catch { }
            return "";
        }

        /// <summary>
        /// Tracing is on only for "1" or a case-insensitive "true". Unset, other values, and
        /// failures reading the environment all leave it off.
        /// </summary>
        private static bool TraceRawOffsetHistoryEnabled()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_OFFSET_HISTORY");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Unlike the other switches, this one defaults to on. Unset or blank gives true, and so
        /// does an exception while reading. "0" or "false" gives false, "1" or "true" gives true,
        /// and any other text, such as "yes", gives false.
        /// </summary>
        private static bool UseRawOffsetHistorySectionRepair()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_THICK_HISTORY_SECTION");
                if (string.IsNullOrWhiteSpace(value)) return true;
                if (value == "0" || string.Equals(value, "false", StringComparison.OrdinalIgnoreCase)) return false;
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// When unset, this follows the intersection-join switch, so setting only that variable
        /// also enables this repair. An explicitly set value other than "1" or "true" disables it.
        /// </summary>
        private static bool UseRawOffsetHistoryIntersectionRepair()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_THICK_HISTORY_INTERSECTION");
                if (string.IsNullOrWhiteSpace(value)) return UseRawOffsetIntersectionJoin();
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Off unless the variable is "1" or a case-insensitive "true"; read errors also give
        /// false.
        /// </summary>
        private static bool UseRawOffsetIntersectionJoin()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_THICK_INTERSECTION_JOIN");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Same rule as the other opt-in switches: only "1" or "true" enables it, and read failures
        /// give false.
        /// </summary>
        private static bool UseRawOffsetCurvatureSplitProbe()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_RAW_OFFSET_CURVATURE_SPLIT");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Opt-in like the switches above; the environment is read again on every call, so a change
        /// takes effect without a restart.
        /// </summary>
        private static bool UseDebugGeometryProbe()
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_DEBUG_GEOMETRY_PROBES");
                return value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }

        private static string TraceSurfaceName(Face face)
        {
            return face?.Surface?.GetType().Name ?? "null";
        }

        /// <summary>
        /// Maps five surface type names to short codes and truncates any other name to its first
        /// eight characters. For example, "SphericalSurface" becomes "Spherica". Matching is by
        /// exact type name, so a subclass with a different name falls through to truncation.
        /// </summary>
        private static string TraceSurfaceCode(Face face)
        {
            string name = face?.Surface?.GetType().Name;
            if (name == null) return "null";
            if (name == "PlaneSurface") return "P";
            if (name == "SurfaceOfLinearExtrusion") return "SLE";
            if (name == "NurbsSurface") return "N";
            if (name == "OffsetSurface") return "O";
            if (name == "CylindricalSurface") return "C";
            return name.Length > 8 ? name.Substring(0, 8) : name;
        }

        private static string TraceCurveName(Edge edge)
        {
            return edge?.Curve3D?.GetType().Name ?? "null";
        }

        /// <summary>
        /// Orientation-independent endpoint match: it takes the worse endpoint gap of each vertex
        /// pairing and returns the better pairing. For first (0,0,0)-(10,0,0) and second
        /// (10,0,0)-(0,0,0.1), direct ≈ 10.0005 and swapped = max(0.1, 0) = 0.1, so the result is
        /// 0.1. A missing edge or vertex gives positive infinity.
        /// </summary>
        private static double TraceOffsetPairEndpointDistance(Edge first, Edge second)
        {
            if (first == null || second == null || first.Vertex1 == null || first.Vertex2 == null || second.Vertex1 == null || second.Vertex2 == null)
            {
                return double.PositiveInfinity;
            }
            double direct = Math.Max(first.Vertex1.Position.Distance(second.Vertex1.Position), first.Vertex2.Position.Distance(second.Vertex2.Position));
            double swapped = Math.Max(first.Vertex1.Position.Distance(second.Vertex2.Position), first.Vertex2.Position.Distance(second.Vertex1.Position));
            return Math.Min(direct, swapped);
        }

        /// <summary>
        /// A symmetric midpoint test: each curve's distance to the other curve's midpoint is
        /// computed and the larger is returned, so a short edge lying inside a longer one still
        /// reports a gap. Any failure gives positive infinity.
        /// </summary>
        private static double TraceOffsetPairMidDistance(Edge first, Edge second)
        {
            if (first?.Curve3D == null || second?.Curve3D == null) return double.PositiveInfinity;
            try
            {
                return Math.Max(
                    first.Curve3D.DistanceTo(second.Curve3D.PointAt(0.5)),
                    second.Curve3D.DistanceTo(first.Curve3D.PointAt(0.5)));
            }
            catch
            {
                return double.PositiveInfinity;
            }
        }

        /// <summary>
        /// When history tracing is on, logs only source edges whose offset history looks
        /// inconsistent. An edge is logged when an offset edge is still open or when the entry
        /// count differs from the edge's face count. For two-entry histories the log also shows how
        /// closely the two offset copies agree. The computed tolerance is only printed and does not
        /// affect which edges are logged.
        /// </summary>
        private static void TraceRawOffsetEdgeHistory(IxviToRawOffsetEdgeHistory history, string context, double precision)
        {
            if (!TraceRawOffsetHistoryEnabled() || history == null) return;
            try
            {
                double tol = Math.Max(precision * 100d, 1e-8);
                TraceThick(context + " offset history sourceEdges=" + history.SourceEdgeCount.ToString() +
                    " entries=" + history.EntryCount.ToString() +
                    " tolerance=" + tol.ToString("R"));
                int traced = 0;
                foreach (KeyValuePair<Edge, List<IxviToRawOffsetEdgeHistoryEntry>> item in history.BySourceEdge)
                {
                    List<IxviToRawOffsetEdgeHistoryEntry> entries = item.Value;
                    if (entries == null || entries.Count == 0) continue;
                    int openEntries = entries.Count(entry => entry.OffsetEdge != null && entry.OffsetEdge.SecondaryFace == null);
                    bool sourceClosed = item.Key?.SecondaryFace != null;
                    // Example: a source edge with both faces but only one entry is suspicious, and
                    // so is an open source edge whose single offset edge has no secondary face.
                    // Two closed entries for a shared edge are skipped.
                    bool suspicious = openEntries > 0 || entries.Count != (sourceClosed ? 2 : 1);
                    if (!suspicious) continue;
                    string faces1 = TraceSurfaceName(entries[0].OffsetFace);
                    string faces2 = entries.Count > 1 ? TraceSurfaceName(entries[1].OffsetFace) : "null";
                    string pair = "";
                    if (entries.Count == 2)
                    {
                        pair = " endpointDist=" + TraceOffsetPairEndpointDistance(entries[0].OffsetEdge, entries[1].OffsetEdge).ToString("R") +
                            " midDist=" + TraceOffsetPairMidDistance(entries[0].OffsetEdge, entries[1].OffsetEdge).ToString("R");
                    }
                    TraceThick(context + " history sourceCurve=" + TraceCurveName(item.Key) +
                        " sourceFaces=" + TraceSurfaceName(item.Key?.PrimaryFace) + "/" + TraceSurfaceName(item.Key?.SecondaryFace) +
                        " entries=" + entries.Count.ToString() +
                        " openOffset=" + openEntries.ToString() +
                        " offsetFaces=" + faces1 + "/" + faces2 +
                        pair);
                    traced++;
                    // Output is capped at 80 logged source edges per call so large shells do not
                    // flood the trace.
                    if (traced >= 80)
                    {
                        TraceThick(context + " offset history trace truncated");
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                TraceThick(context + " offset history trace failed=" + ex.GetType().Name + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Returns a new shell offset by dist with the same face and edge structure, plus a map
        /// from each source edge to its offset edge. The four specialised builders are tried first,
        /// and the first success wins. The generic path below accepts only negative distances and
        /// only shells built from planes, cylinders, spheres and cones whose open boundary is made
        /// of lines and ellipses. Those shells must also match one of five recognised layouts.
        /// </summary>
        private bool TryGetTopologyPreservingAnalyticInwardOffset(
            double dist,
            out Shell result,
            out Dictionary<Edge, Edge> parallelEdges)
        {
            if (CylindricalPocketShellOffset.TryCreate(this, dist, out result, out parallelEdges))
            {
                return true;
            }
            if (CoonsPatchShellOffset.TryCreate(this, dist, out result, out parallelEdges))
            {
                return true;
            }
            if (LoftShellOffset.TryCreate(this, dist, out result, out parallelEdges))
            {
                return true;
            }
            if (ToroidalShellOffset.TryCreate(this, dist, out result, out parallelEdges))
            {
                return true;
            }
            // Resets the outputs after the failed builders, so every later false return hands back
            // a null shell and an empty map.
            result = null;
            parallelEdges = new Dictionary<Edge, Edge>();
            // Zero, positive and NaN distances all fail this negated test, so only a strictly
            // negative offset continues.
            if (!(dist < 0) || faces == null || faces.Length == 0)
            {
                return false;
            }
            Face[] sourceFaces = Faces;
            Edge[] boundary;
            try
            {
                // A failure to compute the open boundary is treated as an unsupported shell rather
                // than an error.
                boundary = OpenEdgesExceptPoles;
            }
            catch
            {
                return false;
            }

            int planeCount = 0;
            int cylinderCount = 0;
            int sphereCount = 0;
            int coneCount = 0;
            // Any other surface type, or a null face or surface, falls to the final else and
            // rejects the whole shell.
            for (int i = 0; i < sourceFaces.Length; i++)
            {
                ISurface surface = sourceFaces[i]?.Surface;
                if (surface is PlaneSurface) planeCount++;
                else if (surface is CylindricalSurface) cylinderCount++;
                else if (surface is SphericalSurface) sphereCount++;
                else if (surface is ConicalSurface) coneCount++;
                else return false;
            }
            int lineCount = 0;
            int circleCount = 0;
            // Ellipse edges are counted as circles here without a circularity check; the coaxial
            // test below checks circularity itself.
            for (int i = 0; i < boundary.Length; i++)
            {
                if (boundary[i].Curve3D is Line) lineCount++;
                else if (boundary[i].Curve3D is Ellipse) circleCount++;
                else return false;
            }
            // The three fixed layouts are recognised purely by counts. For example,
            // rectangularPocket needs 9 faces (5 planes, 3 cylinders, 1 sphere) and 5 open edges
            // (4 lines, 1 ellipse); any other mix fails it.
            bool rectangularPocket =
                sourceFaces.Length == 9 && boundary.Length == 5 &&
                planeCount == 5 && cylinderCount == 3 && sphereCount == 1 &&
                lineCount == 4 && circleCount == 1;
            bool cornerPocket =
                sourceFaces.Length == 8 && boundary.Length == 8 &&
                planeCount == 4 && cylinderCount == 3 && sphereCount == 1 &&
                lineCount == 6 && circleCount == 2;
            bool cornerMouth =
                sourceFaces.Length == 8 && boundary.Length == 6 &&
                planeCount == 6 && coneCount == 2 && cylinderCount == 0 &&
                sphereCount == 0 && lineCount == 4 && circleCount == 2;
            // The two open-ended layouts add geometric checks, which short-circuit evaluation runs
            // only after the cheap count conditions hold.
            bool axialCornerOpening =
                sphereCount == 0 && coneCount == 0 && cylinderCount > 0 &&
                lineCount == boundary.Length &&
                IsAxialAnalyticCornerOpening(sourceFaces, boundary, dist);
            bool coaxialConicalOpening =
                sphereCount == 0 && coneCount > 0 && planeCount == 1 &&
                IsCoaxialConicalOpening(sourceFaces, boundary);
            if (!rectangularPocket && !cornerPocket && !cornerMouth && !axialCornerOpening && !coaxialConicalOpening)
            {
                return false;
            }
            BoundingCube extent = GetExtent(0);
            // Model size is clamped to at least 1, so for an extent of 500 planeTol is 5e-5. For
            // tiny parts it stays at 1e-7, or at Precision.eps * 1000 if that is larger.
            double modelSize = extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0);
            double planeTol = Math.Max(Precision.eps * 1000.0, modelSize * 1e-7);
            Vertex[] sourceVertices = Vertices;
            Dictionary<Vertex, Vertex> vertexMap = new Dictionary<Vertex, Vertex>();
            Plane releasePlane = Plane.XYPlane;
            HashSet<Vertex> planarMouthVertices = null;
            // For the two mouth layouts, all boundary points must fit one plane within 20 *
            // planeTol, with no reversed sense. The boundary vertices are collected so they can be
            // solved with that plane's normal as an extra input. Otherwise releasePlane keeps its
            // XY default and is not used.
            if (cornerMouth || coaxialConicalOpening)
            {
                List<GeoPoint> boundaryPoints = new List<GeoPoint>();
                AddEdgePlanePoints(boundary, boundaryPoints);
                releasePlane = Plane.FromPoints(boundaryPoints.ToArray(), out double releaseError, out bool senseReversed);
                if (senseReversed || !releasePlane.IsValid() || releaseError > planeTol * 20.0)
                {
                    return false;
                }
                planarMouthVertices = new HashSet<Vertex>();
                for (int i = 0; i < boundary.Length; i++)
                {
                    if (boundary[i]?.Vertex1 != null) planarMouthVertices.Add(boundary[i].Vertex1);
                    if (boundary[i]?.Vertex2 != null) planarMouthVertices.Add(boundary[i].Vertex2);
                }
            }
            try
            {
                for (int i = 0; i < sourceVertices.Length; i++)
                {
                    Vertex vertex = sourceVertices[i];
                    // Gathers the distinct unit normals of every face touching the vertex. Normals
                    // whose dot product exceeds 0.99999999 (under about 0.01 degrees apart) count
                    // as one, so tangent-continuous faces add a single condition to the solver.
                    List<GeoVector> normals = new List<GeoVector>();
                    for (int f = 0; f < sourceFaces.Length; f++)
                    {
                        Face face = sourceFaces[f];
                        if (!face.Vertices.Contains(vertex)) continue;
                        GeoPoint2D uv = vertex.GetPositionOnFace(face);
                        GeoVector n = face.Surface.GetNormal(uv);
                        // A vanishing normal at a vertex, for example on a degenerate surface
                        // point, leaves the offset direction undefined and rejects the shell.
                        if (n.IsNullVector()) return false;
                        n = n.Normalized;
                        bool duplicate = false;
                        for (int j = 0; j < normals.Count; j++)
                        {
                            if (normals[j] * n > 0.99999999)
                            {
                                duplicate = true;
                                break;
                            }
                        }
                        if (!duplicate) normals.Add(n);
                    }
                    GeoVector releaseDisplacement;
                    // Mouth boundary vertices use the release-plane solver; every other vertex
                    // uses the equal-offset solver. A failure of either rejects the shell.
                    if (!((cornerMouth || coaxialConicalOpening) && planarMouthVertices.Contains(vertex)
                        ? TrySolveReleasePlaneOffsetVertexDisplacement(normals, dist, releasePlane.Normal, planeTol, out releaseDisplacement)
                        : TrySolveEqualOffsetVertexDisplacement(normals, dist, planeTol, out releaseDisplacement)))
                    {
                        TraceThick("MakeThick analytic topology offset rejected vertex normal system");
                        return false;
                    }
                    GeoPoint movedPosition = vertex.Position + releaseDisplacement;
                    // For the coaxial cone layout, a moved vertex must stay on the same side of
                    // the cone axis. Its distance-from-axis vector before and after the move must
                    // have a positive dot product above planeTol * |sourceRadial|, which rejects
                    // vertices pushed onto or across the axis.
                    if (coaxialConicalOpening)
                    {
                        ConicalSurface cone = sourceFaces.Select(f => f.Surface).OfType<ConicalSurface>().First();
                        GeoVector axis = cone.Axis;
                        GeoVector axisNormal = axis.Normalized;
                        GeoVector sourceRadial = vertex.Position - cone.Location;
                        // Subtracting the projection onto the unit axis leaves only the component
                        // perpendicular to the axis.
                        sourceRadial -= sourceRadial * axisNormal * axisNormal;
                        GeoVector movedRadial = movedPosition - cone.Location;
                        movedRadial -= movedRadial * axisNormal * axisNormal;
                        if (movedRadial * sourceRadial <= planeTol * sourceRadial.Length)
                        {
                            return false;
                        }
                    }
                    // Every source vertex gets a new vertex, so the map is complete; the edge loop
                    // below indexes it without TryGetValue because of this.
                    vertexMap[vertex] = new Vertex(movedPosition);
                }
                if (coaxialConicalOpening)
                {
                    // Each line edge must keep its direction after its endpoints move. A dot
                    // product at or below planeTol times the edge length means the edge collapsed
                    // or flipped, and the shell is rejected.
                    foreach (Edge edge in Edges)
                    {
                        if (edge.Curve3D is Line &&
                            (vertexMap[edge.Vertex2].Position - vertexMap[edge.Vertex1].Position) * (edge.Vertex2.Position - edge.Vertex1.Position) <= planeTol * edge.Curve3D.Length)
                        {
                            return false;
                        }
                    }
                }
                List<Face> offsetFaces = new List<Face>(sourceFaces.Length);
                Dictionary<Edge, List<Edge>> edgeMates = new Dictionary<Edge, List<Edge>>();
                for (int i = 0; i < sourceFaces.Length; i++)
                {
                    Face source = sourceFaces[i];
                    // All faces are offset against the same vertex map, so neighbouring offset
                    // faces end their edges at the same new vertices.
                    Face offset = source.GetOffset(dist, vertexMap);
                    if (offset == null)
                    {
                        TraceThick("MakeThick analytic offset face missing " + i.ToString());
                        return false;
                    }
                    if (!TryRetargetAnalyticOffsetFaceBoundary(offset, planeTol))
                    {
                        TraceThick("MakeThick analytic boundary retarget failed " + i.ToString());
                        return false;
                    }
                    Edge[] sourceEdges = source.AllEdges;
                    Edge[] offsetEdges = offset.AllEdges;
                    // Source and offset edges are paired by position in AllEdges, which is only
                    // meaningful when both lists have the same length.
                    if (sourceEdges.Length != offsetEdges.Length)
                    {
                        return false;
                    }
                    for (int e = 0; e < sourceEdges.Length; e++)
                    {
                        if (!edgeMates.TryGetValue(sourceEdges[e], out List<Edge> mates))
                        {
                            mates = new List<Edge>();
                            edgeMates[sourceEdges[e]] = mates;
                        }
                        mates.Add(offsetEdges[e]);
                    }
                    offsetFaces.Add(offset);
                }
                // Each source edge should have one offset copy per adjacent face: 1 for an open
                // edge, 2 for a shared one. For a shared edge, the second copy must coincide with
                // the first and is replaced by it in its face. The surviving edge must then have a
                // secondary face, meaning the two offset faces are joined.
                foreach (KeyValuePair<Edge, List<Edge>> mateItem in edgeMates)
                {
                    Edge source = mateItem.Key;
                    List<Edge> mates = mateItem.Value;
                    int expectedMates = source.SecondaryFace == null ? 1 : 2;
                    if (mates.Count != expectedMates || mates.Count == 0)
                    {
                        return false;
                    }
                    Edge reference = mates[0];
                    if (mates.Count == 2)
                    {
                        Edge duplicate = mates[1];
                        if (!AnalyticOffsetCurvesCoincide(reference, duplicate, planeTol))
                        {
                            TraceThick("MakeThick analytic offset edges differ " +
                                Array.IndexOf(sourceFaces, source.PrimaryFace).ToString() + "/" +
                                Array.IndexOf(sourceFaces, source.SecondaryFace).ToString());
                            return false;
                        }
                        Face primary = duplicate.PrimaryFace;
                        if (primary == null || !primary.ReplaceEdge(duplicate, reference, planeTol * 20.0))
                        {
                            return false;
                        }
                        if (reference.SecondaryFace == null)
                        {
                            return false;
                        }
                    }
                    // The map keeps only the surviving offset edge for each source edge.
                    parallelEdges[source] = reference;
                }
                Shell offsetShell = MakeShell(offsetFaces.ToArray(), false);
                if (offsetShell == null)
                {
                    return false;
                }
                // Sewing must leave exactly as many open edges as the source shell had; a
                // different count means some shared edge did not join. The count excluding poles
                // is preferred, and the plain open-edge count is used if that property throws.
                int sourceOpenSewing = 0;
                int offsetOpenSewing = 0;
                try { sourceOpenSewing = OpenEdgesExceptPoles.Length; } catch { sourceOpenSewing = OpenEdges.Length; }
                try { offsetOpenSewing = offsetShell.OpenEdgesExceptPoles.Length; } catch { offsetOpenSewing = offsetShell.OpenEdges.Length; }
                if (offsetOpenSewing != sourceOpenSewing)
                {
                    return false;
                }
                // The offset shell is accepted only after both the consistency check and the
                // candidate validation pass.
                if (!offsetShell.CheckConsistency())
                {
                    return false;
                }
                if (!BRepOffsetTrim.ValidateShellCandidate(offsetShell, planeTol, "MakeThick analytic topology offset", TraceThick, out _))
                {
                    return false;
                }
                result = offsetShell;
                TraceThick("MakeThick analytic topology offset accepted faces=" + offsetShell.Faces.Length.ToString() + " open=" + offsetOpenSewing.ToString());
                return true;
            }
            catch (Exception ex)
            {
                TraceThick("MakeThick analytic topology offset exception=" + ex.GetType().Name + ": " + ex.Message);
                result = null;
                // Clears the edge map so a caller never sees a partial mapping alongside a null
                // shell.
                parallelEdges.Clear();
                return false;
            }
        }

        /// <summary>
        /// Accepts a shell whose cone and cylinder faces share the first cone's axis and are round,
        /// meaning equal-length x and y axes perpendicular to each other and to the axis. Those
        /// faces must have no holes and outward-pointing walls, and every curved edge must be a
        /// circle centred on the axis. Planes must face along the axis, also with no holes. The
        /// open boundary must consist of circles of one centre and radius that together make a full
        /// turn.
        /// </summary>
        private static bool IsCoaxialConicalOpening(Face[] sourceFaces, Edge[] boundary)
        {
            ConicalSurface cone = sourceFaces.Select(f => f.Surface).OfType<ConicalSurface>().FirstOrDefault();
            if (cone == null || boundary.Length == 0) return false;
            GeoVector axis = cone.Axis.Normalized;
            double locationTolerance = Precision.eps * 100.0;
            foreach (Face face in sourceFaces)
            {
                GeoPoint location;
                GeoVector xAxis, yAxis, surfaceAxis;
                if (face.Surface is ConicalSurface surfaceCone)
                {
                    location = surfaceCone.Location;
                    xAxis = surfaceCone.XAxis;
                    yAxis = surfaceCone.YAxis;
                    surfaceAxis = surfaceCone.Axis;
                }
                else if (face.Surface is CylindricalSurface cylinder)
                {
                    location = cylinder.Location;
                    xAxis = cylinder.XAxis;
                    yAxis = cylinder.YAxis;
                    surfaceAxis = cylinder.Axis;
                }
                else if (face.Surface is PlaneSurface plane)
                {
                    // A plane perpendicular to the axis, such as a flat bottom, is allowed and
                    // skips the wall checks below; any other plane rejects the shell.
                    if (Precision.SameDirection(plane.Normal, axis, false) && face.HoleCount == 0)
                    {
                        continue;
                    }
                    return false;
                }
                else return false;
                if (!Precision.SameDirection(surfaceAxis, axis, false) ||
                    Geometry.DistPL(location, cone.Location, axis) > locationTolerance ||
                    Math.Abs(xAxis.Length - yAxis.Length) > locationTolerance ||
                    Math.Abs(xAxis.Normalized * yAxis.Normalized) > 1e-9 ||
                    Math.Abs(xAxis.Normalized * axis) > 1e-9 ||
                    Math.Abs(yAxis.Normalized * axis) > 1e-9 ||
                    face.HoleCount != 0)
                {
                    return false;
                }
                // The radial vector runs from the axis to the face at its domain centre. A zero
                // length means that point lies on the axis, so no wall side can be determined.
                GeoVector radial = face.Surface.PointAt(face.Domain.GetCenter()) - cone.Location;
                radial -= (radial * axis) * axis;
                if (radial.Length <= locationTolerance) return false;
                GeoVector wallNormal = face.Surface.GetNormal(face.Domain.GetCenter());
                // The wall normal must point away from the axis (dot product above 1e-8); a face
                // whose normal points toward or along the axis fails.
                if (wallNormal.Normalized * radial.Normalized <= 1e-8)
                    return false;
                foreach (Edge edge in face.AllEdges)
                {
                    if (edge.Curve3D is Line) continue;
                    Ellipse ellipse = edge.Curve3D as Ellipse;
                    if (ellipse == null || !ellipse.IsCircle || !Precision.SameDirection(ellipse.Normal, axis, false) ||
                        Geometry.DistPL(ellipse.Center, cone.Location, axis) > locationTolerance)
                    {
                        return false;
                    }
                }
            }
            Ellipse start = boundary[0].Curve3D as Ellipse;
            if (start == null || !start.IsCircle || start.Radius <= locationTolerance) return false;
            double sweep = 0.0;
            foreach (Edge edge in boundary)
            {
                if (!(edge.Curve3D is Ellipse ellipse) || !ellipse.IsCircle ||
                    !Precision.SameDirection(ellipse.Normal, axis, false) ||
                    ellipse.Center.Distance(start.Center) > locationTolerance ||
                    Math.Abs(ellipse.Radius - start.Radius) > locationTolerance)
                {
                    return false;
                }
                // Each arc contributes its angle as length over radius. Two half circles of radius
                // 5 each give 5π/5 = π, summing to 2π and passing; a single quarter arc gives π/2
                // and fails.
                sweep += ellipse.Length / ellipse.Radius;
            }
            // The boundary counts as a full ring only when the accumulated angle is within 1e-7 of
            // 2π.
            return Math.Abs(sweep - 2.0 * Math.PI) < 1e-7;
        }
    }
}
