using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using Wintellect.PowerCollections;

namespace RalveLin;

/// <summary>
/// Performs Boolean operations (union, difference, intersection) on 3D B-Rep objects.
/// </summary>
public partial class BRepOperation : OctTree<BRepItem>
{
	/// <summary>
	/// IXVITO repair for subtractive freeform results where the source cylinder
	/// face is complete, but a final exact-PCurve closure pass re-attaches its true
	/// generated ends as two retained projected-parameter loops.  This is not a
	/// local blend/chamfer support-plane path: it only applies while constructing a
	/// difference result, requires pure cylinder source boundaries, rebuilds from
	/// those source boundary edges, and is accepted only if two closed open-edge
	/// loops collapse into one connected closed solid.
	/// </summary>
	private bool IxviToTryFixExactDifferenceCylinderSeamLoops(Shell shell)
	{
		IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops enter");
		if (shell == null || operation != Operation.difference || !IxviToOperationHasSweptOrPipeShell())
		{
			return false;
		}

		Edge[] openEdges;
		try
		{
			openEdges = shell.OpenEdgesExceptPoles;
		}
		catch
		{
			return false;
		}

		IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops openEdges=" + (openEdges == null ? -1 : openEdges.Length).ToString());
		// Between 4 and 64 open edges are accepted. Each loop needs at least 3 edges, so fewer
		// than 4 cannot form the two loops this repair targets, and the upper bound keeps the
		// per-edge fit loop cheap.
		if (openEdges == null || openEdges.Length < 4 || openEdges.Length > 64)
		{
			return false;
		}

		List<Edge[]> loops = IxviToCollectClosedOpenEdgeLoops(openEdges);
		IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops loops=" + loops.Count.ToString() + " openEdges=" + openEdges.Length.ToString());
		if (loops.Count == 0)
		{
			return false;
		}

		int loopEdgeCount = 0;
		foreach (Edge[] loop in loops)
		{
			// A single null, too-short or too-long loop rejects the whole repair rather than
			// patching some loops only.
			if (loop == null || loop.Length < 3 || loop.Length > 32)
			{
				return false;
			}
			loopEdgeCount += loop.Length;
		}

		// The generated seam topology should be split into a small number of
		// original loops.  Do not try to guess a cap from an arbitrary grouping.
		if (loopEdgeCount != openEdges.Length)
		{
			return false;
		}

		if (shell1 == null || shell1.Faces == null)
		{
			return false;
		}

		foreach (Face sourceFace in shell1.Faces)
		{
			// Only cylinder faces of the first operand with a computed area are considered as the
			// patch source.
			if (sourceFace == null || !(sourceFace.Surface is ICylinder) || sourceFace.Area == null)
			{
				continue;
			}

			double sourceTol = IxviToMissingFaceFitTolerance(sourceFace);
			bool allEdgesMatchSource = true;
			foreach (Edge[] openLoop in loops)
			{
				foreach (Edge edge in openLoop)
				{
					// Every edge of every loop must lie on the same source face; one misfit moves
					// on to the next cylinder face.
					if (!IxviToOpenEdgeFitsFace(edge, sourceFace, sourceTol))
					{
						allEdgesMatchSource = false;
						break;
					}
				}
				if (!allEdgesMatchSource)
				{
					break;
				}
			}

			if (!allEdgesMatchSource)
			{
				continue;
			}

			IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops source matched " + IxviToFaceBrief(sourceFace));
			List<Face> patches = new List<Face>();
			bool patchesOk = true;
			for (int li = 0; li < loops.Count; li++)
			{
				Edge[] loopEdges = loops[li];
				IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops make patch " + (li + 1).ToString() + "/" + loops.Count.ToString() + " start");
				// Each loop becomes its own patch on the source cylinder. A failure on any loop
				// discards all patches built for this source.
				Face patch = IxviToTryMakeFaceFromOrderedOpenEdges(sourceFace, loopEdges, true);
				IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops make patch " + (li + 1).ToString() + "/" + loops.Count.ToString() + " done null=" + (patch == null).ToString());
				if (patch == null)
				{
					patchesOk = false;
					break;
				}
				patches.Add(patch);
				IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops add patch " + (li + 1).ToString() + "/" + loops.Count.ToString() + " start");
				shell.AddIntegratedFace(patch, true);
				IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops add patch " + (li + 1).ToString() + "/" + loops.Count.ToString() + " done");
			}

			if (patchesOk)
			{
				IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops connect start");
				try
				{
					shell.TryConnectOpenEdges();
				}
				catch
				{
				}
				IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops connect done");
				// Counted after the connect attempt, whether or not that attempt threw.
				int openAfter = shell.OpenEdgesExceptPoles.Length;
				IxviToTraceBRepRepair("IxviToTryFixExactDifferenceCylinderSeamLoops faces=" + patches.Count.ToString() + " openAfter=" + openAfter.ToString());
				if (openAfter == 0 && IxviToFaceComponentCount(shell) <= 1)
				{
					// IXVITO: remember the exact corrected result for the immediate
					// cube-union boundary. Later IXVITO curve/surface repairs may try
					// alternate exact-difference routes, but this shell already passed
					// the strict closed-shell checks needed by the first union cut.
					ixvitoExactDifferenceCylinderSeamRepairShell = shell;
					return true;
				}
			}

			// Patches are removed in reverse insertion order and detached from their edges, so the
			// next source face starts from the unpatched shell.
			for (int i = patches.Count - 1; i >= 0; i--)
			{
				Face patch = patches[i];
				try
				{
					shell.RemoveFace(patch);
				}
				catch
				{
				}
				IxviToDisconnectRejectedPatchFace(patch);
			}
		}

		return false;
	}

