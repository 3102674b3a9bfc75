/*
 * Repairs a face's boundary edges before splitting, builds replacement outlines when holes touch
 * or cancel a face's outline, and keeps cloned operand shells for later queries. Boundary repair
 * gathers a pool of vertices and a tolerance, then replaces each edge that lacks a 2D curve or
 * vertices on the face with a clone projected onto the surface. Those clones snap their ends to
 * pooled vertices, so they connect with neighbouring edges. The outline builder cancels edges
 * shared by outline and holes, filters what remains, and closes it into positively oriented cycles
 * through a chain of cycle searches. The capture methods must run while shell1 and shell2 are
 * intact, because the union queries read only the stored clones.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin {
    /// <summary>
    /// Boolean operations for Shells. In this class: Shells must be closed and
    /// without selfintersections or double faces. The faces may have holes.
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem> {
        /// <summary>
        /// Returns the nearest vertex in the set when it lies within tolerance; otherwise creates a
        /// vertex and adds it, so a later call at the same point reuses it. With a null set, a
        /// fresh vertex is returned and not registered anywhere. Because the comparison is strict,
        /// the first candidate found at the minimum distance wins a tie. Example: with tolerance
        /// 1e-6, a candidate at 4e-7 is reused, while a nearest candidate at 3e-6 leads to a new
        /// vertex.
        /// </summary>
        private Vertex IxviToFindOrCreateBoundaryVertex(Set<Vertex> vertices, GeoPoint point, double tolerance)
        {
            if (vertices == null)
            {
                return new Vertex(point);
            }
            Vertex best = null;
            double bestDistance = double.MaxValue;
            foreach (Vertex candidate in vertices)
            {
                if (candidate == null)
                {
                    continue;
                }
                // Distance between the candidate position and the requested point.
                double distance = candidate.Position | point;
                if (distance < bestDistance)
                {
                    bestDistance = distance;
                    best = candidate;
                }
            }
            if (best != null && bestDistance <= tolerance)
            {
                return best;
            }
            Vertex result = new Vertex(point);
            vertices.Add(result);
            return result;
        }
        /// <summary>
        /// Returns the largest of precision*1000, 1e-7 and one billionth of the face's
        /// parameter-domain size. Example: if precision*1000 is below 1e-7 and the domain size is
        /// 1e4, the result is max(1e-7, 1e-5) = 1e-5. If reading the domain throws, the value
        /// computed before the try block is kept.
        /// </summary>
        private double IxviToFaceBoundaryRepairTolerance(RalveLin.GeoObject.Face face)
        {
            double result = Math.Max(precision * 1000.0, 1e-7);
            try
            {
                BoundingRect boundingRect = face.Domain;
                result = Math.Max(result, boundingRect.Size * 1e-9);
            }
            catch
            {
            }
            return result;
        }
        /// <summary>
        /// An edge counts as usable only if it reports a 2D curve and both vertices for this face.
        /// Any exception is treated as unusable, which makes the caller try to replace the edge.
        /// </summary>
        private static bool IxviToEdgeIsUsableOnFace(Edge edge, RalveLin.GeoObject.Face face)
        {
            if (edge == null || face == null)
            {
                return false;
            }
            try
            {
                return edge.Curve2D(face) != null
                    && edge.StartVertex(face) != null
                    && edge.EndVertex(face) != null;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Decides the orientation of a projected curve by comparing the two ways of pairing its
        /// mapped endpoints with the 3D endpoints. A tie counts as forward. Example: if the ends
        /// map exactly onto start and end, the forward sum is 0 and the reverse sum is twice the
        /// chord length, so the result is true. A closed curve gives equal sums and is therefore
        /// also forward. Null arguments or any exception also return true.
        /// </summary>
        private static bool IxviToCurve2DFollowsCurve3D(RalveLin.GeoObject.Face face, ICurve curve3d, ICurve2D curve2d)
        {
            if (face == null || curve3d == null || curve2d == null)
            {
                return true;
            }
            try
            {
                GeoPoint edgeStart = curve3d.StartPoint;
                GeoPoint edgeEnd = curve3d.EndPoint;
                GeoPoint surfaceStart = face.Surface.PointAt(curve2d.StartPoint);
                GeoPoint surfaceEnd = face.Surface.PointAt(curve2d.EndPoint);
                double forwardDistance = (surfaceStart | edgeStart) + (surfaceEnd | edgeEnd);
                double reverseDistance = (surfaceStart | edgeEnd) + (surfaceEnd | edgeStart);
                return forwardDistance <= reverseDistance;
            }
            catch
            {
                return true;
            }
        }
        /// <summary>
        /// Builds a clone of the source edge that takes this face as its primary face. Its 2D curve
        /// comes from projecting the 3D curve onto the face's surface. The result is null when the
        /// projection fails or the clone has no 3D curve. Both ends are snapped through the shared
        /// vertex pool, so the new edge meets intersection edges and other repaired edges at the
        /// same Vertex objects.
        /// </summary>
        private Edge IxviToCreateFaceLocalBoundaryEdge(
            RalveLin.GeoObject.Face face,
            Edge source,
            Set<Vertex> sharedVertices,
            double tolerance)
        {
            if (face == null || source?.Curve3D == null)
            {
                return null;
            }
            ICurve2D projected = null;
            try
            {
                projected = face.Surface.GetProjectedCurve(source.Curve3D, Precision.eps);
                if (projected != null)
                {
                    try
                    {
                        // If the periodic shift fails, the projection is kept unshifted rather
                        // than discarded.
                        SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, projected);
                    }
                    catch
                    {
                    }
                }
            }
            catch
            {
                projected = null;
            }
            if (projected == null)
            {
                return null;
            }
            Edge result = source.Clone() as Edge;
            if (result?.Curve3D == null)
            {
                return null;
            }
            // The direction flag must be known before SetPrimary, which stores the 2D curve
            // together with that orientation.
            bool sameDirection = IxviToCurve2DFollowsCurve3D(face, result.Curve3D, projected);
            result.SetPrimary(face, projected, sameDirection);
            result.SetVertices(
                IxviToFindOrCreateBoundaryVertex(sharedVertices, result.Curve3D.StartPoint, tolerance),
                IxviToFindOrCreateBoundaryVertex(sharedVertices, result.Curve3D.EndPoint, tolerance));
            result.Owner = face;
            return result;
        }
        /// <summary>
        /// Replaces every boundary edge that is not usable on the face and returns the number
        /// replaced. Null or empty originalEdges returns 0 and changes nothing. Both sets are
        /// passed by ref because, after at least one repair, they are rebound to sets taken from
        /// the face's current edges. An edge that cannot be projected or swapped is left in place,
        /// and only a trace line is written.
        /// </summary>
        private int IxviToNormalizeFaceBoundaryEdgesForSplit(
            RalveLin.GeoObject.Face face,
            Set<Edge> intersectionEdges,
            ref Set<Edge> originalEdges,
            ref Set<Edge> faceEdges)
        {
            if (face == null || originalEdges == null || originalEdges.Count == 0)
            {
                return 0;
            }
            // The pool is seeded from the intersection edges first and then from the original
            // boundary edges, so that repaired edge ends land on vertices that already exist.
            Set<Vertex> sharedVertices = new Set<Vertex>();
            if (intersectionEdges != null)
            {
                foreach (Edge intersectionEdge in intersectionEdges)
                {
                    IxviToCollectEdgeVertices(sharedVertices, intersectionEdge);
                }
            }
            foreach (Edge originalEdge in originalEdges)
            {
                IxviToCollectEdgeVertices(sharedVertices, originalEdge);
            }
            double tolerance = IxviToFaceBoundaryRepairTolerance(face);
            int repaired = 0;
            // Iterates a clone because a successful repair removes and adds entries in
            // originalEdges during the loop.
            foreach (Edge originalEdge in originalEdges.Clone())
            {
                if (originalEdge == null)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("Result normalize skipped null original edge face=" + IxviToDescribeBRepFace(face));
                    }
                    continue;
                }
                if (IxviToEdgeIsUsableOnFace(originalEdge, face))
                {
                    continue;
                }
                Edge localEdge = IxviToCreateFaceLocalBoundaryEdge(face, originalEdge, sharedVertices, tolerance);
                if (localEdge == null)
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("Result normalize failed create local edge face=" + IxviToDescribeBRepFace(face)
                            + " edge=" + IxviToDescribeBRepEdge(originalEdge, face)
                            + " curve=" + (originalEdge.Curve3D?.GetType().Name ?? "null"));
                    }
                    continue;
                }
                // If the face rejects the swap, the sets are not touched, so they still describe
                // the face's actual boundary.
                if (!face.IxviToReplaceBoundaryEdgeReference(originalEdge, localEdge))
                {
                    if (IxviToTraceBRepOperationEnabled)
                    {
                        IxviToTraceBRepOperation("Result normalize failed replace boundary face=" + IxviToDescribeBRepFace(face)
                            + " old=" + IxviToDescribeBRepEdge(originalEdge, face)
                            + " new=" + IxviToDescribeBRepEdge(localEdge, face));
                    }
                    continue;
                }
                // The old edge is swapped for the local one in both sets; faceEdges may be null,
                // hence the conditional calls.
                originalEdges.Remove(originalEdge);
                originalEdges.Add(localEdge);
                faceEdges?.Remove(originalEdge);
                faceEdges?.Add(localEdge);
                repaired++;
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("Result normalized original boundary edge face=" + IxviToDescribeBRepFace(face)
                        + " old=" + IxviToDescribeBRepEdge(originalEdge, face)
                        + " new=" + IxviToDescribeBRepEdge(localEdge, face));
                }
            }
            // After any repair, both sets are rebuilt from the face itself so they match its
            // boundary exactly. faceEdges gets a new set built from AllEdgesSet, while
            // originalEdges takes the returned set as it is.
            if (repaired > 0)
            {
                faceEdges = new Set<Edge>(face.AllEdgesSet);
                originalEdges = face.AllEdgesSet;
                if (IxviToTraceBRepOperationEnabled)
                {
                    IxviToTraceBRepOperation("Result normalized face boundary face=" + IxviToDescribeBRepFace(face)
                        + " repaired=" + repaired.ToString());
                }
            }
            return repaired;
        }
		/// <summary>
		/// Builds outlines for the region left when holes share edges with the outline. The edge
		/// set used is the symmetric difference, where an edge shared by outline and a hole
		/// cancels. Returning true with an empty list means everything cancelled and no face
		/// remains. Returning true with entries gives the accepted cycles. False means the case
		/// does not apply or no cycle could be built.
		/// </summary>
		private static bool IxviToTryBuildTouchingComplementOutlines(
			RalveLin.GeoObject.Face faceToSplit,
			Edge[] outline,
			Edge[][] holes,
			out List<IxviToTouchingComplementOutline> replacementOutlines)
		{
			replacementOutlines = null;
			// Requires a non-empty outline and at least one hole; otherwise the face is not a
			// touching case.
			if (faceToSplit == null || outline == null || outline.Length == 0 || holes == null || holes.Length == 0)
			{
				return false;
			}
			HashSet<Edge> outlineSet = new HashSet<Edge>(outline);
			// Seeded with the outline, so that toggling hole edges below leaves the edges that
			// belong to exactly one side.
			Set<Edge> symmetricEdges = new Set<Edge>();
			foreach (Edge edge in outline)
			{
				if (edge != null)
				{
					symmetricEdges.Add(edge);
				}
			}
			bool hasSharedHoleBoundary = false;
			bool hasExternalHoleBoundary = false;
			int sharedHoleEdgeCount = 0;
			for (int i = 0; i < holes.Length; ++i)
			{
				Edge[] hole = holes[i];
				// Any empty or null hole aborts the whole attempt.
				if (hole == null || hole.Length == 0)
				{
					return false;
				}
				bool holeSharesOutline = false;
				for (int j = 0; j < hole.Length; ++j)
				{
					if (hole[j] != null && outlineSet.Contains(hole[j]))
					{
						holeSharesOutline = true;
						sharedHoleEdgeCount++;
						break;
					}
				}
				// A hole that shares no edge with the outline is tolerated only when it is the
				// sole hole; with several holes, one detached hole makes the method return false.
				if (!holeSharesOutline)
				{
					if (holes.Length != 1)
					{
						return false;
					}
					hasExternalHoleBoundary = true;
				}
				else
				{
					hasSharedHoleBoundary = true;
				}
				// Toggles each hole edge. Example: outline {a,b,c,d} and hole {c,e,f} give
				// {a,b,d,e,f}, because c appears twice and cancels.
				for (int j = 0; j < hole.Length; ++j)
				{
					Edge edge = hole[j];
					if (edge == null)
					{
						continue;
					}
					if (symmetricEdges.Contains(edge))
					{
						symmetricEdges.Remove(edge);
					}
					else
					{
						symmetricEdges.Add(edge);
					}
				}
			}
			int exactPcurveCandidateCount = 0;
			// For a single detached hole, chains whose 2D curves coincide within eps*100 are
			// removed. If any are found, the hole counts as touching after all, and the count is
			// kept for the later trace.
			if (hasExternalHoleBoundary &&
				IxviToRemovePcurveEquivalentIntersectionChains(
					symmetricEdges,
					faceToSplit,
					Precision.eps * 100.0,
					out exactPcurveCandidateCount))
			{
				hasSharedHoleBoundary = true;
			}
			if (hasExternalHoleBoundary && !hasSharedHoleBoundary)
			{
				if (IxviToTraceBRepOperationEnabled)
				{
					IxviToTraceBRepOperation("TouchingComplement no touching pcurve face=" + IxviToDescribeBRepFace(faceToSplit));
				}
				return false;
			}
			// Without any shared or equivalent boundary, the outline and holes stay as they are
			// and the caller keeps its normal handling.
			if (!hasSharedHoleBoundary)
			{
				return false;
			}
			// Outline and holes cancelled exactly, so the face disappears.
			if (symmetricEdges.Count == 0)
			{
				replacementOutlines = new List<IxviToTouchingComplementOutline>();
				if (IxviToTraceBRepOperationEnabled)
				{
					IxviToTraceBRepOperation("TouchingComplement exact boundary cancellation leaves no face=" + IxviToDescribeBRepFace(faceToSplit));
				}
				return true;
			}
			if (IxviToTraceBRepOperationEnabled)
			{
				IxviToTraceBRepOperation("TouchingComplement symmetric face=" + IxviToDescribeBRepFace(faceToSplit)
					+ " outlineEdges=" + outline.Length.ToString()
					+ " holes=" + holes.Length.ToString()
					+ " shared=" + sharedHoleEdgeCount.ToString()
					+ " symmetricEdges=" + symmetricEdges.Count.ToString());
				IxviToTraceBRepOperation("TouchingComplement outline " + IxviToDescribeLoopEdges(outline, faceToSplit));
				for (int i = 0; i < holes.Length; ++i)
				{
					IxviToTraceBRepOperation("TouchingComplement hole[" + i.ToString() + "] " + IxviToDescribeLoopEdges(holes[i], faceToSplit));
				}
				foreach (Edge edge in symmetricEdges)
				{
					IxviToTraceBRepOperation("TouchingComplement symmetricEdge " + IxviToDescribeBRepEdge(edge, faceToSplit));
				}
			}
			// Every outline, hole and remaining edge, collected before further removals. Later
			// conflict checks compare candidate cycles against this full set, not against the
			// filtered edges.
			HashSet<Edge> allLoopEdges = new HashSet<Edge>();
			foreach (Edge edge in symmetricEdges)
			{
				if (edge != null)
				{
					allLoopEdges.Add(edge);
				}
			}
			IxviToAddLoopEdges(allLoopEdges, outline);
			for (int i = 0; i < holes.Length; ++i)
			{
				IxviToAddLoopEdges(allLoopEdges, holes[i]);
			}
			int removedPcurveEquivalentEdges = 0;
			// A second equivalence pass runs on what is left. Counts from both passes are summed,
			// so the trace reports all edges removed this way.
			bool addedSymmetricPcurveEquivalence = IxviToRemovePcurveEquivalentIntersectionChains(
				symmetricEdges,
				faceToSplit,
				Precision.eps * 100.0,
				out removedPcurveEquivalentEdges);
			removedPcurveEquivalentEdges += exactPcurveCandidateCount;
			addedSymmetricPcurveEquivalence = addedSymmetricPcurveEquivalence || exactPcurveCandidateCount > 0;
			if (addedSymmetricPcurveEquivalence && IxviToTraceBRepOperationEnabled)
			{
				IxviToTraceBRepOperation("TouchingComplement pcurve-normalized face=" + IxviToDescribeBRepFace(faceToSplit)
					+ " removedEdges=" + removedPcurveEquivalentEdges.ToString()
					+ " remainingEdges=" + symmetricEdges.Count.ToString());
			}
			if (symmetricEdges.Count == 0)
			{
				replacementOutlines = new List<IxviToTouchingComplementOutline>();
				if (IxviToTraceBRepOperationEnabled)
				{
					IxviToTraceBRepOperation("TouchingComplement pcurve cancellation leaves no face=" + IxviToDescribeBRepFace(faceToSplit));
				}
				return true;
			}
			// Drops original boundary edges that compete with intersection edges within eps*100;
			// the return value only drives the trace.
			bool hasOriginalIntersectionConflict = IxviToRemoveOriginalEdgesCompetingWithIntersections(
				symmetricEdges,
				faceToSplit,
				allLoopEdges,
				Precision.eps * 100.0);
			if (hasOriginalIntersectionConflict && IxviToTraceBRepOperationEnabled)
			{
				IxviToTraceBRepOperation("TouchingComplement filtered symmetric face=" + IxviToDescribeBRepFace(faceToSplit)
					+ " symmetricEdges=" + symmetricEdges.Count.ToString());
			}
			if (symmetricEdges.Count == 0)
			{
				replacementOutlines = new List<IxviToTouchingComplementOutline>();
				return true;
			}
			// Separate copies feed the graph search and the fallback searches, so the fallbacks
			// start from the full filtered set whatever generateCycles does with its argument.
			Set<Edge> representativeEdgesForGraph = new Set<Edge>(symmetricEdges);
			Set<Edge> edgesForCycles = new Set<Edge>(symmetricEdges);
			List<List<Edge>> cycles;
			try
			{
				// An exception here aborts the attempt instead of propagating.
				cycles = generateCycles(representativeEdgesForGraph, faceToSplit, Precision.eps);
			}
			catch
			{
				if (IxviToTraceBRepOperationEnabled)
				{
					IxviToTraceBRepOperation("TouchingComplement generateCycles failed face=" + IxviToDescribeBRepFace(faceToSplit));
				}
				return false;
			}
			if (IxviToTraceBRepOperationEnabled)
			{
				IxviToTraceBRepOperation("TouchingComplement cycles face=" + IxviToDescribeBRepFace(faceToSplit)
					+ " cycles=" + (cycles == null ? "<null>" : cycles.Count.ToString()));
			}
			bool usedSimpleVertexCycles = false;
			List<IxviToOrientedEdgeCycle> simpleCycles = null;
			// The fallback chain runs only when the graph search yields nothing. Simple vertex
			// cycles at eps*100 are tried first, then point-graph cycles at the looser eps*1000.
			// Only if both fail does the method return false.
			if (cycles == null || cycles.Count == 0)
			{
				if (!IxviToTryBuildSimpleVertexCycles(
					edgesForCycles,
					faceToSplit,
					Precision.eps * 100.0,
					out simpleCycles,
					true))
				{
					if (IxviToTraceBRepOperationEnabled)
					{
						IxviToTraceBRepOperation("TouchingComplement try point graph face=" + IxviToDescribeBRepFace(faceToSplit));
					}
					if (IxviToTryBuildPointGraphCycles(
						edgesForCycles,
						faceToSplit,
						Precision.eps * 1000.0,
						out simpleCycles,
						true))
					{
						if (IxviToTraceBRepOperationEnabled)
						{
							IxviToTraceBRepOperation("TouchingComplement point graph cycles face=" + IxviToDescribeBRepFace(faceToSplit)
								+ " cycles=" + simpleCycles.Count.ToString());
						}
					}
					else
					{
						if (IxviToTraceBRepOperationEnabled)
						{
							IxviToTraceBRepOperation("TouchingComplement simple vertex cycles failed face=" + IxviToDescribeBRepFace(faceToSplit));
						}
						return false;
					}
				}
				// Set after either fallback succeeds, since both deliver IxviToOrientedEdgeCycle
				// lists in simpleCycles.
				usedSimpleVertexCycles = true;
				if (IxviToTraceBRepOperationEnabled)
				{
					IxviToTraceBRepOperation("TouchingComplement simple vertex cycles face=" + IxviToDescribeBRepFace(faceToSplit)
						+ " cycles=" + simpleCycles.Count.ToString());
				}
			}
			replacementOutlines = new List<IxviToTouchingComplementOutline>();
			if (usedSimpleVertexCycles)
			{
				foreach (IxviToOrientedEdgeCycle simpleCycle in simpleCycles)
				{
					// A cycle needs at least two edges to enclose any area.
					if (simpleCycle == null || simpleCycle.Edges.Count < 2)
					{
						continue;
					}
					string reason;
					if (IxviToCycleHasConflictingVertexPairEdges(
						faceToSplit,
						simpleCycle.Edges,
						allLoopEdges,
						Precision.eps * 100.0,
						out reason))
					{
						if (IxviToTraceBRepOperationEnabled)
						{
							IxviToTraceBRepOperation("TouchingComplement reject simple cycle face=" + IxviToDescribeBRepFace(faceToSplit)
								+ " reason=" + reason);
						}
						continue;
					}
					// The cycle is oriented so its area is positive, and the edges flipped for
					// that are recorded. A failure or exception drops just this cycle, and the
					// remaining cycles are still examined.
					double signedArea = 0.0;
					try
					{
						if (!IxviToTryOrientCyclePositive(faceToSplit, simpleCycle, out signedArea))
						{
							if (IxviToTraceBRepOperationEnabled)
							{
								IxviToTraceBRepOperation("TouchingComplement reject zero/invalid simple cycle face=" + IxviToDescribeBRepFace(faceToSplit)
									+ " edges=" + simpleCycle.Edges.Count.ToString()
									+ " area=" + signedArea.ToString("G9"));
							}
							continue;
						}
					}
					catch
					{
						continue;
					}
					IxviToTouchingComplementOutline replacementOutline = new IxviToTouchingComplementOutline();
					replacementOutline.Edges = simpleCycle.Edges.ToArray();
					// Edges that had to be reversed to orient the cycle travel with the outline,
					// so the caller can flip them on the source face.
					replacementOutline.ReverseOnSourceFace = new HashSet<Edge>(simpleCycle.ReverseOnFace);
					replacementOutlines.Add(replacementOutline);
					if (IxviToTraceBRepOperationEnabled)
					{
						IxviToTraceBRepOperation("TouchingComplement accepted simple cycle face=" + IxviToDescribeBRepFace(faceToSplit)
							+ " edges=" + simpleCycle.Edges.Count.ToString()
							+ " area=" + signedArea.ToString("G9")
							+ " reversed=" + simpleCycle.ReverseOnFace.Count.ToString());
						IxviToTraceBRepOperation("TouchingComplement accepted simple cycle edges " + IxviToDescribeLoopEdges(simpleCycle.Edges.ToArray(), faceToSplit));
					}
				}
			}
			else
			{
				// Graph cycles are checked like simple cycles, then oriented by the signed area of
				// their 2D curves. A missing curve, an exception, NaN, infinity or an area below
				// eps rejects the cycle.
				foreach (List<Edge> cycle in cycles)
				{
					if (cycle == null || cycle.Count < 2)
					{
						continue;
					}
					string reason;
					if (IxviToCycleHasConflictingVertexPairEdges(
						faceToSplit,
						cycle,
						allLoopEdges,
						Precision.eps * 100.0,
						out reason))
					{
						if (IxviToTraceBRepOperationEnabled)
						{
							IxviToTraceBRepOperation("TouchingComplement reject cycle face=" + IxviToDescribeBRepFace(faceToSplit)
								+ " reason=" + reason);
						}
						continue;
					}
					ICurve2D[] cycleCurves = null;
					double signedArea = 0.0;
					try
					{
						cycleCurves = faceToSplit.Get2DCurves(cycle);
						if (cycleCurves == null || cycleCurves.Length == 0 || Array.IndexOf<ICurve2D>(cycleCurves, null) >= 0)
						{
							continue;
						}
						signedArea = Border.SignedArea(cycleCurves);
					}
					catch
					{
						continue;
					}
					if (double.IsNaN(signedArea) || double.IsInfinity(signedArea) || Math.Abs(signedArea) < Precision.eps)
					{
						continue;
					}
					// Negative cycles are reversed in list order and measured again; if still
					// negative, they are dropped. Example: an area of -3.2 becomes +3.2 after
					// reversal and is accepted.
					if (signedArea < 0.0)
					{
						cycle.Reverse();
						try
						{
							cycleCurves = faceToSplit.Get2DCurves(cycle);
							signedArea = Border.SignedArea(cycleCurves);
						}
						catch
						{
							continue;
						}
						if (signedArea < 0.0)
						{
							continue;
						}
					}
					IxviToTouchingComplementOutline replacementOutline = new IxviToTouchingComplementOutline();
					replacementOutline.Edges = cycle.ToArray();
					// Orientation here comes only from list order, so no edge is marked for
					// reversal.
					replacementOutline.ReverseOnSourceFace = new HashSet<Edge>();
					replacementOutlines.Add(replacementOutline);
					if (IxviToTraceBRepOperationEnabled)
					{
						IxviToTraceBRepOperation("TouchingComplement accepted cycle face=" + IxviToDescribeBRepFace(faceToSplit)
							+ " edges=" + cycle.Count.ToString()
							+ " area=" + signedArea.ToString("G9"));
					}
				}
			}
			if (IxviToTraceBRepOperationEnabled && replacementOutlines.Count == 0)
			{
				IxviToTraceBRepOperation("TouchingComplement no accepted cycles face=" + IxviToDescribeBRepFace(faceToSplit));
			}
			// Reaching this point with no accepted cycle returns false, unlike the cancellation
			// cases above, which return true with an empty list.
			return replacementOutlines.Count > 0;
		}
        /// <summary>
        /// Stores clones of both operands for later comparison. If cloning throws, both fields are
        /// cleared together, so a single stored clone never stands alone. With either shell null,
        /// the fields keep their previous values.
        /// </summary>
        private void IxviToCaptureOperationReferenceShells()
        {
            if (shell1 == null || shell2 == null)
            {
                return;
            }
            try
            {
                ixvitoReferenceShell1 = shell1.Clone() as RalveLin.GeoObject.Shell;
                ixvitoReferenceShell2 = shell2.Clone() as RalveLin.GeoObject.Shell;
            }
            catch
            {
                ixvitoReferenceShell1 = null;
                ixvitoReferenceShell2 = null;
            }
        }
        /// <summary>
        /// Same capture as above, but only for union operations and in separate fields; other
        /// operations leave those fields unchanged.
        /// </summary>
        private void IxviToCaptureUnionReferenceShells()
        {
            if (operation != Operation.union || shell1 == null || shell2 == null)
            {
                return;
            }
            try
            {
                ixvitoUnionReferenceShell1 = shell1.Clone() as RalveLin.GeoObject.Shell;
                ixvitoUnionReferenceShell2 = shell2.Clone() as RalveLin.GeoObject.Shell;
            }
            catch
            {
                ixvitoUnionReferenceShell1 = null;
                ixvitoUnionReferenceShell2 = null;
            }
        }
        /// <summary>
        /// Reads the stored union clones, so its answer depends on the capture having run; null
        /// clones count as containing nothing.
        /// </summary>
        private bool IxviToUnionHasSweptOrPipeReferenceShell()
        {
            return IxviToShellContainsSweptOrPipeFaces(ixvitoUnionReferenceShell1)
                || IxviToShellContainsSweptOrPipeFaces(ixvitoUnionReferenceShell2);
        }
        private bool IxviToUnionHasGeneralSweptReferenceShell()
        {
            return IxviToShellContainsGeneralSweptFaces(ixvitoUnionReferenceShell1)
                || IxviToShellContainsGeneralSweptFaces(ixvitoUnionReferenceShell2);
        }
        /// <summary>
        /// Unlike the union queries, these two inspect the live operand shells.
        /// </summary>
        private bool IxviToOperationHasSweptOrPipeShell()
        {
            return IxviToShellContainsSweptOrPipeFaces(shell1)
                || IxviToShellContainsSweptOrPipeFaces(shell2);
        }
        private bool IxviToOperationHasGeneralSweptShell()
        {
            return IxviToShellContainsGeneralSweptFaces(shell1)
                || IxviToShellContainsGeneralSweptFaces(shell2);
        }
        /// <summary>
        /// True as soon as one face has a GeneralSweptCurve surface; a null shell or null faces
        /// count as none.
        /// </summary>
        private static bool IxviToShellContainsGeneralSweptFaces(RalveLin.GeoObject.Shell shell)
        {
            if (shell == null)
            {
                return false;
            }
            foreach (RalveLin.GeoObject.Face face in shell.Faces)
            {
                if (face != null && face.Surface is GeneralSweptCurve)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Picks the stored clone of the opposite operand by reference identity of the face's
        /// owner. A face owned by neither shell, or a missing capture, gives null.
        /// </summary>
        private RalveLin.GeoObject.Shell IxviToGetOtherUnionReferenceShell(RalveLin.GeoObject.Face sourceFace)
        {
            if (sourceFace == null)
            {
                return null;
            }
            if (object.ReferenceEquals(sourceFace.Owner, shell1))
            {
                return ixvitoUnionReferenceShell2;
            }
            if (object.ReferenceEquals(sourceFace.Owner, shell2))
            {
                return ixvitoUnionReferenceShell1;
            }
            return null;
        }
        /// <summary>
        /// Takes some inner parameter point of the face area and returns its 3D point and unit
        /// normal. On a null input, a zero normal or an exception, it returns false with the
        /// outputs left at Origin and NullVector.
        /// </summary>
        private static bool IxviToTryGetFaceInteriorPointAndNormal(
            RalveLin.GeoObject.Face face,
            out GeoPoint point,
            out GeoVector normal)
        {
            point = GeoPoint.Origin;
            normal = GeoVector.NullVector;
            if (face == null || face.Surface == null || face.Area == null)
            {
                return false;
            }
            try
            {
                GeoPoint2D parameters = face.Area.GetSomeInnerPoint();
                point = face.Surface.PointAt(parameters);
                normal = face.Surface.GetNormal(parameters);
                if (normal.IsNullVector())
                {
                    return false;
                }
                normal.Norm();
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// A fixed set of six directions, as written not of unit length. A new array is built on
        /// each call, so a caller may change it freely.
        /// </summary>
        private static GeoVector[] IxviToBooleanClassificationRayDirections()
        {
            return new GeoVector[]
            {
                new GeoVector(1.0, 0.371390676, 0.137360564),
                new GeoVector(0.227921153, 1.0, 0.421637021),
                new GeoVector(0.319172711, 0.173648178, 1.0),
                new GeoVector(-0.773010453, 0.51763809, 0.239315664),
                new GeoVector(0.641451148, -0.281732557, 0.713250449),
                new GeoVector(-0.27144045, -0.618369803, 0.737277337)
            };
        }
        /// <summary>
        /// A point counts as on the shell when some face's surface passes within tolerance and the
        /// face contains the projected parameters. A face whose expanded extent misses the point is
        /// skipped, but an empty extent does not skip it. Exceptions skip only the failing face.
        /// </summary>
        private static bool IxviToPointIsOnShellBoundary(RalveLin.GeoObject.Shell shell, GeoPoint point, double tolerance)
        {
            if (shell == null || shell.Faces == null)
            {
                return false;
            }
            foreach (RalveLin.GeoObject.Face face in shell.Faces)
            {
                if (face == null || face.Surface == null)
                {
                    continue;
                }
                try
                {
                    BoundingCube extent = face.GetExtent(0.0);
                    extent.Expand(tolerance);
                    if (!extent.IsEmpty && !extent.Contains(point))
                    {
                        continue;
                    }
                    GeoPoint2D uv = face.Surface.PositionOf(point);
                    GeoPoint projected = face.Surface.PointAt(uv);
                    if (projected.Distance(point) > tolerance)
                    {
                        continue;
                    }
                    if (face.Contains(ref uv, true))
                    {
                        return true;
                    }
                    // On a sphere, the projection may return parameters on the far side of a seam
                    // or pole. The alternate pair (u+π, π−v) is tried and accepted only if it maps
                    // back within tolerance and lies in the face.
                    SphericalSurface spherical = face.Surface as SphericalSurface;
                    if (spherical != null)
                    {
                        GeoPoint2D alternateUv = new GeoPoint2D(
                            uv.x + Math.PI,
                            Math.PI - uv.y);
                        // Shifts v by the multiple of 2π nearest the domain centre. Example:
                        // centre 7.0 and alternate v 0.5 give round(6.5/6.283) = 1, so v becomes
                        // about 6.78.
                        double seamDelta = face.Domain.GetCenter().y - alternateUv.y;
                        alternateUv.y += 2.0 * Math.PI * Math.Round(seamDelta / (2.0 * Math.PI));
                        GeoPoint alternateProjected = face.Surface.PointAt(alternateUv);
                        if ((alternateProjected | point) <= tolerance && face.Contains(ref alternateUv, true))
                        {
                            return true;
                        }
                    }
                }
                catch
                {
                }
            }
            return false;
        }
        /// <summary>
        /// Adds a parameter unless one already lies within max(20*tolerance, 1e-10*|parameter|).
        /// Example: tolerance 1e-8 merges within 2e-7 near 0, but within 1e-6 near 1e4. The check
        /// is a linear scan, and the first stored value is kept.
        /// </summary>
        private static void IxviToAddUniqueRayParameter(List<double> parameters, double parameter, double tolerance)
        {
            double mergeTolerance = Math.Max(tolerance * 20.0, Math.Abs(parameter) * 1e-10);
            for (int i = 0; i < parameters.Count; ++i)
            {
                if (Math.Abs(parameters[i] - parameter) <= mergeTolerance)
                {
                    return;
                }
            }
            parameters.Add(parameter);
        }
        /// <summary>
        /// Chooses a per-edge direction for an ordered loop by scoring two starts: first edge as it
        /// is, and first edge flipped. It then reverses the edges that differ from the better
        /// choice. Fewer discontinuities win; a tie goes to the smaller gap, and a full tie to the
        /// unflipped start. The result is true when either scoring succeeded, even if nothing
        /// changed.
        /// </summary>
        private static bool IxviToRepairOrderedFaceLoopDirections(RalveLin.GeoObject.Face face, Edge[] loop)
        {
            if (face == null || loop == null || loop.Length < 2)
            {
                return false;
            }
            // The tolerance starts at max(eps*1000, 1e-7), is raised to 1e-9 of the 3D extent, and
            // is then capped at 1e-5 of it. The cap is applied last, so a face of size 1e-3 ends
            // with 1e-8.
            double localTolerance = Math.Max(Precision.eps * 1000.0, 1e-7);
            try
            {
                BoundingCube cube = face.GetExtent(0.0);
                if (!cube.IsEmpty)
                {
                    localTolerance = Math.Max(localTolerance, cube.Size * 1e-9);
                    localTolerance = Math.Min(localTolerance, cube.Size * 1e-5);
                }
            }
            catch
            {
            }
            bool firstForward = loop[0].Forward(face);
            bool[] forwardAlternative;
            int forwardDiscontinuities;
            double forwardGap;
            bool forwardScored = IxviToScoreLoopDirections(face, loop, localTolerance, firstForward, out forwardAlternative, out forwardDiscontinuities, out forwardGap);
            // firstReversed holds whether scoring with the first edge flipped succeeded, not a
            // direction.
            bool firstReversed = IxviToScoreLoopDirections(face, loop, localTolerance, !firstForward, out bool[] reverseAlternative, out int reverseDiscontinuities, out double reverseGap);
            if (!forwardScored && !firstReversed)
            {
                return false;
            }
            bool[] targetDirections;
            if (!forwardScored)
            {
                targetDirections = reverseAlternative;
            }
            else if (!firstReversed || forwardDiscontinuities < reverseDiscontinuities
                || (forwardDiscontinuities == reverseDiscontinuities && forwardGap <= reverseGap))
            {
                targetDirections = forwardAlternative;
            }
            else
            {
                targetDirections = reverseAlternative;
            }
            bool changed = false;
            for (int i = 0; i < loop.Length; ++i)
            {
                Edge edge = loop[i];
                if (edge.Forward(face) != targetDirections[i])
                {
                    edge.Reverse(face);
                    changed = true;
                }
            }
            // The face's cached area is invalidated only when an edge was flipped, because flipped
            // edges change the 2D loop it was built from; a failure there is ignored.
            if (changed)
            {
                try
                {
                    face.InvalidateArea();
                }
                catch
                {
                }
            }
            return true;
        }
    }
}
