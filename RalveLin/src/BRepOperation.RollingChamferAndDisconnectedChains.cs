/*
 * Chamfers selected edges of a shell and rounds disconnected fillet chains. ChamferEdges is the
 * entry point and first tries to widen a single circular rim edge to the whole rim. For more than
 * two edges it tries a sequence of chain strategies and, for equal distances,
 * TryChamferGeneralSurfaceLoopFromRollingTopology, which rounds the loop and replaces the
 * rolling-ball faces with ruled stripes and the corner patches with new Coons patches. One or two
 * edges try an exact cylinder path, and a single plane-plane edge is cut by a plane or, when
 * concave, handled by a union. TryRoundDisconnectedExistingFilletPlanarBoundaryChainsLocally
 * splits edges into endpoint-connected chains, orders each along a common face loop and rounds
 * them one after another.
 */
using MathNet.Numerics.LinearAlgebra.Double;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using RalveLin.Shapes;
using System.Security;
using System.Security.Cryptography;
using static RalveLin.Geometry;
using static RalveLin.GeoObject.Edge;

namespace RalveLin
{
	public partial class BRepOperation : OctTree<BRepItem>
	{
        /// <summary>
        /// Builds an equal-distance chamfer for a loop of at least three edges. It first rounds the
        /// loop with radius distance, then replaces each rolling-ball face with a flat ruled stripe
        /// between its two boundary curves on the kept faces, and each Coons corner patch with a
        /// rebuilt Coons patch. A shell is returned only if it is closed and has no open edges; any
        /// failure or exception gives null.
        /// </summary>
        private static RalveLin.GeoObject.Shell TryChamferGeneralSurfaceLoopFromRollingTopology(RalveLin.GeoObject.Face primaryFace, Edge[] edges, double distance)
        {
            if (primaryFace == null || edges == null || edges.Length < 3 || distance <= 0.0) return null;
            // The face must belong to a shell, because the whole shell is rounded and rebuilt.
            RalveLin.GeoObject.Shell shell = primaryFace.Owner as RalveLin.GeoObject.Shell;
            if (shell == null) return null;
            // Tracing is on only when the environment variable holds exactly "1". Messages go to
            // standard error and are flushed at once, so the last step reached stays visible.
            bool trace = Environment.GetEnvironmentVariable("IXVITO_TRACE_GENERAL_CHAMFER") == "1";
            Action<string> TraceGeneralChamfer = (string message) =>
            {
                if (!trace) return;
                Console.Error.WriteLine("[General chamfer] " + message);
                Console.Error.Flush();
            };
            try
            {
                TraceGeneralChamfer("round start");
                // Rounding supplies the topology: where the rolling faces and corner patches sit
                // and which curves bound them on the neighbouring faces. A null from it ends the
                // attempt.
                RalveLin.GeoObject.Shell rounded = RoundEdges(shell, edges, distance);
                if (rounded == null) return null;
                TraceGeneralChamfer("round completed faces=" + rounded.Faces.Length.ToString());
                List<RalveLin.GeoObject.Face> rollingFaces = new List<RalveLin.GeoObject.Face>();
                List<RalveLin.GeoObject.Face> cornerPatches = new List<RalveLin.GeoObject.Face>();
                foreach (RalveLin.GeoObject.Face candidate in rounded.Faces)
                {
                    if (candidate?.Surface is RollingBallFilletSurface) rollingFaces.Add(candidate);
                    else if (candidate?.Surface is CoonsBoundarySurface) cornerPatches.Add(candidate);
                }
                // Each selected edge must have produced exactly one rolling-ball face, and at
                // least one corner patch must exist. For example, three edges with only two
                // rolling faces give null.
                if (rollingFaces.Count != edges.Length || cornerPatches.Count == 0) return null;
                TraceGeneralChamfer("classified rolling=" + rollingFaces.Count.ToString() + " corner=" + cornerPatches.Count.ToString());
                // localFaces are the faces to replace. Every other face of the rounded shell,
                // including the trimmed original faces, is carried into result unchanged.
                HashSet<RalveLin.GeoObject.Face> localFaces = new HashSet<RalveLin.GeoObject.Face>(rollingFaces);
                localFaces.UnionWith(cornerPatches);
                List<RalveLin.GeoObject.Face> result = new List<RalveLin.GeoObject.Face>();
                foreach (RalveLin.GeoObject.Face candidate in rounded.Faces)
                    if (candidate != null && !localFaces.Contains(candidate)) result.Add(candidate);
                foreach (RalveLin.GeoObject.Face rolling in rollingFaces)
                {
                    // Collects the boundary curves a rolling face shares with kept faces, skipping
                    // edges to corner patches and other rolling faces. These are the lines where
                    // the rounding touches the original faces.
                    List<RalveLin.GeoObject.ICurve> profile = new List<RalveLin.GeoObject.ICurve>();
                    foreach (Edge edge in rolling.Edges)
                    {
                        RalveLin.GeoObject.Face other = edge?.OtherFace(rolling);
                        if (edge?.Curve3D == null || other == null || other.Surface is CoonsBoundarySurface || other.Surface is RollingBallFilletSurface) continue;
                        profile.Add(edge.Curve3D.Clone());
                    }
                    // Exactly two such curves make one ruled stripe; any other count aborts the
                    // whole chamfer.
                    if (profile.Count != 2) return null;
                    // Pairs the curves' ends the cheaper way: direct sums the start-to-start and
                    // end-to-end distances, and reversed sums the crossed ones. For profile 0
                    // running A to B and profile 1 running B' to A', with B' near B, reversed is
                    // smaller. Profile 1 is then reversed, so the rulings join A to A' and B to B'
                    // instead of crossing.
                    double direct = profile[0].StartPoint | profile[1].StartPoint;
                    direct += profile[0].EndPoint | profile[1].EndPoint;
                    double reversed = profile[0].StartPoint | profile[1].EndPoint;
                    reversed += profile[0].EndPoint | profile[1].StartPoint;
                    if (reversed < direct) profile[1].Reverse();
                    RuledSurface ruled = new RuledSurface(profile[0], profile[1]);
                    // Display precision is 5% of the distance clamped to [0.01, 0.1]: distance 1
                    // gives 0.05, distance 10 gives 0.1, and distance 0.1 gives 0.01.
                    ruled.MinimumDisplayPrecision = Math.Min(0.1, Math.Max(distance * 0.05, 0.01));
                    // The stripe covers the full unit parameter square of the ruled surface. It
                    // takes the rolling face's attributes and orientation flag.
                    RalveLin.GeoObject.Face stripe = RalveLin.GeoObject.Face.MakeFace(ruled, new SimpleShape(Border.MakeRectangle(0, 1, 0, 1)));
                    if (stripe == null) return null;
                    stripe.CopyAttributes(rolling);
                    stripe.OrientedOutward = rolling.OrientedOutward;
                    result.Add(stripe);
                }
                TraceGeneralChamfer("ruled stripes completed");
                foreach (RalveLin.GeoObject.Face corner in cornerPatches)
                {
                    CoonsBoundarySurface coons = corner.Surface as CoonsBoundarySurface;
                    // The four natural boundaries at v=0, u=1, v=1 and u=0, each over the full
                    // 0..1 range, in the order the new CoonsBoundarySurface constructor receives
                    // them.
                    RalveLin.GeoObject.ICurve[] natural = new RalveLin.GeoObject.ICurve[] { coons.FixedV(0, 0, 1), coons.FixedU(1, 0, 1), coons.FixedV(1, 0, 1), coons.FixedU(0, 0, 1) };
                    RalveLin.GeoObject.ICurve[] ordered = new RalveLin.GeoObject.ICurve[4];
                    for (int i = 0; i < natural.Length; i++)
                    {
                        RalveLin.GeoObject.Face rollingFace;
                        // The helper returns the side oriented for the patch, plus the face across
                        // that side; a null curve aborts the chamfer.
                        ordered[i] = OrientedCurveForNaturalBoundary(corner, natural[i], out rollingFace);
                        if (ordered[i] == null) return null;
                        // A side shared with a rolling face now borders a ruled stripe, so the arc
                        // is replaced by the straight chord between the same endpoints. Sides
                        // against kept faces keep their curve.
                        if (rollingFace?.Surface is RollingBallFilletSurface)
                        {
                            RalveLin.GeoObject.Line line = RalveLin.GeoObject.Line.Construct();
                            line.SetTwoPoints(ordered[i].StartPoint, ordered[i].EndPoint);
                            ordered[i] = line;
                        }
                    }
                    // The patch is rebuilt from the four ordered sides over the unit parameter
                    // square and inherits the old corner's attributes and orientation.
                    CoonsBoundarySurface patchSurface = new CoonsBoundarySurface(ordered[0], ordered[1], ordered[2], ordered[3]);
                    RalveLin.GeoObject.Face patch = RalveLin.GeoObject.Face.MakeFace(patchSurface, new SimpleShape(Border.MakeRectangle(0, 1, 0, 1)));
                    if (patch == null) return null;
                    patch.CopyAttributes(corner);
                    patch.OrientedOutward = corner.OrientedOutward;
                    result.Add(patch);
                }
                TraceGeneralChamfer("corner patches completed");
                // Removing the old local faces from every edge they touch leaves those edges open
                // on the kept faces, so they can be paired with the new stripes and patches. Edges
                // without a primary face are skipped.
                foreach (RalveLin.GeoObject.Face local in localFaces)
                    foreach (Edge edge in local.AllEdges)
                        if (edge?.PrimaryFace != null) edge.RemoveFace(local);
                TraceGeneralChamfer("old local faces detached");
                // The joining tolerance is the larger of 100·eps and 1e-8 of the rounded shell's
                // extent size; an extent of size 100 gives 1e-6. If the extent throws, the
                // eps-based value stays.
                double tolerance = Precision.eps * 100.0;
                try { tolerance = Math.Max(tolerance, rounded.GetExtent(0.0).Size * 1.0e-8); } catch { }
                TraceGeneralChamfer("connect start tolerance=" + tolerance.ToString("G17"));
                // Pairs open edges of the collected faces whose endpoints coincide within
                // tolerance. The returned count is used only for tracing.
                int connectionCount = ConnectOpenEdgesByEndpointsForGeneralChamfer(result, tolerance);
                TraceGeneralChamfer("connect completed pairs=" + connectionCount.ToString());
                RalveLin.GeoObject.Shell candidateShell = RalveLin.GeoObject.Shell.MakeShell(result.ToArray(), false);
                TraceGeneralChamfer("make shell completed");
                if (candidateShell == null) return null;
                TraceGeneralChamfer("closed check start");
                bool closed = candidateShell.IsClosed;
                TraceGeneralChamfer("closed check completed=" + closed.ToString());
                int openEdges = candidateShell.OpenEdges.Length;
                TraceGeneralChamfer("open edge check completed=" + openEdges.ToString());
                // With tracing on, each remaining open edge is listed with its face index in
                // result, its surface and curve type and three sample points, before the shell is
                // rejected below.
                if (trace && openEdges != 0)
                {
                    Edge[] openEdgeArray = candidateShell.OpenEdges;
                    for (int openIndex = 0; openIndex < openEdgeArray.Length; openIndex++)
                    {
                        Edge openEdge = openEdgeArray[openIndex];
                        if (openEdge?.Curve3D == null) continue;
                        TraceGeneralChamfer("open[" + openIndex.ToString() + "] face=" + result.IndexOf(openEdge.PrimaryFace).ToString() +
                            " surface=" + (openEdge.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                            " curve=" + openEdge.Curve3D.GetType().Name +
                            " start=" + openEdge.Curve3D.StartPoint.ToString() +
                            " end=" + openEdge.Curve3D.EndPoint.ToString() +
                            " middle=" + openEdge.Curve3D.PointAt(0.5).ToString());
                    }
                }
                // The shell is accepted only when it is closed and has no open edge; it then takes
                // the original shell's attributes.
                if (!closed || openEdges != 0) return null;
                candidateShell.CopyAttributes(shell);
                return candidateShell;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Chamfers edges with primaryDist on the primaryFace side and secondaryDist on the other
        /// face. Both distances must be positive and at least one edge is needed. It returns a new
        /// shell, or null when no strategy applies.
        /// </summary>
        public static RalveLin.GeoObject.Shell ChamferEdges(RalveLin.GeoObject.Face primaryFace, Edge[] edges, double primaryDist, double secondaryDist)
        {
            RalveLin.GeoObject.Shell shell = primaryFace?.Owner as RalveLin.GeoObject.Shell;
            if (shell == null) return null;

            if (primaryFace == null || edges == null || edges.Length == 0) return null;
            if (primaryDist <= 0 || secondaryDist <= 0) return null;
            // one edge of a closed circular rim (one half of a cylinder's or a hole's rim): the whole rim
            edges = TryExpandSingleCircularPlaneCylinderEdge(shell, edges);

            // More than two edges use only chain strategies, tried in a fixed order; the first
            // non-null result wins. If all of them fail, null is returned without reaching the
            // single-edge code below.
            if (edges.Length > 2)
            {
                RalveLin.GeoObject.Shell closedPrismTopChainResult = TryChamferGeneralClosedTangentPrismTopChain(primaryFace, edges, primaryDist, secondaryDist);
                if (closedPrismTopChainResult != null) return closedPrismTopChainResult;

                RalveLin.GeoObject.Shell openPrismTopChainPreserveFacesResult = TryChamferGeneralOpenTangentPrismTopChainPreserveFaces(primaryFace, edges, primaryDist, secondaryDist);
                if (openPrismTopChainPreserveFacesResult != null) return openPrismTopChainPreserveFacesResult;

                RalveLin.GeoObject.Shell openPrismTopChainResult = TryChamferGeneralOpenTangentPrismTopChain(primaryFace, edges, primaryDist, secondaryDist);
                if (openPrismTopChainResult != null) return openPrismTopChainResult;

                RalveLin.GeoObject.Shell capsulePrismTopChainResult = TryChamferCapsulePrismTopChain(primaryFace, edges, primaryDist, secondaryDist);
                if (capsulePrismTopChainResult != null) return capsulePrismTopChainResult;

                // With equal distances the edge loop can be rounded first and its local
                // rolling-ball topology turned into a chamfer.
                double equalTolerance = Math.Max(Precision.eps * 1000.0, Math.Max(primaryDist, secondaryDist) * 1.0e-9);
                // Distances count as equal within max(1000·eps, 1e-9 of the larger distance). For
                // 2 and 2.000000001 the difference of 1e-9 is below about 2e-9, so the rolling
                // method runs with their mean.
                if (Math.Abs(primaryDist - secondaryDist) <= equalTolerance)
                {
                    RalveLin.GeoObject.Shell generalRollingChamfer = TryChamferGeneralSurfaceLoopFromRollingTopology(primaryFace, edges, 0.5 * (primaryDist + secondaryDist));
                    if (generalRollingChamfer != null) return generalRollingChamfer;
                }

                return null;
            }

            // One or two edges first try the exact cylinder path. Two edges that it rejects end in
            // null at the next check, since only a single edge goes on.
            if (edges.Length == 1 || edges.Length == 2)
            {
                // Exact cylinder-top/plane chamfers are line/ellipse primitives. Keeping this path
                // analytic preserves all untouched cylinder faces and their reconstructed base circles.
                RalveLin.GeoObject.Shell exactCylinderChamfer = TryChamferCylinderEdges(primaryFace, edges, primaryDist, secondaryDist);
                if (exactCylinderChamfer != null) return exactCylinderChamfer;
            }

            if (edges.Length != 1) return null;

            Edge edge = edges[0];
            if (edge == null) return null;

            // The single-edge path needs a second face across the edge, and both faces must be
            // planar.
            RalveLin.GeoObject.Face secondaryFace = edge.OtherFace(primaryFace);
            if (secondaryFace == null) return null;

            Plane primaryPlane;
            Plane secondaryPlane;
            if (!TryGetPlane(primaryFace, out primaryPlane)) return null;
            if (!TryGetPlane(secondaryFace, out secondaryPlane)) return null;

            // Start and end are taken in the edge's orientation on primaryFace, so edgeDirection
            // follows that face.
            Vertex v1 = edge.StartVertex(primaryFace);
            Vertex v2 = edge.EndVertex(primaryFace);
            if (v1 == null || v2 == null) return null;

            GeoPoint p1 = v1.Position;
            GeoPoint p2 = v2.Position;
            GeoVector edgeDirection = p2 - p1;
            if (edgeDirection.IsNullVector()) return null;
            edgeDirection.Norm();

            GeoPoint edgeMid = MidPoint(p1, p2);

            // The direction vectors on each face at the edge midpoint; the chamfer offsets below
            // are measured along them.
            GeoVector inOnPrimary;
            if (!TryGetInwardDirectionOnFace(primaryFace, edge, edgeMid, edgeDirection, out inOnPrimary)) return null;

            GeoVector inOnSecondary;
            if (!TryGetInwardDirectionOnFace(secondaryFace, edge, edgeMid, edgeDirection, out inOnSecondary)) return null;

            // A concave plane-plane edge, such as a pocket rim, needs a local union rather than
            // truncation. Keep convex and unrelated concave edges on the existing path.
            if (IsConcavePlanePlaneEdge(shell, edgeMid, inOnPrimary, primaryDist, inOnSecondary, secondaryDist))
            {
                // If the union attempt fails, null is returned instead of falling through to the
                // plane cut.
                RalveLin.GeoObject.Shell pocketChamfer = TryChamferPocketConcaveEdgeByUnion(shell, p1, p2, edgeMid, inOnPrimary, primaryDist, inOnSecondary, secondaryDist);
                if (pocketChamfer != null) return pocketChamfer;

                // Misclassifying the pocket geometry must not collapse to a support wedge.
                return null;
            }

            // Plane through the chamfer corners at both face offsets.
            GeoPoint q1 = p1 + primaryDist * inOnPrimary;
            // q1 and q2 are the edge endpoints offset by primaryDist along the primary direction,
            // and r1 is the start offset by secondaryDist along the secondary one. The cut plane
            // passes through all three points.
            GeoPoint q2 = p2 + primaryDist * inOnPrimary;
            GeoPoint r1 = p1 + secondaryDist * inOnSecondary;
            // A zero span between q1 and r1 leaves no plane to build.
            GeoVector across = r1 - q1;
            if (across.IsNullVector()) return null;

            Plane cutPlane;
            try
            {
                // The plane is spanned by the edge direction and the span across the chamfer. A
                // degenerate pair makes the constructor throw, which is caught as null.
                cutPlane = new Plane(q1, q2 - q1, across);
            }
            catch
            {
                return null;
            }

            // The sample lies at a quarter of each offset, so its offsets sum to half of the
            // corner offsets and it stays on the same side of the cut plane as the original edge.
            // For offsets 2 and 4 it sits 0.5 and 1 from the midpoint. It picks the split half and
            // is passed to both rebuild attempts.
            GeoPoint keepSample = edgeMid + 0.25 * primaryDist * inOnPrimary + 0.25 * secondaryDist * inOnSecondary;

            try
            {
                // SplitByPlane gives two pieces of the shell, and ChooseChamferResult chooses
                // between them using the sample.
                var split = SplitByPlane(shell, cutPlane);
                RalveLin.GeoObject.Shell chamfered = ChooseChamferResult(split.Item1, split.Item2, keepSample);
                
                if (chamfered != null)
                {
                    // Two rebuilds are tried in order: face-consuming first, then exact wedge
                    // subtraction. If both return null, the plane-split piece is returned as it
                    // is.
                    RalveLin.GeoObject.Shell faceConsumed = TryRebuildFaceConsumingChamferForIxviTo(shell, chamfered, keepSample);
                    if (faceConsumed != null) return faceConsumed;

                    RalveLin.GeoObject.Shell rebuiltWedge = TrySubtractExactChamferWedgeForIxviTo(shell, chamfered, keepSample);
                    if (rebuiltWedge != null) return rebuiltWedge;
                }

                return chamfered;
            }
            catch
            {
                // Any exception during splitting or rebuilding gives null.
                return null;
            }
        }

        /// <summary>
        /// A single selected circular edge between a planar face and a cylinder may be widened to
        /// every circular edge bordering the same planar face against a matching cylinder, so the
        /// chamfer runs around the whole rim. Any other input comes back unchanged.
        /// </summary>
        private static Edge[] TryExpandSingleCircularPlaneCylinderEdge(RalveLin.GeoObject.Shell shell, Edge[] selectedEdges)
        {
            if (shell == null || selectedEdges == null || selectedEdges.Length != 1) return selectedEdges;

            Edge sample = selectedEdges[0];
            if (sample == null || sample.PrimaryFace == null || sample.SecondaryFace == null) return selectedEdges;

            RalveLin.GeoObject.Ellipse sampleEllipse = sample.Curve3D as RalveLin.GeoObject.Ellipse;
            if (sampleEllipse == null || !sampleEllipse.IsCircle) return selectedEdges;

            RalveLin.GeoObject.Face planeFace;
            RalveLin.GeoObject.ICylinder sampleCylinder;
            if (sample.PrimaryFace.Surface is RalveLin.GeoObject.PlaneSurface)
            {
                planeFace = sample.PrimaryFace;
                sampleCylinder = sample.SecondaryFace.Surface as RalveLin.GeoObject.ICylinder;
            }
            else if (sample.SecondaryFace.Surface is RalveLin.GeoObject.PlaneSurface)
            {
                planeFace = sample.SecondaryFace;
                sampleCylinder = sample.PrimaryFace.Surface as RalveLin.GeoObject.ICylinder;
            }
            else
            {
                return selectedEdges;
            }

            if (sampleCylinder == null) return selectedEdges;

            GeoVector axis = sampleCylinder.Axis.Direction;
            if (axis.IsNullVector()) return selectedEdges;
            axis.Norm();

            // The tolerance is 1e-6 of the circle radius, with 1000·eps as a floor; radius 5 gives
            // 5e-6.
            double tolerance = Math.Max(sampleEllipse.Radius * 1.0e-6, Precision.eps * 1000.0);
            List<Edge> cap = new List<Edge>();

            foreach (Edge candidate in shell.Edges)
            {
                if (candidate == null || candidate.PrimaryFace == null || candidate.SecondaryFace == null) continue;

                RalveLin.GeoObject.Ellipse ellipse = candidate.Curve3D as RalveLin.GeoObject.Ellipse;
                if (ellipse == null || !ellipse.IsCircle) continue;

                RalveLin.GeoObject.Face candidatePlaneFace;
                RalveLin.GeoObject.ICylinder candidateCylinder;
                if (ReferenceEquals(candidate.PrimaryFace, planeFace))
                {
                    candidatePlaneFace = candidate.PrimaryFace;
                    candidateCylinder = candidate.SecondaryFace.Surface as RalveLin.GeoObject.ICylinder;
                }
                else if (ReferenceEquals(candidate.SecondaryFace, planeFace))
                {
                    candidatePlaneFace = candidate.SecondaryFace;
                    candidateCylinder = candidate.PrimaryFace.Surface as RalveLin.GeoObject.ICylinder;
                }
                else
                {
                    continue;
                }

                if (!ReferenceEquals(candidatePlaneFace, planeFace) || candidateCylinder == null) continue;
                if (Math.Abs(ellipse.Radius - sampleEllipse.Radius) > tolerance) continue;
                // Circles must match in radius and centre within tolerance. The cylinder must
                // match in radius and axis direction, and its axis must pass through the sample
                // centre, checked by dropping the centre onto the axis.
                if ((ellipse.Center | sampleEllipse.Center) > tolerance) continue;

                GeoVector candidateAxis = candidateCylinder.Axis.Direction;
                if (candidateAxis.IsNullVector()) continue;
                candidateAxis.Norm();

                if (Math.Abs(candidateCylinder.Radius - sampleCylinder.Radius) > tolerance) continue;
                if (!Precision.SameDirection(candidateAxis, axis, false)) continue;

                GeoPoint projected = Geometry.DropPL(sampleEllipse.Center, candidateCylinder.Axis.Location, candidateAxis);
                if ((projected | sampleEllipse.Center) > tolerance) continue;

                cap.Add(candidate);
            }

            // Fewer than two matches leave the selection unchanged.
            if (cap.Count <= 1) return selectedEdges;

            Edge[] ordered = cap.ToArray();
            RalveLin.GeoObject.Path orderedPath;
            // The matched pieces must join by geometry into one closed smooth path; otherwise the
            // single selected edge is kept.
            if (!TryOrderClosedSmoothCurvePathByGeometry(ordered, out orderedPath, false) || orderedPath == null || !orderedPath.IsClosed)
            {
                return selectedEdges;
            }

            return ordered;
        }

        /// <summary>
        /// Orders edges lying on one common face so they follow that face's outline or a hole loop,
        /// starting at the beginning of their run. The input comes back unchanged when there is no
        /// common face, an edge is null or repeated, the loops cannot be read, or no loop holds the
        /// selection as one contiguous run.
        /// </summary>
        private static Edge[] IxviToOrderFilletEdgesByCommonFaceLoop(Edge[] edges)
        {
            RalveLin.GeoObject.Face commonFace;
            if (edges == null || edges.Length < 2 || !TryGetCommonFace(edges, out commonFace) || commonFace == null) return edges;

            HashSet<Edge> selected = new HashSet<Edge>();
            for (int i = 0; i < edges.Length; i++)
            {
                if (edges[i] == null || !selected.Add(edges[i])) return edges;
            }

            List<Edge[]> loops = new List<Edge[]>();
            try
            {
                Edge[] outline = commonFace.OutlineEdges;
                if (outline != null && outline.Length > 0) loops.Add(outline);
                for (int h = 0; h < commonFace.HoleCount; h++)
                {
                    Edge[] hole = commonFace.HoleEdges(h);
                    if (hole != null && hole.Length > 0) loops.Add(hole);
                }
            }
            catch
            {
                return edges;
            }

            for (int loop = 0; loop < loops.Count; loop++)
            {
                Edge[] loopEdges = loops[loop];
                List<int> selectedIndexes = new List<int>();
                for (int i = 0; i < loopEdges.Length; i++) if (selected.Contains(loopEdges[i])) selectedIndexes.Add(i);
                // A loop is considered only if it contains every selected edge.
                if (selectedIndexes.Count != selected.Count) continue;

                // The selected edges must form one cyclically contiguous run of the loop. Do not
                // reorder an interrupted set.
                int runs = 0;
                int runStart = selectedIndexes[0];
                for (int i = 0; i < selectedIndexes.Count; i++)
                {
                    int current = selectedIndexes[i];
                    int next = selectedIndexes[(i + 1) % selectedIndexes.Count];
                    // Counts gaps between successive selected positions, wrapping at the end. For
                    // a loop of 6 with positions 0, 4 and 5, the step from 0 to 4 is a gap (runs
                    // 1, runStart 4), while 4 to 5 and 5 to 0 are steps of 1, so the run is 4, 5,
                    // 0. A selection covering the whole loop has no gap and starts at its first
                    // position.
                    int cyclicDistance = (next - current + loopEdges.Length) % loopEdges.Length;
                    if (cyclicDistance != 1)
                    {
                        ++runs;
                        runStart = next;
                    }
                }
                if (runs > 1) return edges;

                // Walking the loop from runStart collects the selected edges in loop order.
                List<Edge> ordered = new List<Edge>(selected.Count);
                for (int i = 0; i < loopEdges.Length; i++)
                {
                    Edge candidate = loopEdges[(runStart + i) % loopEdges.Length];
                    if (selected.Contains(candidate)) ordered.Add(candidate);
                }
                // A loop yields a result only when it supplies as many edges as the input holds;
                // otherwise the next loop is tried.
                if (ordered.Count == edges.Length) return ordered.ToArray();
            }

            return edges;
        }

        /// <summary>
        /// Rounds an edge set of at least two separate chains, each of at least two edges, one
        /// chain at a time with TryRoundExistingFilletPlanarBoundaryChainLocally. The result must
        /// pass the open-edge, consistency and face-loop checks, or null is returned.
        /// </summary>
        private static RalveLin.GeoObject.Shell TryRoundDisconnectedExistingFilletPlanarBoundaryChainsLocally(
            RalveLin.GeoObject.Shell toRound, Edge[] edges, double radius, bool trace)
        {
            // Distance between two curves of the same runtime type: the largest gap over samples
            // at 0, 0.25, 0.5, 0.75 and 1. When reverse is set, the candidate parameters are
            // mirrored as 1−t. Different types or a non-finite gap give double.MaxValue.
            double CurveMatchDistance(RalveLin.GeoObject.ICurve source, RalveLin.GeoObject.ICurve candidate, bool reverse)
            {
                if (source == null || candidate == null || source.GetType() != candidate.GetType()) return double.MaxValue;
                double maxError = 0.0;
                for (int i = 0; i <= 4; i++)
                {
                    double sourceParameter = i * 0.25;
                    double candidateParameter = reverse ? 1.0 - sourceParameter : sourceParameter;
                    double error = source.PointAt(sourceParameter) | candidate.PointAt(candidateParameter);
                    if (!double.IsFinite(error)) return double.MaxValue;
                    maxError = Math.Max(maxError, error);
                }
                return maxError;
            }

            if (toRound == null || edges == null || edges.Length < 4) return null;
            // The endpoint tolerance is 1e-7 of the radius, with 1000·eps as a floor; radius 2
            // gives 2e-7.
            double endpointTolerance = Math.Max(radius * 1.0e-7, Precision.eps * 1000.0);

            // Two edges touch if they share a vertex object or, failing that, if any pair of their
            // endpoint positions lies within endpointTolerance. An edge with a missing vertex
            // touches nothing.
            bool ShareEndpoint(Edge first, Edge second)
            {
                if (first == null || second == null || first.Vertex1 == null || first.Vertex2 == null || second.Vertex1 == null || second.Vertex2 == null) return false;
                if (ReferenceEquals(first.Vertex1, second.Vertex1) || ReferenceEquals(first.Vertex1, second.Vertex2) ||
                    ReferenceEquals(first.Vertex2, second.Vertex1) || ReferenceEquals(first.Vertex2, second.Vertex2))
                    return true;

                return (first.Vertex1.Position | second.Vertex1.Position) <= endpointTolerance ||
                       (first.Vertex1.Position | second.Vertex2.Position) <= endpointTolerance ||
                       (first.Vertex2.Position | second.Vertex1.Position) <= endpointTolerance ||
                       (first.Vertex2.Position | second.Vertex2.Position) <= endpointTolerance;
            }

            // Each rounding builds a new shell, so later chains must be found again on it. Each
            // source edge is matched to the unused current edge whose curve is closest in either
            // direction, greedily in source order. A best error above max(1e-6·radius, 5000·eps)
            // fails the whole mapping.
            Edge[] MapComponentToCurrentShell(List<Edge> sourceComponent, RalveLin.GeoObject.Shell currentShell)
            {
                Edge[] currentEdges = currentShell.Edges;
                Edge[] mapped = new Edge[sourceComponent.Count];
                HashSet<Edge> used = new HashSet<Edge>();
                double maxError = Math.Max(radius * 1.0e-6, Precision.eps * 5000.0);
                for (int i = 0; i < sourceComponent.Count; i++)
                {
                    Edge source = sourceComponent[i];
                    Edge best = null;
                    double bestError = double.MaxValue;
                    for (int j = 0; j < currentEdges.Length; j++)
                    {
                        Edge candidate = currentEdges[j];
                        if (candidate == null || used.Contains(candidate)) continue;
                        double error = Math.Min(CurveMatchDistance(source.Curve3D, candidate.Curve3D, false),
                                                CurveMatchDistance(source.Curve3D, candidate.Curve3D, true));
                        if (error < bestError) { bestError = error; best = candidate; }
                    }
                    if (best == null || bestError > maxError) return null;
                    mapped[i] = best;
                    used.Add(best);
                }
                return mapped;
            }

            List<List<Edge>> components = new List<List<Edge>>();
            HashSet<Edge> remaining = new HashSet<Edge>();
            // Null or duplicate edges reject the input.
            for (int i = 0; i < edges.Length; i++)
            {
                if (edges[i] == null || !remaining.Add(edges[i])) return null;
            }

            // A breadth-first search splits the edges into components linked by ShareEndpoint.
            // Each pass seeds from any remaining edge and pulls in every remaining edge that
            // touches a dequeued one.
            while (remaining.Count > 0)
            {
                Edge seed = null;
                foreach (Edge candidate in remaining) { seed = candidate; break; }
                if (seed == null) return null;
                var component = new List<Edge>();
                var queue = new Queue<Edge>();
                remaining.Remove(seed);
                queue.Enqueue(seed);
                while (queue.Count > 0)
                {
                    Edge edge = queue.Dequeue();
                    component.Add(edge);
                    var adjacent = new List<Edge>();
                    foreach (Edge candidate in remaining)
                    {
                        if (ShareEndpoint(edge, candidate)) adjacent.Add(candidate);
                    }
                    for (int i = 0; i < adjacent.Count; i++)
                    {
                        remaining.Remove(adjacent[i]);
                        queue.Enqueue(adjacent[i]);
                    }
                }
                components.Add(component);
            }

            // Only a truly disconnected set is handled: a single component, or any component of
            // one edge, gives null.
            if (components.Count < 2) return null;
            for (int i = 0; i < components.Count; i++) if (components[i].Count < 2) return null;

            // Round each chain on its own; later chains are mapped onto the edges of the current shell.
            RalveLin.GeoObject.Shell current = toRound;
            for (int component = 0; component < components.Count; component++)
            {
                // The first chain uses the given edges of toRound; later chains are mapped onto
                // the shell from the previous rounding. Each chain is then ordered along its
                // common face loop.
                Edge[] componentEdges = component == 0 ? components[component].ToArray() : MapComponentToCurrentShell(components[component], current);
                if (componentEdges == null) return null;
                componentEdges = IxviToOrderFilletEdgesByCommonFaceLoop(componentEdges);

                // Each chain must round successfully; one failure returns null and drops the
                // earlier chains' results.
                RalveLin.GeoObject.Shell rounded = TryRoundExistingFilletPlanarBoundaryChainLocally(current, componentEdges, radius);
                if (rounded == null) return null;
                current = rounded;
            }

            // Once all chains are done, connected edges of each face that lie on the same surface
            // are merged, then the edge cache and vertices are refreshed. Exceptions from the
            // refresh are ignored.
            foreach (RalveLin.GeoObject.Face face in current.Faces)
            {
                face.CombineConnectedSameSurfaceEdges();
            }

            try { current.ClearEdgeCache(); } catch { }
            try { current.RecalcVertices(); } catch { }

            // The validation tolerance is 1e-5 of the radius, with 10000·eps as a floor; radius 2
            // gives 2e-5.
            double outputTolerance = Math.Max(radius * 1.0e-5, Precision.eps * 10000.0);
            RalveLin.GeoObject.BRepFaceLoopValidationReport finalReport;
            if (current.OpenEdges.Length != 0 ||
                !current.CheckConsistency() ||
                !RalveLin.GeoObject.BRepFaceLoopValidator.ValidateShell(current, outputTolerance, out finalReport))
                return null;

            // Success is reported only with tracing on, and a failed write is ignored.
            if (trace)
            {
                try { Console.Error.WriteLine("[RoundEdges] exact disconnected existing-fillet chains=" + components.Count.ToString() + " succeeded"); }
                catch { }
            }

            return current;
        }
    }
}