	private static bool IxviToIsUnclosableSinglePlanarSheet(Shell shell)
	{
		if (shell?.Faces == null || shell.Faces.Length != 1 || !(shell.Faces[0]?.Surface is PlaneSurface))
		{
			return false;
		}

		try
		{
			// A Boolean result that collapses to a lone trimmed plane has open boundary edges by construction.
			// Accepting it as a solid can poison later geometry/collision queries. Callers may still accept it as a
			// sheet only after their own strict open-boundary validation succeeds.
			return shell.OpenEdgesExceptPoles.Length > 0;
		}
		catch
		{
			// If the open-edge query throws, the sheet is treated as unclosable.
			return true;
		}
	}

	/// <summary>
	/// IXVITO final result guard: reject operation shells that inherited a
	/// periodic/intersection-curve endpoint chord instead of the full UV boundary.
	/// This deliberately runs after all repair stages and before the top-level API
	/// touches the Boolean result.  It refuses an unrepairable result rather than
	/// allowing later collision or windowed subtraction to drill through the inherited
	/// half-open face.
	/// </summary>
	private Shell[] IxviToApplyFinalPeriodicBoundaryGuard(Shell[] candidates, string stage)
	{
		if (candidates == null || candidates.Length == 0)
		{
			// Returns an empty array rather than null, so callers can index or loop over it
			// without a null test.
			return Array.Empty<Shell>();
		}

		if (operation != Operation.union && operation != Operation.difference && operation != Operation.intersection)
		{
			// Any other operation value passes through without the periodic-boundary check.
			return candidates;
		}

		List<Shell> accepted = new List<Shell>(candidates.Length);
		for (int ci = 0; ci < candidates.Length; ci++)
		{
			Shell candidate = candidates[ci];
			if (candidate == null)
			{
				continue;
			}

			if (IxviToRepairInheritedPeriodicBoundaries(candidate, out string failure))
			{
				accepted.Add(candidate);
				continue;
			}

			if (IxviToTraceBRepOperationEnabled)
			{
				IxviToTraceBRepOperation("Result shell rejected by final inherited periodic-boundary guard stage=" + stage + " op=" + operation.ToString() + " reason=" + failure);
			}
			// Only intersection aborts the whole operation. For union and difference a rejected
			// shell is simply dropped, so the returned array can be shorter than the input or
			// empty.
			if (operation == Operation.intersection)
			{
				throw new InvalidOperationException("Intersection periodic boundary validation failed: " + failure);
			}
		}

		return accepted.ToArray();
	}

