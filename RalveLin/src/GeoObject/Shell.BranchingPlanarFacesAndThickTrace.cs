/*
 * Repairs closed shells in which a planar face's boundary edges meet at points with more or fewer
 * than two edges. The boundary of such a face is treated as a graph of endpoint nodes. Every
 * simple cycle in that graph becomes a candidate planar fill face, and an edge-disjoint set of
 * these replaces the face. Candidates that overlap another coplanar face are dropped. The faces
 * are then reconnected and tested as a closed solid, for up to three passes. The remaining helpers
 * test faces for non-manifold boundaries, overlapping planar faces and inward normals, and write
 * diagnostic traces of damaged faces through TraceThick.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using RalveLin.GeoObject;

namespace RalveLin.GeoObject
{
	/// <summary>
	/// Impelmentierung einer einfach zusammenhängenden (nicht verschachtelten) Hülle
	/// </summary>
	public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner,
		IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
	{
		/// <summary>
		/// Builds a fresh edge for rebuiltFace from each edge in ordered, where reverse[i] flips
		/// edge i's traversal. Each new edge first gets its own two vertices. Consecutive ends are
		/// then merged into shared vertices, with the last edge wrapping to the first. Any missing
		/// input, unusable curve or gap between edges makes the whole result null, so callers never
		/// get a partly stitched loop.
		/// </summary>
		private static Edge[] TryRebuildIndependentLoopEdges(Face sourceFace, Face rebuiltFace, ISurface rebuiltSurface, Edge[] ordered, bool[] reverse, double precision)
		{
			if (sourceFace == null || rebuiltFace == null || rebuiltSurface == null || ordered == null || reverse == null)
			{
				return null;
			}
			if (ordered.Length == 0 || ordered.Length != reverse.Length)
			{
				return null;
			}
			Edge[] result = new Edge[ordered.Length];
			// Endpoints closer than this count as the same point, and the same value biases the
			// direction test below. For example, precision 1e-6 gives 1e-4 unless Precision.eps *
			// 1000 is larger.
			double coincidenceLimit = Math.Max(precision * 100, Precision.eps * 1000);
			BoundingRect domain = BoundingRect.EmptyBoundingRect;
			try
			{
				// If the domain cannot be read, an empty rectangle is passed to the periodic
				// adjustment instead.
				domain = sourceFace.Domain;
			}
			catch
			{
				domain = BoundingRect.EmptyBoundingRect;
			}
			for (int i = 0; i < ordered.Length; ++i)
			{
				Edge original = ordered[i];
				// Rebuild every boundary segment for the copied surface. The source edge may still
				// carry Curve2D(original surface) or may have been reset by split/seam operations.
				if (original == null || original.Curve3D == null)
				{
					return null;
				}
				ICurve curve3D = original.Curve3D.Clone();
				if (curve3D == null)
				{
					return null;
				}
				RalveLin.Curve2D.ICurve2D curve2D = null;
				try
				{
					// The 2D curve is chosen from three sources in turn: the edge's existing curve
					// on the source face, a projection of the 3D curve onto the rebuilt surface,
					// and finally a straight parameter-space line between the projected endpoints.
					curve2D = original.Curve2D(sourceFace)?.Clone();
				}
				catch
				{
					curve2D = null;
				}
				if (curve2D == null)
				{
					try
					{
						curve2D = rebuiltSurface.GetProjectedCurve(original.Curve3D, Precision.eps);
					}
					catch
					{
						curve2D = null;
					}
				}
				if (curve2D == null)
				{
					try
					{
						curve2D = new RalveLin.Curve2D.Line2D(rebuiltSurface.PositionOf(original.Curve3D.StartPoint), rebuiltSurface.PositionOf(original.Curve3D.EndPoint));
					}
					catch
					{
						curve2D = null;
					}
				}
				if (curve2D == null)
				{
					return null;
				}
				bool forward = true;
				try
				{
					// If the orientation query throws, the edge is treated as running forward on
					// the source face.
					forward = original.Forward(sourceFace);
				}
				catch
				{
					forward = true;
				}
				if (!forward)
				{
					// Only the 3D curve follows the source orientation here; the 2D curve's
					// direction is checked against it by the endpoint-distance test below.
					curve3D.Reverse();
				}
				// The caller's reverse flag flips both curves together, so their relative
				// direction is unchanged.
				if (reverse[i])
				{
					curve3D.Reverse();
					curve2D.Reverse();
				}
				try
				{
					// A failed periodic adjustment is ignored and leaves the curve in its
					// unadjusted parameter range.
					if (rebuiltSurface.IsUPeriodic || rebuiltSurface.IsVPeriodic)
					{
						SurfaceHelper.AdjustPeriodic(rebuiltSurface, domain, curve2D);
					}
				}
				catch
				{
				}
				try
				{
					// Compares the total distance from the 2D curve's surface endpoints to the 3D
					// curve's endpoints, kept and swapped. If curve2D runs backwards along an edge
					// of length L, the kept cost is about 2L and the swapped cost about 0, so
					// curve2D is reversed. The coincidenceLimit margin keeps the current direction
					// when both costs are close.
					GeoPoint startSurfacePoint = rebuiltSurface.PointAt(curve2D.StartPoint);
					GeoPoint endSurfacePoint = rebuiltSurface.PointAt(curve2D.EndPoint);
					double keepDirectionCost = startSurfacePoint | curve3D.StartPoint;
					keepDirectionCost += endSurfacePoint | curve3D.EndPoint;
					double reversedDirectionCost = endSurfacePoint | curve3D.StartPoint;
					reversedDirectionCost += startSurfacePoint | curve3D.EndPoint;
					if (reversedDirectionCost + coincidenceLimit < keepDirectionCost)
					{
						curve2D.Reverse();
					}
				}
				catch
				{
				}
				// Every rebuilt edge is bound to rebuiltFace as its only face and marked forward,
				// because the 3D curve has already been turned into loop order.
				Edge rebuilt = new Edge(rebuiltFace, curve3D, rebuiltFace, curve2D, true);
				rebuilt.Vertex1 = new Vertex(curve3D.StartPoint);
				rebuilt.Vertex2 = new Vertex(curve3D.EndPoint);
				result[i] = rebuilt;
			}
			// Stitches the loop: with three edges, i = 2 pairs result[2]'s end with result[0]'s
			// start. Vertices already shared are left alone, nearby ones are merged, and any
			// larger gap rejects the loop.
			for (int i = 0; i < result.Length; ++i)
			{
				Edge current = result[i];
				Edge next = result[(i + 1) % result.Length];
				Vertex endVertex = current.EndVertex(rebuiltFace);
				Vertex startVertex = next.StartVertex(rebuiltFace);
				if (endVertex == null || startVertex == null)
				{
					return null;
				}
				if (!ReferenceEquals(endVertex, startVertex))
				{
					if ((endVertex.Position | startVertex.Position) <= coincidenceLimit)
					{
						endVertex.MergeWith(startVertex);
					}
					else
					{
						return null;
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Returns a Solid only when splitting branching planar faces yields a valid closed solid;
		/// otherwise it returns null. The tolerance scales with the model: an extent of 100 gives
		/// max(eps, 1e-5). Each pass needs a closed shell without open edges and works on clones,
		/// so the source shell is left unchanged.
		/// </summary>
		private static Solid TrySplitBranchingPlanarFacesOnClosedShell(Shell source)
		{
			if (source == null || source.Faces == null)
			{
				return null;
			}
			BoundingCube extent0 = source.GetExtent(0.0);
			double precision = Math.Max(Precision.eps, (extent0.IsEmpty ? 1.0 : extent0.Size) * 1e-7);
			Shell current = source;
			for (int pass = 0; pass < 3; ++pass)
			{
				int open = current.OpenEdges.Length;
				TraceThick("TrySplitBranchingPlanarFaces pass=" + pass.ToString() + " start open=" + open.ToString() + " closed=" + current.IsClosed.ToString());
				if (open != 0 || !current.IsClosed)
					return null;
				List<Face> splitFaces = new System.Collections.Generic.List<Face>(current.Faces.Length + 4);
				bool anySplit = false;
				for (int i = 0; i < current.Faces.Length; ++i)
				{
					Face face = current.Faces[i];
					if (face == null)
						return null;
					List<Face> localSplits;
					if (TrySplitBranchingPlanarFaceLoops(face, precision, out localSplits))
					{
						// An empty filtered list means every loop of this face overlapped another
						// coplanar face. The face is then dropped entirely, which still counts as
						// a change.
						localSplits = FilterPlanarLoopSplitFaces(localSplits, current.Faces, i, precision);
						if (localSplits == null || localSplits.Count == 0)
						{
							TraceThick("TrySplitBranchingPlanarFaces pass=" + pass.ToString() + " face[" + i.ToString() + "] removed as overlapping");
							anySplit = true;
						}
						else
						{
							TraceThick("TrySplitBranchingPlanarFaces pass=" + pass.ToString() + " face[" + i.ToString() + "] -> " + localSplits.Count.ToString());
							splitFaces.AddRange(localSplits);
							anySplit = true;
						}
					}
					else
					{
						Face clone = face.Clone() as Face;
						if (clone == null)
							return null;
						splitFaces.Add(clone);
					}
				}
				// If no face was split or dropped, the pass would only rebuild the same shell, so
				// the attempt stops.
				if (!anySplit)
				{
					return null;
				}
				Face[] replacementFaces = CloneConsistentFaces(splitFaces);
				if (replacementFaces == null)
				{
					return null;
				}
				try
				{
					// The repair calls run in this fixed order on one shared array.
					// Degenerate-edge removal is repeated after the two connection steps, and loop
					// orders are repaired just before the shell is assembled.
					SplitLinearTJunctionEdges(replacementFaces, Precision.eps);
					RemoveDegenerateEdgesFromFaces(replacementFaces, Precision.eps);
					ConnectFaces(replacementFaces, Precision.eps, 0.0);
					ConnectOpenEdgesSharingVertices(replacementFaces, Precision.eps, 0.0);
					RemoveDegenerateEdgesFromFaces(replacementFaces, Precision.eps);
					RepairFaceLoopOrders(replacementFaces);
					Shell replacementShell = MakeShell(replacementFaces, false);
					TraceThick("TrySplitBranchingPlanarFaces pass=" + pass.ToString() + " shell open=" + replacementShell.OpenEdges.Length.ToString() + " closed=" + replacementShell.IsClosed.ToString());
					Solid replacementSolid = TryFinalizeClosedCandidateShell(replacementShell, false);
					if (replacementSolid != null)
					{
						return replacementSolid;
					}
					// When no solid results, another pass is tried only if the new shell is still
					// closed and still has a branching planar face; that shell becomes the next
					// pass's input.
					if (replacementShell.OpenEdges.Length != 0 || !replacementShell.IsClosed)
						return null;
					bool still = HasBranchingPlanarFace(replacementShell, precision);
					TraceThick("TrySplitBranchingPlanarFaces pass=" + pass.ToString() + " retry branching=" + still.ToString());
					if (!still)
						return null;
					current = replacementShell;
				}
				catch (Exception ex)
				{
					TraceThick("TrySplitBranchingPlanarFaces exception=" + ex.GetType().Name + ": " + ex.Message);
					return null;
				}
			}
			return null;
		}
		/// <summary>
		/// Produces replacement faces for one planar face whose boundary branches. It returns
		/// false, with splitFaces null, for faces that pass the consistency check and are manifold,
		/// for non-planar faces, and for faces with fewer than 4 or more than 16 edges, because the
		/// cycle search grows quickly with the edge count. It also returns false when the search
		/// would leave the face effectively unchanged.
		/// </summary>
		private static bool TrySplitBranchingPlanarFaceLoops(Face face, double precision, out List<Face> splitFaces)
		{
			splitFaces = null;
			if (face == null)
				return false;
			bool faceOk = false;
			// This flag starts as true so that an exception in the check marks the face as suspect
			// rather than healthy.
			bool hasNonManifold = true;
			try { faceOk = face.CheckConsistency(); } catch { faceOk = false; }
			try { hasNonManifold = HasNonManifoldFaceBoundary(face); } catch { hasNonManifold = true; }
			if (faceOk && !hasNonManifold)
				return false;
			if (!TryGetPlanarFacePlane(face, precision, out Plane plane))
				return false;
			Edge[] edges = null;
			try { edges = face.AllEdges; } catch { edges = null; }
			if (edges == null || edges.Length < 4 || edges.Length > 16)
				return false;
			for (int i = 0; i < edges.Length; ++i)
			{
				if (edges[i]?.Curve3D == null)
					return false;
			}
			// Endpoints within this tolerance share a node index; an edge whose two ends share a
			// node cannot form part of a cycle, so the face is rejected.
			double tolerance = Math.Max(precision * 100, Precision.eps * 1000);
			List<GeoPoint> nodes = new System.Collections.Generic.List<GeoPoint>();
			int[] start = new int[edges.Length];
			int[] end = new int[edges.Length];
			for (int i = 0; i < edges.Length; ++i)
			{
				start[i] = GetOrAddOpenEdgeLoopNode(nodes, edges[i].Curve3D.StartPoint, tolerance);
				end[i] = GetOrAddOpenEdgeLoopNode(nodes, edges[i].Curve3D.EndPoint, tolerance);
				if (start[i] == end[i])
					return false;
			}
			// A node with degree other than 2 marks branching. For example, a square ABCD with an
			// extra diagonal edge AC gives A and C degree 3.
			int[] degree = new int[nodes.Count];
			for (int i = 0; i < edges.Length; ++i)
			{
				degree[start[i]]++;
				degree[end[i]]++;
			}
			bool hasBranching = false;
			for (int i = 0; i < degree.Length; ++i)
			{
				if (degree[i] != 2)
				{
					hasBranching = true;
					break;
				}
			}
			if (!hasBranching)
				return false;
			List<PlanarLoopCandidate> loops = new System.Collections.Generic.List<PlanarLoopCandidate>();
			HashSet<string> keys = new System.Collections.Generic.HashSet<string>();
			bool[] usedEdges = new bool[edges.Length];
			bool[] usedNodes = new bool[nodes.Count];
			List<int> pathEdges = new System.Collections.Generic.List<int>();
			List<bool> pathForward = new System.Collections.Generic.List<bool>();
			// Each edge seeds two searches, one in each direction, so the same cycle is found
			// several times; the keys set records each edge set once.
			for (int edgeIndex = 0; edgeIndex < edges.Length; ++edgeIndex)
			{
				SearchPlanarFaceCycles(edges, start, end, plane, precision, edgeIndex, true, start[edgeIndex], end[edgeIndex], usedEdges, usedNodes, pathEdges, pathForward, loops, keys, 0);
				SearchPlanarFaceCycles(edges, start, end, plane, precision, edgeIndex, false, end[edgeIndex], start[edgeIndex], usedEdges, usedNodes, pathEdges, pathForward, loops, keys, 0);
			}
			if (loops.Count == 0)
				return false;
			// Candidates are ranked by area, largest first, and then by more edges first.
			loops.Sort(delegate (PlanarLoopCandidate left, PlanarLoopCandidate right)
			{
				int cmp = right.Area.CompareTo(left.Area);
				if (cmp != 0)
					return cmp;
				return right.EdgeCount.CompareTo(left.EdgeCount);
			});
			List<Face> faces = new System.Collections.Generic.List<Face>();
			HashSet<int> coveredEdges = new System.Collections.Generic.HashSet<int>();
			// If any cycle uses only some of the edges, cycles that use every edge are skipped,
			// since they would cover all the smaller ones.
			bool hasPartialLoop = false;
			for (int i = 0; i < loops.Count; ++i)
			{
				if (loops[i].EdgeCount < edges.Length)
				{
					hasPartialLoop = true;
					break;
				}
			}
			for (int i = 0; i < loops.Count; ++i)
			{
				if (hasPartialLoop && loops[i].EdgeCount >= edges.Length)
					continue;
				// Cycles are picked greedily in ranked order and must not share edges with those
				// already picked. In the square-with-diagonal example, if every fill face builds,
				// ABCD (area 1) is picked first. Triangles ABC and ACD (area 0.5 each) share its
				// edges and are skipped. The result is one face covering 4 of 5 edges, so the
				// diagonal is dropped.
				bool overlaps = false;
				for (int edgeIndex = 0; edgeIndex < loops[i].EdgeIndices.Length; ++edgeIndex)
				{
					if (coveredEdges.Contains(loops[i].EdgeIndices[edgeIndex]))
					{
						overlaps = true;
						break;
					}
				}
				if (overlaps)
					continue;
				faces.Add(loops[i].Face);
				for (int edgeIndex = 0; edgeIndex < loops[i].EdgeIndices.Length; ++edgeIndex)
					coveredEdges.Add(loops[i].EdgeIndices[edgeIndex]);
			}
			if (faces.Count == 0)
				return false;
			// A single face that covers every edge would just reproduce the original boundary, so
			// this counts as no split.
			if (faces.Count == 1 && coveredEdges.Count == edges.Length)
				return false;
			splitFaces = faces;
			return true;
		}
		/// <summary>
		/// Returns true at the first face whose planar boundary branches, tracing its index.
		/// </summary>
		private static bool HasBranchingPlanarFace(Shell shell, double precision)
		{
			if (shell == null || shell.Faces == null)
				return false;
			for (int i = 0; i < shell.Faces.Length; ++i)
			{
				if (IsPlanarFaceBoundaryBranching(shell.Faces[i], precision))
				{
					TraceThick("HasBranchingPlanarFace face[" + i.ToString() + "] branching");
					return true;
				}
			}
			return false;
		}
		/// <summary>
		/// Drops split faces whose projected area overlaps another coplanar face of the source
		/// shell. Faces that are branching themselves, or that are the split face's own source, are
		/// not compared. Split faces that cannot be given a plane or a projected shape are kept
		/// unchanged. With precision 1e-5 and areas 4 and 1, the overlap limit is max(1e-8, 1e-5) =
		/// 1e-5.
		/// </summary>
		private static List<Face> FilterPlanarLoopSplitFaces(List<Face> splitFaces, Face[] sourceFaces, int sourceIndex, double precision)
		{
			if (splitFaces == null || splitFaces.Count == 0 || sourceFaces == null)
				return splitFaces;
			List<Face> kept = new System.Collections.Generic.List<Face>();
			for (int splitIndex = 0; splitIndex < splitFaces.Count; ++splitIndex)
			{
				Face split = splitFaces[splitIndex];
				if (split == null)
					continue;
				if (!TryGetPlanarFacePlane(split, precision, out Plane splitPlane) ||
					!TryProjectFaceToPlaneShape(split, splitPlane, precision, out SimpleShape splitShape))
				{
					kept.Add(split);
					continue;
				}
				double splitArea = Math.Abs(splitShape.Area);
				bool overlapsAccepted = false;
				for (int otherIndex = 0; otherIndex < sourceFaces.Length; ++otherIndex)
				{
					if (otherIndex == sourceIndex)
						continue;
					Face other = sourceFaces[otherIndex];
					if (other == null || IsPlanarFaceBoundaryBranching(other, precision))
						continue;
					if (!TryGetPlanarFacePlane(other, precision, out Plane otherPlane) ||
						!SamePlanarGeometry(splitPlane, otherPlane, precision) ||
						!TryProjectFaceToPlaneShape(other, splitPlane, precision, out SimpleShape otherShape))
						continue;
					CompoundShape overlap;
					try
					{
						overlap = CompoundShape.Intersection(
							new CompoundShape(new SimpleShape[] { splitShape.Clone() }),
							new CompoundShape(new SimpleShape[] { otherShape }),
							precision);
					}
					catch
					{
						continue;
					}
					// The limit scales with the smaller of the two areas, so a thin sliver along a
					// shared edge does not cause a drop.
					double overlapTolerance = Math.Max(precision * precision * 100, Math.Min(splitArea, Math.Abs(otherShape.Area)) * 1e-5);
					if (overlap != null && Math.Abs(overlap.Area) > overlapTolerance)
					{
						TraceThick("TrySplitBranchingPlanarFaces drop overlapping loop area=" + Math.Abs(overlap.Area).ToString("R"));
						overlapsAccepted = true;
						break;
					}
				}
				if (!overlapsAccepted)
					kept.Add(split);
			}
			return kept;
		}
		/// <summary>
		/// Checks only the boundary graph of a planar face with 3 to 32 edges; non-planar faces and
		/// faces outside that range report false. Unlike the split routine, an edge whose ends fall
		/// on one node counts as branching here.
		/// </summary>
		private static bool IsPlanarFaceBoundaryBranching(Face face, double precision)
		{
			if (face == null)
				return false;
			if (!TryGetPlanarFacePlane(face, precision, out Plane plane))
				return false;
			Edge[] edges = null;
			try { edges = face.AllEdges; } catch { edges = null; }
			if (edges == null || edges.Length < 3 || edges.Length > 32)
				return false;
			double tolerance = Math.Max(precision * 100, Precision.eps * 1000);
			List<GeoPoint> nodes = new System.Collections.Generic.List<GeoPoint>();
			// Each edge adds at most two nodes, so 2 * edges.Length slots always suffice; the
			// range check below turns any excess into true.
			int[] degree = new int[edges.Length * 2];
			for (int i = 0; i < edges.Length; ++i)
			{
				if (edges[i]?.Curve3D == null)
					return false;
				int start = GetOrAddOpenEdgeLoopNode(nodes, edges[i].Curve3D.StartPoint, tolerance);
				int end = GetOrAddOpenEdgeLoopNode(nodes, edges[i].Curve3D.EndPoint, tolerance);
				if (start == end)
					return true;
				if (start >= degree.Length || end >= degree.Length)
					return true;
				degree[start]++;
				degree[end]++;
			}
			for (int i = 0; i < nodes.Count; ++i)
			{
				if (degree[i] != 2)
					return true;
			}
			return false;
		}
		/// <summary>
		/// Depth-first search for simple cycles through the boundary graph, starting with edgeIndex
		/// in the given direction. The arrays and path lists are shared scratch state. Each level
		/// marks its own edge and path entries and unmarks them on return, so after the top call
		/// returns they are exactly as before.
		/// </summary>
		private static void SearchPlanarFaceCycles(
			Edge[] edges,
			int[] startNode,
			int[] endNode,
			Plane plane,
			double precision,
			int edgeIndex,
			bool forward,
			int loopStartNode,
			int currentNode,
			bool[] usedEdges,
			bool[] usedNodes,
			List<int> pathEdges,
			List<bool> pathForward,
			List<PlanarLoopCandidate> loops,
			HashSet<string> keys,
			int depth)
		{
			// The depth limit matches the edge count, since a simple cycle cannot use more edges
			// than exist.
			if (depth > edges.Length)
				return;
			usedEdges[edgeIndex] = true;
			pathEdges.Add(edgeIndex);
			pathForward.Add(forward);
			if (depth == 0)
			{
				usedNodes[loopStartNode] = true;
				usedNodes[currentNode] = true;
			}
			for (int nextEdge = 0; nextEdge < edges.Length; ++nextEdge)
			{
				if (usedEdges[nextEdge])
					continue;
				bool nextForward;
				int nextNode;
				if (startNode[nextEdge] == currentNode)
				{
					nextForward = true;
					nextNode = endNode[nextEdge];
				}
				else if (endNode[nextEdge] == currentNode)
				{
					nextForward = false;
					nextNode = startNode[nextEdge];
				}
				else
				{
					continue;
				}
				// The path is closed only when it already has two edges, so every candidate has at
				// least three. The new edge is added and removed around the candidate call so the
				// path is left as it was.
				if (nextNode == loopStartNode && pathEdges.Count >= 2)
				{
					// Close the cycle. Partial cycles are enumerated too, not only
					// cycles using every edge.
					pathEdges.Add(nextEdge);
					pathForward.Add(nextForward);
					TryAddPlanarLoopCandidate(edges, plane, precision, pathEdges, pathForward, loops, keys);
					pathForward.RemoveAt(pathForward.Count - 1);
					pathEdges.RemoveAt(pathEdges.Count - 1);
				}
				else if (!usedNodes[nextNode] && pathEdges.Count < edges.Length - 1)
				{
					usedNodes[nextNode] = true;
					SearchPlanarFaceCycles(edges, startNode, endNode, plane, precision, nextEdge, nextForward, loopStartNode, nextNode, usedEdges, usedNodes, pathEdges, pathForward, loops, keys, depth + 1);
					usedNodes[nextNode] = false;
				}
			}
			// Only the top level marks the seed edge's two nodes; deeper nodes are unmarked by the
			// caller straight after the recursive call returns.
			if (depth == 0)
			{
				usedNodes[loopStartNode] = false;
				usedNodes[currentNode] = false;
			}
			pathForward.RemoveAt(pathForward.Count - 1);
			pathEdges.RemoveAt(pathEdges.Count - 1);
			usedEdges[edgeIndex] = false;
		}
		/// <summary>
		/// Turns one closed path into a planar fill face and stores it if it is new and has usable
		/// area. Edge indices are sorted into the key, so the path [4,0,2], found in any order or
		/// direction, gives "0,2,4". Curves are reversed where the path runs an edge backwards, so
		/// the chain runs head to tail. The key is recorded only after a face succeeds, so a failed
		/// cycle is tried again when it is found again.
		/// </summary>
		private static void TryAddPlanarLoopCandidate(
			Edge[] edges,
			Plane plane,
			double precision,
			List<int> pathEdges,
			List<bool> pathForward,
			List<PlanarLoopCandidate> loops,
			HashSet<string> keys)
		{
			if (pathEdges.Count < 3)
				return;
			int[] ids = pathEdges.ToArray();
			System.Array.Sort(ids);
			string key = string.Join(",", ids);
			if (keys.Contains(key))
				return;
			ICurve[] curves = new ICurve[pathEdges.Count];
			for (int i = 0; i < pathEdges.Count; ++i)
			{
				ICurve curve = edges[pathEdges[i]].Curve3D.Clone();
				if (!pathForward[i])
					curve.Reverse();
				curves[i] = curve;
			}
			Face loopFace = MakePlanarFillFaceFromCurves(plane, curves);
			if (loopFace == null)
				return;
			double area = GetFaceAreaForRanking(loopFace);
			if (double.IsNaN(area) || double.IsInfinity(area) || area <= Math.Max(precision * precision * 100, Precision.eps))
				return;
			keys.Add(key);
			loops.Add(new PlanarLoopCandidate(loopFace, pathEdges.ToArray(), area));
		}
		/// <summary>
		/// Tries to form a solid from the shell without the listed face indices; fewer than four
		/// remaining faces are rejected before any cloning.
		/// </summary>
		private static Solid TryBuildSolidWithoutFaces(Shell source, int[] removeIndices)
		{
			if (source == null || source.Faces == null || removeIndices == null || removeIndices.Length == 0)
				return null;
			HashSet<int> remove = new System.Collections.Generic.HashSet<int>(removeIndices);
			List<Face> keep = new System.Collections.Generic.List<Face>();
			for (int faceIndex = 0; faceIndex < source.Faces.Length; ++faceIndex)
			{
				if (!remove.Contains(faceIndex))
					keep.Add(source.Faces[faceIndex]);
			}
			if (keep.Count < 4)
				return null;
			Face[] clones = CloneFacesPreservingTopology(keep);
			if (clones == null)
				return null;
			Shell shell = MakeShell(clones, false);
			return TryFinalizeClosedCandidateShell(shell);
		}
		// Clone a face set while sharing each original vertex/edge clone across all
		// retained faces. Cloning every face independently would produce fresh
		// coordinate-equal shell vertices.
		private static Face[] CloneFacesPreservingTopology(List<Face> faces)
		{
			if (faces == null)
				return null;
			Face[] clones = new Face[faces.Count];
			Dictionary<Edge, Edge> edgeMap = new System.Collections.Generic.Dictionary<Edge, Edge>();
			Dictionary<Vertex, Vertex> vertexMap = new System.Collections.Generic.Dictionary<Vertex, Vertex>();
			// Because the maps are shared across every face, the returned faces still meet at
			// shared clones; any failure returns null rather than a partial array.
			for (int i = 0; i < faces.Count; ++i)
			{
				try
				{
					clones[i] = faces[i].Clone(edgeMap, vertexMap);
					if (clones[i] == null)
						return null;
				}
				catch
				{
					return null;
				}
			}
			return clones;
		}
		/// <summary>
		/// A face whose area cannot be computed ranks as double.MaxValue. That value is finite, so
		/// such a loop passes the area filter and sorts first.
		/// </summary>
		private static double GetFaceAreaForRanking(Face face)
		{
			try
			{
				return Math.Abs(face.Area.Area);
			}
			catch
			{
				return double.MaxValue;
			}
		}
		/// <summary>
		/// A null shell counts as non-manifold; otherwise it returns true as soon as any face has a
		/// non-manifold boundary.
		/// </summary>
		internal static bool HasNonManifoldFaceBoundary(Shell shell)
		{
			if (shell == null || shell.Faces == null)
				return true;
			for (int i = 0; i < shell.Faces.Length; ++i)
			{
				if (HasNonManifoldFaceBoundary(shell.Faces[i]))
					return true;
			}
			return false;
		}
		/// <summary>
		/// Counts the vertices that the face's edges touch, skipping edges shorter than 100 * eps,
		/// and requires each counted vertex to be touched exactly twice. A missing edge or vertex,
		/// an empty edge list or any exception is reported as non-manifold.
		/// </summary>
		internal static bool HasNonManifoldFaceBoundary(Face face)
		{
			if (face == null)
				return true;
			try
			{
				Edge[] edges = face.AllEdges;
				if (edges == null || edges.Length == 0)
					return true;
				Dictionary<Vertex, int> degree = new System.Collections.Generic.Dictionary<Vertex, int>();
				for (int i = 0; i < edges.Length; ++i)
				{
					Edge edge = edges[i];
					if (edge == null)
						return true;
					if (IsGeometricallyDegenerateEdge(edge, Precision.eps * 100))
						continue;
					Vertex start = edge.StartVertex(face);
					Vertex end = edge.EndVertex(face);
					if (start == null || end == null)
						return true;
					AddFaceBoundaryDegree(degree, start);
					AddFaceBoundaryDegree(degree, end);
				}
				foreach (KeyValuePair<Vertex, int> item in degree)
				{
					if (item.Value != 2)
						return true;
				}
				return false;
			}
			catch
			{
				return true;
			}
		}
		private static void AddFaceBoundaryDegree(Dictionary<Vertex, int> degree, Vertex vertex)
		{
			int count;
			if (degree.TryGetValue(vertex, out count))
				degree[vertex] = count + 1;
			else
				degree[vertex] = 1;
		}
		/// <summary>
		/// Scores orientation by sampling one inner point per face. Each sample adds the face's
		/// area times the dot product of the unit normal with the unit direction from the extent's
		/// centre to that point. For a cube whose normals point outward, every term is positive, so
		/// this returns false. Faces whose sample fails or has a zero vector are skipped.
		/// </summary>
		private static bool ShellNormalsPointMostlyInward(Shell shell)
		{
			if (shell == null || shell.Faces == null || shell.Faces.Length == 0)
				return false;
			BoundingCube ext = shell.GetExtent(0.0);
			if (ext.IsEmpty)
				return false;
			GeoPoint center = ext.GetCenter();
			double score = 0.0;
			int samples = 0;
			for (int i = 0; i < shell.Faces.Length; ++i)
			{
				Face fc = shell.Faces[i];
				if (fc == null || fc.Surface == null)
					continue;
				try
				{
					SimpleShape area = fc.Area;
					if (area == null || area.Empty)
						continue;
					GeoPoint2D uv = area.GetSomeInnerPoint();
					GeoPoint p = fc.Surface.PointAt(uv);
					GeoVector n = fc.Surface.GetNormal(uv);
					GeoVector toCenter = p - center;
					if (n.IsNullVector() || toCenter.IsNullVector())
						continue;
					n.Norm();
					toCenter.Norm();
					double weight = 1.0;
					try
					{
						weight = Math.Max(Math.Abs(area.Area), Precision.eps);
					}
					catch
					{
					}
					score += weight * (n * toCenter);
					samples++;
				}
				catch
				{
				}
			}
			TraceThick("MakeSolidIfClosedAndConsistent normal score=" + score.ToString("R") + " samples=" + samples.ToString());
			return samples > 0 && score < 0.0;
		}
		/// <summary>
		/// Diagnostics only: for each face that fails the consistency check or has a non-manifold
		/// boundary, it traces its edges, loops, odd-degree vertices and loop-order mismatches.
		/// Both flags default to failing, so a face whose check throws is still reported.
		/// </summary>
		private static void TraceThickShellIntegrity(Shell shell)
		{
			if (shell == null || shell.Faces == null)
				return;
			try
			{
				for (int faceIndex = 0; faceIndex < shell.Faces.Length; ++faceIndex)
				{
					Face face = shell.Faces[faceIndex];
					if (face == null)
					{
						TraceThick("integrity face[" + faceIndex.ToString() + "] null");
						continue;
					}
					bool face_ok = false;
					bool faceNonManifold = true;
					try { face_ok = face.CheckConsistency(); } catch { }
					try { faceNonManifold = HasNonManifoldFaceBoundary(face); } catch { }
					if (!face_ok || faceNonManifold)
					{
						Edge[] all = face.AllEdges;
						TraceThick("integrity face[" + faceIndex.ToString() + "] surface=" + (face.Surface?.GetType().Name ?? "null") + " edges=" + (all != null ? all.Length : -1).ToString() + " consistent=" + face_ok.ToString() + " nonManifold=" + faceNonManifold.ToString());
						TraceFaceEdgesForThick("integrity face[" + faceIndex.ToString() + "]", face);
						TraceFaceLoopsForThick("integrity face[" + faceIndex.ToString() + "]", face);
						TraceFaceBoundaryDegree(face);
						TraceFaceLoopOrder(face);
					}
				}
			}
			catch (System.Exception ex)
			{
				TraceThick("integrity trace exception=" + ex.GetType().Name + ": " + ex.Message);
			}
		}
		/// <summary>
		/// Unlike the non-manifold test, this counts degenerate edges too, and it traces at most
		/// eight vertices whose degree is not 2.
		/// </summary>
		private static void TraceFaceBoundaryDegree(Face face)
		{
			try
			{
				Dictionary<Vertex, int> degree = new System.Collections.Generic.Dictionary<Vertex, int>();
				Edge[] all = face.AllEdges;
				for (int i = 0; i < all.Length; ++i)
				{
					Vertex v1 = all[i].StartVertex(face);
					Vertex v2 = all[i].EndVertex(face);
					if (v1 != null)
						AddFaceBoundaryDegree(degree, v1);
					if (v2 != null)
						AddFaceBoundaryDegree(degree, v2);
				}
				int shown = 0;
				foreach (KeyValuePair<Vertex, int> item in degree)
				{
					if (item.Value != 2)
					{
						TraceThick("  degree=" + item.Value.ToString() + " at " + item.Key.Position.ToString());
						if (++shown >= 8)
							break;
					}
				}
			}
			catch
			{
			}
		}
		private static void TraceFaceLoopOrder(Face face)
		{
			try
			{
				TraceFaceLoopOrder(face, "outline", face.OutlineEdges);
				for (int holeIndex = 0; holeIndex < face.HoleCount; ++holeIndex)
					TraceFaceLoopOrder(face, "hole[" + holeIndex.ToString() + "]", face.HoleEdges(holeIndex));
			}
			catch
			{
			}
		}
		/// <summary>
		/// Checks that the face's next-edge link follows the loop's array order, wrapping from the
		/// last edge to the first, and traces only the first mismatch found.
		/// </summary>
		private static void TraceFaceLoopOrder(Face face, string name, Edge[] loop)
		{
			if (face == null || loop == null)
				return;
			for (int i = 0; i < loop.Length; ++i)
			{
				Edge expected = loop[(i + 1) % loop.Length];
				Edge actual = face.GetNextEdge(loop[i]);
				if (!ReferenceEquals(actual, expected))
				{
					int actualIndex = System.Array.IndexOf(loop, actual);
					TraceThick("  " + name + " mismatch i=" + i.ToString() + " actualIndex=" + actualIndex.ToString() + " edge=" + TraceEdgeSummary(loop[i], face) + " expected=" + TraceEdgeSummary(expected, face) + " actual=" + TraceEdgeSummary(actual, face));
					return;
				}
			}
		}
		/// <summary>
		/// If reading the vertices throws, only the curve type name is returned.
		/// </summary>
		private static string TraceEdgeSummary(Edge edge, Face face)
		{
			if (edge == null)
				return "null";
			try
			{
				Vertex v1 = edge.StartVertex(face);
				Vertex v2 = edge.EndVertex(face);
				return (edge.Curve3D?.GetType().Name ?? "null") + " sp=" + (v1?.Position.ToString() ?? "null") + " ep=" + (v2?.Position.ToString() ?? "null");
			}
			catch
			{
				return edge.Curve3D?.GetType().Name ?? "edge";
			}
		}
		private static void TraceFaceEdgesForThick(string prefix, Face face)
		{
			if (face == null)
				return;
			try
			{
				Edge[] all = face.AllEdges;
				TraceThick(prefix + " surface=" + (face.Surface?.GetType().Name ?? "null") + " edges=" + (all != null ? all.Length : 0).ToString());
				if (all == null)
					return;
				// At most 12 edges are traced per face to keep the trace short.
				for (int i = 0; i < all.Length && i < 12; ++i)
					TraceThick(prefix + " edge[" + i.ToString() + "] " + TraceEdgeSummary(all[i], face));
			}
			catch
			{
			}
		}
		private static void TraceFaceLoopsForThick(string prefix, Face face)
		{
			if (face == null)
				return;
			try
			{
				TraceFaceEdgeLoopForThick(prefix + " outline", face, face.OutlineEdges);
				for (int holeIndex = 0; holeIndex < face.HoleCount; ++holeIndex)
					TraceFaceEdgeLoopForThick(prefix + " hole[" + holeIndex.ToString() + "]", face, face.HoleEdges(holeIndex));
			}
			catch
			{
			}
		}
		private static void TraceFaceEdgeLoopForThick(string prefix, Face face, Edge[] edges)
		{
			if (edges == null)
				return;
			TraceThick(prefix + " edges=" + edges.Length.ToString());
			// At most 16 edges are traced per loop.
			for (int i = 0; i < edges.Length && i < 16; ++i)
				TraceThick(prefix + " edge[" + i.ToString() + "] " + TraceEdgeSummary(edges[i], face));
		}
		/// <summary>
		/// Reports whether two coplanar planar faces cover a shared area. Each pair is projected
		/// into the first face's plane and intersected. Sizes below 1 are raised to 1, so very
		/// small models use fixed tolerances.
		/// </summary>
		private static bool HasPlanarFaceOverlap(Shell shell)
		{
			if (shell == null || shell.Faces == null || shell.Faces.Length < 2)
				return false;
			BoundingCube extent = shell.GetExtent(0.0);
			double size = extent.IsEmpty ? 1.0 : Math.Max(extent.Size, 1.0);
			double tolerance = Math.Max(Precision.eps, size * 1e-7);
			double overlapTolerance = Math.Max(tolerance * tolerance * 1000.0, size * size * 1e-5);
			Plane[] planes = new Plane[shell.Faces.Length];
			bool[] valid = new bool[shell.Faces.Length];
			for (int i = 0; i < shell.Faces.Length; ++i)
				valid[i] = TryGetPlanarFacePlane(shell.Faces[i], tolerance, out planes[i]);
			for (int i = 0; i < shell.Faces.Length; ++i)
			{
				if (!valid[i] || !TryProjectFaceToPlaneShape(shell.Faces[i], planes[i], tolerance, out SimpleShape a))
					continue;
				double aArea = Math.Abs(a.Area);
				// Faces with almost no projected area are skipped, since they cannot overlap by a
				// meaningful amount.
				if (aArea <= tolerance * tolerance)
					continue;
				for (int j = i + 1; j < shell.Faces.Length; ++j)
				{
					if (!valid[j] || !SamePlanarGeometry(planes[i], planes[j], tolerance))
						continue;
					if (!TryProjectFaceToPlaneShape(shell.Faces[j], planes[i], tolerance, out SimpleShape b))
						continue;
					double bArea = Math.Abs(b.Area);
					if (bArea <= tolerance * tolerance)
						continue;
					CompoundShape overlap;
					try
					{
						overlap = CompoundShape.Intersection(
							new CompoundShape(new SimpleShape[] { a }),
							new CompoundShape(new SimpleShape[] { b }),
							tolerance);
					}
					catch
					{
						continue;
					}
					// An overlap must exceed both a limit relative to the smaller face and the
					// model-wide limit. With size 10 and areas 50 and 20, the limits are 2e-4 and
					// 1e-3. An overlap of 5e-4 is traced as a sliver and ignored, while 0.01
					// returns true.
					double overlapTolerance2 = Math.Max(tolerance * tolerance * 100, Math.Min(aArea, bArea) * 1e-5);
				double area = overlap == null ? 0.0 : Math.Abs(overlap.Area);
				if (area > overlapTolerance2)
				{
					if (area <= overlapTolerance)
					{
						TraceThick("planar overlap sliver ignored face[" + i.ToString() + "," + j.ToString() + "] area=" + area.ToString("R") + " limit=" + overlapTolerance.ToString("R"));
						continue;
					}
					TraceThick("planar overlap face[" + i.ToString() + "," + j.ToString() + "] area=" + area.ToString("R") + " min=" + overlapTolerance2.ToString("R") + " a1=" + aArea.ToString("R") + " a2=" + bArea.ToString("R"));
					TraceFaceEdgesForThick("  overlap face[" + i.ToString() + "]", shell.Faces[i]);
					TraceFaceEdgesForThick("  overlap face[" + j.ToString() + "]", shell.Faces[j]);
					return true;
				}
				}
			}
			return false;
		}
	}
}