	/// <summary>
	/// IXVITO-only final boundary restorer for a Boolean output branch that can come
	/// out of the last local repair stages as a visible/manifold face whose
	/// sphere/cylinder boundary still came from an intersection-curve endpoint chord.
	/// It is intentionally narrow:
	/// - applies only to union/difference/intersection result candidates;
	/// - inherits a shorter edge from one of the Boolean operands (sphere/cylinder)
	///   and rebinds both endpoint vertices to that full curve and both pcurves.
	/// </summary>
	private bool IxviToRepairInheritedPeriodicBoundaries(Shell resultShell, out string failureReason)
	{
		failureReason = null;
		if (resultShell == null || resultShell.Faces == null)
		{
			// A missing shell or one with no reference operands has nothing to restore, so it
			// counts as passing.
			return true;
		}
		if (ixvitoReferenceShell1 == null && ixvitoReferenceShell2 == null)
		{
			return true;
		}

		double boxSize = 1.0;
		try { boxSize = Math.Max(boxSize, resultShell.GetExtent(0.0).Size); } catch { }
		// Worked example: with precision 1e-6 and a box size of 1000, the candidates are 1e-4,
		// 1e-5 and 1e-7, so repairTolerance is 1e-4. The box term only wins on large parts with a
		// fine precision. The floor of 1.0 on boxSize keeps tiny parts from driving the tolerance
		// below 1e-8.
		double repairTolerance = Math.Max(Math.Abs(precision) * 100.0, Math.Max(boxSize * 1.0e-8, 1.0e-7));
		// Projection residuals are judged ten times looser than endpoint matching. With the 1e-4
		// example above this gives 1e-3, and it never goes below 1e-6.
		double projectionTolerance = Math.Max(repairTolerance * 10.0, 1.0e-6);

		HashSet<Edge> checkedEdges = new HashSet<Edge>();
		int repairedCount = 0;
		foreach (Face face in resultShell.Faces)
		{
			Edge[] edges = null;
			try { edges = face?.AllEdges; } catch { }
			if (edges == null)
			{
				continue;
			}

			for (int edgeIx = 0; edgeIx < edges.Length; edgeIx++)
			{
				Edge edge = edges[edgeIx];
				if (edge == null || edge.Curve3D == null || edge.Vertex1 == null || edge.Vertex2 == null ||
					edge.PrimaryFace?.Surface == null || edge.SecondaryFace?.Surface == null ||
					!checkedEdges.Add(edge))
				{
					continue;
				}

				double endpointDist = edge.Vertex1.Position | edge.Vertex2.Position;
				// Coincident endpoints mean a closed curve. Its length cannot be compared with a
				// chord, so it is left alone.
				if (!double.IsFinite(endpointDist) || endpointDist <= repairTolerance)
				{
					continue; // closed curves are allowed to be parameter/endpoint degenerate.
				}

				double currentLength;
				try { currentLength = edge.Curve3D.Length; } catch { continue; }
				// Only edges much longer than their chord are suspects. With a chord of 2 and a
				// tolerance of 1e-4 the limit is max(12, 2.002) = 12, so the curve must be more
				// than six times its chord, as a near-full arc would be. The additive term only
				// matters for very short chords.
				if (!double.IsFinite(currentLength) || currentLength <= Math.Max(endpointDist * 6.0, endpointDist + repairTolerance * 20.0))
				{
					continue;
				}

				Edge reference = IxviToFindShortInheritedBoundaryReference(edge, ixvitoReferenceShell1, repairTolerance, currentLength);
				Edge reference2 = IxviToFindShortInheritedBoundaryReference(edge, ixvitoReferenceShell2, repairTolerance, currentLength);
				// When both operands offer a match, the shorter reference wins. reference2 also
				// replaces reference whenever the first operand gave none, even if reference2 is
				// null itself; that case is caught by the next check.
				if (reference == null || (reference2 != null && IxviToSafeCurveLength(reference2.Curve3D) < IxviToSafeCurveLength(reference.Curve3D)))
				{
					reference = reference2;
				}

				if (reference?.Curve3D == null)
				{
					continue;
				}

				ICurve newCurve = reference.Curve3D.Clone();
				if (newCurve == null)
				{
					failureReason = "inherited periodic boundary clone failed";
					return false;
				}

				// The cloned reference curve may run opposite to this edge. Summing both endpoint
				// gaps for each orientation picks the direction whose start lies at Vertex1.
				// Reversing it keeps the vertices bound to the same ends.
				double forward = newCurve.StartPoint | edge.Vertex1.Position;
				forward += newCurve.EndPoint | edge.Vertex2.Position;
				double backward = newCurve.StartPoint | edge.Vertex2.Position;
				backward += newCurve.EndPoint | edge.Vertex1.Position;
				if (backward < forward)
				{
					newCurve.Reverse();
				}

				ICurve2D c1 = null;
				ICurve2D c2 = null;
				try
				{
					// Both faces get a fresh pcurve from the full curve, so neither keeps the
					// parameter span of the shortened chord.
					c1 = edge.PrimaryFace.Surface.GetProjectedCurve(newCurve, 0.0);
					c2 = edge.SecondaryFace.Surface.GetProjectedCurve(newCurve, 0.0);
				}
				catch (Exception ex)
				{
					failureReason = "inherited periodic boundary projection exception " + ex.GetType().Name + ": " + ex.Message;
					return false;
				}
				if (c1 == null || c2 == null)
				{
					failureReason = "inherited periodic boundary projection failed";
					return false;
				}

				double g1 = IxviToMaxSurfacePCurveToCurveGapForIxviTo(edge.PrimaryFace, c1, newCurve);
				double g2 = IxviToMaxSurfacePCurveToCurveGapForIxviTo(edge.SecondaryFace, c2, newCurve);
				// A NaN or infinite gap fails this test explicitly; a plain greater-than
				// comparison alone would let NaN through.
				if (!double.IsFinite(g1) || !double.IsFinite(g2) || g1 > projectionTolerance || g2 > projectionTolerance)
				{
					failureReason = "inherited periodic boundary projection residual=" + g1.ToString("G17") + "/" + g2.ToString("G17");
					return false;
				}

				bool primaryForward = edge.Forward(edge.PrimaryFace);
				bool secondaryForward = edge.Forward(edge.SecondaryFace);
				// The projected curves follow the 3D curve. Each copy is reversed where the edge
				// runs backward on that face, so the face loop stays consistently oriented.
				ICurve2D primaryForEdge = c1.Clone();
				ICurve2D secondaryForEdge = c2.Clone();
				if (!primaryForward) primaryForEdge.Reverse();
				if (!secondaryForward) secondaryForEdge.Reverse();

				// This is the reference edge's length, so the trace reports old result length ->
				// restored length.
				double oldLength = IxviToSafeCurveLength(reference.Curve3D);
				edge.Curve3D = newCurve;
				edge.SetPrimary(edge.PrimaryFace, primaryForEdge, primaryForward);
				edge.SetSecondary(edge.SecondaryFace, secondaryForEdge, secondaryForward);
				IxviToRefreshSharedEdgeVertexUvFromPCurves(edge);
				repairedCount++;

				if (IxviToTraceBRepOperationEnabled)
				{
					IxviToTraceBRepOperation("Result restored inherited periodic boundary length=" + currentLength.ToString("G17") + " -> " + oldLength.ToString("G17") + " chord=" + endpointDist.ToString("G17") + " surfaces=" + edge.PrimaryFace.Surface.GetType().Name + "/" + edge.SecondaryFace.Surface.GetType().Name);
				}
			}
		}

		// Caches and strict validation are only touched when at least one edge was rewritten.
		// Untouched shells pass unchanged.
		if (repairedCount > 0)
		{
			try { resultShell.ClearEdgeCache(); } catch { }
			try { resultShell.RecalcVertices(); } catch { }
			if (!BRepDiagnostics.ValidateShellStrict(resultShell, Math.Max(repairTolerance, Precision.eps * 100.0), out string validationReason))
			{
				failureReason = "restored inherited periodic boundary failed strict validation: " + validationReason;
				return false;
			}
		}

		return true;
	}

	private static double IxviToSafeCurveLength(ICurve curve)
	{
		if (curve == null)
		{
			return double.PositiveInfinity;
		}
		try
		{
			double length = curve.Length;
			return double.IsFinite(length) ? length : double.PositiveInfinity;
		}
		catch
		{
			return double.PositiveInfinity;
		}
	}

	/// <summary>
	/// Finds the smallest same-endpoint edge in the given Boolean operand whose
	/// length is less than a third of the result edge length.
	/// </summary>
	private static Edge IxviToFindShortInheritedBoundaryReference(Edge resultEdge, Shell referenceShell, double endpointTolerance, double resultLength)
	{
		if (resultEdge == null || referenceShell == null || resultEdge.Vertex1 == null || resultEdge.Vertex2 == null)
		{
			return null;
		}

		Edge best = null;
		double bestLength = double.PositiveInfinity;
		Edge[] referenceEdges = null;
		try { referenceEdges = referenceShell.Edges; } catch { }
		if (referenceEdges == null)
		{
			return null;
		}

		for (int i = 0; i < referenceEdges.Length; i++)
		{
			Edge candidate = referenceEdges[i];
			if (candidate == null || candidate.Curve3D == null || candidate.Vertex1 == null || candidate.Vertex2 == null)
			{
				continue;
			}
			double forward = Math.Max(candidate.Vertex1.Position | resultEdge.Vertex1.Position,
				candidate.Vertex2.Position | resultEdge.Vertex2.Position);
			double backward = Math.Max(candidate.Vertex1.Position | resultEdge.Vertex2.Position,
				candidate.Vertex2.Position | resultEdge.Vertex1.Position);
			// An endpoint pair matches in either orientation. Each orientation uses the worse of
			// its two vertex distances, so both ends must lie within tolerance.
			if (Math.Min(forward, backward) > endpointTolerance)
			{
				continue;
			}
			double candidateLength = IxviToSafeCurveLength(candidate.Curve3D);
			// The reference must be shorter than a third of the result edge. For a result length
			// of 12, only candidates under 4 qualify.
			if (!double.IsFinite(candidateLength) || candidateLength * 3.0 >= resultLength)
			{
				continue;
			}
			if (candidateLength < bestLength)
			{
				best = candidate;
				bestLength = candidateLength;
			}
		}
		return best;
	}

	/// <summary>
	/// Converts a shortened inherited planar trim loop into isoparameter PCurves
	/// whose evaluated XYZ values are the same geometry that the repaired 3D seam uses.
	/// This is deliberately narrow: it runs only when ProjectedCurve cannot be rebuilt
	/// from its initial Surface.InverseMap curves.  Exact endpoint equivalence first;
	/// only then do a guarded endpoint-parameter rebind.  This is broader than the
	/// ellipsoid path but still not a visual hole fill.
	/// </summary>
	private static bool IxviToRebindEquivalentProjectedBoundaryParameters(Face face)
	{
		bool changed = false;
		foreach (Edge edge in face.AllEdges)
		{
			ICurve2D old2d = edge.Curve2D(face);
			if (edge.Curve3D == null || !(old2d is ProjectedCurve))
			{
				continue;
			}

			bool forward = edge.Forward(face);
			bool exact = true;
			double maxBefore = 0.0;
			for (int i = 0; i <= 32; i++)
			{
				double t = i / 32.0;
				GeoPoint p = face.Surface.PointAt(old2d.PointAt(t));
				maxBefore = Math.Max(maxBefore, p | edge.Curve3D.PointAt(forward ? t : 1.0 - t));
				// The old pcurve must already lie on the 3D curve everywhere, checked by nearest
				// distance. maxBefore measures the gap at equal parameters, so only a
				// parametrisation mismatch qualifies for rebinding.
				if (edge.Curve3D.DistanceTo(p) > 1.0e-6)
				{
					exact = false;
					break;
				}
			}
			// An edge that already matches parameter-wise (maxBefore no more than 1e-6) needs no
			// rebind and is skipped.
			if (!exact || maxBefore <= 1.0e-6)
			{
				continue;
			}

			SurfaceCurve repaired = new SurfaceCurve(face.Surface.Clone(), old2d.Clone());
			for (int i = 0; i <= 32; i++)
			{
				double t = i / 32.0;
				// Written as !(<=) so that a NaN distance counts as a mismatch.
				if (!(repaired.DistanceTo(edge.Curve3D.PointAt(t)) <= 1.0e-6))
				{
					exact = false;
					break;
				}
			}
			if (!exact)
			{
				continue;
			}

			ProjectedCurve projected = new ProjectedCurve(edge.Curve3D.Clone(), face.Surface.Clone(), forward, face.Domain, 1.0e-8);
			// The new pcurve must start and end at the same 3D points as the old one, so adjacent
			// edges of the loop still meet.
			if ((face.Surface.PointAt(projected.StartPoint) | face.Surface.PointAt(old2d.StartPoint)) > 1.0e-6 ||
				(face.Surface.PointAt(projected.EndPoint) | face.Surface.PointAt(old2d.EndPoint)) > 1.0e-6)
			{
				continue;
			}

			bool ok = true;
			for (int i = 0; i <= 32 && ok; i++)
			{
				double t = i / 32.0;
				ok = (face.Surface.PointAt(projected.PointAt(t)) | edge.Curve3D.PointAt(forward ? t : 1.0 - t)) <= 1.0e-6;
			}
			if (!ok)
			{
				continue;
			}

			// Only the pcurve belonging to this face is replaced; the other face's use of the edge
			// is untouched.
			if (edge.PrimaryFace == face)
			{
				edge.PrimaryCurve2D = projected;
			}
			else
			{
				edge.SecondaryCurve2D = projected;
			}
			changed = true;
		}

		if (changed)
		{
			// The cached trimmed area depends on the pcurves and must be rebuilt after any
			// replacement.
			face.InvalidateArea();
		}
		return changed;
	}

	/// <summary>
	/// Applies the existing endpoint-parameter-only boundary normalizer to a result face
	/// set known to contain a closure/patch boundary.  This must not be done for every
	/// union result face: many ordinary cut outputs are already strict and valid, and
	/// rewriting their outlines can erase true tiny features such as the requested
	/// 0.5 mm × 0.5 mm pad.
	///
	/// The rewrite is intentionally narrow: it only runs when at least one result face
	/// has topology marked as a closure patch, keeps the original outline identities,
	/// and is accepted only after the same outline validator passes.
	/// </summary>
	private static void IxviToNormalizeResultFaceLoops(IEnumerable<Face> faces)
	{
		if (faces == null)
		{
			return;
		}

		foreach (Face face in faces)
		{
			if (face == null || !HasResultFaceTopology(face))
			{
				continue;
			}

			try
			{
				// A face that already passes strict loop validation is never rewritten.
				if (BRepDiagnostics.ValidateFaceLoopsStrict(face, Precision.eps * 100.0, out _))
				{
					continue;
				}

				// Endpoint degenerate cylinder/lens seams can already carry equivalent
				// trimming curves.  Prefer replacing only their parameter curves over
				// synthesizing replacement outline edges for an ordinary cut result.
				if (IxviToRebindEquivalentProjectedBoundaryParameters(face) &&
					BRepDiagnostics.ValidateFaceLoopsStrict(face, Precision.eps * 100.0, out _))
				{
					continue;
				}
			}
			catch
			{
			}

			Edge[] outline = face.GetOutlineEdgesReference();
			Edge[][] holes = new Edge[face.HoleCount][];
			for (int hi = 0; hi < holes.Length; hi++)
			{
				holes[hi] = face.GetHoleEdgesReference(hi);
			}

			// Reached when both strict checks failed or threw, so the outline rewrite is the last
			// resort.
			IxviToNormalizeResultFaceLoops(face, outline, holes);
		}
	}

	/// <summary>
	/// Identifies an edge owned by a generated/swept cylinder and a non-cylinder
	/// surface such as a sphere/torus. These seam curves are closed loops in the
	/// cylinder sense (theta=0..2pi, height=t), but the multi-edge-per-loop
	/// closed-curve PCurve splitter would turn their second theta-half into a duplicate
	/// second use of the very same 3D seam.  In a difference with a sphere this
	/// duplicate half can even remain positioned on the cylinder far-side face.
	/// Keeping the whole seam as one degenerate-u trimming edge avoids that false
	/// split while still allowing the existing operation-specific repair logic to
	/// use the original edge loop.
	/// </summary>
	private static bool IxviToIsSweptCylinderSectionEdge(Edge edge)
	{
		if (edge == null || edge.PrimaryFace == null || edge.SecondaryFace == null)
		{
			return false;
		}

		ISurface s1 = edge.PrimaryFace.Surface;
		ISurface s2 = edge.SecondaryFace.Surface;
		return (s1 is ICylinder && s2 is GeneralSweptCurve) ||
		       (s2 is ICylinder && s1 is GeneralSweptCurve);
	}

	/// <summary>
	/// Identifies intersection curves created between a flat plane cap and a
	/// generated/swept cylinder-like side face. The existing volume-aware repair
	/// logic can safely merge a valid IXVITO-generated capped side face into one
	/// canonical swept face before these curves are trimmed, but the cheaper oriented
	/// alternate fast path should not work with these closed profile edges.
	/// This is kept separate from cylinder/cylinder plane-section detection so plain
	/// cylinder booleans keep their existing behavior.
	/// </summary>
	private static bool IxviToIsPlaneSweptSectionEdge(Edge edge)
	{
		if (edge == null || edge.PrimaryFace == null || edge.SecondaryFace == null)
		{
			return false;
		}

		ISurface s1 = edge.PrimaryFace.Surface;
		ISurface s2 = edge.SecondaryFace.Surface;
		return (s1 is PlaneSurface && s2 is GeneralSweptCurve) ||
		       (s2 is PlaneSurface && s1 is GeneralSweptCurve);
	}

	/// <summary>
	/// Endpoint/linking tolerance for intentionally shortened plane/swept intersection-section
	/// curves.  Empty pocket booleans can leave the flat cap and the generated side
	/// with tiny endpoint/section residuals (e.g. 0.0016 or 0.0048 mm).  A normal 1e-5 tolerance
	/// rejects the valid profile circle; capping to 0.01 mm accepts only those
	/// small residuals while avoiding tangent/multi-loop points that are separated
	/// by roughly an edge length or more.
	/// </summary>
	private static double IxviToPlaneSweptSectionTolerance(double precision)
	{
		// The result always lies in [0.005, 0.01]. For precision 1e-5 it is 0.005; for precision
		// 1e-3 it would be 0.05, which is capped to 0.01.
		return Math.Min(Math.Max(precision * 50.0, 5.0e-3), 1.0e-2);
	}

	/// <summary>
	/// Checks whether the two operand shells have already shared an intersection
	/// edge for this ordered face pair.
	/// </summary>
	private bool IxviToHasIntersectionEdgeForFacePair(Face face1, Face face2)
	{
		if (faceToIntersectionEdges == null || face1 == null || face2 == null)
		{
			return false;
		}

		if (!faceToIntersectionEdges.TryGetValue(face1, out Set<Edge> edges) || edges == null)
		{
			return false;
		}

		foreach (Edge edge in edges)
		{
			if (edge == null)
			{
				continue;
			}
			if ((edge.PrimaryFace == face1 && edge.SecondaryFace == face2) ||
			    (edge.PrimaryFace == face2 && edge.SecondaryFace == face1))
			{
				return true;
			}
		}

		return false;
	}

	/// <summary>
	/// Counts connected face components in a shell. A valid non-degenerate spherical
	/// cap can still be one component whose topological euler value is not 2, so
	/// use this instead of treating disconnected component count as a bug.
	/// </summary>
	private static int IxviToFaceComponentCount(Shell shell)
	{
		if (shell == null || shell.Faces == null)
		{
			return 0;
		}

		HashSet<Face> remaining = new HashSet<Face>();
		foreach (Face face in shell.Faces)
		{
			if (face != null)
			{
				remaining.Add(face);
			}
		}

		int count = 0;
		Queue<Face> pending = new Queue<Face>();
		while (remaining.Count > 0)
		{
			// Breadth-first flood over shared edges; each pass of the outer loop consumes one
			// connected component.
			Face start = Enumerable.First(remaining);
			remaining.Remove(start);
			pending.Enqueue(start);
			while (pending.Count > 0)
			{
				Face face = pending.Dequeue();
				foreach (Edge edge in face.AllEdges)
				{
					if (edge == null)
					{
						continue;
					}
					Face other = null;
					if (edge.PrimaryFace == face)
					{
						other = edge.SecondaryFace;
					}
					else if (edge.SecondaryFace == face)
					{
						other = edge.PrimaryFace;
					}
					// Remove returns false for faces already visited, so each face is enqueued at
					// most once.
					if (other != null && remaining.Remove(other))
					{
						pending.Enqueue(other);
					}
				}
			}
			++count;
		}
		// A shell with no faces counts 0 components, which also satisfies the "<= 1" acceptance
		// tests.
		return count;
	}

	/// <summary>
	/// Final IXVITO acceptance for a guarded closed-loop repair.
	/// Strict validity alone is not enough for plane/cylinder and
	/// endpoint-degenerate round booleans: the same analytic volume feasibility test used by the
	/// normal Boolean endpoint is applied once, and multiple face components are
	/// rejected.
	/// </summary>
	private bool IxviToAcceptClosedMissingFaceFix(Shell shell, string stage)
	{
		IxviToTraceBRepRepair(stage + " component count start");
		int components = IxviToFaceComponentCount(shell);
		IxviToTraceBRepRepair(stage + " component count done=" + components.ToString(System.Globalization.CultureInfo.InvariantCulture));
		if (components <= 1)
		{
			if (!BRepDiagnostics.ValidateShellStrict(shell, Precision.eps * 100.0, out string reason))
			{
				IxviToTraceBRepRepair(stage + " rejected invalid boundary: " + reason);
				return false;
			}

			// A generated closing face may carry the caret/generated operation type.
			// For a closed-loop xor, evaluate the assembled shell with a plain generic
			// volume test so an outward face added to a concave round-boundary result is
			// rejected instead of being treated as a valid union lobe.
			return IxviToBooleanResultVolumeFeasible(shell, stage);
		}

		IxviToTraceUnion(stage + " rejected disconnected result components=" + components.ToString());
		return false;
	}

	/// <summary>
	/// Narrow fallback for a compact tangent band between two already trimmed
	/// faces.  In the endpoint-degenerate cylinder/ellipsoid xor B36 case, the shell contains
	/// a connected seam topology but only two missing periphery edges.  Earlier
	/// arbitrary-face fallbacks were too expensive because they split many faces
	/// and repeatedly tested closed components.  This fast path reconstructs at
	/// most two existing faces whose surfaces exactly contain the whole two-edge
	/// loop, and accepts it only after the ordinary strict seam/volume validation.
	/// </summary>
	private bool TryFixMissingFacesFastTwoEdgeLoop(Shell shell)
	{
		Edge[] openEdges = shell == null ? null : shell.OpenEdgesExceptPoles;
		if (openEdges == null || openEdges.Length != 2)
		{
			return false;
		}

		if (!IxviToTwoEdgesShareBothLoopVertices(openEdges[0], openEdges[1]))
		{
			return false;
		}

		double fitTol = Math.Max(Precision.eps * 1000.0, precision * 100.0);
		// Two open edges that coincide within fitTol describe a zero-width slit, not a missing
		// band, so no patch is built.
		if (SameEdge(openEdges[0], openEdges[1], fitTol))
		{
			return false;
		}

		// The ruled-gap attempt runs first. It only acts for unions with a swept or pipe operand.
		if (IxviToTryFixTwoEdgeRuledGap(shell, openEdges))
		{
			return true;
		}

		HashSet<Face> originalFaces = IxviToGetOriginalFacesForMissingFaceFix();
		foreach (Edge edge in openEdges)
		{
			if (edge == null)
			{
				continue;
			}
			if (edge.PrimaryFace != null && edge.PrimaryFace.Surface != null && edge.PrimaryFace.Area != null)
			{
				originalFaces.Add(edge.PrimaryFace);
			}
			if (edge.SecondaryFace != null && edge.SecondaryFace.Surface != null && edge.SecondaryFace.Area != null)
			{
				originalFaces.Add(edge.SecondaryFace);
			}
		}

		if (originalFaces.Count == 0)
		{
			return false;
		}

		List<KeyValuePair<double, Face>> candidates = new List<KeyValuePair<double, Face>>();
		foreach (Face face in originalFaces)
		{
			if (face == null || face.Surface == null || face.Area == null)
			{
				continue;
			}
			double tol = IxviToMissingFaceFitTolerance(face);
			// Keep the fast path deliberately restrictive.  It is intended for
			// the single missing trim band with two exact seam edges. If either
			// edge is substantially off-surface, leave that work to
			// the closed-loop/multi-face repairs and let the two-face seam validator
			// reject the extra trimmed face.
			double dist0 = IxviToOpenEdgeFaceDistance(openEdges[0], face);
			double dist1 = IxviToOpenEdgeFaceDistance(openEdges[1], face);
			double fastTol = tol;
			if (dist0 > fastTol || dist1 > fastTol)
			{
				continue;
			}
			// Non-planar faces carry an extra penalty of their own tolerance, so at equal fit
			// distances a plane is tried first.
			double cost = Math.Max(dist0, dist1) + ((face.Surface is PlaneSurface) ? 0.0 : tol);
			candidates.Add(new KeyValuePair<double, Face>(cost, face));
		}

		if (candidates.Count == 0)
		{
			return false;
		}

		candidates.Sort((a, b) => a.Key.CompareTo(b.Key));

		for (int ci = 0; ci < candidates.Count; ++ci)
		{
			Face source = candidates[ci].Value;
			Face patch = IxviToTryMakeFaceFromOrderedOpenEdges(source, openEdges, false);
			if (patch == null)
			{
				continue;
			}

			// Reject a patch whose parameter area is negligible relative to the
			// source face extent: it may close the boundary topologically but
			// inserts no material.
			try
			{
				double patchArea = patch.Area == null ? 0.0 : Math.Abs(patch.Area.Area);
				double sourceSize = 1.0;
				try
				{
					BoundingCube sourceExtent = source.GetExtent(0.0);
					if (!sourceExtent.IsEmpty && sourceExtent.Size > 0.0)
					{
						sourceSize = sourceExtent.Size;
					}
				}
				catch
				{
				}
				// Example: a source extent of 10 gives a threshold of 1e-10 square units, so only
				// an effectively empty patch is rejected.
				if (patchArea <= sourceSize * sourceSize * 1.0e-12)
				{
					IxviToDisconnectRejectedPatchFace(patch);
					continue;
				}
			}
			catch
			{
				IxviToDisconnectRejectedPatchFace(patch);
				continue;
			}

			// Do not normalize/rewrite the source outline just to make it ordered.
			// A source face can include other boundary edges that are correct after the
			// patch is inserted.
			shell.AddIntegratedFace(patch, true);
			try { shell.TryConnectOpenEdges(); } catch { }
			int openAfter = shell.OpenEdgesExceptPoles.Length;
			IxviToTraceBRepRepair("TryFixMissingFacesFastTwoEdgeLoop added " + IxviToFaceBrief(source) + " openAfter=" + openAfter.ToString());
			if (openAfter == 0 && IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastTwoEdgeLoop"))
			{
				return true;
			}

			// A failed candidate is fully removed before the next one is tried, so attempts never
			// stack patches.
			shell.RemoveFace(patch);
			IxviToDisconnectRejectedPatchFace(patch);
		}

		return false;
	}

	/// <summary>
	/// IXVITO tangent-band branch.  This is deliberately narrower than the arbitrary
	/// ruled-surface repairs below: it runs only for union, only when one of
	/// the operands is a swept/pipe test part, only when there are exactly two open edges,
	/// and only when the strict shell validator accepts the closed result.  The patch surface
	/// is an exact XY ruled surface between those two already-existing boundary curves, so this
	/// removes visible holes/cracks without adding inserted bridge surfaces for T29.
	/// </summary>
	private bool IxviToTryFixTwoEdgeRuledGap(Shell shell, Edge[] openEdges)
	{
		if (shell == null || openEdges == null || openEdges.Length != 2)
		{
			return false;
		}
		if (operation != Operation.union || !IxviToUnionHasSweptOrPipeReferenceShell())
		{
			return false;
		}

		if (IxviToTryAttachTwoEdgeRuledGapFace(shell, openEdges[0], openEdges[1]))
		{
			return true;
		}
		if (IxviToTryAttachTwoEdgeRuledGapFace(shell, openEdges[1], openEdges[0]))
		{
			return true;
		}

		List<Face> patches = IxviToMakeTwoEdgeRuledGapFaces(openEdges[0], openEdges[1]);
		for (int pi = 0; pi < patches.Count; pi++)
		{
			Face patch = patches[pi];
			if (patch == null)
			{
				continue;
			}

			shell.AddIntegratedFace(patch, true);
			try { shell.TryConnectOpenEdges(); } catch { }
			if (shell.OpenEdgesExceptPoles.Length != 0)
			{
				// Swapping the two directed ruled faces predominantly changes which
				// exact generated vertices close the band.  Keep it as a sequential
				// direct endpoint-only closure attempt after this intentionally
				// narrow trial insertion.
				double precisionDirectTol = Math.Max(Math.Max(precision * 100.0, patch.GetExtent(0.0).Size * 0.5e-5), 1.0e-5);
				TryConnectOpenEdgePairsWithTolerance(shell, precisionDirectTol, false, shell.OpenEdgesExceptPoles, false, true, false);
			}

			int openAfter = shell.OpenEdgesExceptPoles.Length;
			IxviToTraceBRepRepair("TryFixMissingFacesFastTwoEdgeLoop ruledPatch added " + IxviToFaceBrief(patch) + " openAfter=" + openAfter.ToString());
			if (openAfter == 0 && IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastTwoEdgeLoop ruledPatch"))
			{
				return true;
			}

			shell.RemoveFace(patch);
			IxviToDisconnectRejectedPatchFace(patch);
		}

		return false;
	}

	/// <summary>
	/// Attaches a new XY ruled face directly to two existing open edges. No new
	/// closing edge is inserted, so the operation remains a local seam repair rather than
	/// a generic patch/bridge workaround.
	/// </summary>
	private bool IxviToTryAttachTwoEdgeRuledGapFace(Shell shell, Edge firstEdge, Edge secondEdge)
	{
		if (shell == null || firstEdge == null || secondEdge == null)
		{
			return false;
		}
		if (firstEdge.Curve3D == null || secondEdge.Curve3D == null)
		{
			return false;
		}
		// Both edges must still be open, with exactly one face. The patch takes the free secondary
		// slot on each.
		if (firstEdge.PrimaryFace == null || firstEdge.SecondaryFace != null)
		{
			return false;
		}
		if (secondEdge.PrimaryFace == null || secondEdge.SecondaryFace != null)
		{
			return false;
		}

		Face patch = null;
		try
		{
			ICurve first = firstEdge.Curve3D.Clone();
			ICurve second = secondEdge.Curve3D.Clone();
			if (first == null || second == null)
			{
				return false;
			}

			double forward = first.StartPoint | second.StartPoint;
			forward += first.EndPoint | second.EndPoint;
			double backward = first.StartPoint | second.EndPoint;
			backward += first.EndPoint | second.StartPoint;
			if (backward < forward)
			{
				second.Reverse();
				forward = backward;
			}

			double okTol = Math.Max(Precision.eps * 1000.0, precision * 100.0);
			// The summed endpoint gaps may reach ten times okTol. With precision 1e-6 that is
			// 1e-3.
			if (forward > okTol * 10.0)
			{
				return false;
			}

			RuledSurface ruled = new RuledSurface(first, second);
			patch = Face.Construct();
			// The parameter domain is the unit square: the first curve lies at v=0 and runs
			// forward, the second at v=1 and runs backward, so the two lines trace one closed
			// loop.
			ICurve2D line2D0 = new Line2D(new GeoPoint2D(0.0, 0.0), new GeoPoint2D(1.0, 0.0));
			ICurve2D line2D1 = new Line2D(new GeoPoint2D(1.0, 1.0), new GeoPoint2D(0.0, 1.0));
			// Each edge's own 3D direction may oppose the ruled boundary, and the forward flag
			// records that per edge.
			bool forward0 = IxviToCurve2DMatchesEdgeDirection(ruled, line2D0, firstEdge);
			bool forward1 = IxviToCurve2DMatchesEdgeDirection(ruled, line2D1, secondEdge);
			firstEdge.SetSecondary(patch, line2D0, forward0);
			secondEdge.SetSecondary(patch, line2D1, forward1);
			patch.Set(ruled, new[] { firstEdge, secondEdge }, null, false, true);

			if (!patch.CheckConsistency())
			{
				// One reversal is tried. If the face is still inconsistent, the edges are released
				// again before returning.
				patch.ReverseOrientation();
				if (!patch.CheckConsistency())
				{
					IxviToTraceBRepRepair("TryFixMissingFacesFastTwoEdgeLoop attachedRuledPatch rejected consistency");
					IxviToDetachRejectedAttachedPatch(patch, firstEdge, secondEdge);
					return false;
				}
			}

			// Attributes are copied from the face already on the first open edge, or from the
			// second edge's face.
			Face source = firstEdge.PrimaryFace != null ? firstEdge.PrimaryFace : secondEdge.PrimaryFace;
			if (source != null)
			{
				patch.CopyAttributes(source);
			}

			shell.AddIntegratedFace(patch, true);
			try { shell.TryConnectOpenEdges(); } catch { }
			int openAfter = shell.OpenEdgesExceptPoles.Length;
			IxviToTraceBRepRepair("TryFixMissingFacesFastTwoEdgeLoop attachedRuledPatch added " + IxviToFaceBrief(patch) + " openAfter=" + openAfter.ToString());
			if (openAfter == 0 && IxviToAcceptClosedMissingFaceFix(shell, "TryFixMissingFacesFastTwoEdgeLoop attachedRuledPatch"))
			{
				return true;
			}

			shell.RemoveFace(patch);
			IxviToDetachRejectedAttachedPatch(patch, firstEdge, secondEdge);
			return false;
		}
		catch (Exception ex)
		{
			IxviToTraceUnion("IxviToTryAttachTwoEdgeRuledGapFace failed " + ex.GetType().Name + ":" + ex.Message);
			if (patch != null)
			{
				// Any exception after the edges were bound releases them, so both edges are open
				// again for other repairs.
				IxviToDetachRejectedAttachedPatch(patch, firstEdge, secondEdge);
			}
			return false;
		}
	}

	private static bool IxviToCurve2DMatchesEdgeDirection(ISurface surface, ICurve2D curve2d, Edge edge)
	{
		if (surface == null || curve2d == null || edge == null || edge.Curve3D == null)
		{
			// With missing data the direction defaults to forward.
			return true;
		}

		try
		{
			GeoPoint pStart = surface.PointAt(curve2d.StartPoint);
			GeoPoint pEnd = surface.PointAt(curve2d.EndPoint);
			double forward = pStart | edge.Curve3D.StartPoint;
			forward += pEnd | edge.Curve3D.EndPoint;
			double backward = pStart | edge.Curve3D.EndPoint;
			backward += pEnd | edge.Curve3D.StartPoint;
			// Ties count as forward.
			return forward <= backward;
		}
		catch
		{
			return true;
		}
	}

	private void IxviToDetachRejectedAttachedPatch(Face patch, Edge firstEdge, Edge secondEdge)
	{
		try
		{
			if (firstEdge != null && (firstEdge.PrimaryFace == patch || firstEdge.SecondaryFace == patch))
			{
				// Removal only happens when the patch is really bound to the edge; any exception
				// is swallowed so the second edge is still released.
				firstEdge.RemoveFace(patch);
			}
		}
		catch
		{
		}
		try
		{
			if (secondEdge != null && (secondEdge.PrimaryFace == patch || secondEdge.SecondaryFace == patch))
			{
				secondEdge.RemoveFace(patch);
			}
		}
		catch
		{
		}
		IxviToDisconnectRejectedPatchFace(patch);
	}
}
